' Starts the application's main dialog, and starts companion programs only after their
' code-signing certificate passes checks. Main first handles a quit switch by ending other copies
' of this executable. It then exits if another copy already runs in the same session, and
' otherwise checks the signature of a library beside the program before showing the dialog.
' VerifyCertificate is the shared gate: it matches issuer and subject text, then calls
' HasValidSignature, which asks Windows to verify the file's Authenticode signature. The launch
' routines build a path, pass it through that gate and start the process, swallowing any error.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Drawing
Imports System.Windows.Forms

Module MainModule1
    Public Declare Function GetNextWindow Lib "user32.dll" Alias "GetWindow" (ByVal hwnd As IntPtr, ByVal wFlag As Integer) As IntPtr
    Public Declare Function GetWindowPlacement Lib "user32.dll" (ByVal hwnd As IntPtr, ByRef lpwndpl As WINDOWPLACEMENT) As Integer
    Public Declare Auto Function SetWindowPos Lib "user32.dll" _
         (ByVal hWnd As IntPtr, _
          ByVal hWndInsertAfter As IntPtr, _
          ByVal X As Integer, _
          ByVal Y As Integer, _
          ByVal cx As Integer, _
          ByVal cy As Integer, _
          ByVal uFlags As UInt32) As Boolean
    Declare Auto Function ShowWindow Lib "user32.dll" (ByVal hwnd As Long, ByVal nCmdShow As Long) As Long
    Declare Function IsWindowVisible Lib "user32.dll" (ByVal hwnd As Integer) As Boolean
    Declare Function PostMessage Lib "user32.dll" Alias "PostMessageA" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Declare Function FindWindow Lib "user32.dll" Alias "FindWindowA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpClassName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpWindowName As String) As Integer
    Public Const WM_USER As Integer = &H400

    Private Declare Unicode Function WinVerifyTrust Lib "wintrust.dll" (ByVal hwnd As IntPtr, ByRef pgActionID As Guid, ByVal pWVTData As IntPtr) As Integer

    ''' <summary>
    ''' Relation codes for GetNextWindow, which walks the Z-order one window at a time, below or
    ''' above the given window.
    ''' </summary>
    Public Const GW_HWNDNEXT = 2
    Public Const GW_HWNDPREV = 3

    ''' <summary>
    ''' Insert-after values for SetWindowPos; they are passed where a window handle is expected.
    ''' </summary>
    Public Const HWND_TOP = 0
    Public Const HWND_BOTTOM = 1
    Public Const HWND_TOPMOST = -1
    Public Const HWND_NOTOPMOST = -2

    ''' <summary>
    ''' SetWindowPos flags, combined with Or so that the call changes only the properties not masked
    ''' out.
    ''' </summary>
    Public Const SWP_NOSIZE = &H1
    Public Const SWP_NOMOVE = &H2
    Public Const SWP_NOZORDER = &H4
    Public Const SWP_NOREDRAW = &H8
    Public Const SWP_NOACTIVATE = &H10

    Public Enum WNDSTATE
        SW_HIDE = 0
        SW_SHOWNORMAL = 1
        SW_NORMAL = 1
        SW_SHOWMINIMIZED = 2
        SW_MAXIMIZE = 3
        SW_SHOWNOACTIVATE = 4
        SW_SHOW = 5
        SW_MINIMIZE = 6
        SW_SHOWMINNOACTIVE = 7
        SW_SHOWNA = 8
        SW_RESTORE = 9
        SW_SHOWDEFAULT = 10
        SW_MAX = 10
    End Enum

    Public Structure WINDOWPLACEMENT
        Public Length As Integer
        Public flags As Integer
        Public showCmd As Integer
        Public ptMinPosition As Point
        Public ptMaxPosition As Point
        Public rcNormalPosition As Rectangle
    End Structure

    ''' <summary>
    ''' Reports a window's restored position, its show state, and the handles of the windows
    ''' directly above and below it in the Z-order, all through ByRef arguments.
    ''' </summary>
    Public Sub GetWindowPos(ByVal hwnd As Integer, ByRef ptrPhwnd As Integer, ByRef ptrNhwnd As Integer, ByRef ptPoint As Drawing.Point, ByRef szSize As Drawing.Size, ByRef intShowCmd As WNDSTATE)
        Dim wp As New WINDOWPLACEMENT
        Dim pPrev As IntPtr
        Dim pNext As IntPtr

        ' GetWindowPlacement requires the structure's length to be filled in before the call.
        wp.Length = Marshal.SizeOf(wp)

        GetWindowPlacement(hwnd, wp)
        szSize = New Size(wp.rcNormalPosition.Right - (wp.rcNormalPosition.Left * 2), wp.rcNormalPosition.Bottom - (wp.rcNormalPosition.Top * 2))
        ptPoint = New Point(wp.rcNormalPosition.Left, wp.rcNormalPosition.Top)

        pPrev = GetNextWindow(hwnd, GW_HWNDPREV)
        pNext = GetNextWindow(hwnd, GW_HWNDNEXT)
        ptrPhwnd = pPrev
        ptrNhwnd = pNext
        intShowCmd = wp.showCmd
    End Sub

    ''' <summary>
    ''' Returns True only when the file's signer matches one of two accepted issuer/subject pairs
    ''' and the whole signature then verifies. Matching names alone is not enough. The constructor
    ''' reads the signer certificate from the file and throws for an unsigned file, so callers need
    ''' their own error handling.
    ''' </summary>
    Private Function VerifyCertificate(ByVal targetFile As String) As Boolean
        Dim flgPass As Boolean = False
        Dim filename As String
        Dim cert As System.Security.Cryptography.X509Certificates.X509Certificate
        filename = targetFile
        cert = New System.Security.Cryptography.X509Certificates.X509Certificate(filename)

        If InStr(cert.Issuer, "Symantec Class 3 Extended Validation Code Signing") > 0 Then
            If InStr(cert.Subject, "Example Software Co., Ltd.") > 0 Then
                flgPass = True
            End If
        End If

        If Not flgPass Then
            If InStr(cert.Issuer, "VeriSign Class 3 Code Signing") > 0 Then
                If InStr(cert.Subject, "Sample Devices Inc.") > 0 Then
                    flgPass = True
                End If
            End If
        End If

        ' The costlier WinVerifyTrust check runs only after a name match, and it can only turn a
        ' pass into a fail.
        If flgPass AndAlso Not HasValidSignature(filename) Then
            flgPass = False
        End If

        Return flgPass
    End Function

    ''' <summary>
    ''' Builds WINTRUST_FILE_INFO and WINTRUST_DATA by hand in unmanaged memory, with offsets that
    ''' scale with pointer size. On 64-bit, fileInfoSize is 32 and dataSize is 80; on 32-bit they
    ''' are 16 and 48.
    ''' </summary>
    Private Function HasValidSignature(ByVal targetFile As String) As Boolean
        ' WINTRUST_ACTION_GENERIC_VERIFY_V2
        Dim action As New Guid("00AAC56B-CD44-11d0-8CC2-00C04FC295EE")
        Dim ptrSize As Integer = IntPtr.Size
        Dim fileInfoSize As Integer = ptrSize * 4
        Dim dataSize As Integer = ptrSize * 8 + 16
        Dim pPath As IntPtr = IntPtr.Zero
        Dim pFileInfo As IntPtr = IntPtr.Zero
        Dim pData As IntPtr = IntPtr.Zero
        Dim k As Integer
        Try
            pPath = Marshal.StringToHGlobalUni(targetFile)

            ' WINTRUST_FILE_INFO
            pFileInfo = Marshal.AllocHGlobal(fileInfoSize)
            ' Zeroing leaves every field not written below as null or zero, such as the file
            ' handle and the policy pointers.
            For k = 0 To fileInfoSize - 1
                Marshal.WriteByte(pFileInfo, k, 0)
            Next
            Marshal.WriteInt32(pFileInfo, 0, fileInfoSize)
            Marshal.WriteIntPtr(pFileInfo, ptrSize, pPath)

            ' WINTRUST_DATA
            pData = Marshal.AllocHGlobal(dataSize)
            For k = 0 To dataSize - 1
                Marshal.WriteByte(pData, k, 0)
            Next
            Marshal.WriteInt32(pData, 0, dataSize)
            ' Offsets follow the native padding. On 64-bit, the UI choice sits at 24, revocation
            ' at 28, union choice at 32 and the file-info pointer at 40. On 32-bit these are 12,
            ' 16, 20 and 24.
            Marshal.WriteInt32(pData, ptrSize * 3, 2)       ' WTD_UI_NONE
            Marshal.WriteInt32(pData, ptrSize * 3 + 4, 0)   ' WTD_REVOKE_NONE
            Marshal.WriteInt32(pData, ptrSize * 3 + 8, 1)   ' WTD_CHOICE_FILE
            Marshal.WriteIntPtr(pData, ptrSize * 4 + 8, pFileInfo)

            ' WinVerifyTrust returns zero only when the signature and its chain verify; no window
            ' handle and WTD_UI_NONE keep it from showing any UI.
            Return WinVerifyTrust(IntPtr.Zero, action, pData) = 0
        Finally
            ' The Finally block frees all three buffers whether the call succeeds or throws; each
            ' buffer is checked so that a failed allocation frees only what exists.
            If pData <> IntPtr.Zero Then Marshal.FreeHGlobal(pData)
            If pFileInfo <> IntPtr.Zero Then Marshal.FreeHGlobal(pFileInfo)
            If pPath <> IntPtr.Zero Then Marshal.FreeHGlobal(pPath)
        End Try
    End Function

    ''' <summary>
    ''' Starts the companion program from the directory of a registered service's executable, and
    ''' only if its signature passes. Any error, including a missing registry key or an unsigned
    ''' file, ends the attempt silently.
    ''' </summary>
    Public Sub LaunchZalsaDex()
        Try
            Dim sExec As String = "ZalsaDex.exe"
            Dim sArgu As String = ""

            Dim imagePath As String = ""

            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\TalvaVo", "ImagePath", Nothing) IsNot Nothing Then
                Dim psi As ProcessStartInfo = New ProcessStartInfo
                ' Environment variables are expanded and quotes stripped. Below, the file name is
                ' replaced, so C:\Dir\svc.exe becomes C:\Dir\ZalsaDex.exe.
                imagePath = System.Environment.ExpandEnvironmentVariables(CType(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\TalvaVo", "ImagePath", Nothing), String)).Replace("""", "")
                imagePath = Trim(imagePath)
                ' Without a backslash there is no directory to reuse, so nothing is started.
                If imagePath.LastIndexOf("\") >= 0 Then
                    imagePath = Left(imagePath, imagePath.LastIndexOf("\") + 1) & sExec
                    If VerifyCertificate(imagePath) Then
                        psi.FileName = imagePath
                        psi.Arguments = sArgu
                        Process.Start(psi)
                    End If
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Starts a helper from the program's own folder after the same signature check. Close releases
    ''' the Process object without ending the program it started.
    ''' </summary>
    Public Sub LaunchSnippingTool()
        Try
            Dim imagePath As String = Application.StartupPath + "\LordeRo.exe"
            If VerifyCertificate(imagePath) Then
                Dim p As New Process
                p.StartInfo.FileName = imagePath
                p.StartInfo.Arguments = ""
                p.Start()
                p.Close()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Application.Exit does not return from Main, so flgExit is what keeps the later steps from
    ''' running once any exit has been chosen.
    ''' </summary>
    Sub Main()
        Dim currentProcess As Process = Process.GetCurrentProcess
        Dim RunningProcess() As Process = Process.GetProcessesByName(currentProcess.ProcessName)
        Dim flgExit As Boolean = False
        Dim i As Integer = 0

        For i = 0 To My.Application.CommandLineArgs.Count - 1
            ' Only these four exact spellings count as the quit switch; the loop looks at every
            ' argument, so the switch works in any position.
            If My.Application.CommandLineArgs.Item(i).CompareTo("-q") = 0 Or My.Application.CommandLineArgs.Item(i).CompareTo("-Q") = 0 Or My.Application.CommandLineArgs.Item(i).CompareTo("/q") = 0 Or My.Application.CommandLineArgs.Item(i).CompareTo("/Q") = 0 Then
                Dim j As Integer
                ' Copies are killed in all sessions, not only the current one; a copy that this
                ' user may not end (another user's, without admin rights) is left running.
                For j = 0 To RunningProcess.Length - 1
                    If RunningProcess(j).Id <> currentProcess.Id Then
                        Try
                            RunningProcess(j).Kill()
                        Catch ex As System.ComponentModel.Win32Exception
                        End Try
                    End If
                Next
                flgExit = True
            End If
        Next

        If flgExit Then
            Application.Exit()
        End If

        ' GetProcessesByName includes this process, so more than one entry means another copy
        ' exists. Only a copy in the same session blocks startup. For example, copies running in
        ' two separate user sessions can coexist.
        If RunningProcess.Length > 1 Then
            Dim j As Integer
            For j = 0 To RunningProcess.Length - 1
                If RunningProcess(j).Id <> currentProcess.Id Then
                    If RunningProcess(j).SessionId = currentProcess.SessionId Then
                        flgExit = True
                        Application.Exit()
                    End If
                End If
            Next
        End If

        If Not flgExit Then
            ' The dialog is shown only if the library beside the program passes the signature
            ' check; otherwise the program exits without UI.
            If VerifyCertificate(Application.StartupPath + "\FLInterface.dll") Then
                Application.EnableVisualStyles()
                HotkeyMain.ShowDialog()
            Else
                flgExit = True
                Application.Exit()
            End If
        End If
    End Sub

End Module
