' Reads one stored message file from a mailbox, public or file-root folder, fills the message's
' header properties, and builds its display body in Body. GetMessage_Legacy resolves the folder
' path and confines it with IsPathWithinBase. It then parses the header block and extracts a
' plain-text or HTML body from a single-part or multipart message. When MarkAsRead is non-zero and
' the message is not already marked, it writes a copy with "X-Read: 1", swaps that copy in, and
' records the change. It then decodes and formats the chosen body. GetHeaderItem,
' GetBaseHeaderItem and the two content-type tests read values from the header text that the parse
' leaves in MessageHeader.
Imports System.Text
Imports System.Web
Imports PriraTo
Imports CylaTia.MIME
Imports CylaTia.Administration

Namespace Messages
Partial Public Class MailMessage
    Inherits MIMEMessage

    ''' <summary>
    ''' Returns True when the message file was found and read, and False when the folder names are
    ''' invalid, the path leaves the mailbox root, the file is missing or an early error reaches the
    ''' handler. The flags choose how Body is built: QP decoding, HTML filtering versus tag
    ''' stripping, link highlighting with script, remote-image blocking, and whether to fill the
    ''' attachment list and the reply lists.
    ''' </summary>
    Public Function GetMessage_Legacy(Optional ByVal DecodeQuotedPrintable As Boolean = True, Optional ByVal ReadOnlyMode As Boolean = True, Optional ByVal FetchAttachmentList As Boolean = False, Optional ByVal BuildReplyList As Boolean = True, Optional ByVal JavascriptAllowed As Boolean = True, Optional ByVal HTMLMarkUpBody As Boolean = True, Optional ByVal BlockRemoteImages As Boolean = True) As Boolean

        Dim bTakeHTMLPart As Boolean

        'validate that we have a current folder..
        If ValidFolderNames() = False Then
            ' Leaving here returns the Boolean default False, before any logging or file access.
            Exit Function
        End If

        Dim aWordText() As String

        Dim bContinue As Boolean
        Dim bAttachmentFound As Boolean

        Dim sHeaderString As String
        Dim sLastBuffer As String

        Dim iLineNo As Integer
        Dim iItem As Integer

        Dim bIgnoreLines As Boolean
        Dim bInAttachment As Boolean

        Dim sBoundary As String
        Dim ContentDisposition As String = ""

        Dim MsgFile As System.IO.StreamReader

        Dim LegacyMessageFileName As String
        Dim MessageFileName As String
        Dim sBuffer As String
        ' Holds the HTML body text, either the whole remainder of a text/html message or the
        ' chosen text/html part of a multipart message.
        Dim HTMLOfMessage As String

        ' Holds the plain-text or other non-HTML body. Later steps test its length to decide
        ' whether a body has already been taken.
        Dim BodyOfMessage As StringBuilder
        ' Writer for the rewritten copy of the message. It is used only when the read flag has to
        ' be added or changed.
        Dim MgsFilePointer As System.IO.StreamWriter

        Dim TempFileName As String = ""
        sLastBuffer = ""

        Dim MessagePath As String
        MessagePath = ""
        MessageFileName = ""
        sBuffer = ""

        Dim sLine As String
        Dim ContentType As String
        Dim Disposition As String
        Dim TransferEncoding As String
        Dim ContentTypeLine As String
        Dim CharSetResponse As String
        Dim ParseString As String
        Dim ContentTransferEncoding As String
        Dim ConsolidatedBoundary As String

        Dim lSessionTimer As Single

        Dim LastTextFoundBoundary As String
        Dim MarkAsReadString As String
        Dim CurrentContentTransferEncoding As String

        Dim CurrentContentType As String = ""
        sBoundary = ""
        MarkAsReadString = ""
        CurrentContentTransferEncoding = ""
        HTMLOfMessage = ""
        sHeaderString = ""
        LegacyMessageFileName = ""
        ParseString = ""
        sLine = ""
        ContentType = ""
        Disposition = ""
        ConsolidatedBoundary = ""
        CharSetResponse = ""
        TransferEncoding = ""
        ContentTypeLine = ""
        LastTextFoundBoundary = ""

        aWordText = Nothing
        MgsFilePointer = Nothing

        BodyOfMessage = New StringBuilder
        ' Reset on every call. It becomes True only when a dirty-folder flag is raised after the
        ' read flag was rewritten.
        Updated = False

        ' Paired with the completion entry written near the end. A read that fails through the
        ' error handler logs an error entry instead.
        LogAction(5, "MESSAGE-READ", Postoffice, UserName, RelativeFolderPathEncoded & "\" & MessageID, 0, 0)

        ' Any error raised while this handler is active jumps to ErrorHandler, which logs and
        ' returns False.
        On Error GoTo ErrorHandler

        ' These properties are cleared so that values from an earlier call on the same object do
        ' not carry into this read.
        DisplayCharset = ""
        lSessionTimer = Timer
        Dim bHTMLFoundQuoted As Boolean = False
        Dim bEncoded As Boolean
        Dim bFoundQuoted As Boolean = False
        MessageHeader = ""
        CharSet = ""
        Subject = ""

        Dim MailboxRootPath As String = ""

        'If this is a request for mail in the PUBLIC folder, it needs special processing..
        If InStr(1, RelativeFolderPathEncoded.ToUpperInvariant, "\PUBLIC") = 1 Then
            ' Public folders share one tree under PUBROOT for all users, so the user name is not
            ' part of this root.
            MailboxRootPath = GetPostofficeRootPath() & "\PUBROOT"
            If RelativeFolderPathEncoded.ToUpperInvariant = "\PUBLIC" Then
                MessagePath = GetPostofficeRootPath() & "\PUBROOT"
            Else
                ' Mid from position 9 drops the leading "\PUBLIC\" (eight characters). For
                ' example, "\Public\News" becomes PUBROOT\News.
                MessagePath = GetPostofficeRootPath() & "\PUBROOT\" & Mid(RelativeFolderPathEncoded, 9)
            End If
        Else
            If InStr(1, RelativeFolderPathEncoded.ToUpperInvariant, "$FILEROOT") = 1 Then
                'This is a filesystem level reference
                MailboxRootPath = GetPostofficeRootPath() & "\FILEROOT\" & UserName
                ' Mid from position 10 drops "$FILEROOT" (nine characters) but keeps its following
                ' separator. For example, "$FILEROOT\Docs" gives FILEROOT\<user>\Docs.
                MessagePath = GetPostofficeRootPath() & "\FILEROOT\" & UserName & Mid(RelativeFolderPathEncoded, 10)
            Else
                'this is a normal reference..
                MailboxRootPath = GetPostofficeRootPath() & "\MAILROOT\" & UserName
                ' A normal folder path already begins with a separator, so it is appended directly
                ' after the user name.
                MessagePath = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPathEncoded
            End If
        End If

        MessageFileName = MessagePath & "\" & MessageID

        ' Both checks must pass: the folder must resolve inside the mailbox root, and MessageID
        ' must resolve inside the folder. For example, a folder of "\..\other" or a MessageID of
        ' "..\x" resolves outside and returns False before the file is opened.
        If Not IsPathWithinBase(MailboxRootPath, MessagePath) OrElse Not IsPathWithinBase(MessagePath, MessageFileName) Then
            GetMessage_Legacy = False
            Exit Function
        End If

        ' This name is used only during the file swap at the end, where it briefly holds the
        ' original file before being deleted.
        LegacyMessageFileName = MessagePath & "\_" & MessageID & "D"
        Attachment = False

        bAttachmentFound = False
        Dim bHTMLEncoded As Boolean = False
        bEncoded = False

        Dim bTempFileOpen As Boolean
        Dim MessageCharSet As String
        Dim sMessageType As String
        Dim MailMessageMapList As String
        Dim sRecipientEmail As String
        Dim bNewLine As Boolean
        Dim bTextPlainFound As Boolean
        Dim bInlineFound As Boolean
        Dim bTextHTMLFound As Boolean
        Dim CurrentBoundary As String
        Dim LastHTMLulFoundBoundary As String
        Dim LastContentTypeFound As String
        Dim lContentClass As Long
        Dim sDecodedBody As String
        Dim sDecodedQPBody As String
        Dim ErrorNumber As Integer
        Dim sMailToJS As String
        Dim sLanguageBase As String
        Dim sLanguage As String

        ' When the file is missing, the Else branch returns False. The code below still sets Body
        ' to "" and writes the completion log entry.
        If IO.File.Exists(MessageFileName) Then

            On Error GoTo ErrorHandler

            Dim FileInfo As IO.FileInfo = New IO.FileInfo(MessageFileName)

            ' Size is the file length in bytes on disk, including the header.
            Size = FileInfo.Length

            'get the message as a file..
            MsgFile = New System.IO.StreamReader(New System.IO.FileStream(MessageFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite), Common.GetDefaultFileReadEncoding)

            ' The first line is read before the loop so that the loop condition and the Select can
            ' test it. Each case reads its own next line, so the loop never reads one itself.
            sBuffer = MsgFile.ReadLine()
            ' From here on, errors are skipped and execution continues with the next statement.
            ' The ErrorHandler label is no longer reached for the rest of the read.
            On Error Resume Next

            MessageHeader = sBuffer

            iLineNo = 1

            ' while we're not at the end of header
            While EndOfHeader(sBuffer) = False And MsgFile.Peek() <> -1

                ' The token includes its colon, which is why every Case label ends with ":". Its
                ' length also sets where the value starts in the Mid calls below.
                sHeaderString = GetHeaderToken(sBuffer)

                Select Case UCase(sHeaderString)
                    Case "TO:"

                        Recipient = Trim$(Mid$(sBuffer, Len(sHeaderString) + 1))
                        sBuffer = MsgFile.ReadLine()
                        ' Every line read, whichever header it belongs to, is added to
                        ' MessageHeader. Later header lookups and the read-flag rewrite work on
                        ' this raw text.
                        MessageHeader &= vbCrLf & sBuffer

                        ' the following loop takes care of multilined To headers.. convoluted as it is..
                        While ((Left$(sBuffer, 1) = vbTab) Or (Left$(sBuffer, 1) = " ")) And (EndOfHeader(sBuffer) = False) And (MsgFile.Peek() <> -1)

                            Recipient &= Mid$(sBuffer, 2)

                            sBuffer = MsgFile.ReadLine()
                            MessageHeader &= vbCrLf & sBuffer

                        End While

                    Case "CC:"

                        CCRecipients = Trim$(Mid$(sBuffer, Len(sHeaderString) + 1))
                        sBuffer = MsgFile.ReadLine()

                        MessageHeader &= vbCrLf & sBuffer

                        ' the following loop takes care of multilined CC headers.. convoluted as it is..
                        While ((Left$(sBuffer, 1) = vbTab) Or (Left$(sBuffer, 1) = " ")) And (EndOfHeader(sBuffer) = False) And (MsgFile.Peek() <> -1)

                            CCRecipients &= Mid$(sBuffer, 2)

                            sBuffer = MsgFile.ReadLine()

                            MessageHeader &= vbCrLf & sBuffer

                        End While

                    Case "BCC:"

                        BCCRecipients = Trim$(Mid$(sBuffer, Len(sHeaderString) + 1))
                        sBuffer = MsgFile.ReadLine()
                        MessageHeader &= vbCrLf & sBuffer

                        ' the following loop takes care of multilined BCC headers.. convoluted as it is..
                        While ((Left$(sBuffer, 1) = vbTab) Or (Left$(sBuffer, 1) = " ")) And (EndOfHeader(sBuffer) = False) And (MsgFile.Peek() <> -1)
                            BCCRecipients &= Mid$(sBuffer, 2)

                            sBuffer = MsgFile.ReadLine()
                            MessageHeader &= vbCrLf & sBuffer

                        End While

                    Case "SUBJECT:"

                        ' The first Subject line is MIME-decoded and trimmed. Folded continuation
                        ' pieces are decoded and also HTML-encoded before being appended.
                        Subject = Trim$(PriraTo.TransferEncoding.DecodeMIMEHeader(Mid$(sBuffer, Len(sHeaderString) + 1), "", False, False))

                        sBuffer = MsgFile.ReadLine()
                        MessageHeader &= vbCrLf & sBuffer

                        While ((Left$(sBuffer, 1) = vbTab) Or (Left$(sBuffer, 1) = " ")) And (EndOfHeader(sBuffer) = False) And (MsgFile.Peek() <> -1)

                            Subject &= HTMLEncode(PriraTo.TransferEncoding.DecodeMIMEHeader(Mid$(sBuffer, 2), "", False, False), False)
                            sBuffer = MsgFile.ReadLine()
                            MessageHeader &= vbCrLf & sBuffer

                        End While

                    Case "FROM:"

                        ' Double quotes are removed only from the first From line. Continuation
                        ' lines are decoded and appended as they are.
                        FromRecipients = Replace(Trim$(PriraTo.TransferEncoding.DecodeMIMEHeader(Mid$(sBuffer, Len(sHeaderString) + 1), "", False, False)), """", "")
                        sBuffer = MsgFile.ReadLine()
                        MessageHeader &= vbCrLf & sBuffer

                        ' the following loop takes care of multilined From headers.. convoluted as it is.
                        While ((Left$(sBuffer, 1) = vbTab) Or (Left$(sBuffer, 1) = " ")) And (EndOfHeader(sBuffer) = False) And (MsgFile.Peek() <> -1)
                            FromRecipients &= PriraTo.TransferEncoding.DecodeMIMEHeader(Mid(sBuffer, 2), "", False, False)

                            sBuffer = MsgFile.ReadLine()
                            MessageHeader &= vbCrLf & sBuffer

                        End While

                    Case "CONTENT-DISPOSITION:"

                        ContentDisposition = Mid$(sBuffer, Len(sHeaderString) + 1)
                        sBuffer = MsgFile.ReadLine()
                        MessageHeader &= vbCrLf & sBuffer

                        While ((Left$(sBuffer, 1) = vbTab) Or (Left$(sBuffer, 1) = " ")) And (EndOfHeader(sBuffer) = False) And (MsgFile.Peek() <> -1)

                            ContentDisposition &= Mid$(sBuffer, 2)
                            sBuffer = MsgFile.ReadLine()
                            MessageHeader &= vbCrLf & sBuffer

                        End While

                    Case "X-ME-CHARSET:"

                        On Error Resume Next
                        ' This header is taken from a single line with no unfolding. When present,
                        ' its value overrides CharSet when the body is converted.
                        DisplayCharset = Trim$(Mid$(sBuffer, Len(sHeaderString) + 1))
                        sBuffer = MsgFile.ReadLine()
                        MessageHeader &= vbCrLf & sBuffer

                    Case "X-READ:"

                        On Error Resume Next
                        MarkAsReadString = Trim$(Mid$(sBuffer, Len(sHeaderString) + 1))
                        sBuffer = MsgFile.ReadLine()
                        MessageHeader &= vbCrLf & sBuffer

                    Case "X-SENSITIVITY:"

                        On Error Resume Next
                        ' Set to 0 first, so a value that CLng cannot convert leaves 0, because
                        ' the conversion error is skipped under Resume Next.
                        Sensitivity = 0
                        Sensitivity = CLng(Trim$(Mid$(sBuffer, Len(sHeaderString) + 1)))
                        sBuffer = MsgFile.ReadLine()
                        MessageHeader &= vbCrLf & sBuffer

                    Case "DISPOSITION-NOTIFICATION-TO:"

                        On Error Resume Next
                        DispositionNotificationTo = GetAddressPart(GetAddressPart(Trim$(Mid$(sBuffer, Len(sHeaderString) + 1))))
                        sBuffer = MsgFile.ReadLine()
                        MessageHeader &= vbCrLf & sBuffer

                    Case "CONTENT-TYPE:"

                        ParseString = Mid$(sBuffer, Len(sHeaderString) + 1)
                        sBuffer = MsgFile.ReadLine()
                        MessageHeader &= vbCrLf & sBuffer

                        While ((Left$(sBuffer, 1) = vbTab) Or (Left$(sBuffer, 1) = " ")) And (EndOfHeader(sBuffer) = False) And (MsgFile.Peek() <> -1)

                            ParseString &= Mid$(sBuffer, 2)
                            sBuffer = MsgFile.ReadLine()
                            MessageHeader &= vbCrLf & sBuffer

                        End While

                        ' The content type and its method parameter are taken from the fully
                        ' unfolded value, so parameters on continuation lines are seen.
                        HeaderContentType = GetContentType(ParseString)
                        HeaderContentTypeMethod = GetContentTypeParam(ParseString, "method")
                        HeaderContentTypeMethod = HTMLProcessor.TrimItem(HeaderContentTypeMethod)

                    Case "DATE:"
                        MessageDate = Mid$(sBuffer, Len(sHeaderString) + 1)
                        sBuffer = MsgFile.ReadLine()
                        MessageHeader &= vbCrLf & sBuffer

                        While ((Left$(sBuffer, 1) = vbTab) Or (Left$(sBuffer, 1) = " ")) And (EndOfHeader(sBuffer) = False) And (MsgFile.Peek() <> -1)

                            MessageDate &= Mid$(sBuffer, 2)
                            sBuffer = MsgFile.ReadLine()

                            MessageHeader &= vbCrLf & sBuffer

                        End While

                    Case "LIST-UNSUBSCRIBE:"
                        Me.UnsubscribeCommand = Mid$(sBuffer, Len(sHeaderString) + 1)
                        sBuffer = MsgFile.ReadLine()
                        MessageHeader &= vbCrLf & sBuffer

                        While ((Left$(sBuffer, 1) = vbTab) Or (Left$(sBuffer, 1) = " ")) And (EndOfHeader(sBuffer) = False) And (MsgFile.Peek() <> -1)

                            Me.UnsubscribeCommand &= Mid$(sBuffer, 2)
                            sBuffer = MsgFile.ReadLine()
                            MessageHeader &= vbCrLf & sBuffer

                        End While

                    ' Other headers are not parsed here. They survive only in MessageHeader, where
                    ' GetHeaderItem later finds values such as importance and reply-to.
                    Case Else
                        sBuffer = MsgFile.ReadLine()
                        MessageHeader &= vbCrLf & sBuffer
                End Select

                iLineNo = iLineNo + 1

                ' After 1000 header lines, the remaining header lines are read and dropped without
                ' being added to MessageHeader. The outer loop then ends because the current line
                ' marks the end of the header.
                If iLineNo > 1000 Then

                    While EndOfHeader(sBuffer) = False
                        sBuffer = MsgFile.ReadLine()
                    End While

                End If

            End While

            ' Only the exact value "1" from the X-Read header adds the leading space. The same
            ' header is read again below into FlagStatus.
            If MarkAsReadString = "1" Then
                DispositionNotificationTo = " " & DispositionNotificationTo
            End If

            On Error Resume Next
            ' SplitAddresses returns the addresses separated by tabs, which is why the loops below
            ' split on vbTab.
            ToRecipients = MIMERecipients.SplitAddresses(Recipient)

            MailMessageMapList = ""
            sRecipientEmail = ""

            If BuildReplyList = True Then
                ' The map list is loaded only when a reply list is wanted. When it is empty, every
                ' valid recipient address passes the exclusion test below.
                MailMessageMapList = Common.GetMailboxAddressMaps(Postoffice, UserName)
            End If

            ' Quick way to obtain list of recipients for this message as a param...
            aWordText = Split(ToRecipients, vbTab)
            ' Aliases are appended to whatever ToRecipientsAlias already holds and joined with ",
            ' ".
            For iItem = 0 To UBound(aWordText)

                If Len(ToRecipientsAlias) = 0 Then
                    ToRecipientsAlias = GetAddressAliasPart(aWordText(iItem))
                Else
                    ToRecipientsAlias &= ", " & GetAddressAliasPart(aWordText(iItem))
                End If

            Next iItem

            aWordText = Split(ToRecipients, vbTab)

            For iItem = 0 To UBound(aWordText)

                sRecipientEmail = GetAddressPart(aWordText(iItem))

                If Len(ToRecipientsEmail) = 0 Then
                    ToRecipientsEmail = sRecipientEmail
                Else
                    ToRecipientsEmail &= ", " & sRecipientEmail
                End If

                If Common.ValidEmail(sRecipientEmail) And (InStr(1, MailMessageMapList, "[SMTP:" & sRecipientEmail & "],", vbTextCompare) = 0) Then

                    If Len(ReplyToEmail) = 0 Then
                        ReplyToEmail = sRecipientEmail
                    Else
                        ReplyToEmail &= ", " & sRecipientEmail
                    End If

                End If

            Next iItem

            ' Encoding happens only after the alias, email and reply lists were built from the
            ' unencoded addresses.
            ToRecipients = HTMLEncode(ToRecipients, False)

            CCRecipients = MIMERecipients.SplitAddresses(CCRecipients)

            ' Quick way to obtain list of cc recipients for this message as a param...
            aWordText = Split(CCRecipients, vbTab)
            For iItem = 0 To UBound(aWordText)

                If Len(CCRecipientsAlias) = 0 Then
                    CCRecipientsAlias = GetAddressAliasPart(aWordText(iItem))
                Else
                    CCRecipientsAlias &= ", " & GetAddressAliasPart(aWordText(iItem))
                End If

            Next iItem

            aWordText = Split(CCRecipients, vbTab)

            For iItem = 0 To UBound(aWordText)

                If Len(CCRecipientsEmail) = 0 Then
                    CCRecipientsEmail = GetAddressPart(aWordText(iItem))
                Else
                    CCRecipientsEmail &= ", " & GetAddressPart(aWordText(iItem))
                End If

            Next iItem

            CCRecipients = HTMLEncode(CCRecipients, False)

            ' The CC reply list is built from the joined CC email list, split again on ", ", with
            ' the same validity and map exclusion used for the To list.
            aWordText = Split(CCRecipientsEmail, ", ")
            For iItem = 0 To UBound(aWordText)

                sRecipientEmail = GetAddressPart(aWordText(iItem))

                If Common.ValidEmail(sRecipientEmail) And (InStr(1, MailMessageMapList, "[SMTP:" & sRecipientEmail & "],", vbTextCompare) = 0) Then
                    If Len(ReplyToCCEmail) = 0 Then
                        ReplyToCCEmail = sRecipientEmail
                    Else
                        ReplyToCCEmail &= ", " & sRecipientEmail
                    End If
                End If

            Next iItem

            'see if we've got an importance, some MIME versions have this as optional.
            Importance = GetHeaderItem(MessageHeader, "importance")
            ' FlagStatus is taken from the header text as stored, before any read-flag change
            ' below is applied to MessageHeader.
            FlagStatus = GetHeaderItem(MessageHeader, "x-read")
            ContentClass = GetHeaderItem(MessageHeader, "x-me-class")

            ' Only the base type is kept, for example "multipart/mixed" from "multipart/mixed;
            ' boundary=...". This value drives the body-type choice below.
            CurrentContentType = GetBaseHeaderItem(GetHeaderItem(MessageHeader, "content-type"), "")

            ' The search is case-sensitive, so only a lowercase "attachment" in
            ' Content-Disposition marks the message as an attachment.
            If InStr(1, ContentDisposition, "attachment") <> 0 Then Attachment = True : bAttachmentFound = True

            'we need to get char set and only serve back html content formatted in this char set..
            CharSet = Common.GetAttributeFromHeader(MessageHeader, "Content-Type:", "charset")

            CurrentContentTransferEncoding = GetMimeSectionFieldFromBuffer(MessageHeader, "content-transfer-encoding:")
            CurrentContentTransferEncoding = CurrentContentTransferEncoding.Trim

            'This function is called to obtain the email address from a From field.
            FromRecipientsEmail = modStrings.GetAddressPart(FromRecipients)

            FromRecipientsAlias = GetAddressAliasPart(FromRecipients)
            ' The alias replaces the raw From value for display. The bare address stays in
            ' FromRecipientsEmail.
            FromRecipients = HTMLEncode(Trim(FromRecipientsAlias), False)

            MessageDate = GetHeaderItem(MessageHeader, "date")

            ' Reply-To wins when present. The fallback below uses the From address only when no
            ' address was found.
            ReplyTo = modStrings.GetAddressPart(GetHeaderItem(MessageHeader, "reply-to"))

            'if no reply-to header is present then use the from address.
            If Len(ReplyTo) = 0 Then ReplyTo = FromRecipientsEmail

            FromRecipients = HTMLEncode(FromRecipients, False)

            bTempFileOpen = False

            'Set up temp file if the markseen flag is non zero
            If MarkAsRead <> 0 Then

                'Use our own error handler now..
                On Error Resume Next
                ' Three cases: no "X-Read: " header appends "X-Read: 1"; "X-Read: 0" is replaced
                ' with 1; an existing "X-Read: 1" needs no rewrite, so no temp file is made.
                If InStr(1, MessageHeader, "X-Read: ", vbTextCompare) <= 0 Then
                    MessageHeader = MessageHeader & "X-Read: 1" & vbCrLf
                    bTempFileOpen = True
                Else
                    If InStr(1, MessageHeader, "X-Read: 1", vbTextCompare) <= 0 Then

                        MessageHeader = Replace(MessageHeader, "X-Read: 0", "X-Read: 1")
                        bTempFileOpen = True

                    Else
                        bTempFileOpen = False
                    End If
                End If

                If bTempFileOpen Then
                    ' The temp copy sits in the same folder as "_" plus MessageID. The header
                    ' text, with its read flag changed, is written first, and the body lines are
                    ' mirrored as they are read.
                    TempFileName = MessagePath & "\_" & MessageID
                    MgsFilePointer = New System.IO.StreamWriter(TempFileName, False, Common.GetDefaultFileWriteEncoding)
                    MgsFilePointer.WriteLine(MessageHeader)
                End If
            End If

            If bTempFileOpen Then
                TempFileName = MessagePath & "\_" & MessageID
                MgsFilePointer = New System.IO.StreamWriter(TempFileName, False, Common.GetDefaultFileWriteEncoding)
            End If

            sMessageType = ""

            Select Case LCase(CurrentContentType.Trim)
                Case "text/html"
                    sMessageType = "html"
                Case "text/plain"
                    sMessageType = "plain"
                Case Else
                    If LCase(CurrentContentType.Trim) Like "multipart/*" Then
                        sMessageType = "multipart"
                    Else
                        sMessageType = LCase(CurrentContentType.Trim)
                    End If
            End Select

            Select Case sMessageType

                Case "html"

                    ' read from the rest of header to start of text
                    ContentTransferEncoding = GetMimeSectionFieldFromBuffer(MessageHeader, "content-transfer-encoding:")
                    ContentTransferEncoding = ContentTransferEncoding.Trim

                    ' The base64 flag comes from this section field, and the QP flag from the
                    ' field read earlier. Both read the same header.
                    If LCase(ContentTransferEncoding) = "base64" Then bHTMLEncoded = True

                    If LCase(CurrentContentTransferEncoding) = "quoted-printable" Then bHTMLFoundQuoted = True

                    ' A text/html message takes the whole rest of the file as its HTML. Each line
                    ' is copied to the temp file when a rewrite is under way.
                    While MsgFile.Peek() <> -1

                        sBuffer = MsgFile.ReadLine()

                        If bTempFileOpen Then MgsFilePointer.WriteLine(sBuffer)

                        HTMLOfMessage &= sBuffer & vbCrLf

                    End While

                Case "plain"
                    ContentTransferEncoding = GetMimeSectionFieldFromBuffer(MessageHeader, "content-transfer-encoding:")
                    ContentTransferEncoding = ContentTransferEncoding.Trim

                    If LCase(ContentTransferEncoding) = "base64" Then bEncoded = True

                    If LCase(CurrentContentTransferEncoding) = "quoted-printable" Then bFoundQuoted = True

                    bNewLine = True

                    While MsgFile.Peek() <> -1

                        sBuffer = MsgFile.ReadLine()

                        ' Only the first body line is tested. A line starting with the escape
                        ' character followed by "$" sets BodyEncodingFormat to 1.
                        If bNewLine Then
                            If Left(sBuffer, 2) = Chr(27) & "$" Then
                                BodyEncodingFormat = 1
                            End If

                            bNewLine = False
                        End If

                        If bTempFileOpen Then MgsFilePointer.WriteLine(sBuffer)

                        'Add line to body of message
                        BodyOfMessage.Append(sBuffer & vbCrLf)

                    End While

                Case "multipart"

                    If LCase(CurrentContentTransferEncoding) = "quoted-printable" Then bHTMLFoundQuoted = True

                    'Get the boundary separator.
                    sBoundary = Common.GetValueFromString(GetHeaderItem(MessageHeader, "content-type"), "boundary", "=")

                    TransferEncoding = GetMimeSectionFieldFromBuffer(MessageHeader, "content-transfer-encoding:")
                    TransferEncoding = TransferEncoding.Trim

                    If TransferEncoding = "base64" Then bHTMLEncoded = True

                    iLineNo = 0
                    'skip leading enters
                    While MsgFile.Peek() <> -1
                        sBuffer = MsgFile.ReadLine()
                        If bTempFileOpen Then MgsFilePointer.WriteLine(sBuffer)
                        ' The preamble before the first boundary line is skipped. The test ignores
                        ' case and needs the boundary at the start of the line. Skipped lines are
                        ' still copied to the temp file, so the rewritten message keeps them.
                        If InStr(1, sBuffer, "--" & sBoundary, CompareMethod.Text) = 1 Then
                            Exit While
                        End If

                    End While

                    bContinue = False
                    ConsolidatedBoundary = sBoundary
                    LastTextFoundBoundary = sBoundary
                    bTextPlainFound = False
                    bTextHTMLFound = False
                    LastHTMLulFoundBoundary = ""
                    LastContentTypeFound = ""

                    ' Parts are read until a stop is requested after an attachment is reached with
                    ' a body already found, or until the file ends.
                    While bContinue = False And MsgFile.Peek() <> -1

                        sLine = ""
                        ContentType = ""
                        Disposition = ""
                        TransferEncoding = ""
                        ContentTypeLine = ""
                        CharSetResponse = ""
                        bInlineFound = False
                        lContentClass = 0

                        ' Holds the boundary in force before the call. Later parts are compared by
                        ' the boundary that enclosed them, to decide whether an HTML part is the
                        ' alternative of the plain part.
                        CurrentBoundary = ConsolidatedBoundary

                        ' Parse the next part of the multipart message
                        FindNextboundary(MsgFile, sLine, ContentType, Disposition, ConsolidatedBoundary, CharSetResponse, TransferEncoding, True, ContentTypeLine, _
                                                 bTempFileOpen, MgsFilePointer, Attachment, LastTextFoundBoundary, lContentClass)

                        ' Content class 1 and 2 are the only values given names. Any other value
                        ' leaves ContentClass as it was read from the header.
                        If lContentClass = 1 Then
                            ContentClass = "Appointment"
                        ElseIf lContentClass = 2 Then
                            ContentClass = "Appointment.Reply"
                        End If

                        If InStr(1, Disposition, "inline", vbTextCompare) > 0 Then bInlineFound = True

                        If Attachment = False Then

                            Select Case ContentType.Trim
                                Case "text/plain"

                                    ' Only append the plaintext to the body if we haven't got a body
                                    If BodyOfMessage.Length = 0 Then
                                        BodyOfMessage.Append(sLine)
                                        LastHTMLulFoundBoundary = CurrentBoundary
                                        bTextPlainFound = True

                                        If LCase(TransferEncoding) = "quoted-printable" Then bFoundQuoted = True
                                        If LCase(TransferEncoding) = "base64" Then bEncoded = True

                                        CharSet = CharSetResponse

                                    Else

                                        If bInlineFound Then
                                            ' append the message to the body

                                            If bEncoded = True Then

                                                ' Before another part is appended, a base64 body is
                                                ' decoded as a whole, so the joined text is not a
                                                ' mix of encoded and plain text.
                                                sDecodedBody = Common.GetDefaultFileReadEncoding().GetString(System.Convert.FromBase64String(BodyOfMessage.ToString))
                                                BodyOfMessage.Length = 0
                                                BodyOfMessage.Append(sDecodedBody)

                                                bEncoded = False

                                            End If

                                            ' If the body so far is QP and this part is not, the
                                            ' body is decoded now. Otherwise a QP part is decoded
                                            ' on its own before it is appended.
                                            If bFoundQuoted And LCase(TransferEncoding) <> "quoted-printable" Then
                                                sDecodedQPBody = PriraTo.QPDecode(BodyOfMessage.ToString, False)
                                                BodyOfMessage.Length = 0
                                                BodyOfMessage.Append(sDecodedQPBody)
                                                bFoundQuoted = False

                                            Else

                                                If LCase(TransferEncoding) = "quoted-printable" Then sLine = PriraTo.QPDecode(sLine, False)

                                            End If

                                            If LCase(TransferEncoding) = "base64" Then
                                                ' Each appended inline part follows a line of
                                                ' underscores between CRLFs. A base64 part is
                                                ' decoded with the default read encoding first.
                                                BodyOfMessage.Append(vbCrLf & "____________________" & vbCrLf & Common.GetDefaultFileReadEncoding().GetString(System.Convert.FromBase64String(sLine)))
                                            Else
                                                BodyOfMessage.Append(vbCrLf & "____________________" & vbCrLf & (sLine))
                                            End If

                                        End If

                                    End If
                                Case "text/html"

                                    ' With no plain body, HTML is always taken. With a plain body,
                                    ' HTML is taken only when it shares the plain part's boundary,
                                    ' or when the previous part was multipart/related and the last
                                    ' text boundary matches.
                                    If BodyOfMessage.Length > 0 Then

                                        If CurrentBoundary = LastHTMLulFoundBoundary Then
                                            bTakeHTMLPart = True
                                        Else
                                            If UCase(LastTextFoundBoundary) = UCase(LastHTMLulFoundBoundary) And LastContentTypeFound = "multipart/related" Then
                                                bTakeHTMLPart = True
                                            End If
                                        End If

                                    Else
                                        bTakeHTMLPart = True
                                    End If

                                    If bTakeHTMLPart Then

                                        ' The first HTML part taken sets the HTML encoding flags
                                        ' and the charset. Later inline HTML parts are appended
                                        ' after "<br><hr>" without being decoded.
                                        If HTMLOfMessage.Length = 0 Then

                                            HTMLOfMessage = sLine
                                            bTextPlainFound = True
                                            LastHTMLulFoundBoundary = CurrentBoundary

                                            If LCase(TransferEncoding) = "quoted-printable" Then bHTMLFoundQuoted = True
                                            If LCase(TransferEncoding) = "base64" Then bHTMLEncoded = True

                                            CharSet = CharSetResponse

                                        Else
                                            If bInlineFound Then
                                                ' append the message to the body
                                                HTMLOfMessage &= "<br><hr>" & sLine
                                            End If
                                        End If

                                    End If
                                Case Else

                                    ' A part of any other type becomes the body only when neither
                                    ' a plain nor an HTML body has been found.
                                    If (BodyOfMessage.Length = 0) And (Len(HTMLOfMessage) = 0) Then
                                        BodyOfMessage.Append(sLine)

                                        If LCase(TransferEncoding) = "quoted-printable" Then bFoundQuoted = True
                                        If LCase(TransferEncoding) = "base64" Then bHTMLEncoded = True

                                        CharSet = CharSetResponse

                                    End If

                            End Select
                        Else
                            ' Once a body has been found, stop reading at the first attachment part.
                            If BodyOfMessage.Length > 0 Or Len(HTMLOfMessage) > 0 Then bContinue = True
                        End If

                        ' Recorded for the next part's HTML test, which looks for
                        ' multipart/related as the previous type.
                        LastContentTypeFound = ContentType

                    End While

                    'This code will write any remaining lines to the temp file until the end of file is reached.
                    If bTempFileOpen Then
                        ' The loop can stop early at an attachment, so the rest of the file is
                        ' copied here to keep the rewritten message complete.
                        While MsgFile.Peek() <> -1
                            sBuffer = MsgFile.ReadLine()
                            MgsFilePointer.WriteLine(sBuffer)
                        End While

                    End If

                Case Else
                    bIgnoreLines = False
                    bInAttachment = False

                    'this is other type of part - read to start of text

                    If bAttachmentFound Then
                        bIgnoreLines = True
                        Attachment = True

                    Else
                        If LCase(CurrentContentType) Like "application/*" Then
                            Attachment = True
                            bIgnoreLines = True
                        Else
                            If LCase(CurrentContentType) Like "image/*" Then
                                Attachment = True
                                bIgnoreLines = True
                            End If
                        End If
                    End If

                    ' Timer returns seconds since midnight. Once the elapsed time passes the
                    ' configured limit, further lines of a non-attachment body are dropped.
                    Dim lMaxMessageTimer As Single = Common.GetMaxMessageCalcTime
                    Dim lStartMessageTimer As Single = Timer

                    While MsgFile.Peek() <> -1

                        sBuffer = MsgFile.ReadLine()

                        If bTempFileOpen Then
                            MgsFilePointer.WriteLine(sBuffer)
                        End If

                        If LCase(CurrentContentTransferEncoding) = "quoted-printable" Then

                            ' When the header's encoding is quoted-printable, each line is decoded
                            ' and converted using CharSet before the checks below.
                            sBuffer = LocalizeStringToUTFString(CharSet, QuotedPrintableDecode(sBuffer, False))

                        End If

                        ' A line starting "BEGIN " (any case) with a number in positions 7 to 9,
                        ' such as "begin 644 file.txt" in a uuencoded block, starts an embedded
                        ' attachment. Lines are dropped until a line starts with "END".
                        If Left$(UCase$(sBuffer), 6) = "BEGIN " Then
                            If IsNumeric(Mid$(sBuffer, 7, 3)) Then
                                bIgnoreLines = True
                                bInAttachment = True
                                Attachment = True
                            End If
                        Else
                            If bIgnoreLines Then
                            Else
                                'just add the lines until we need to anything..
                                BodyOfMessage.Append(sBuffer & vbCrLf)

                                If Attachment = False Then
                                    If Timer - lStartMessageTimer > lMaxMessageTimer Then
                                        On Error Resume Next
                                        Console.WriteLine("ME Webmail message read timeout. PO:" & Postoffice & " MB:" & UserName & " ID:" & MessageID, 1)
                                        bIgnoreLines = True
                                    End If
                                End If

                            End If

                            If bInAttachment Then

                                If UCase(Left(sBuffer, 3)) = "END" Then
                                    'we've found the end of the attachment..
                                    bIgnoreLines = False
                                End If
                            End If
                        End If
                    End While
            End Select

            ' The reader is closed here so that the original file is no longer held open when it
            ' is renamed below.
            MsgFile.Close()
            MsgFile = Nothing
            FileInfo = Nothing

            ' Did we do a rewrite of the file for dirty flag processing ????
            If bTempFileOpen Then

                ' Closing the writer flushes the rewritten copy before it takes the message's
                ' name.
                MgsFilePointer.Close()
                MgsFilePointer = Nothing

                'rename this file so that we can update the locks on it
                IO.File.Move(MessageFileName, LegacyMessageFileName)

                'Rename temp file back to original message filename
                IO.File.Move(TempFileName, MessageFileName)

                IO.File.Delete(LegacyMessageFileName)

                ' Either a dirty flag is raised for the whole folder, or the index cache entry for
                ' this message gets "+SEEN". Updated is set only on the dirty-flag path.
                If bUseDirtyFlag() Then

                    'Use the Dirty Flag
                    ErrorNumber = modStore.MakeFolderDirty(Postoffice, UserName, "", RelativeFolderPathEncoded)
                    Updated = True

                    If ErrorNumber <> 0 Then
                        LogAction(11, "MESSAGE_READ-ERROR", Postoffice, UserName, "Error " & ErrorNumber & " occurred when attempting to create a dirty folder notification flag:" & RelativeFolderPathEncoded & "\" & MessageID, 0, 0)
                    End If
                Else
                    'Update the Index cache to reflect that this message has now been read
                    modStore.UpdateIndexCache(Postoffice, UserName, Password, RelativeFolderPathEncoded, "ITEM-MOD", MessageID, "+SEEN", "WEBMAIL")
                End If

            End If

            ' Success is set before the body is formatted. Errors from this point on are skipped
            ' under Resume Next and do not change the result.
            GetMessage_Legacy = True
            sLastBuffer = BodyOfMessage.ToString

            'remove mime formatting that may occur in unencoded messages at the end of the first buffer

            If Right(sLastBuffer, 4) = vbCrLf & vbCrLf Then sLastBuffer = Left(sLastBuffer, Len(sLastBuffer) - 2)
            If Right(HTMLOfMessage, 4) = vbCrLf & vbCrLf Then HTMLOfMessage = Left(HTMLOfMessage, HTMLOfMessage.Length - 2)

            MessageCharSet = CharSet
            ' A non-empty X-ME-CHARSET value overrides the charset from Content-Type for every
            ' conversion below.
            If DisplayCharset.Length > 0 Then MessageCharSet = DisplayCharset

            ' There are three output modes: HTML display, which needs both HTMLMarkUpBody and
            ' HTMLFormattingEnabled; markup requested without formatting, which gives text with
            ' links or stripped HTML; and no markup, which gives the decoded raw text.
            If HTMLMarkUpBody Then

                If HTMLFormattingEnabled Then

                    If Len(HTMLOfMessage) = 0 Then

                        'if we have simple text or other formats other than html, this option needs to be turned on..

                        Dim bEncodeBase64 As Boolean = False

                        ' A base64 plain body is decoded as UTF-8 only when the charset is exactly
                        ' UTF-8, ignoring case. Any other charset uses the default file read
                        ' encoding.
                        If bEncoded Then

                            If CharSet.ToUpper = "UTF-8" Then
                                sLastBuffer = System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(sLastBuffer))
                            Else
                                sLastBuffer = Common.GetDefaultFileReadEncoding().GetString(System.Convert.FromBase64String(sLastBuffer))
                            End If

                            bEncodeBase64 = True
                        End If

                        If bFoundQuoted Then
                            ' With DecodeQuotedPrintable False, the QP text is kept as it is. It
                            ' is only converted to UTF-8 and has its links highlighted.
                            If DecodeQuotedPrintable = False Then
                                Me.Body = HilightLinks(Common.MakeUTF8ResponseString(Common.ConvertStringToByteArray(sLastBuffer, MessageCharSet), MessageCharSet), JavascriptAllowed)
                            Else
                                Me.Body = HilightLinks(Common.MakeUTF8ResponseString(modStrings.ConvertStringToByteArrayEx(PriraTo.QPDecode(sLastBuffer, False)), MessageCharSet), JavascriptAllowed)
                            End If

                        Else
                            If bEncodeBase64 Then
                                Me.Body = HilightLinks(Common.MakeUTF8ResponseString(Common.ConvertStringToByteArray(sLastBuffer, MessageCharSet), MessageCharSet), JavascriptAllowed)
                            Else
                                ' An unencoded body is turned into bytes with no charset, then
                                ' read as MessageCharSet. Base64 text already decoded to a string
                                ' uses MessageCharSet for both steps.
                                Me.Body = HilightLinks(Common.MakeUTF8ResponseString(Common.ConvertStringToByteArray(sLastBuffer, ""), MessageCharSet), JavascriptAllowed)
                            End If
                        End If

                    Else

                        Dim bEncodeBase64 As Boolean = False

                        If bHTMLEncoded Then

                            If CharSet.ToUpper = "UTF-8" Then
                                HTMLOfMessage = System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(HTMLOfMessage))
                            Else
                                HTMLOfMessage = Common.GetDefaultFileReadEncoding().GetString(System.Convert.FromBase64String(HTMLOfMessage))
                            End If

                            bEncodeBase64 = True

                        End If

                        ' With DecodeQuotedPrintable False, the HTML is only converted to UTF-8
                        ' and is not filtered.
                        If DecodeQuotedPrintable = False Then
                            Me.Body = Common.MakeUTF8ResponseString(Common.ConvertStringToByteArray(HTMLOfMessage, MessageCharSet), MessageCharSet)
                        Else

                            ' An empty base falls back to "default" and an empty language to "en".
                            ' Both are used to build the path of the compose form opened for mail
                            ' links.
                            If Len(CurrentBase) = 0 Then
                                sLanguageBase = "default"
                            Else
                                sLanguageBase = CurrentBase
                            End If

                            If Len(CurrentLanguage) = 0 Then
                                sLanguage = "en"
                            Else
                                sLanguage = CurrentLanguage
                            End If

                            ' The script call carries placeholder words (EmailAddress,
                            ' SubjectText, CCText, BCCText, BodyText) in its query string and
                            ' opens a 570 by 450 window. It is handed to FilterHTML as a template.
                            sMailToJS = "OpenNewWindow('" & ApplicationPath & "/" & sLanguageBase & "/lang/" & Common.GetBaseLangBranch(sLanguageBase, sLanguage) & "/Forms/MAI/" & GetEditorPage() & "?MsgTo=EmailAddress&MsgSubject=SubjectText&MsgCc=CCText&MsgBcc=BCCText&MsgBody=BodyText',570,450)"

                            ' HTML decoded here from base64 passes CharSet as the last argument.
                            ' HTML not decoded here passes an empty string instead.
                            If bEncodeBase64 Then
                                Me.Body = HTTPMessage.FilterHTML(HTMLOfMessage, bHTMLFoundQuoted, MessageID, RelativeFolderPathEncoded, MessageCharSet, gGetContentPagePath, sMailToJS, ReadOnlyMode, BlockRemoteImages, True, CharSet)
                            Else
                                Me.Body = HTTPMessage.FilterHTML(HTMLOfMessage, bHTMLFoundQuoted, MessageID, RelativeFolderPathEncoded, MessageCharSet, gGetContentPagePath, sMailToJS, ReadOnlyMode, BlockRemoteImages, True, "")
                            End If

                        End If

                    End If

                Else

                    ' The plain body is preferred unless it is empty or only a CRLF. In that case
                    ' the HTML body is reduced to text with StripTags.
                    If Len(sLastBuffer) > 0 And sLastBuffer <> vbCrLf Then

                        If bEncoded Then

                            If CharSet.ToUpper = "UTF-8" Then
                                sLastBuffer = System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(sLastBuffer))
                            Else
                                sLastBuffer = Common.GetDefaultFileReadEncoding().GetString(System.Convert.FromBase64String(sLastBuffer))
                            End If
                        End If

                        If bFoundQuoted Then

                            If DecodeQuotedPrintable = False Then
                                Me.Body = HilightLinks(Common.MakeUTF8ResponseString(Common.ConvertStringToByteArray(sLastBuffer, MessageCharSet), MessageCharSet), JavascriptAllowed)
                            Else
                                Me.Body = HilightLinks(Common.MakeUTF8ResponseString(modStrings.ConvertStringToByteArrayEx(PriraTo.QPDecode(sLastBuffer, False)), MessageCharSet), JavascriptAllowed)
                            End If

                        Else
                            Me.Body = HilightLinks(Common.MakeUTF8ResponseString(Common.ConvertStringToByteArray(sLastBuffer, MessageCharSet), MessageCharSet), JavascriptAllowed)
                        End If

                    Else

                        If Len(HTMLOfMessage) > 0 Then

                            If bHTMLEncoded Then
                                If CharSet.ToUpper = "UTF-8" Then
                                    HTMLOfMessage = System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(HTMLOfMessage))
                                Else
                                    HTMLOfMessage = Common.GetDefaultFileReadEncoding().GetString(System.Convert.FromBase64String(HTMLOfMessage))
                                End If
                            End If

                            ' ComposeMode passes True to StripTags for the compose view. Otherwise
                            ' False is passed. Both branches apply the same QP and charset
                            ' handling.
                            If ComposeMode Then
                                If bHTMLFoundQuoted Then
                                    If DecodeQuotedPrintable = False Then
                                        Me.Body = StripTags(Common.MakeUTF8ResponseString(Common.ConvertStringToByteArray(HTMLOfMessage, MessageCharSet), MessageCharSet), True)
                                    Else
                                        Me.Body = StripTags(Common.MakeUTF8ResponseString(modStrings.ConvertStringToByteArrayEx(PriraTo.QPDecode(HTMLOfMessage, False)), MessageCharSet), True)
                                    End If
                                Else
                                    Me.Body = StripTags(Common.MakeUTF8ResponseString(Common.ConvertStringToByteArray(HTMLOfMessage, MessageCharSet), MessageCharSet), True)
                                End If
                            Else

                                If bHTMLFoundQuoted Then
                                    If DecodeQuotedPrintable = False Then
                                        Me.Body = StripTags(Common.MakeUTF8ResponseString(Common.ConvertStringToByteArray(HTMLOfMessage, MessageCharSet), MessageCharSet), False)
                                    Else
                                        Me.Body = StripTags(Common.MakeUTF8ResponseString(modStrings.ConvertStringToByteArrayEx(PriraTo.QPDecode(HTMLOfMessage, False)), MessageCharSet), False)
                                    End If
                                Else
                                    Me.Body = StripTags(Common.MakeUTF8ResponseString(Common.ConvertStringToByteArray(HTMLOfMessage, MessageCharSet), MessageCharSet), False)
                                End If
                            End If

                        End If

                    End If
                End If
            Else

                ' Without markup, Body is the decoded text only. Base64 is always decoded. QP is
                ' decoded only when DecodeQuotedPrintable is True.
                If bEncoded Then

                    If CharSet.ToUpper = "UTF-8" Then
                        Me.Body = System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(sLastBuffer))
                    Else
                        Me.Body = Common.GetDefaultFileReadEncoding().GetString(System.Convert.FromBase64String(sLastBuffer))
                    End If

                Else

                    If bFoundQuoted Then

                        If DecodeQuotedPrintable = False Then
                            Me.Body = sLastBuffer
                        Else
                            Me.Body = Common.MakeUTF8ResponseString(modStrings.ConvertStringToByteArrayEx(PriraTo.QPDecode(sLastBuffer, False)), MessageCharSet)
                        End If

                    Else
                        Me.Body = sLastBuffer
                    End If

                End If

            End If

            ' The attachment list is filled only on request and only after the message file has
            ' been read.
            If FetchAttachmentList Then GetAttachments(True, False)
        Else

            'MsgFile not found, return false
            GetMessage_Legacy = False

        End If

        ' Keeps Body non-null for callers, including when the file was missing and nothing was
        ' assigned.
        If Body Is Nothing Then Body = ""

        LogAction(12, "COMPLETED-MESSAGE-READ", Postoffice, UserName, RelativeFolderPathEncoded & "\" & MessageID, 0, 0)

        Exit Function

' Reached only by errors raised while the GoTo handler is active. It logs the error text with the
' message path and returns False.
ErrorHandler:
        LogAction(11, "MESSAGE_READ-ERROR", Postoffice, UserName, Err.Description & ":" & RelativeFolderPathEncoded & "\" & MessageID, 0, 0)
        GetMessage_Legacy = False
    End Function

    ''' <summary>
    ''' GetFullPath resolves ".." and relative parts, and trailing separators are removed. The
    ''' candidate must then equal the base or start with the base plus a separator, ignoring case.
    ''' For example, with base "C:\PO\MAILROOT\bob", "C:\PO\MAILROOT\bobby" fails and
    ''' "C:\PO\MAILROOT\bob\..\alice" resolves outside and fails.
    ''' </summary>
    Private Shared Function IsPathWithinBase(ByVal BasePath As String, ByVal CandidatePath As String) As Boolean
        Dim sBase As String = IO.Path.GetFullPath(BasePath).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        Dim sCandidate As String = IO.Path.GetFullPath(CandidatePath).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        Return String.Equals(sCandidate, sBase, StringComparison.OrdinalIgnoreCase) OrElse _
            sCandidate.StartsWith(sBase & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The value of header Name (given with or without its colon) in a header block, folded lines joined, or "".</summary>
    Private Function GetHeaderItem(ByVal HeaderBlock As String, ByVal Name As String) As String
        If String.IsNullOrEmpty(HeaderBlock) OrElse String.IsNullOrEmpty(Name) Then Return ""
        ' The name is normalized to end with exactly one colon, so "date" and "date:" both search
        ' for "date:".
        Return modStrings.GetMimeSectionFieldFromBuffer(HeaderBlock, Name.TrimEnd(":"c) & ":")
    End Function

    ''' <summary>
    ''' The part of a header value before its first ";", trimmed ("text/plain; charset=x" gives
    ''' "text/plain"). With a Label (such as "content-id:"), that header is first taken from the block.
    ''' </summary>
    Private Function GetBaseHeaderItem(ByVal HeaderValue As String, ByVal Label As String) As String
        ' Without a Label, the given value is split directly, and a null value becomes "". With a
        ' Label, the header is first taken from the block, for example "content-id" from a part
        ' header.
        Dim sValue As String = If(String.IsNullOrEmpty(Label), If(HeaderValue, ""), GetHeaderItem(HeaderValue, Label))
        Return sValue.Split(";"c)(0).Trim()
    End Function

    Private Function IsTextBoundary(ByVal ContentType As String) As Boolean
        ' A null type counts as empty and gives False. The test trims first and ignores case, so "
        ' Text/HTML" gives True.
        Return If(ContentType, "").Trim().StartsWith("text/", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function IsMultiPartBoundary(ByVal ContentType As String) As Boolean
        ' Uses the same null, trim and case rules as the text test. For example,
        ' "Multipart/Related; type=x" gives True.
        Return If(ContentType, "").Trim().StartsWith("multipart/", StringComparison.OrdinalIgnoreCase)
    End Function

End Class
End Namespace
