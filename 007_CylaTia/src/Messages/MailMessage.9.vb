' Handles mail messages stored as files: it parses one MIME part at a time from a stream, loads a
' message's summary fields, deletes or moves messages, and provides small string helpers for HTML
' line breaks, address lists and log lines. Folder paths in RelativeFolderPathEncoded are mapped
' to physical folders under the post office root (PUBROOT, FILEROOT or MAILROOT). The summary and
' single-delete paths use MessageID as a file name, so they check it with IsPathWithinFolder
' before touching the file. FindNextboundary is meant to be called repeatedly, sharing the current
' and parent boundary through its ByRef arguments so each call resumes where the previous one
' stopped. Deletions either move items to Deleted Items or remove them, then mark the folder dirty
' or update the index cache so that listings match the disk.
Option Explicit On

Imports System.IO
Imports System.Security.Cryptography
Imports System.DirectoryServices
Imports System.Xml.XPath
Imports System.Text
Imports CylaTia.MIME
Imports PriraTo

Namespace Messages
    Partial Public Class MailMessage
        Inherits MIMEMessage

        ''' <summary>
        ''' Returns True only when FolderPath joined with FileName resolves to a path strictly
        ''' inside FolderPath, after GetFullPath collapses "." and "..". Example: folder
        ''' ...\bob\Inbox with "..\x.MAI" resolves to ...\bob\x.MAI, which lacks the "...\Inbox\"
        ''' prefix, so the result is False.
        ''' </summary>
        Private Function IsPathWithinFolder(ByVal FolderPath As String, ByVal FileName As String) As Boolean
            Try
                ' Any trailing separator is trimmed and exactly one is added, so the prefix ends
                ' at a folder boundary and a sibling such as Inbox2 cannot pass as inside Inbox.
                Dim sBase As String = Path.GetFullPath(FolderPath).TrimEnd("\"c, "/"c) & Path.DirectorySeparatorChar
                Dim sFull As String = Path.GetFullPath(FolderPath & "\" & FileName)
                ' The length test rejects a FileName that resolves to the folder itself, such as
                ' an empty name or ".". The prefix test ignores case, as Windows paths do.
                Return sFull.Length > sBase.Length AndAlso sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
            Catch ex As Exception
                ' Invalid path characters or an over-long path make GetFullPath throw, and such
                ' names are treated as outside the folder.
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Reads a parameter value from a header block, trying three forms in turn. Example with
        ''' label "boundary": 'boundary="b1"' gives b1 from the quoted form, 'boundary=b1; x=y'
        ''' gives b1 from the semicolon form, and 'boundary=b1' at the end of a line gives b1 from
        ''' the CRLF form. Returns an empty string when no form matches.
        ''' </summary>
        Private Function GetHeaderSubItem(ByVal BoundaryHeaders As String, ByVal HeaderLabel As String) As String
            GetHeaderSubItem = modStrings.GetSubString(BoundaryHeaders, HeaderLabel + "=""", Chr(34))
            If GetHeaderSubItem = "" Then
                ' An empty quoted result means the value is unquoted, so the next attempt reads up
                ' to a semicolon.
                GetHeaderSubItem = modStrings.GetSubString(BoundaryHeaders, HeaderLabel + "=", ";")
                If GetHeaderSubItem = "" Then
                    ' Without a semicolon the value runs to the end of the line. Callers append a
                    ' CRLF to the block, so the last line also ends in one.
                    GetHeaderSubItem = modStrings.GetSubString(BoundaryHeaders, HeaderLabel + "=", vbCrLf)
                Else
                    ' When the semicolon sits on a later line, a value read up to it can span a
                    ' line break. Taking the first CRLF item keeps only the text on the label's
                    ' own line.
                    GetHeaderSubItem = modStrings.GetListItem(GetHeaderSubItem, vbCrLf, 1)
                End If
            End If
        End Function

        ''' <summary>
        ''' Reads one MIME part from FilePointer: first its header lines up to the blank line, then
        ''' body lines until a line that starts with "--" plus the current boundary. The ByRef
        ''' arguments carry state between calls: sNextBoundary and sParentMIMEBoundary track where
        ''' the next part starts, bAttachment stays "True" once set, and sExtraLine returns the line
        ''' that ended this part. Only text/plain, text/html or untyped bodies are gathered into
        ''' sContent. Returns 1.
        ''' </summary>
        Private Function FindNextboundary( _
                                            ByRef FilePointer As StreamReader, _
                                            ByRef sContent As String, _
                                            ByRef sContentType As String, _
                                            ByRef sContentDisposition As String, _
                                            ByRef sNextBoundary As String, _
                                            ByRef sCharset As String, _
                                            ByRef sEncoding As String, _
                                            ByRef IsNestedHeader As Boolean, _
                                            ByRef sExtraLine As String, _
                                            ByRef bCopyFile As Boolean, _
                                            ByRef OutfilePointer As StreamWriter, _
                                            ByRef bAttachment As String, _
                                            ByRef sParentMIMEBoundary As String, _
                                            ByRef MeetingType As Long) As Integer
            ' Reset on every call so that a calendar type found in an earlier part is not reported
            ' for this one. 0 means no meeting method was recognised.
            MeetingType = 0

            ' Turns off any error handler, so read failures propagate to the caller instead of
            ' being skipped.
            On Error GoTo 0
            Dim bNoMoreData As Boolean
            Dim bSkip As Boolean
            Dim sLine As String = ""
            Dim sLineContent As String = ""
            Dim sNewBoundary As String = ""
            Dim sDisposition As String = ""

            Dim sBoundaryHeaderBlock As String = ""

            ' Upper bound, in seconds, for collecting body text; it is compared against Timer
            ' below.
            Dim MaxCalcTime As Single = Common.GetMaxMessageCalcTime()

            bSkip = False
            sContent = ""
            sContentDisposition = ""
            sEncoding = ""

            'Parse header
            bNoMoreData = False
            sLineContent = ""

            'Build the boundary header.
            While (Not bNoMoreData) And (FilePointer.Peek <> -1)
                sLine = FilePointer.ReadLine()
                If Len(sLine) > 0 Then
                    If Len(sLineContent) = 0 Then
                        sLineContent = sLine
                    Else
                        sLineContent = sLineContent & vbCrLf & sLine
                    End If
                Else
                    bNoMoreData = True
                    If bCopyFile Then OutfilePointer.WriteLine(sLineContent & vbCrLf)
                End If
            End While

            'Extract out the details of the boundary.
            If Len(sLineContent) > 0 Then

                ' Lowercased so the label lookups below match headers written in any case.
                ' sLineContent keeps the original case for the encoding, charset and
                ' meeting-method checks.
                sBoundaryHeaderBlock = LCase(sLineContent) & vbCrLf
                sContentType = GetBaseHeaderItem(sBoundaryHeaderBlock, "Content-Type:")

                'Determine if there is a sub-boundary definition required for this part.
                If sContentType.ToLowerInvariant.Contains("multipart/") Then
                    ' A multipart part declares the boundary that separates its children, so that
                    ' boundary becomes the one to look for next.
                    sNewBoundary = GetHeaderSubItem(sBoundaryHeaderBlock, "boundary")
                    If Len(sNewBoundary) > 0 Then
                        ' When the new boundary differs from the current one, the enclosing
                        ' boundary is kept so it can be restored when the nested part's closing
                        ' delimiter is reached.
                        If LCase(sNewBoundary) <> LCase(sNextBoundary) Then
                            'This is a nested block (i.e. an attachment which contains an attachment)
                            sParentMIMEBoundary = LCase(sNextBoundary)

                        End If
                        sNextBoundary = LCase(sNewBoundary)
                    End If
                Else
                    ' Calendar methods map to MeetingType 1 for REQUEST and 2 for REPLY, COUNTER
                    ' or CANCEL. They are searched in the original-case header with case ignored.
                    If sContentType.Contains("text/calendar") Then
                        'Determine if this is a meeting request item.
                        If sLineContent.IndexOf("method=REQUEST", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                            MeetingType = 1
                        ElseIf sLineContent.IndexOf("method=REPLY", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                            MeetingType = 2
                        ElseIf sLineContent.IndexOf("method=COUNTER", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                            MeetingType = 2
                        ElseIf sLineContent.IndexOf("method=CANCEL", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                            MeetingType = 2
                        End If
                    End If
                End If


                sDisposition = modStrings.GetMimeSectionFieldFromBuffer(sBoundaryHeaderBlock, "content-disposition:")
                sContentDisposition = sDisposition

            End If

            ' bAttachment is a string holding "True" or "False". Once it is "True", this
            ' classification is skipped and the value is left as it is.
            If bAttachment <> "True" Then
                If LCase(sContentType) = "message/rfc822" Then
                    'This content-type is always a message.
                    bAttachment = "True"
                    bSkip = True
                Else
                    ' The Boolean result is stored in its string form, "True" or "False".
                    bAttachment = (InStr(1, sDisposition, "attachment", CompareMethod.Text) > 0)
                    If bAttachment <> "True" Then
                        'This change is made here as a bug (210) exists with pegasus mail
                        Select Case LCase(sContentType.Trim)
                            ' Body text types stay inline, and their lines are collected below.
                            Case "text/plain", "text/html"
                            Case "", "multipart/alternative", "multipart/related", "multipart/mixed"
                                ' A part with no header lines gets a one-space header so that the
                                ' body loop's Len(sLineContent) > 0 gate passes. With an empty
                                ' content type, its lines are then collected as text.
                                If Len(sLineContent) = 0 Then
                                    sLineContent = " "
                                End If
                            Case "multipart/report"
                                If Len(sLineContent) = 0 Then
                                    sLineContent = " "
                                End If
                            ' Any other type, such as an image or application type, counts as an
                            ' attachment and its body is not collected.
                            Case Else
                                bAttachment = "True"
                                bSkip = True
                        End Select
                    Else
                        bSkip = True
                    End If
                End If
            End If
            'The buffer should be empty here if there is no more data.

            sEncoding = modStrings.GetSubString(sLineContent & vbCrLf, "Content-Transfer-Encoding: ", vbCrLf)
            ' The label is matched with its exact spelling followed by one space, and the value
            ' runs to the end of the line. Trimming removes the spaces around the value.
            sEncoding = sEncoding.Trim

            ' Read from the original-case header lines with a CRLF appended, so a charset on the
            ' last header line is still terminated.
            sCharset = Common.GetValueFromString((sLineContent & vbCrLf), "charset", "=")

            ' Timer counts seconds since midnight. This start time bounds how long body lines are
            ' collected.
            Dim Starttime As Single = Timer

            Dim sb As StringBuilder = New StringBuilder
            Dim sdIgnore As StringBuilder = New StringBuilder

            If bCopyFile Then

            End If


            'Parse the body until the boundary is found.
            While (FilePointer.Peek <> -1)
                sLine = FilePointer.ReadLine()
                ' When copying, every body line, including the boundary line that ends the loop,
                ' is buffered and written once after the loop.
                If bCopyFile Then sdIgnore.Append(sLine & vbCrLf)

                If Len(sNextBoundary) > 0 Then
                    ' The closing delimiter "--boundary--" must be tested before the opening form,
                    ' because "--boundary" is also a prefix of it. On a closing delimiter the
                    ' parent boundary becomes current again, so the next call looks for the
                    ' enclosing part's separator.
                    If InStr(1, sLine, "--" & sNextBoundary & "--", CompareMethod.Text) = 1 Then
                        'This occurs when a boundary is defined to NOT have another within.
                        sNextBoundary = sParentMIMEBoundary
                        Exit While
                    ElseIf InStr(1, sLine, "--" & sNextBoundary, CompareMethod.Text) = 1 Then
                        Exit While
                    End If
                End If

                ' Skipped parts are still read line by line, so the stream ends up positioned at
                ' the next boundary.
                If Not bSkip And Len(sLineContent) > 0 Then
                    Select Case LCase(sContentType.Trim)
                        Case "text/plain", "text/html", ""
                            ' Lines are joined with a CRLF between them and no trailing CRLF.
                            If sb.Length = 0 Then
                                sb.Append(sLine)
                            Else
                                sb.Append(vbCrLf & sLine)
                            End If

                    End Select

                    ' Past the time limit, collection stops but reading continues to the boundary,
                    ' so the text gathered so far is returned truncated.
                    If Timer - Starttime > MaxCalcTime Then
                        On Error Resume Next
                        Console.WriteLine("ME Webmail message read timeout. PO:" & Postoffice & " MB:" & UserName & " ID:" & MessageID, 1)
                        bSkip = True
                    End If

                End If
            End While

            If bCopyFile Then
                If sdIgnore.Length > 0 Then
                    OutfilePointer.Write(sdIgnore.ToString())
                    sdIgnore = Nothing
                End If
            End If


            ' The returned content never includes the boundary line.
            sContent = sb.ToString

            ' Holds the last line read: the boundary line, or the final line if the stream ended
            ' without one.
            sExtraLine = sLine

            FindNextboundary = 1

        End Function

        ''' <summary>
        ''' Resets the summary fields so a reused object shows nothing from a previously loaded
        ''' message.
        ''' </summary>
        Public Sub ClearMessageDetails()
            ToRecipients = ""
            CCRecipients = ""
            BCCRecipients = ""
            FromRecipients = ""
            ReplyTo = ""
            DispositionNotificationTo = ""
            Size = 0
            Subject = ""
            Body = ""
            Importance = ""
            FlagStatus = ""
            ContentClass = ""
            Attachment = False
            MessageDate = ""
            UnsubscribeCommand = ""

            Received = ""
            Recipient = ""

            MessageHeader = ""
            CharSet = ""
        End Sub

        ''' <summary>
        ''' Loads a message file's headers and fills the summary fields: size, read flag, attachment
        ''' flag and received text. Returns False when the folder names fail validation, when
        ''' MessageID would resolve outside the folder, or when Load fails; otherwise returns True.
        ''' </summary>
        Public Function GetMessageSummary() As Boolean
            If Not ValidFolderNames() Then
                Exit Function
            End If

            LogAction(8, "MESSAGE-GETSUMMARY", Postoffice, UserName, RelativeFolderPathEncoded & "\" & MessageID, 0, 0)
            ClearMessageDetails()
            ' Defaults to unread; it is set again from X-READ after loading.
            FlagStatus = "0"

            Dim sRootPath As String = ""

            ' "\Public" maps to PUBROOT, and "\Public\Sales" maps to PUBROOT\Sales, because Mid
            ' from position 9 drops the eight characters "\PUBLIC\". A "$FILEROOT" path keeps
            ' everything after its nine characters, so "$FILEROOT\test.x" becomes
            ' FILEROOT\<user>\test.x.
            If InStr(1, RelativeFolderPathEncoded.ToUpperInvariant, "\PUBLIC") = 1 Then
                If RelativeFolderPathEncoded.ToUpperInvariant = "\PUBLIC" Then
                    sRootPath = GetPostofficeRootPath() & "\PUBROOT"
                Else
                    sRootPath = GetPostofficeRootPath() & "\PUBROOT\" & Mid(RelativeFolderPathEncoded, 9)
                End If
            ElseIf InStr(1, RelativeFolderPathEncoded.ToUpperInvariant, "$FILEROOT") = 1 Then
                ' e.g. $FILEROOT\test.x or $FILEROOT/test.x
                sRootPath = GetPostofficeRootPath() & "\FILEROOT\" & UserName & Mid(RelativeFolderPathEncoded, 10)
            Else
                ' Mailbox folders need a leading separator so the text after the user name forms a
                ' subfolder. This rewrites the RelativeFolderPathEncoded property itself, which
                ' the later log line then uses.
                If Not RelativeFolderPathEncoded.StartsWith("\") And Not RelativeFolderPathEncoded.StartsWith("/") Then
                    RelativeFolderPathEncoded = RelativeFolderPathEncoded.Insert(0, "\")
                End If
                sRootPath = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPathEncoded
            End If

            ' MessageID becomes a file name, so it must resolve inside the folder before any file
            ' is opened.
            If Not IsPathWithinFolder(sRootPath, MessageID) Then
                Return False
            End If

            Dim MessageFileName As String = sRootPath & "\" & MessageID

            Dim dirInfo As DirectoryInfo
            dirInfo = New DirectoryInfo(MessageFileName)

            If Load(dirInfo, True, True) Then
                Try
                    Dim FileInfo As New FileInfo(MessageFileName)

                    ' Size is the file's length in bytes. Any failure to read it leaves 0 instead
                    ' of failing the summary.
                    Size = FileInfo.Length

                Catch ex As Exception
                    Size = 0
                End Try

                ParseHeaders(False)

                ' A header value of exactly "1" marks the message as read. An absent header or any
                ' other value means unread.
                If GetHeaderValue("X-READ", HeaderItem.EncodingType.None, False) = "1" Then
                    FlagStatus = "1"
                Else
                    FlagStatus = "0"
                End If


                Received = GetHeaderValue("Received", HeaderItem.EncodingType.None, False)

                ' The message is flagged as having attachments when the top-level Content-Type
                ' contains multipart/mixed or any application/ type, compared without regard to
                ' case.
                Attachment = InStr(1, HeaderContentType, "multipart/mixed", vbTextCompare) > 0
                If Attachment = "False" Then
                    Attachment = InStr(1, HeaderContentType, "application/", vbTextCompare) > 0
                End If

                If Len(Received) = 0 Then
                    'This is a dud received header from Sendmail, let's use the message date.
                    Received = MessageDate
                End If

            Else
                Return False
            End If


            LogAction(8, "COMPLETED-MESSAGE-GETSUMMARY", Postoffice, UserName, RelativeFolderPathEncoded & "\" & MessageID, 0, 0)
            Return True

        End Function

        ''' <summary>
        ''' Deletes the comma-separated files named in MessageID from the current folder, or moves
        ''' them to Deleted Items instead. Returns 0 from the early exits on invalid folder names or
        ''' an empty UserName or MessageID. Otherwise it returns the lDeleteOK state built up over
        ''' the loop.
        ''' </summary>
        Private Function pvt_DeleteMessage(ByVal bUseDeletedItems As Boolean, Optional ByVal bForcePermanent As Boolean = False) As Integer

            If Not ValidFolderNames() Then
                Exit Function
            End If

            Dim lDeleteOK As Long
            If Len(UserName) <= 0 Or Len(MessageID) <= 0 Then
                Exit Function
            End If

            Dim sRootPath As String

            ' IDs are split on commas. An entry that fails the containment check is skipped
            ' without changing the result.
            Dim sMessageIDs() As String = MessageID.Split(","c)
            Dim sMessageID As String

            'Hmmm, may not work.
            On Error Resume Next

            LogAction(9, "MESSAGE-DELETE", Postoffice, UserName, RelativeFolderPathEncoded & "\" & MessageID, 0, 0)

            ' Unless bForcePermanent is set, deleting from any folder other than Deleted Items
            ' becomes a move into it, and the method returns 1 without deleting anything here.
            If Not bForcePermanent Then
                ' Normalising the separators lets "/Deleted Items" match the check below, which
                ' ignores case.
                RelativeFolderPathEncoded = Replace(RelativeFolderPathEncoded, "/", "\")
                If Not UCase(RelativeFolderPathEncoded) = "\DELETED ITEMS" And bUseDeletedItems Then
                    ' If Deleted Items does not exist, then it will be created.
                    ' This is just a copy of a file from one directory to another.
                    pvt_MoveMessage("\Deleted Items", Nothing)
                    Return 1
                End If
            End If

            ' Starts at 1, meaning every delete so far has succeeded.
            lDeleteOK = 1

            ' Uses the same folder mapping as GetMessageSummary but has no $FILEROOT branch, so
            ' such a path falls under MAILROOT.
            If InStr(1, RelativeFolderPathEncoded.ToUpperInvariant, "\PUBLIC") = 1 Then
                If RelativeFolderPathEncoded.ToUpperInvariant = "\PUBLIC" Then
                    sRootPath = GetPostofficeRootPath() & "\PUBROOT"
                Else
                    sRootPath = GetPostofficeRootPath() & "\PUBROOT\" & Mid(RelativeFolderPathEncoded, 9)
                End If
            Else
                sRootPath = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPathEncoded
            End If

            For Each sMessageID In sMessageIDs
                ' Resume Next is set again for each ID so that one failing delete does not stop
                ' the rest.
                On Error Resume Next

                If Not IsPathWithinFolder(sRootPath, sMessageID) Then
                    Continue For
                End If

                File.Delete(sRootPath & "\" & sMessageID)

                ' Error 53 is Visual Basic's file-not-found code, so a file that is already
                ' missing counts as deleted.
                If Err.Number <> 0 And Err.Number <> 53 Then
                    Err_Append(Err.Number, sMessageID, "Could not delete file!")
                    LogAction(9, "MESSAGE-DELETE-FAILED", Postoffice, UserName, RelativeFolderPathEncoded & "\" & MessageID & " [Err=" & Err.Number & "]", 0, 0)
                    ' A failure moves the state from 1 to 2, and from 2 or 0 to 0. A success moves
                    ' 0 or 1 to 1 and leaves 2 unchanged.
                    If lDeleteOK = 1 Then
                        ' Always set this to 2. This will result in the item
                        ' being listed as still existing.
                        lDeleteOK = 2
                    Else
                        ' Need to set this to 0 here because a previous file
                        ' has been found to exist.
                        lDeleteOK = 0
                    End If
                ElseIf lDeleteOK <> 2 Then
                    lDeleteOK = 1
                End If

            Next

            ' Any nonzero result notifies the store, passing the whole comma-separated MessageID
            ' list.
            If lDeleteOK Then
                NotifyStoreOfChange(Postoffice, UserName, RelativeFolderPathEncoded, MessageID, "ITEM-DEL")
            End If
            pvt_DeleteMessage = lDeleteOK

            LogAction(12, "COMPLETED-MESSAGE-DELETE", Postoffice, UserName, RelativeFolderPathEncoded & "\" & MessageID, 0, 0)

        End Function

        ''' <summary>
        ''' Empties every *.MAI file from the current folder. Deleted Items and Junk E-mail are
        ''' deleted permanently; other folders are moved into the user's Deleted Items unless
        ''' bUseDeleteItemsFolder is False, in which case they are deleted. Afterwards the folder
        ''' index and size caches are brought in line with the disk. Returns 1 when Err.Number is 0
        ''' at the end, and 0 otherwise or from the early exits.
        ''' </summary>
        Public Function DeleteMessages(Optional ByVal bUseDeleteItemsFolder As Boolean = True) As Integer

            If Not ValidFolderNames() Then
                Exit Function
            End If

            Dim dirInfo As DirectoryInfo
            Dim dirFiles() As FileInfo
            Dim sRootPath As String = ""
            Dim sDeletedMessageIDs As String = ""
            Dim sDeletedMessagePath As String
            Dim bLinearListingRequired As Boolean = False

            If Len(UserName) <= 0 Then
                Exit Function
            End If

            'Hmmm, may not work.
            On Error Resume Next

            LogAction(9, "MESSAGE-MULTI-DELETE", Postoffice, UserName, RelativeFolderPathEncoded & "\" & MessageID, 0, 0)

            ' Normalised once here, so both the path mapping and the folder-name Select below see
            ' backslashes.
            RelativeFolderPathEncoded = Replace(RelativeFolderPathEncoded, "/", "\")

            If InStr(1, RelativeFolderPathEncoded.ToUpperInvariant, "\PUBLIC") = 1 Then
                If RelativeFolderPathEncoded.ToUpperInvariant = "\PUBLIC" Then
                    sRootPath = GetPostofficeRootPath() & "\PUBROOT"
                Else
                    sRootPath = GetPostofficeRootPath() & "\PUBROOT\" & Mid(RelativeFolderPathEncoded, 9)
                End If
            Else
                sRootPath = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPathEncoded

            End If

            dirInfo = New DirectoryInfo(sRootPath & "\")
            dirFiles = dirInfo.GetFiles("*.MAI")
            ' With no message files there is nothing to remove. The folder is still marked dirty
            ' and the metrics refreshed so that the listing is rebuilt, and 1 is returned.
            If dirFiles.Length = 0 Then
                DeleteMessages = 1
                ' This path is handled differently because the web client starts
                ' generating ". MAI" file extensions again.
                ' The MAI files appear to get recreated after the DB is deleted.
                'This is addressed in some of the other places which delete from the inbox etc.
                'It was the "Deleted Items" path which remained infested for some reason.
                MakeFolderDirty(Postoffice, UserName, "", RelativeFolderPathEncoded)
                Call UpdateMailboxMetrics(Postoffice, UserName, "")
                Exit Function
            End If

            ' Replace any illegal path seperators with the correct type.
            Dim sFolderPath As String = Replace(RelativeFolderPathEncoded, "/", "\")

            ' Compared after UCase, so the special folders match in any case.
            Select Case UCase(sFolderPath)

                Case "\DELETED ITEMS"
                    ' Delete ALL $ items in this folder
                    For Each DeleteFile As String In FileIO.FileSystem.GetFiles(sRootPath, FileIO.SearchOption.SearchTopLevelOnly, "*.MAI")
                        FileIO.FileSystem.DeleteFile(DeleteFile, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
                    Next
                    ' Indicates that a complete scan of the folder needs to occur
                    ' to identify all missing files. The index cache will be rebuilt
                    sDeletedMessageIDs = "*"

                    ' "*" means individual IDs are not listed, which sends the index step below
                    ' down the dirty-folder path.
                    bLinearListingRequired = True

                Case "\JUNK E-MAIL"

                    ' Delete ALL $ items in this folder
                    For Each DeleteFile As String In FileIO.FileSystem.GetFiles(sRootPath, FileIO.SearchOption.SearchTopLevelOnly, "*.MAI")
                        FileIO.FileSystem.DeleteFile(DeleteFile, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
                    Next
                    ' Indicates that a complete scan of the folder needs to occur
                    ' to identify all missing files. The index cache will be rebuilt
                    sDeletedMessageIDs = "*"
                    bLinearListingRequired = True

                Case Else

                    ' The destination is always the user's mailbox Deleted Items, even when the
                    ' source is a public folder.
                    sDeletedMessagePath = GetPostofficeRootPath() & "\MAILROOT\" & UserName & "\Deleted Items"

                    Dim sMessageID As String
                    For Each sMessageID In System.IO.Directory.GetFiles(sRootPath)
                        ' Directory.GetFiles returns every file, so only names ending in .MAI, in
                        ' any case, are moved or deleted.
                        If UCase(sMessageID) Like "*.MAI" Then
                            If bUseDeleteItemsFolder Then

                                ' Files keep their names when moved, and only the moved names are
                                ' collected for the index update.
                                File.Move(sMessageID, sDeletedMessagePath & "\" & Path.GetFileName(sMessageID))

                                If sDeletedMessageIDs = "" Then
                                    sDeletedMessageIDs = Path.GetFileName(sMessageID)
                                Else
                                    sDeletedMessageIDs = sDeletedMessageIDs & "," & Path.GetFileName(sMessageID)
                                End If
                            Else
                                File.Delete(sMessageID)
                            End If
                        End If
                    Next

                    ' A move also changes Deleted Items, so that folder is marked dirty. A plain
                    ' delete keeps no ID list, so the whole folder is rescanned instead.
                    If bUseDeleteItemsFolder Then
                        ' Indicates that the deleted items folder has changed
                        MakeFolderDirty(Postoffice, UserName, "", "\Deleted Items")
                    Else
                        ' Indicates that a complete scan of the folder needs to occur
                        ' to identify all missing files. The index cache will be rebuilt
                        sDeletedMessageIDs = "*"
                        bLinearListingRequired = True
                    End If
            End Select

            On Error Resume Next

            If Err.Number <> 0 And Err.Number <> 53 Then
                Console.WriteLine("CylaTia Webmail could not delete files from:" & GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPathEncoded)
            End If

            ' A dirty folder is rebuilt on its next listing. Otherwise the index cache is updated
            ' in place with the comma-separated names that were removed.
            If bUseDirtyFlag() Or sDeletedMessageIDs = "*" Then
                ' List to be updated (file not deleted to preserve
                ' integrity of the index file).
                MakeFolderDirty(Postoffice, UserName, "", RelativeFolderPathEncoded)
            Else
                UpdateIndexCache(Postoffice, UserName, Password, RelativeFolderPathEncoded, "ITEM-DEL", sDeletedMessageIDs, "", "WEBMAIL")
            End If

            ' After whole-folder deletions the cached sizes are out of date. In the default mode
            ' (registry value not 1), the _DIRSIZE.TMP cache files are deleted so sizes are
            ' recomputed; in mode 1, the metrics are updated directly.
            If bLinearListingRequired = True Then
                ' If dynamic mailbox size listing is not enabled.
                If Not CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "Mailbox Size Calc Mode", 0, "") = 1 Then
                    File.Delete(GetPostofficeRootPath() & "\MAILROOT\" & UserName & "\_DIRSIZE.TMP")
                    ' The Inbox keeps its own size cache, which is removed when the folder path
                    ' contains "inbox" in any case.
                    If InStr(1, RelativeFolderPathEncoded, "inbox", vbTextCompare) Then
                        File.Delete(GetPostofficeRootPath() & "\MAILROOT\" & UserName & "\Inbox\_DIRSIZE.TMP")
                    End If
                Else
                    Call UpdateMailboxMetrics(Postoffice, UserName, "")
                End If

            End If

            If Err.Number = 0 And Err.Number <> 53 Then
                DeleteMessages = 1
            Else
                DeleteMessages = 0
            End If

            LogAction(12, "DEBUG-MESSAGE-MULTI-DELETE", Postoffice, UserName, RelativeFolderPathEncoded & "\" & MessageID, 0, 0)

        End Function

        Public Function GetNewMIMEBoundary() As String
            ' Returns a boundary string produced by modStrings.GetBoundary.
            GetNewMIMEBoundary = modStrings.GetBoundary()
        End Function

        ''' <summary>
        ''' Replaces each CRLF pair with "&lt;BR&gt;". A lone CR or LF is left unchanged; for
        ''' example, "a" CRLF "b" becomes "a&lt;BR&gt;b".
        ''' </summary>
        Public Function FormatStringAsHTML(ByVal InString As String) As String
            Dim OutString As String
            OutString = Replace(InString, vbCrLf, "<BR>")
            FormatStringAsHTML = OutString
        End Function

        ''' <summary>
        ''' Reverses FormatStringAsHTML. The match is case-sensitive, so only uppercase "&lt;BR&gt;"
        ''' becomes CRLF and "&lt;br&gt;" stays as it is.
        ''' </summary>
        Public Function FormatHTMLAsString(ByVal InString As String) As String
            Dim OutString As String
            OutString = Replace(InString, "<BR>", vbCrLf)
            FormatHTMLAsString = OutString
        End Function

        ''' <summary>
        ''' Turns a tab-separated address list into comma-separated text, with angle brackets
        ''' escaped as &amp;lt; and &amp;gt; so that bracketed addresses display in HTML.
        ''' </summary>
        Public Function FormatAddressListAsHTML(ByVal AddressList As String) As String
            'This is no longer used.
            Dim sTmp As String
            AddressList = Trim(AddressList)
            sTmp = Replace(AddressList, vbTab, ",")
            sTmp = Replace(sTmp, "<", "&lt;")
            sTmp = Replace(sTmp, ">", "&gt;")

            FormatAddressListAsHTML = sTmp

        End Function

        ''' <summary>
        ''' Reverses the entity escaping of FormatAddressListAsHTML and also converts tabs to
        ''' commas.
        ''' </summary>
        Public Function FormatAddressListAsNormal(ByVal AddressList As String) As String
            'This is no longer used.
            Dim sTmp As String
            AddressList = Trim(AddressList)
            sTmp = Replace(AddressList, vbTab, ",")
            sTmp = Replace(sTmp, "&lt;", "<")
            sTmp = Replace(sTmp, "&gt;", ">")

            FormatAddressListAsNormal = sTmp
        End Function

        ''' <summary>
        ''' Reduces a tab-separated list of entries to comma-separated bare addresses. When
        ''' UseMIMELibrary is set, the list is returned unchanged.
        ''' </summary>
        Public Function StripAddressList(ByVal AddressList As String) As String
            Dim i As Double
            Dim sUser As String
            Dim sListItem As Object
            Dim sName As String

            StripAddressList = ""


            If Not UseMIMELibrary Then
                sName = ""
                On Error Resume Next

                For i = 1 To GetFieldCount(AddressList, vbTab)
                    sListItem = GetListItem(AddressList, vbTab, i)
                    ' An entry containing a quote, or a "<" after its first character, carries a
                    ' display name. Any other entry is taken whole with its brackets removed, so
                    ' "<x@y>" gives x@y.
                    If InStr(1, sListItem, Chr(34)) Or InStr(1, sListItem, "<") > 1 Then
                        sName = modStrings.GetListItem(sListItem, "<", 1)

                        ' For '"Sales" <x@y>', the text before "<" is '"Sales" ', eight characters
                        ' long. Mid from 2 for 5 removes the opening quote and the closing quote
                        ' with its space, leaving Sales.
                        If Left(sName, 1) = Chr(34) And Len(sName) > 3 Then
                            sName = Mid(sName, 2, Len(sName) - 3)
                        End If
                        ' The text after "<" ends with ">", which is dropped, so "x@y>" becomes
                        ' x@y. Values of one character or fewer are kept as they are.
                        sUser = modStrings.GetListItem(sListItem, "<", 2)
                        If Len(sUser) > 1 Then
                            sUser = Left(sUser, Len(sUser) - 1)
                        End If
                    Else
                        sName = Replace(Replace(sListItem, "<", ""), ">", "")
                        sUser = sName
                    End If

                    ' Entries are joined with commas, with leading spaces trimmed from each.
                    If Len(StripAddressList) <= 0 Then
                        StripAddressList = LTrim(sUser)
                    Else
                        StripAddressList = StripAddressList & "," & LTrim(sUser)
                    End If

                Next
            Else
                StripAddressList = AddressList
            End If

        End Function

        ''' <summary>
        ''' Builds an inbound-queue log line of the form "Message \SF\Inbound\&lt;id&gt; queued from
        ''' client IP &lt;ip&gt; to &lt;first&gt; (and N others).". Without a client IP that clause
        ''' is left out, leaving two spaces before "to".
        ''' </summary>
        Private Function BuildLogLine(ByVal sMsgID As String, ByVal sReceipients As String) As String

            Dim sLogLine As Object

            sLogLine = "Message \SF\Inbound\"

            sLogLine = sLogLine & sMsgID

            sLogLine = sLogLine & " queued "

            If Not String.IsNullOrEmpty(ClientIP) Then
                sLogLine = sLogLine & "from client IP " + ClientIP
            End If

            sLogLine = sLogLine & GetToLogLineSection(sReceipients)

            BuildLogLine = sLogLine

        End Function

        Private Function GetToLogLineSection(ByVal sRecipientList As String) As String
            Dim iItems As Integer
            Dim sLine As String

            ' Only the first ";"-separated recipient is named, and the rest are counted. If
            ' GetFieldCount reports three fields, the section reads " to " plus the first
            ' recipient, then " (and 2 others)."; with one field it ends straight after the
            ' recipient with ".".
            iItems = GetFieldCount(sRecipientList, ";")

            sLine = ""
            sLine = sLine & " to " & GetListItem(sRecipientList, ";", 1)
            If iItems > 1 Then
                sLine = sLine & " (and " & iItems - 1 & " others)"
            End If
            sLine = sLine & "."

            GetToLogLineSection = sLine
        End Function


    End Class


End Namespace
