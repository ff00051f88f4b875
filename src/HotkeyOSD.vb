' Shows a form that holds for a while, then fades out and closes, all driven by Timer1. It closes
' early once a visible NativeHWNDHost window is found. Count and hWndOsIcon carry state across
' ticks and are reset before closing.
Imports System.Runtime.InteropServices

Public Class HotkeyOSD
    <DllImport("user32.dll", SetLastError:=True)> _
    Private Shared Function IsWindowVisible(hwnd As Integer) As Boolean

    End Function

    Public Sub New()
        InitializeComponent()
    End Sub
    Public Count As Object = 0
    Public hWndOsIcon As Integer = 0

    Private Sub HotkeyOSD_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Swallows Alt+F4 so the form can't be closed that way.
        If e.KeyCode = Keys.F4 And e.Modifiers = Keys.Alt Then
            e.Handled = True
        End If
    End Sub
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp = MyBase.CreateParams
            ' Adds the no-activate and tool-window extended styles, so showing the form does not
            ' take focus.
            cp.ExStyle = cp.ExStyle Or &H8000000 Or &H80
            Return cp
        End Get
    End Property

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If Timer1.Interval = 100 Then
            ' At 100 ms, Count runs from 0 to 20 before the switch to 90 ms starts the fade.
            If Count < 20 Then
                Count += 1
            Else
                Count = 0
                Timer1.Interval = 90
            End If
        ElseIf Count = 11 Then
            hWndOsIcon = 0
            Count = 0
            Timer1.Enabled = False
            Me.Close()
        Else
            ' Each fade tick lowers opacity by 0.09, so eleven ticks take off 0.99 before Count
            ' reaches 11 and the form closes.
            Count += 1
            Opacity = Opacity - 0.09
        End If

        If hWndOsIcon = 0 Then
            ' Searches only on odd counts, and only while no handle is held.
            If (Count Mod 2) = 1 Then
                hWndOsIcon = FindWindow("NativeHWNDHost", Nothing)
            End If
        End If
        If hWndOsIcon <> 0 Then
            If IsWindowVisible(hWndOsIcon) Then
                hWndOsIcon = 0
                Count = 0
                Timer1.Enabled = False
                Me.Close()
            End If
        End If

    End Sub

    Private Sub HotkeyOSD_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub HotkeyOSD_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated

    End Sub
End Class
