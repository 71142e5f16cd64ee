Option Explicit On 

''' <summary>
''' Starts processes and waits for them, and finds the Windows and system folders through ANSI
''' kernel32 calls.
''' </summary>
Public Module modShell

    Private Const NORMAL_PRIORITY_CLASS As Integer = &H20&
    ''' <summary>
    ''' -1 widens to &amp;HFFFFFFFF, which makes WaitForSingleObject wait without limit.
    ''' </summary>
    Private Const INFINITE As Short = -1

    Private Structure STARTUPINFO
        Dim cb As Integer
        Dim lpReserved As String
        Dim lpDesktop As String
        Dim lpTitle As String
        Dim dwX As Integer
        Dim dwY As Integer
        Dim dwXSize As Integer
        Dim dwYSize As Integer
        Dim dwXCountChars As Integer
        Dim dwYCountChars As Integer
        Dim dwFillAttribute As Integer
        Dim dwFlags As Integer
        Dim wShowWindow As Short
        Dim cbReserved2 As Short
        Dim lpReserved2 As Integer
        Dim hStdInput As Integer
        Dim hStdOutput As Integer
        Dim hStdError As Integer
    End Structure

    Private Structure PROCESS_INFORMATION
        Dim hProcess As Integer
        Dim hThread As Integer
        Dim dwProcessID As Integer
        Dim dwThreadID As Integer
    End Structure

    Private Const STARTF_USESHOWWINDOW As Integer = &H1

    Private Const MAX_PATH As Short = 255
    Private Const MAX_LENGTH As Short = 512

    Private Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" _
    (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Private Declare Function GetSystemDirectoryB Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal Path As String, ByVal cbBytes As Integer) As Integer


    Private Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, _
        ByVal dwMilliseconds As Integer) As Integer
    Private Declare Function CreateProcessA Lib "kernel32" (ByVal lpApplicationName As Integer, _
        ByVal lpCommandLine As String, ByVal lpProcessAttributes As Integer, _
        ByVal lpThreadAttributes As Integer, ByVal bInheritHandles As Integer, _
        ByVal dwCreationFlags As Integer, ByVal lpEnvironment As Integer, _
        ByVal lpCurrentDirectory As String, ByRef lpStartupInfo As STARTUPINFO, _
        ByRef lpProcessInformation As PROCESS_INFORMATION) As Integer
    Private Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As Integer, _
        ByRef lpExitCode As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer

    Public Enum enumShowWindowMode
        SW_HIDE = 0
        SW_MINIMIZE = 6
        SW_RESTORE = 9
        SW_SHOW = 5
        SW_SHOWMAXIMIZED = 3
        SW_SHOWMINIMIZED = 2
        SW_SHOWMINNOACTIVE = 7
        SW_SHOWNA = 8
        SW_SHOWNOACTIVATE = 4
        SW_SHOWNORMAL = 1
    End Enum

    ''' <summary>
    ''' Returns the process exit code, or 1 when the process cannot be created or its exit code
    ''' cannot be read, so launch failure and exit code 1 look the same.
    ''' </summary>
    Public Function Execute( _
          ByVal strCommandLine As String, ByVal strCurrentDirectory As String, _
          ByVal WindowMode As enumShowWindowMode, ByVal bWaitOnReturn As Boolean, Optional ByVal lTimeout As Integer = INFINITE _
        ) As Integer

        Dim lRet As Short, lExitCode As Integer
        Dim uProcess As PROCESS_INFORMATION
        Dim uStartupInfo As STARTUPINFO

        Const NORMAL_PRIORITY_CLASS = &H20&

        ' CreateProcess needs cb set to the structure size.
        uStartupInfo.cb = System.Runtime.InteropServices.Marshal.SizeOf(GetType(STARTUPINFO))
        uStartupInfo.wShowWindow = WindowMode
        ' Without this flag wShowWindow is ignored.
        uStartupInfo.dwFlags = STARTF_USESHOWWINDOW

        Dim lWaitResult As Short

        ' An empty directory passes null, so the child starts in the caller's current directory.
        If Len(strCurrentDirectory) > 0 Then
            lRet = CreateProcessA(0&, strCommandLine, 0&, 0&, 1, NORMAL_PRIORITY_CLASS, _
                                        0&, strCurrentDirectory, uStartupInfo, uProcess)

        Else
            lRet = CreateProcessA(0&, strCommandLine, 0&, 0&, 1, NORMAL_PRIORITY_CLASS, _
                                        0&, vbNullString, uStartupInfo, uProcess)
        End If

        If lRet = 1 Then
            Do
                ' Each wait lasts at most lTimeout ms, and messages are pumped between waits. With
                ' INFINITE the wait returns only when the process ends, so the form does not
                ' repaint until then.
                lWaitResult = WaitForSingleObject(uProcess.hProcess, lTimeout)
                System.Windows.Forms.Application.DoEvents()
            Loop While lWaitResult = 258

            If GetExitCodeProcess(uProcess.hProcess, lExitCode) <> 0 Then
                Execute = lExitCode
            Else
                Execute = 1
            End If
        Else
            Execute = 1
        End If

        ' Only the process handle is closed here.
        Call CloseHandle(uProcess.hProcess)

      End Function

    Public Function GetWindowsSystemDirectory() As String
        Dim lpszSystemDirectory As String
        Dim lRet As Integer

        ' GetSystemDirectory returns the length without the terminator, or the size it needs when
        ' the buffer is too small.
        lpszSystemDirectory = New String(Chr(0), MAX_LENGTH)
        lRet = GetSystemDirectoryB(lpszSystemDirectory, MAX_LENGTH)
        If lRet > 0 Then
            If lRet > Len(lpszSystemDirectory) Then
                lpszSystemDirectory = Space(lRet + 1)
                lRet = GetSystemDirectoryB(lpszSystemDirectory, MAX_LENGTH)
            End If
        End If

        ' A failed call gives an empty string.
        GetWindowsSystemDirectory = IIf(lRet > 0, Left(lpszSystemDirectory, lRet), "")

    End Function

    Public Function GetWindowsDir() As String
        Dim tempString As New String(Chr(0), MAX_PATH)
        Dim tmpWinLen As Integer
        Dim tmpHomePath As String
        Dim tmpWinDir As String

        tmpWinLen = GetWindowsDirectory(tempString, MAX_PATH)
        tmpWinDir = Left(tempString, tmpWinLen)
        tmpHomePath = Environ("HOMEPATH")

        ' When the reported folder contains the user's HOMEPATH, the WinDir environment variable
        ' is used instead. An empty HOMEPATH always matches, because InStr returns 1 for an empty
        ' search string.
        If InStr(1, tmpWinDir, tmpHomePath) Then
            tmpWinDir = Environ("WinDir")
        End If

        GetWindowsDir = tmpWinDir

    End Function

End Module
