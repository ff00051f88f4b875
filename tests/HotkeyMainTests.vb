Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports LorraDex
Imports Microsoft.Win32
Imports Xunit

' Each test posts to a HotkeyMain the way the hotkey service does, and pumps this thread's
' messages so the forms' timers tick.
Public Class HotkeyMainTests
    ''' <summary>
    ''' WndProc is Protected, so this subclass exposes it; Post calls it directly rather than
    ''' queuing, so each handler has run before Post returns, and reading Handle creates the window
    ''' first if needed.
    ''' </summary>
    Private Class PostedHotkeyMain
        Inherits HotkeyMain

        Public Sub Post(msg As Integer)
            WndProc(Message.Create(Handle, msg, IntPtr.Zero, IntPtr.Zero))
        End Sub
    End Class

    ''' <summary>
    ''' Polls the condition every 10 ms while pumping this thread's messages, and returns False once
    ''' the deadline passes; passed Function() False, it is simply a message-pumping wait.
    ''' </summary>
    Private Shared Function WaitFor(condition As Func(Of Boolean), seconds As Double) As Boolean
        Dim until = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > until Then Return False
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    Private Shared Function ShowOverlay(main As PostedHotkeyMain) As HotkeyOSD
        main.Post(HotkeyMain.WM_HOTKEY_OSD)
        ' Single throws unless exactly one overlay is open, so this also checks that the post did
        ' not open a second one.
        Return Application.OpenForms.OfType(Of HotkeyOSD)().Single()
    End Function

    <Fact>
    Public Sub OverlayHoldsFadesAndClosesByItself()
        Using main As New PostedHotkeyMain
            Dim overlay = ShowOverlay(main)
            ' The handler sets a 100 ms interval and a zero count, so still being at full opacity
            ' after a second shows the hold outlasts ten ticks.
            WaitFor(Function() False, 1)
            Assert.True(overlay.Visible)
            Assert.Equal(1.0, overlay.Opacity)
            Assert.True(WaitFor(Function() overlay.Opacity < 0.9, 15), "the overlay did not fade")
            ' The hotkey again while the overlay fades starts its hold again.
            main.Post(HotkeyMain.WM_HOTKEY_OSD)
            WaitFor(Function() False, 1)
            ' The handler resets Opacity to 1 and Count to 0, so the fade restarts from a full
            ' hold.
            Assert.Equal(1.0, overlay.Opacity)
            Assert.True(WaitFor(Function() overlay.IsDisposed, 15), "the overlay did not close")
        End Using
    End Sub

    <Fact>
    Public Sub OverlayClosesWhileTheIndicatorWindowIsVisible()
        Dim indicator = Process.Start(New ProcessStartInfo("xmessage", "-name NativeHWNDHost indicator") With {.UseShellExecute = False})
        Try
            Using main As New PostedHotkeyMain
                ' Gives the indicator process time to show its window before the overlay appears.
                WaitFor(Function() False, 1)
                Dim overlay = ShowOverlay(main)
                Assert.True(WaitFor(Function() overlay.IsDisposed, 15), "the overlay did not close")
                ' Closed in its hold, before any fade.
                Assert.Equal(1.0, overlay.Opacity)
            End Using
        Finally
            indicator.Kill()
            indicator.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub TypeCNoticeShowsInTheBottomRightCornerAndClosesByItself()
        Using main As New PostedHotkeyMain
            main.Post(HotkeyMain.WM_TYPEC_WARNING)
            Dim notice = Application.OpenForms.OfType(Of TypeCWarning)().Single()
            Assert.True(notice.Visible)
            ' The notice is expected to take its size from its 330×330 background image.
            Assert.Equal(New Size(330, 330), notice.BackgroundImage.Size)
            ' Windows activates what Form.Show shows; Mono under Xvfb does not.
            GetType(Form).GetMethod("OnActivated", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(notice, {EventArgs.Empty})
            Dim area = Screen.PrimaryScreen.WorkingArea
            ' On a 1024×768 working area at the origin this expects (694, 438, 330, 330), flush
            ' with the bottom-right corner.
            Assert.Equal(New Rectangle(area.Right - 330, area.Bottom - 330, 330, 330), notice.Bounds)
            Assert.True(WaitFor(Function() notice.IsDisposed, 15), "the notice did not close")
        End Using
    End Sub

    <Fact>
    Public Sub LaunchesStartNoFileThatNoPublisherSigned()
        Const serviceKey As String = "SYSTEM\CurrentControlSet\Services\TalvaVo"
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Dim mark = Path.Combine(folder, "ran")
        Dim lordeRo = Path.Combine(Application.StartupPath, "LordeRo.exe")
        ' Each fake program is a shell script that creates the mark file, so the mark appears if
        ' either launch runs any of them.
        For Each script In {Path.Combine(folder, "ZalsaDex.exe"), lordeRo}
            File.WriteAllText(script, "#!/bin/sh" & vbLf & "touch '" & mark & "'" & vbLf)
            Process.Start("chmod", "+x """ & script & """").WaitForExit()
        Next
        ' The service's own file name is replaced by ZalsaDex.exe.
        Registry.LocalMachine.CreateSubKey(serviceKey).SetValue("ImagePath", """" & folder & "\TalvaVo.exe""")
        Try
            Using main As New PostedHotkeyMain
                main.Post(HotkeyMain.WM_LAUNCH_ZALSADEX)
                main.Post(HotkeyMain.WM_LAUNCH_SNIPPINGTOOL)
            End Using
            ' The Using block has already disposed the window; the pause gives any started script
            ' time to create the mark.
            Thread.Sleep(1000)
            Assert.False(File.Exists(mark))
        Finally
            ' Deleting the key, the copied LordeRo.exe beside the program and the temp folder lets
            ' the next run start from the same state.
            Registry.LocalMachine.DeleteSubKeyTree(serviceKey)
            File.Delete(lordeRo)
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
