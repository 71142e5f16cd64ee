' Runs external programs and finds Windows folders for the installer. Execute splits a command
' line into program and arguments, starts it through System.Diagnostics.Process, blocks until it
' exits and returns its exit code, or 1 when it cannot be started. GetWindowsSystemDirectory reads
' the system folder from Environment, and GetWindowsDir asks kernel32 for the Windows folder,
' falling back to the WinDir environment variable when that result contains the HOMEPATH value.
Option Explicit On 

Public Module modShell

    Private Const NORMAL_PRIORITY_CLASS As Integer = &H20&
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

    ''' <summary>
    ''' Execute compares WindowMode only with SW_HIDE, which suppresses the console window; every
    ''' other value shows it.
    ''' </summary>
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

    Public Function Execute( _
          ByVal strCommandLine As String, ByVal strCurrentDirectory As String, _
          ByVal WindowMode As enumShowWindowMode, ByVal bWaitOnReturn As Boolean, Optional ByVal lTimeout As Integer = INFINITE _
        ) As Integer

        ' kernel32's CreateProcessA does not exist under Mono: System.Diagnostics.Process starts the
        ' program instead. The program is the first word of the command line, or its quoted start.
        Dim sProgram As String = strCommandLine
        Dim sArguments As String = ""
        ' A quoted command ends its program name just past the closing quote, otherwise at the
        ' first space. For "C:\My App\x.exe" /s written with its quotes, the closing quote is at
        ' 16, so iEnd is 17, giving the program C:\My App\x.exe and the arguments /s; "setup.exe
        ' /q" splits at 9. With no space, or with an unclosed quote, iEnd is at most 0 and the
        ' whole line is the program.
        Dim iEnd As Integer = IIf(strCommandLine.StartsWith(""""), strCommandLine.IndexOf("""", 1) + 1, strCommandLine.IndexOf(" "))
        If iEnd > 0 Then
            sProgram = strCommandLine.Substring(0, iEnd).Trim(""""c)
            sArguments = strCommandLine.Substring(iEnd).Trim()
        End If

        Try
            Dim StartInfo As New ProcessStartInfo(sProgram, sArguments)
            ' CreateNoWindow only has effect when the shell is not used to start the process.
            StartInfo.UseShellExecute = False
            StartInfo.CreateNoWindow = (WindowMode = enumShowWindowMode.SW_HIDE)
            ' An empty directory keeps the caller's current directory.
            If Len(strCurrentDirectory) > 0 Then StartInfo.WorkingDirectory = strCurrentDirectory
            ' As before, the wait lasts until the process ends, whatever bWaitOnReturn and lTimeout say.
            Using uProcess As Process = Process.Start(StartInfo)
                uProcess.WaitForExit()
                Execute = uProcess.ExitCode
            End Using
        Catch ex As Exception
            ' Any failure to start, such as a missing program or directory, returns 1, which a
            ' caller cannot tell apart from a program that exits with 1.
            Execute = 1
        End Try

      End Function

    ''' <summary>
    ''' The path comes from Environment.GetFolderPath; lRet is that string's length, so Left keeps
    ''' the whole path, and an empty path gives an empty string.
    ''' </summary>
    Public Function GetWindowsSystemDirectory() As String
        Dim lpszSystemDirectory As String
        Dim lRet As Integer

        lpszSystemDirectory = New String(Chr(0), MAX_LENGTH)
        lpszSystemDirectory = Environment.GetFolderPath(Environment.SpecialFolder.System) : lRet = Len(lpszSystemDirectory)
        If lRet > 0 Then
            If lRet > Len(lpszSystemDirectory) Then
                lpszSystemDirectory = Space(lRet + 1)
                lRet = GetSystemDirectoryB(lpszSystemDirectory, MAX_LENGTH)
            End If
        End If

        GetWindowsSystemDirectory = IIf(lRet > 0, Left(lpszSystemDirectory, lRet), "")

    End Function

    ''' <summary>
    ''' GetWindowsDirectory fills a 255-character buffer and returns the length written, which Left
    ''' uses to cut the path. When HOMEPATH is unset, Environ gives an empty string and InStr with
    ''' an empty search string returns 1, so WinDir is used in that case as well.
    ''' </summary>
    Public Function GetWindowsDir() As String
        Dim tempString As New String(Chr(0), MAX_PATH)
        Dim tmpWinLen As Integer
        Dim tmpHomePath As String
        Dim tmpWinDir As String

        tmpWinLen = GetWindowsDirectory(tempString, MAX_PATH)
        tmpWinDir = Left(tempString, tmpWinLen)
        tmpHomePath = Environ("HOMEPATH")

        If InStr(1, tmpWinDir, tmpHomePath) Then
            tmpWinDir = Environ("WinDir")
        End If

        GetWindowsDir = tmpWinDir

    End Function

End Module
