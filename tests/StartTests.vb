Imports System.IO
Imports LorraDex
Imports Xunit

' Forms and process kills must not overlap.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test starts the built program as `mono LorraDex.exe`, the way a user starts it.
Public Class StartTests
    Implements IDisposable

    Private ReadOnly exePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LorraDex.exe")
    Private ReadOnly copyPath As String = Path.Combine(Path.GetTempPath(), "LorraDex")

    ' setpriv's options can take from the run the right to end other users' processes (CAP_KILL).
    Private Function RunLorraDex(arguments As String, Optional setprivOptions As String = "") As Process
        Dim program = Process.Start(New ProcessStartInfo("setpriv", setprivOptions & " mono """ & exePath & """ " & arguments) With {.UseShellExecute = False})
        Assert.True(program.WaitForExit(30000), "LorraDex did not exit by itself")
        Return program
    End Function

    ' A native process named LorraDex stands for a copy that is already running.
    Public Sub New()
        File.Copy("/bin/sleep", copyPath, True)
    End Sub

    Private Function StartRunningCopy(Optional setprivOptions As String = "") As Process
        Return Process.Start(New ProcessStartInfo("setpriv", setprivOptions & " " & copyPath & " 60") With {.UseShellExecute = False})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(copyPath)
    End Sub

    <Fact>
    Public Sub StartWithACopyRunningExitsBeforeThePublisherCheck()
        Dim running = StartRunningCopy()
        Try
            ' No FLInterface.dll lies beside the exe: reaching the check would throw.
            Assert.Equal(0, RunLorraDex("").ExitCode)
            Assert.False(running.HasExited)
        Finally
            running.Kill()
            running.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub StartWithAnotherPublishersInterfaceExitsWithoutTheDialog()
        Dim flInterface = Path.Combine(Path.GetDirectoryName(exePath), "FLInterface.dll")
        ' Signed, but by Microsoft.
        File.Copy(Path.Combine(Path.GetDirectoryName(exePath), "System.Memory.dll"), flInterface)
        Try
            Assert.Equal(0, RunLorraDex("").ExitCode)
        Finally
            File.Delete(flInterface)
        End Try
    End Sub

    <Fact>
    Public Sub QuitEndsTheRunningCopiesItMayEnd()
        Dim running = StartRunningCopy()
        Dim othersCopy = StartRunningCopy("--reuid=nobody --regid=nogroup --clear-groups")
        Try
            ' Run like a user without admin rights, who may not end another user's copy.
            Assert.Equal(0, RunLorraDex("-q", "--bounding-set -kill --inh-caps -kill").ExitCode)
            Assert.True(running.WaitForExit(5000))
            Assert.False(othersCopy.HasExited)
        Finally
            For Each copy In {running, othersCopy}
                If Not copy.HasExited Then copy.Kill()
            Next
        End Try
    End Sub
End Class
