' A 330-pixel square warning form that moves itself to the bottom-right corner of the primary
' screen's usable area, ignores Alt+F4, and closes itself after a fixed number of timer ticks.
' Extra extended window styles are added through CreateParams before the window is created.
Imports Microsoft.Win32

Public Class TypeCWarning
    Public Count = 0
    Private Sub TypeCWarning_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' Marking Alt+F4 handled stops the form from being closed from the keyboard; the timer is
        ' what ends it.
        If e.KeyCode = Keys.F4 And e.Modifiers = Keys.Alt Then
            e.Handled = True
        End If
    End Sub
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim baseParams As CreateParams = MyBase.CreateParams

            ' The base form's extended styles are kept, and two more style bits are added with Or.
            baseParams.ExStyle = baseParams.ExStyle Or &H8000000 Or &H80

            Return baseParams
        End Get
    End Property
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Count rises from 0 to 21 over the first 21 ticks, and the 22nd tick resets it, stops the
        ' timer and closes the form.
        If Count < 21 Then
            Count += 1
        Else
            Count = 0
            Timer1.Enabled = False
            Me.Close()
        End If
    End Sub

    Private Sub TypeCWarning_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        Dim workingRectangle As Rectangle = Screen.PrimaryScreen.WorkingArea
        Dim screenRectangle As Rectangle = Screen.PrimaryScreen.Bounds
        Me.Width = 330
        Me.Height = 330

        ' When the work area is shorter or narrower than the screen, its origin shows which edge
        ' is reserved. Example: a 1920x1080 screen with a work area of 1920x1040 at Y=0 gives Top
        ' 710 and Left 1590, but at Y=40 it gives Top 750.
        If screenRectangle.Height <> workingRectangle.Height Then
            If workingRectangle.Y = 0 Then
                Me.Top = workingRectangle.Height - Me.Height
                Me.Left = workingRectangle.Width - Me.Width
                Exit Sub
            Else
                Me.Top = screenRectangle.Height - Me.Height
                Me.Left = screenRectangle.Width - Me.Width
                Exit Sub
            End If
        ElseIf screenRectangle.Width <> workingRectangle.Width Then
            If workingRectangle.X = 0 Then
                Me.Top = workingRectangle.Height - Me.Height
                Me.Left = workingRectangle.Width - Me.Width
            Else
                Me.Top = screenRectangle.Height - Me.Height
                Me.Left = screenRectangle.Width - Me.Width
            End If
            Exit Sub
        End If
        Me.Top = screenRectangle.Height - Me.Height
        Me.Left = screenRectangle.Width - Me.Width
    End Sub

End Class
