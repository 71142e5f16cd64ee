' Sends, stamps and edits stored mail messages as plain files under the post office root.
' SendMessage reads reply-to and priority settings and makes sure the draft file exists. It can
' copy the draft into Sent Items, then copies it into the inbound queue and writes one or more
' matching command files. Every header edit follows one pattern: read the header block up to the
' first empty line, write it to a temporary _<name>D file beside the original, copy the body
' across, delete the original and rename the temporary file into its place. Postoffice, UserName,
' RelativeFolderPathEncoded and MessageID together locate the message file, so they must be set
' before any file method runs.
Imports System.IO
Imports CylaTia.Administration

Imports PriraTo.modStrings

Namespace Messages
    Partial Public Class MailMessage
        Inherits MIME.MIMEMessage


        Private IndexUpdateMode As Integer = 0

        Public HeaderContentTypeMethod As String = ""
        Public BodyEncodingFormat As Integer = 0
        Public ComposeCharset As String = ""
        Public ClientNewWindowFunction As String = "OpenNewWindow"
        Private mRecipientPolicy As Long = -1
        Private _MaximumRecipientsToRender As Integer = 300
        ''' <summary>
        ''' Created with the instance, so callers can add entries without first checking for
        ''' Nothing.
        ''' </summary>
        Public ReferencedYouTubeVideoIds As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        Private lQWSCalendar As Integer = -1


        ''' <summary>
        ''' Returns 1 once the message has been spooled; the early exit on invalid folder names
        ''' returns False, which converts to 0.
        ''' </summary>
        Public Function SendMessage(Optional ByVal UseMailboxOptions As Boolean = True) As Integer
            Dim sTempFileName As String
            Dim iLoop As Integer
            Dim sNewMessageID As String
            Dim sNewFileName As String
            Dim sMailRoot As String

            If Not ValidFolderNames() Then Return False

            sMailRoot = GetPostofficeRootPath()

            Dim sAuditMessage As String
            Dim sNewSentItemsMsgID As String
            Dim sSentItemsMsgFile As String
            Dim ReplyTo As String
            Dim Priority As String

            ' Mailbox options are read from the per-user key "<Postoffice>/<UserName>"; otherwise
            ' the values already set on this message are used.
            If UseMailboxOptions Then
                ReplyTo = SystemOption.GetSystemOption(2, _
                    Postoffice + "/" + UserName, "WebMail-ReplyTo", "", "", Nothing)


                Priority = SystemOption.GetSystemOption(2, _
                    Postoffice + "/" + UserName, "Priority", "", "", Nothing)


            Else
                ReplyTo = Me.ReplyTo
                Priority = Me.Priority
            End If

            ' Normalises the stored priority: "1" becomes "High" and an empty value becomes
            ' "Normal"; any other value is passed through to the command file unchanged.
            If Priority = "1" Then Priority = "High"
            If Priority = "" Then Priority = "Normal"

            ' The Reply-To header is written into the stored draft file itself, so both the Sent
            ' Items copy and the queued copy carry it.
            If ReplyTo <> "" Then
                AddHeader("Reply-To", ReplyTo)
            End If

            ' This ID names both the queued message file and its command file, so the spooler can
            ' pair them.
            sNewMessageID = GetUniqueMessageID()

            If Postoffice = "" Then Throw New System.Exception("Postoffice not specified")
            If UserName = "" Then Throw New System.Exception("UserName not specified")

            ' Without a folder, the message is looked for in the user's Drafts folder, the same
            ' default the header methods use.
            If RelativeFolderPathEncoded = "" Then
                RelativeFolderPathEncoded = "\Drafts"
            End If

            'Move the file to sent items
            On Error Resume Next

            ' From the earlier On Error Resume Next onward, a failing step does not stop the send;
            ' execution carries on with the next line.
            sTempFileName = sMailRoot + "\MAILROOT\" + UserName + RelativeFolderPathEncoded + "\" + MessageID

            ' If the draft has never been written to disk, it is serialised first so the file
            ' copies below have a source.
            If Not File.Exists(sTempFileName) Then
                Serialise()
            End If

            If SaveToSentItems = True Then

                If Not System.IO.Directory.Exists(sMailRoot + "\MAILROOT\" + UserName + "\Sent Items") Then
                    Common.MakeDir(sMailRoot + "\MAILROOT\" + UserName + "\Sent Items")
                End If

                ' The Sent Items copy gets its own fresh ID, separate from the queued copy, so the
                ' two files never share a name.
                sNewSentItemsMsgID = GetUniqueMessageID()
                sSentItemsMsgFile = sMailRoot + "\MAILROOT\" + UserName + "\Sent Items\" + sNewSentItemsMsgID


                File.Copy(sTempFileName, sSentItemsMsgFile, True)

                ' The sent copy is marked as already read by setting X-Read to 1 in its header
                ' block.
                AddHeaderToFile(sSentItemsMsgFile, "X-Read", "1", False)

                ' Either flags the Sent Items folder for a later rebuild or adds the single new
                ' item to the index cache directly.
                If bUseDirtyFlag() Then
                    modStore.MakeFolderDirty(Postoffice, UserName, "", "\Sent Items")
                Else
                    modStore.UpdateIndexCache(Postoffice, UserName, Password, "\Sent Items", "ITEM-ADD", sNewSentItemsMsgID, "", "WEBMAIL")
                End If

            End If


            'Move to the inbound directory
            sNewFileName = GetQueueDirectory() & "\SF\Inbound\Messages\" & sNewMessageID

            ' Delivery-only headers are written after the Sent Items copy was taken, so only the
            ' queued copy carries them.
            If HeadersForDelivery.Count > 0 Then
                AddHeaders(HeadersForDelivery)
            End If

            ' The queued file is produced by Common.CopyAndRemoveBCC, not by a plain File.Copy
            ' like the Sent Items file.
            Common.CopyAndRemoveBCC(sTempFileName, sNewFileName, ClientIP)


            Event_SendMessage("")


            Dim iCount As Integer
            ' Recipients are a semicolon-separated list; its field count drives the split loop
            ' below.
            iCount = GetFieldCount(Me.ResolvedRecipients, ";")
            Dim iCharCount As Integer

            iCharCount = Len(ResolvedRecipients)


            ' Long recipient lists are split into batches whose joined length stays under 24000
            ' characters, each with its own queued copy and command file. Example with three
            ' 10000-character addresses: the first two join to 20001 characters; adding the third
            ' would reach 30002, so a copy under a new ID is spooled for the first two, and the
            ' third starts the next batch.
            If iCharCount >= 24000 Then
                Dim sRcpString As String = ""
                Dim sItem As String = ""

                Dim sTmpMsgID As String = ""


                For iLoop = 1 To iCount

                    sItem = GetListItem(Me.ResolvedRecipients, ";", iLoop)
                    ' Checks the length the batch would have after appending this item; the batch
                    ' is flushed before it would reach 24000.
                    If Len(sRcpString & ";" & sItem) >= 24000 Then
                        'We will create a new entry for this 

                        sTmpMsgID = GetUniqueMessageID()
                        ' Each flushed batch needs its own message file, copied from the already
                        ' queued file under a fresh ID.
                        File.Copy(sNewFileName, GetQueueDirectory() & "\SF\Inbound\Messages\" & sTmpMsgID)
                        CreateCommandFile(Me.FromRecipients, sRcpString, sTmpMsgID, Priority)
                        LogAction(4, "MESSAGE-SEND", Postoffice, UserName, BuildLogLine(sTmpMsgID, sRcpString), 0, 0)
                        ' The item that did not fit becomes the first entry of the next batch.
                        sRcpString = sItem


                    Else
                        If Len(sRcpString) = 0 Then
                            sRcpString = sItem
                        Else

                            sRcpString = sRcpString & ";" & sItem
                        End If

                    End If


                Next

                ' The last batch reuses the original ID and the queued file created above; if no
                ' recipients remain, that file is deleted so no message sits in the queue without
                ' a command file.
                If sRcpString.Length > 0 Then

                    CreateCommandFile(Me.FromRecipients, sRcpString, sNewMessageID, Priority)
                    LogAction(4, "MESSAGE-SEND", Postoffice, UserName, BuildLogLine(sNewMessageID, sRcpString), 0, 0)

                Else
                    File.Delete(sNewFileName)
                End If

            Else

                ' Lists under 24000 characters go out as a single command file for the original
                ' queued file.
                CreateCommandFile(Me.FromRecipients, Me.ResolvedRecipients, sNewMessageID, Priority)
                LogAction(4, "MESSAGE-SEND", Postoffice, UserName, BuildLogLine(sNewMessageID, Me.ResolvedRecipients), 0, 0)
            End If


            sAuditMessage = "WEBMAIL message spooled with message id: " + sNewMessageID
            ' The audit line covers the full recipient list, even when delivery was split into
            ' several batches.
            sAuditMessage = sAuditMessage & GetToLogLineSection(Me.ResolvedRecipients)

            Call AuditEntry(26, Postoffice, UserName, sAuditMessage, 5, 6)

            Dim iDeleteResult As Integer
            ' The draft is removed after spooling; its result is stored but not checked, and 1 is
            ' returned regardless.
            iDeleteResult = pvt_DeleteMessage(False, True)
            Return 1

        End Function

        ''' <summary>
        ''' Writes the key=value command file that sits beside the queued message file; both share
        ''' sMessageID as their name.
        ''' </summary>
        Public Sub CreateCommandFile(ByVal FromRecipients As String, ByVal sRecipients As String, ByVal sMessageID As String, Optional ByVal Priority As String = "0")

            Dim sw As StreamWriter

            sw = File.CreateText(GetQueueDirectory() & "\SF\Inbound\" & sMessageID)

            sw.WriteLine("CommandType=NORMAL")

            sw.WriteLine("Recipients=" & sRecipients)

            Dim sSender As String

            sSender = Replace(FromRecipients, "<", "")
            sSender = Replace(sSender, ">", "")

            If sSender.StartsWith("[SMTP:") Then
                sSender = GetSubString(sSender, ":", "]")
            End If


            sw.WriteLine("Sender=[SMTP:" & sSender & "]")
            sw.WriteLine("Retries=0")


            sw.WriteLine("Account=" & Postoffice)
            ' Whole seconds from 1 Jan 1970 to the current time converted to UTC, which is a Unix
            ' timestamp.
            sw.WriteLine("TimeAcquired=" & (DateDiff(Microsoft.VisualBasic.DateInterval.Second, #1/1/1970#, CDate(modTime.LocalToUTC(Now)))))

            sw.WriteLine("MessageID=" & sMessageID)

            sw.WriteLine("AuthenticationStatus=1")
            sw.WriteLine("Priority=" & Priority)
            sw.WriteLine("ClientIP=" & ClientIP)

            sw.WriteLine("User=" & UserName)
            sw.WriteLine("Status=UnDelivered")

            ' Close the stream.

            sw.Close()

        End Sub

        ''' <summary>
        ''' Loads settings from the registry: the MIME library is used only when the stored value is
        ''' exactly 1, and the RFC822 attachment extension defaults to ".eml".
        ''' </summary>
        Public Sub New()

            UseMIMELibrary = (RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "Use MIME Library", 0, "") = 1)
            AttachmentExtension = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\WebMail", "RFC822 Attachment Extension", ".eml", "")

            ' The base class keeps its own copy of the extension, so both must be set.
            MyBase.AttachmentExtension = AttachmentExtension
            ' SendMessage reads HeadersForDelivery.Count, so the dictionary must exist from
            ' construction on.
            HeadersForDelivery = New Dictionary(Of String, String)

        End Sub

        ''' <summary>
        ''' Clears the message's content fields so the instance can be refilled. Postoffice,
        ''' UserName, HeadersForDelivery and SaveToSentItems are left as they are.
        ''' </summary>
        Public Sub Reset()
            Me.ToRecipients = ""
            Me.ToRecipientsAlias = ""
            Me.ToRecipientsEmail = ""
            Me.CCRecipients = ""
            Me.CCRecipientsAlias = ""
            Me.CCRecipientsEmail = ""
            Me.BCCRecipients = ""
            Me.FromRecipients = ""
            Me.FromRecipientsEmail = ""
            Me.FromRecipientsAlias = ""
            RelativeFolderPath = ""
            Me.RelativeFolderPathEncoded = ""
            Me.ReplyTo = ""
            Me.DispositionNotificationTo = ""
            Me.Size = 0
            Me.Subject = ""
            Me.MessageID = ""
            Me.Body = ""
            Me.Importance = ""
            Me.FlagStatus = ""
            Me.Attachment = False
            Me.MessageDate = ""
            Me.UnsubscribeCommand = ""
            Me.Received = ""
            Me.ContentClass = ""
            Me.MarkAsRead = 0
            Me.Recipient = ""
            Me.MessageHeader = ""
            Me.ResolvedRecipients = ""
            Me.UnResolvedRecipients = ""
            Me.ReplyToEmail = ""
            Me.ReplyToCCEmail = ""
            Me.CharSet = ""
            Me.ClientIP = ""
            Me.ContentType = ""
            Me.TimezoneOffset = ""
            Me.HeaderContentType = ""
            Me.HeaderContentTypeMethod = ""

            Me.Updated = False
            Me.BodyEncodingFormat = 0
            Me.ComposeCharset = ""
            Me.Sensitivity = 0

        End Sub

        ''' <summary>
        ''' Sets one header in a message file: a header with the same name, in any case, is replaced
        ''' in place, and a missing one is added at the end of the header block. Returns False only
        ''' when the file cannot be opened. Example: setting X-Read to 1 on a file with only
        ''' "Subject: hi" writes "Subject: hi", "X-Read: 1", an empty line, then the body.
        ''' </summary>
        Public Function AddHeaderToFile(ByVal MessageInputFileName As String, ByVal HeaderTag As String, ByRef HeaderItem As String, Optional ByVal bEncode As Boolean = False) As Boolean

            On Error Resume Next

            Dim sFileDir, sFileName, sOutputFileName As String
            Dim reader As StreamReader
            Dim sLineFromFile As String
            Dim writer As StreamWriter


            sFileDir = Path.GetDirectoryName(MessageInputFileName)
            sFileName = Path.GetFileName(MessageInputFileName)
            ' The temporary file sits in the same folder so the final rename stays on one volume.
            sOutputFileName = Path.Combine(sFileDir, "_" & sFileName & "D")


            reader = New StreamReader(MessageInputFileName, Common.GetDefaultFileReadEncoding)


            ' With On Error Resume Next active, a non-zero Err.Number here means the reader could
            ' not be opened.
            If Err.Number = 0 Then


                writer = New StreamWriter(sOutputFileName, False, Common.GetDefaultFileWriteEncoding)

                Dim bLooping As Boolean
                Dim bFound As Boolean


                bLooping = False
                bFound = False

                While ((Not bLooping) And reader.Peek <> -1)
                    sLineFromFile = reader.ReadLine


                    ' The first empty line ends the header block; the lines after it are copied
                    ' below as body.
                    If Len(sLineFromFile) > 0 Then


                        ' Matches on the header name before the first ": ", ignoring case.
                        If UCase(HeaderTag) = UCase(GetListItem(sLineFromFile, ": ", 1)) Then
                            bFound = True
                            writer.WriteLine(HeaderTag & ": " & HeaderItem)
                        Else
                            writer.WriteLine(sLineFromFile)
                        End If

                    Else
                        bLooping = True
                    End If

                End While


                If bFound = False Then

                    writer.WriteLine(HeaderTag & ": " & HeaderItem)

                End If

                'This line signifies the end of the header section
                'Here we will exit the loop, writing out to the header file
                writer.WriteLine("")

                While reader.Peek <> -1
                    sLineFromFile = reader.ReadLine
                    writer.WriteLine(sLineFromFile)
                End While

                reader.Close()
                writer.Close()
                ' The original is deleted before the rename because Rename fails if the target
                ' name still exists.
                File.Delete(MessageInputFileName)
                Rename(sOutputFileName, MessageInputFileName)

                Return True

            Else

                Return False
            End If


        End Function


        ''' <summary>
        ''' Applies the dictionary of headers to this message's stored file under MAILROOT, or under
        ''' FILEROOT for $FILEROOT paths. Returns False for public folders and invalid folder names.
        ''' </summary>
        Public Function AddHeaders(ByVal dHeadersToAdd As Dictionary(Of String, String)) As Boolean

            Dim sFileDir As String

            If Not ValidFolderNames() Then Return False

            ' InStr returning 1 means the path starts with \PUBLIC, ignoring case; public folders
            ' are never rewritten.
            If InStr(1, RelativeFolderPathEncoded.ToUpperInvariant, "\PUBLIC") = 1 Then
                Return False
            End If


            On Error Resume Next

            If Len(RelativeFolderPathEncoded) <= 0 Then
                RelativeFolderPathEncoded = "\Drafts"
            End If

            Dim sSubPath As String
            Dim sBasePath As String


            sBasePath = "MAILROOT"
            sSubPath = RelativeFolderPathEncoded


            ' A $FILEROOT path is stored under FILEROOT; Substring(9) drops the first nine
            ' characters, the length of the $FILEROOT marker.
            If InStr(1, RelativeFolderPathEncoded, ("$FILEROOT"), CompareMethod.Text) > 0 Then
                sBasePath = "FILEROOT"
                sSubPath = RelativeFolderPathEncoded.Substring(9)
            End If


            On Error Resume Next

            sFileDir = GetPostofficeRootPath() & "\" + sBasePath + "\" & UserName & sSubPath & "\" & MessageID


            If Not System.IO.Directory.Exists(GetPostofficeRootPath() & "\" & sBasePath & "\" & Me.UserName & sSubPath) Then
                Call Common.MakeDir(GetPostofficeRootPath() & "\" & sBasePath & "\" & UserName & sSubPath)
            End If


            Return AddHeadersToFile(sFileDir, dHeadersToAdd, False)

        End Function


        ''' <summary>
        ''' Merges several headers into one rewrite. Headers already present with a different value
        ''' are replaced, headers present with the same value (ignoring case) are left alone, and
        ''' the rest are appended. The file is rewritten only when something changed.
        ''' </summary>
        Public Function AddHeadersToFile(ByVal MessageInputFileName As String, ByVal dHeadersToAdd As Dictionary(Of String, String), Optional ByVal bEncode As Boolean = False) As Boolean

            Dim sHeaderText As String = ""
            Dim bLooping As Boolean = False
            Dim bFound As Boolean = False
            Dim bAddHeaders As Boolean = False

            Dim sFileDir, sFileName, sOutputFileName As String
            Dim reader As StreamReader
            Dim sLineFromFile As String
            Dim writer As StreamWriter

            On Error Resume Next

            sFileDir = Path.GetDirectoryName(MessageInputFileName)
            sFileName = Path.GetFileName(MessageInputFileName)
            sOutputFileName = Path.Combine(sFileDir, "_" & sFileName & "D")


            reader = New StreamReader(MessageInputFileName, Common.GetDefaultFileReadEncoding)


            If Err.Number = 0 Then

                While ((Not bLooping) And reader.Peek <> -1)
                    sLineFromFile = reader.ReadLine

                    ' An empty line marks the end of the header block; the body is copied later
                    ' from the reader's current position.
                    If sLineFromFile.Length > 0 Then

                        For Each kvp As KeyValuePair(Of String, String) In dHeadersToAdd

                            ' A matched header is removed from the dictionary whether or not its
                            ' value changed, so it is not appended again after the loop.
                            If UCase(kvp.Key) = UCase(GetListItem(sLineFromFile, ": ", 1)) Then
                                'Set the bAddHeaders flag
                                If kvp.Value.ToUpper <> UCase(GetListItem(sLineFromFile, ": ", 2)) Then
                                    sLineFromFile = kvp.Key & ": " & kvp.Value
                                    dHeadersToAdd.Remove(kvp.Key)
                                    bAddHeaders = True
                                Else
                                    dHeadersToAdd.Remove(kvp.Key)
                                End If
                            End If
                        Next

                        ' Header lines are collected in memory, because whether to write at all is
                        ' only known once every header has been seen.
                        If sHeaderText.Length = 0 Then
                            sHeaderText = sLineFromFile
                        Else
                            sHeaderText = sHeaderText & vbNewLine & sLineFromFile
                        End If


                    Else
                        bLooping = True
                    End If

                End While

                'We will add the remaining headers to the file now
                For Each kvp As KeyValuePair(Of String, String) In dHeadersToAdd

                    sHeaderText = sHeaderText & vbNewLine & kvp.Key & ": " & kvp.Value
                    bAddHeaders = True
                Next

                ' Nothing differs from the file, so it is left untouched and the call still counts
                ' as a success.
                If bAddHeaders = False Then
                    reader.Close()
                    Return True

                End If

                writer = New StreamWriter(sOutputFileName, False, Common.GetDefaultFileWriteEncoding)

                bLooping = False
                bFound = False

                writer.Write(sHeaderText)
                ' Two newlines end the last header line and add the empty separator line before
                ' the body.
                writer.Write(vbNewLine & vbNewLine)

                While reader.Peek <> -1
                    sLineFromFile = reader.ReadLine
                    writer.WriteLine(sLineFromFile)
                End While

                reader.Close()
                writer.Close()
                File.Delete(MessageInputFileName)
                Rename(sOutputFileName, MessageInputFileName)

                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Single-header form of AddHeaders: it resolves the same MAILROOT or FILEROOT path and
        ''' delegates to AddHeaderToFile.
        ''' </summary>
        Public Function AddHeader(ByVal HeaderTag As String, ByRef HeaderItem As String) As Boolean
            Dim sFileDir As String

            Dim sSubPath As String
            Dim sBasePath As String

            If Not ValidFolderNames() Then Return False

            If InStr(1, RelativeFolderPathEncoded.ToUpperInvariant, "\PUBLIC") = 1 Then
                Return False
            End If

            On Error Resume Next

            If Len(RelativeFolderPathEncoded) <= 0 Then
                RelativeFolderPathEncoded = "\Drafts"
            End If

            sBasePath = "MAILROOT"
            sSubPath = RelativeFolderPathEncoded

            If InStr(1, RelativeFolderPathEncoded, ("$FILEROOT"), CompareMethod.Text) > 0 Then
                sBasePath = "FILEROOT"
                sSubPath = RelativeFolderPathEncoded.Substring(9)
            End If


            On Error Resume Next

            sFileDir = GetPostofficeRootPath() & "\" + sBasePath + "\" & UserName & sSubPath & "\" & MessageID


            If Not System.IO.Directory.Exists(GetPostofficeRootPath() & "\" & sBasePath & "\" & Me.UserName & sSubPath) Then
                Call Common.MakeDir(GetPostofficeRootPath() & "\" & sBasePath & "\" & UserName & sSubPath)
            End If


            Return AddHeaderToFile(sFileDir, HeaderTag, HeaderItem, False)


        End Function

        ''' <summary>
        ''' Queues a header to be written only just before the message is copied to the delivery
        ''' queue. Dictionary.Add throws if the same tag is queued twice.
        ''' </summary>
        Public Function AddHeaderForDelivery(ByVal HeaderTag As String, ByRef HeaderItem As String) As Boolean

            HeadersForDelivery.Add(HeaderTag, HeaderItem)
            Return True

        End Function


        ''' <summary>
        ''' Drops every header line with the given name, ignoring case, from the stored message
        ''' under MAILROOT. Returns -1 once the rewrite ran and 0 for public folders or open
        ''' failures.
        ''' </summary>
        Public Function RemoveHeader(ByVal HeaderTag As String) As Integer
            Dim sMailRoot As String
            Dim sInputFileName As String
            Dim sOutputFileName As String
            Dim reader As StreamReader
            Dim writer As StreamWriter
            Dim sLineFromFile As String
            Dim bLooping As Boolean

            sMailRoot = GetPostofficeRootPath()

            If InStr(1, RelativeFolderPathEncoded.ToUpperInvariant, "\PUBLIC") = 1 Then
                Return 0
            End If

            If Not ValidFolderNames() Then Return False

            If Len(RelativeFolderPathEncoded) <= 0 Then
                RelativeFolderPathEncoded = "\Drafts"
            End If


            sInputFileName = sMailRoot & "\MAILROOT\" & UserName & RelativeFolderPathEncoded & "\" & MessageID


            sOutputFileName = sMailRoot & "\MAILROOT\" & UserName & RelativeFolderPathEncoded & "\_" & MessageID & "D"

            If Not System.IO.Directory.Exists(sMailRoot & "\MAILROOT\" & UserName & RelativeFolderPathEncoded) Then
                Call Common.MakeDir(sMailRoot & "\MAILROOT\" & UserName & RelativeFolderPathEncoded)
            End If

            Try

                reader = New StreamReader(sInputFileName, Common.GetDefaultFileReadEncoding)

                Try

                    writer = New StreamWriter(sOutputFileName, False, Common.GetDefaultFileWriteEncoding)

                    bLooping = False

                    ' Matching lines are skipped rather than written, and an empty line ends the
                    ' header block.
                    While ((Not bLooping) And reader.Peek <> -1)
                        sLineFromFile = reader.ReadLine


                        If Len(sLineFromFile) > 0 Then

                            If UCase(HeaderTag) <> UCase(GetListItem(sLineFromFile, ": ", 1)) Then
                                writer.WriteLine(sLineFromFile)
                            End If

                        Else
                            bLooping = True
                        End If

                    End While


                    writer.WriteLine("")

                    While reader.Peek <> -1
                        sLineFromFile = reader.ReadLine
                        writer.WriteLine(sLineFromFile)
                    End While

                    writer.Close()
                    reader.Close()

                    ' Delete and move failures are caught and ignored, so -1 is returned even if
                    ' the rewritten file could not replace the original.
                    Try
                        File.Delete(sInputFileName)
                        Try
                            File.Move(sOutputFileName, sInputFileName)
                        Catch objError As Exception

                        End Try

                    Catch objError As Exception

                    End Try

                    Return -1

                Catch objError As Exception

                    Return 0
                Finally
                    If Not writer Is Nothing Then writer.Close()
                End Try

            Catch objError As Exception

            Finally
                If Not reader Is Nothing Then reader.Close()
            End Try

            Return 0

        End Function

        ''' <summary>
        ''' Marks this message's MAILROOT folder as needing a rebuild, using the instance's UserName
        ''' and RelativeFolderPathEncoded.
        ''' </summary>
        Function NotifyStoreOfChange() As Integer
            Dim sFolderPath As String
            sFolderPath = ""


            sFolderPath = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPathEncoded
            modStore.MakeFolderPathDirty(sFolderPath)
            Return 1

        End Function

        ''' <summary>
        ''' Records a change to one message for the given mailbox folder, by default a deletion,
        ''' then discards cached mailbox size files so sizes are recalculated.
        ''' </summary>
        Function NotifyStoreOfChange(ByVal sPostoffice As String, ByVal sUserName As String, ByVal sRelativeFolderPathEncoded As String, ByVal sMessageID As String, Optional ByVal sAction As String = "ITEM-DEL") As Integer


            If bUseDirtyFlag() Then
                modStore.MakeFolderDirty(sPostoffice, sUserName, "", sRelativeFolderPathEncoded)
            Else
                modStore.UpdateIndexCache(sPostoffice, sUserName, "", sRelativeFolderPathEncoded, sAction, sMessageID, "", "WEBMAIL")
            End If


            ' The size cache is deleted unless "Mailbox Size Calc Mode" is set to 1. The Inbox has
            ' its own cache file, removed only when the folder path contains "inbox", ignoring
            ' case.
            If (RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", _
                    "Mailbox Size Calc Mode", 0, "") <> 1) Then
                File.Delete(GetPostofficeRootPath() & "\MAILROOT\" & sUserName & "\_DIRSIZE.TMP")

                If InStr(1, sRelativeFolderPathEncoded, "inbox", CompareMethod.Text) <> 0 Then
                    File.Delete(GetPostofficeRootPath & "\MAILROOT\" & sUserName & "\Inbox\_DIRSIZE.TMP")
                End If
            End If


            Return 1
        End Function

    End Class

End Namespace
