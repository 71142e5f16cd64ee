' Reads the queued mail command files in a folder and reports their delivery state as a table.
' ListQueue lists the folder's files, optionally keeps only names matching a pattern, and for each
' kept file calls GetCommandFileDetails, which scans the file's KEY=value lines into ByRef
' outputs. ListQueue then copies those outputs and the file's own attributes into one DataRow per
' file. GetCommandFileDetails resets every output before it reads, so ListQueue can reuse one set
' of locals across all files.
Imports CylaTia.Administration

Namespace Administration
Public Class Queues
    ''' <summary>
    ''' Fills the ByRef outputs from one command file, read line by line; lines that do not look
    ''' like KEY=value, or whose key is not recognised, are ignored, and when a key appears more
    ''' than once the last line wins.
    ''' </summary>
    Public Shared Sub GetCommandFileDetails(ByVal CommandFile As System.IO.FileInfo, _
                                            ByRef RetryCount As Integer, _
                                            ByRef LastError As String, _
                                            ByRef Subject As String, _
                                            ByRef Status As String, _
                                            ByRef Destination As String, _
                                            ByRef Sender As String, _
                                            ByRef Recipient As String)

        ' Every output is cleared first, so a caller that passes the same variables for several
        ' files never sees values left over from an earlier file.
        RetryCount = 0
        LastError = ""
        Subject = ""
        Status = ""
        Destination = ""
        Sender = ""
        Recipient = ""

        ' The key is letters only and the value is the rest of the line after the first "=", so
        ' "Subject=A = B" gives key "Subject" and value "A = B", while "X1=5" does not match.
        Dim sRegex As String = "^([A-Za-z]+)=(.*)$"

        Dim oIBMailRe As New System.Text.RegularExpressions.Regex(sRegex)
        ' The reader is closed after the loop, once the whole file has been read.
        Dim strm As New System.IO.StreamReader(CommandFile.OpenRead)

        Do Until strm.EndOfStream() = True
            Dim vLine As String
            vLine = strm.ReadLine
            Dim mc As System.Text.RegularExpressions.Match
            mc = oIBMailRe.Match(vLine)
            ' A successful match of this pattern always has three groups (the whole line plus key
            ' and value), so the count test only restates the match.
            If mc.Success And mc.Groups.Count = 3 Then
                ' Uppercasing makes key matching case-insensitive: "retries=2" and "RETRIES=2"
                ' both set RetryCount.
                Dim key As String = mc.Groups.Item(1).Value.ToUpper
                Dim value As String = mc.Groups.Item(2).Value
                Select Case key
                    Case "RETRIES"
                        ' A value that does not parse, such as "RETRIES=x", leaves RetryCount at
                        ' 0.
                        Integer.TryParse(value, RetryCount)
                    Case "STATUSCODE"
                        ' Codes 1 to 10 are turned into readable text; any other code leaves
                        ' LastError as it was, which is empty unless an earlier STATUSCODE line
                        ' set it.
                        Select Case value
                            Case "1"
                                LastError = "A local system error occurred that prevented a TCP/IP socket from being created."
                            Case "2"
                                LastError = "A local system error occurred that prevented the system from determining the IP address of the remote server."
                            Case "3"
                                LastError = "The socket connection to the remote host failed.  The host was either not contactable or it rejected your connection."
                            Case "4"
                                LastError = "Could not deliver this message to the remote server because the connection either failed or was refused."
                            Case "5"
                                LastError = "The remote server either timed out or rejected the sender of the message."
                            Case "6"
                                LastError = "The remote server appeared to reject the sender of the message."
                            Case "7"
                                LastError = "The remote server appears to have failed or to have rejected all the recipients of the message."
                            Case "8"
                                LastError = "The remote server appears to have failed or to have rejected the contents of the message."
                            Case "9"
                                LastError = "A transmission error appears to have occurred when sending the message to the remote server."
                            Case "10"
                                LastError = "Could not forward all mail (directly) to the remote server because the smarthost settings are not configured correctly."
                        End Select

                    ' Values are stored exactly as read, with no trimming, so spaces after "="
                    ' stay in the result.
                    Case "SUBJECT"
                        Subject = value
                    Case "STATUS"
                        Status = value
                    Case "DOMAINNAME"
                        Destination = value
                    Case "SENDER"
                        Sender = value
                    Case "RECIPIENTS"
                        Recipient = value
                End Select

            End If
        Loop

        strm.Close()

    End Sub

    ''' <summary>
    ''' Builds a table with one row per file in sQueuePath, filtered by SearchMask when it is not
    ''' empty, and tagged with sPostoffice when one is given.
    ''' </summary>
    Public Shared Function ListQueue(ByVal sQueuePath As String, Optional ByVal SearchMask As String = "", Optional ByVal sPostoffice As String = "") As System.Data.DataTable

        Dim oList As New System.Data.DataTable

        Dim vFullError As String = ""
        Dim vRetries As Integer = 0
        Dim vError As String = ""
        Dim vSubject As String = ""
        Dim vStatus As String = ""
        Dim vRecipient As String = ""
        Dim vSender As String = ""
        Dim vDestination As String = ""

        ' The columns are added before any file is read, so callers get the same schema even when
        ' the folder is empty or cannot be read.
        oList.Columns.Add("Name", Type.GetType("System.String"))
        oList.Columns.Add("DirectoryName", Type.GetType("System.String"))
        oList.Columns.Add("FullName", Type.GetType("System.String"))
        oList.Columns.Add("Length", Type.GetType("System.Int32"))
        oList.Columns.Add("CreationTime", Type.GetType("System.DateTime"))
        oList.Columns.Add("LastWriteTime", Type.GetType("System.DateTime"))
        oList.Columns.Add("Destination", Type.GetType("System.String"))

        oList.Columns.Add("LastError", Type.GetType("System.String"))
        oList.Columns.Add("Subject", Type.GetType("System.String"))
        oList.Columns.Add("Status", Type.GetType("System.String"))
        oList.Columns.Add("RetryCount", Type.GetType("System.Int32"))

        ' The Postoffice column exists only when a post office name is passed, and then every row
        ' carries that same name.
        Dim bHasPostoffice As Boolean = Not String.IsNullOrEmpty(sPostoffice)
        If bHasPostoffice Then
            oList.Columns.Add("Postoffice", Type.GetType("System.String"))
        End If

        Dim bHasFilter As Boolean = Not String.IsNullOrEmpty(SearchMask)

        Try
            Dim oDir As New System.IO.DirectoryInfo(sQueuePath)
            ' GetFiles returns only the files directly inside the folder, not those in subfolders.
            Dim aResult() As System.IO.FileInfo = oDir.GetFiles

            For Each oFileInfo As System.IO.FileInfo In aResult
                Dim bAdd As Boolean = True
                If bHasFilter Then
                    ' The mask uses the VB Like syntax, so "*.cmd" keeps "a.cmd" but drops
                    ' "a.txt", and "q??.*" keeps "q01.cmd".
                    bAdd = oFileInfo.Name Like SearchMask
                End If

                If bAdd Then
                    ' The same locals serve every file; they hold correct values here because
                    ' GetCommandFileDetails resets them on entry.
                    GetCommandFileDetails(oFileInfo, vRetries, vFullError, vSubject, vStatus, vDestination, vSender, vRecipient)

                    Dim oDataRow As System.Data.DataRow = oList.NewRow

                    oDataRow("Name") = oFileInfo.Name
                    oDataRow("DirectoryName") = oFileInfo.DirectoryName
                    oDataRow("FullName") = oFileInfo.FullName
                    oDataRow("Length") = oFileInfo.Length
                    oDataRow("CreationTime") = oFileInfo.CreationTime
                    oDataRow("LastWriteTime") = oFileInfo.LastWriteTime
                    If bHasPostoffice Then
                        oDataRow("Postoffice") = sPostoffice
                    End If

                    oDataRow("Destination") = vDestination
                    oDataRow("LastError") = vFullError
                    oDataRow("Subject") = vSubject
                    oDataRow("Status") = vStatus
                    oDataRow("RetryCount") = vRetries

                    oList.Rows.Add(oDataRow)
                End If

            Next
        Catch ex As Exception

        End Try

        ' When the folder is missing or reading throws, the exception is dropped and the table
        ' holds the rows added before the failure, possibly none.
        Return oList
    End Function

End Class
End Namespace
