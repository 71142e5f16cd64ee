Public Module modLogging
    ' Logging Information 
    Dim LogFileName As String
    Const DefaultLogFileName As String = "MEInstall.log"

    Public Sub SetLogFileName(ByRef sLogFileName As String)
        LogFileName = sLogFileName
    End Sub

    Public Sub ClearLog(Optional ByVal OnlyIfTooLarge As Boolean = False)
        Dim bClear As Boolean

        ' If a log file name hasn't been set, then use the default log file name
        If LogFileName = "" Then LogFileName = DefaultLogFileName

        ' Errors reading or deleting the log are skipped, so clearing never raises.
        On Error Resume Next

        Dim sLogFile As String
        sLogFile = System.IO.Path.Combine(My.Application.Info.DirectoryPath, LogFileName)

        bClear = False
        If System.IO.File.Exists(sLogFile) Then
            bClear = My.Computer.FileSystem.GetFileInfo(sLogFile).Length > 100000
        End If

        ' Deletes unconditionally unless OnlyIfTooLarge is set; then only a file over 100000 bytes
        ' is removed.
        If Not OnlyIfTooLarge = True Or bClear = True Then
            System.IO.File.Delete(sLogFile)
        End If
    End Sub

    Public Sub LogActivity(ByRef Level As Integer, ByRef sString As String)
        ' If a log file name hasn't been set, then use the default log file name
        If LogFileName = "" Then LogFileName = DefaultLogFileName

        ' Each entry is the local time, a tab and the text.
        System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\" & LogFileName, Now() & vbTab & sString & vbNewLine)
    End Sub

End Module
