Public Class HotkeyMain
    ' The hotkey service posts these to this window.
    Public Const WM_HOTKEY_OSD As Integer = WM_USER + 1
    Public Const WM_TYPEC_WARNING As Integer = WM_USER + 2
    Public Const WM_LAUNCH_ZALSADEX As Integer = WM_USER + 3
    Public Const WM_LAUNCH_SNIPPINGTOOL As Integer = WM_USER + 4

    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            Case WM_HOTKEY_OSD
                ' Starting again from the hold phase keeps the overlay up while the hotkey repeats.
                HotkeyOSD.Count = 0
                HotkeyOSD.Timer1.Interval = 100
                HotkeyOSD.Opacity = 1
                HotkeyOSD.Show()
                HotkeyOSD.Timer1.Enabled = True
            Case WM_TYPEC_WARNING
                TypeCWarning.Count = 0
                TypeCWarning.Show()
                TypeCWarning.Timer1.Enabled = True
            Case WM_LAUNCH_ZALSADEX
                LaunchZalsaDex()
            Case WM_LAUNCH_SNIPPINGTOOL
                LaunchSnippingTool()
        End Select
        MyBase.WndProc(m)
    End Sub
End Class
