' Reads stored mail messages from the post office folder tree and prepares them for display or
' download. GetMessage dispatches to GetMessage_MIME, which maps the folder to a disk path and
' loads the file through the base MIME class. It then runs ParseHeaders to fill display
' properties, uses GetBoundaryMeetingType to classify calendar parts, renders the body and lists
' attachments. When it sets the X-Read header, it saves the file back. GetMessageSource streams a
' raw message file as a download, and AddAttachments appends uploaded files to the loaded draft
' and saves it. Load must precede ParseHeaders, because ParseHeaders reads only from already
' loaded headers.
Option Strict Off
Imports System.IO
Imports CylaTia.Administration
Imports System.DirectoryServices
Imports CylaTia.MIME
Imports System.Web
Imports System.Linq
Imports PriraTo
Imports PriraTo.DAVLIB

Namespace Messages
#Region " MAILMESSAGE CLASS "

    Partial Public Class MailMessage
        Inherits Global.CylaTia.MIME.MIMEMessage


        ''' <summary>
        ''' Writes the raw message file to the response as a download. It returns False when
        ''' validation fails or the file does not exist, and True only after the content has been
        ''' written.
        ''' </summary>
        Public Function GetMessageSource(ByRef oResponse As HttpResponse, Optional ByVal ReadOnlyMode As Boolean = True) As Boolean

            Dim strFilePath As String
            ' The function value is still unset here, so Exit Function returns False before any
            ' path is built from the folder or message names.
            If Not ValidFolderNames() Then
                Exit Function
            End If

            If Not ValidMessageId(MessageID) Then
                Exit Function
            End If

            Dim strFolderPathOnly As String

            GetMessageSource = True

            ' InStr returning 1 means the upper-cased path begins with \PUBLIC, so folder-name
            ' case does not matter.
            If InStr(1, RelativeFolderPathEncoded.ToUpperInvariant, "\PUBLIC") = 1 Then
                If RelativeFolderPathEncoded.ToUpperInvariant = "\PUBLIC" Then

                    strFolderPathOnly = GetPostofficeRootPath() & "\PUBROOT"
                Else

                    ' Mid from position 9 skips the eight characters of "\PUBLIC\", so
                    ' "\PUBLIC\Sales\Team" maps to PUBROOT\Sales\Team.
                    strFolderPathOnly = GetPostofficeRootPath() & "\PUBROOT\" & Mid(RelativeFolderPathEncoded, 9)
                End If

                ' Public-folder messages clear MarkAsRead on this instance, so a later
                ' GetMessage_MIME call on the same object will not set X-Read.
                MarkAsRead = 0
            Else

                ' The relative path is appended straight after the user name, so it needs a
                ' leading separator to form a valid directory; unlike GetMessage_MIME, this method
                ' does not insert one.
                strFolderPathOnly = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPathEncoded
            End If

            strFilePath = strFolderPathOnly & "\" & MessageID

            ' When the file is missing, the response is left untouched and the method returns
            ' False.
            If System.IO.File.Exists(strFilePath) Then
                Dim oStream As StreamReader
                ' The same encoding is used to read the file and to encode the response, so the
                ' characters decoded here are written back with that encoding.
                oStream = New StreamReader(strFilePath, Common.GetDefaultFileReadEncoding)
                oResponse.ContentEncoding = Common.GetDefaultFileReadEncoding
                oResponse.ContentType = "application/binary"
                ' The attachment disposition makes the browser save the content instead of
                ' displaying it, using the message ID as the file name.
                oResponse.AddHeader("Content-Disposition", "attachment;filename=""" & MessageID & """")
                oResponse.Write(oStream.ReadToEnd)
                oStream.Close()
                oStream = Nothing
                Return True
            End If

            Return False

        End Function

        ''' <summary>
        ''' Chooses the parser from UseMIMELibrary. sTargetInstance reaches only the MIME path.
        ''' </summary>
        Public Function GetMessage( _
            Optional ByVal DecodeQuotedPrintable As Boolean = True, _
            Optional ByVal ReadOnlyMode As Boolean = True, _
            Optional ByVal FetchAttachmentList As Boolean = False, _
            Optional ByVal BuildReplyList As Boolean = True, _
            Optional ByVal JavascriptAllowed As Boolean = True, _
            Optional ByVal HTMLMarkUpBody As Boolean = True, _
            Optional ByVal BlockRemoteImages As Boolean = True, _
            Optional ByVal sTargetInstance As String = "" _
            ) As Boolean

            If UseMIMELibrary Then
                Return GetMessage_MIME(DecodeQuotedPrintable, ReadOnlyMode, FetchAttachmentList, BuildReplyList, JavascriptAllowed, HTMLMarkUpBody, BlockRemoteImages, sTargetInstance)
            Else
                Return GetMessage_Legacy(DecodeQuotedPrintable, ReadOnlyMode, FetchAttachmentList, BuildReplyList, JavascriptAllowed, HTMLMarkUpBody, True)
            End If
        End Function

        ''' <summary>
        ''' Checks are applied in order and a later match overwrites an earlier one. A method value
        ''' containing both REQUEST and REPLY therefore yields 2, and CANCEL is reported the same
        ''' way as a reply.
        ''' </summary>
        Private Function GetBoundaryMeetingType(ByRef oMIMEBoundary As MIME.MIMEBoundary) As Integer
            ' Returns 0 = not a meeting invite; 1 = meeting invite; 2 = meeting response
            Dim sHeaderValue As String
            Dim iReturnCode As Integer = 0

            sHeaderValue = oMIMEBoundary.GetHeaderValue("Content-Type", HeaderItem.EncodingType.None, False)
            If Not String.IsNullOrEmpty(sHeaderValue) Then
                If sHeaderValue.ToLower.Contains("text/calendar") Then ' Not invariant because values aren't system vars
                    Dim iTokenIdx As Integer
                    ' For a header such as "text/calendar; method=REQUEST", this returns REQUEST,
                    ' which gives code 1.
                    Dim sAttributeValue As String = HeaderItem.GetHeaderAttribute(sHeaderValue, "method")
                    If Not String.IsNullOrEmpty(sAttributeValue) Then
                        ' Substring match ignoring case, so any method value containing the token
                        ' counts.
                        iTokenIdx = sAttributeValue.IndexOf("REQUEST", StringComparison.InvariantCultureIgnoreCase)
                        If iTokenIdx >= 0 Then
                            iReturnCode = 1
                        End If

                        iTokenIdx = sAttributeValue.IndexOf("REPLY", StringComparison.InvariantCultureIgnoreCase)
                        If iTokenIdx >= 0 Then
                            iReturnCode = 2
                        End If
                        iTokenIdx = sAttributeValue.IndexOf("CANCEL", StringComparison.InvariantCultureIgnoreCase)
                        If iTokenIdx >= 0 Then
                            iReturnCode = 2
                        End If
                    End If
                End If
            End If

            Return iReturnCode

        End Function

        ''' <summary>
        ''' Rejects empty IDs, any "..", and both slash types, so the ID can only name a file
        ''' directly inside the resolved folder. "abc.eml" passes, while "..\abc" and "sub/abc"
        ''' fail.
        ''' </summary>
        Public Function ValidMessageId(ByVal sMessageId As String) As Boolean
            Dim bInvalid As Boolean = (String.IsNullOrEmpty(sMessageId)) OrElse (sMessageId.Contains("..")) OrElse (sMessageId.Contains("/")) OrElse sMessageId.Contains("\")

            Return Not bInvalid
        End Function

        ''' <summary>
        ''' Loads the current message, adds each uploaded file as an attachment, records the added
        ''' ones in lstAttachments, and saves. Failures surface as exceptions rather than a return
        ''' value, and a normal completion returns 1.
        ''' </summary>
        Public Function AddAttachments(ByRef oRequest As HttpRequest, ByRef lstAttachments As List(Of AttachmentDetails)) As Long
            Dim lSize As Long = 1
            Dim sMessagePath As String = String.Empty

            If ValidMessageId(MessageID) Then
                Dim sPath As String = GetMailRoot() & "\Drafts"
                Dim sStorePath As String = sPath & "\" & MessageID
                Dim bLoadSucceeded As Boolean


                ' Loading first means the new attachments are added to the message's existing
                ' content before the save below.
                bLoadSucceeded = Me.Load(True, False)

                Dim iFileCount As Integer = 0

                ' A request with no files at all is treated as an error instead of a no-op.
                If oRequest.Files.Count > 0 Then
                    Dim iFile As Integer
                    Dim bData As Byte()
                    Try
                        For iFile = 0 To oRequest.Files.Count - 1
                            bData = Nothing
                            ' Disposing the BinaryReader also closes the uploaded file's input
                            ' stream.
                            Using oBinaryReader As New IO.BinaryReader(oRequest.Files(iFile).InputStream)
                                ' GetFileName drops any client-side directory part, so a posted
                                ' name of "C:\docs\a.pdf" becomes "a.pdf".
                                Dim sAttName As String = System.IO.Path.GetFileName(oRequest.Files(iFile).FileName)
                                Dim sContentId As String
                                Dim sContentType As String
                                Dim sFilenameHeader As String
                                Dim lContentLength As Long

                                ' File inputs posted without a name are skipped, so an empty
                                ' upload slot adds nothing.
                                If Not String.IsNullOrEmpty(sAttName) Then
                                    bData = oBinaryReader.ReadBytes(oRequest.Files(iFile).ContentLength)
                                    ' The content ID and the filename header are both the UTF-8
                                    ' MIME-encoded file name, so each attachment is identified by
                                    ' its name.
                                    sContentId = PriraTo.TransferEncoding.EncodeMIMEHeader(sAttName, "UTF-8", False, False)
                                    sContentType = oRequest.Files(iFile).ContentType
                                    sFilenameHeader = PriraTo.TransferEncoding.EncodeMIMEHeader(sAttName, "UTF-8", False, False)

                                    If String.IsNullOrEmpty(sContentType) Then sContentType = "application/octet-stream"

                                    lContentLength = oRequest.Files(iFile).ContentLength

                                    ' Only attachments that AddAttachment accepts are reported
                                    ' back to the caller through lstAttachments.
                                    If Me.AddAttachment(bData, sContentId, sFilenameHeader, sContentType, "") Then
                                        lstAttachments.Add(New MailMessage.AttachmentDetails(sContentId, sAttName, sContentType))

                                    End If
                                End If
                            End Using
                        Next

                    Catch ex As Exception
                        ' Any failure while reading or adding uploads is replaced by this generic
                        ' message, and the original exception detail is not carried over.
                        Throw New Exception("Error extracting file data")
                    End Try

                    ' The message is saved once, after every file has been processed, so a failure
                    ' above leaves the stored message unchanged.
                    If Me.Save(False, 0) = False Then
                        Throw New Exception("Unable to save message")
                    End If
                Else
                    Throw New Exception("Could not decode any files from POST data")
                End If
            Else
                lSize = 0
                Throw New Exception("MessageId was not passed or was invalid")
            End If

            Return lSize
        End Function

        ''' <summary>
        ''' Copies header values from the loaded base message into this class's display properties.
        ''' It returns True unless an exception occurs, in which case properties set before the
        ''' failure keep their new values.
        ''' </summary>
        Private Function ParseHeaders(Optional ByVal BuildReplyList As Boolean = True) As Boolean
            Dim sBoundaryHeaderContentType As String
            Dim sHeaderValue As String
            ParseHeaders = True
            Try

                Me.MessageHeader = Me.HeadersContent
                ' Tabs left in folded header values are removed from the raw recipient strings.
                Me.Recipient = Replace(Me.GetHeaderValue("To", HeaderItem.EncodingType.None, False), vbTab, "")

                Me.CCRecipients = Replace(Me.GetHeaderValue("CC", HeaderItem.EncodingType.None, False), vbTab, "")
                Me.BCCRecipients = Replace(Me.GetHeaderValue("BCC", HeaderItem.EncodingType.None, False), vbTab, "")

                ' Subject is only filled when empty. GetMessage_MIME clears it before loading, so
                ' it is always rebuilt on that path.
                If String.IsNullOrEmpty(Me.Subject) Then
                    Me.Subject = PriraTo.TransferEncoding.DecodeMIMEHeader(Me.GetHeaderValue("Subject", HeaderItem.EncodingType.None, False), "", True, False)
                End If
                Me.FromRecipients = Me.GetHeaderValue("From", HeaderItem.EncodingType.None, False)
                Me.DisplayCharset = Me.GetHeaderValue("X-ME-CHARSET", HeaderItem.EncodingType.None, False)

                Try
                    ' A missing or non-numeric X-Sensitivity header results in 0.
                    If Not Long.TryParse(Me.GetHeaderValue("X-Sensitivity", HeaderItem.EncodingType.None, False), Me.Sensitivity) Then Me.Sensitivity = 0
                Catch ex As Exception
                End Try

                sHeaderValue = Me.GetHeaderValue("Disposition-Notification-To", HeaderItem.EncodingType.None, False)

                If Not String.IsNullOrEmpty(sHeaderValue) Then
                    Me.DispositionNotificationTo = GetAddressPart(GetAddressPart(Trim(sHeaderValue)))
                End If

                ' Do the dance to extract the content type from the parts
                Me.HeaderContentType = MyBase.ContentType
                ' Method and charset come from the top-level Content-Type header. For "text/plain;
                ' charset=iso-8859-1", CharSet becomes iso-8859-1, although GetMessage_MIME later
                ' overwrites CharSet from the base class.
                sBoundaryHeaderContentType = Me.GetHeaderValue("Content-Type", HeaderItem.EncodingType.None, False)
                If Not String.IsNullOrEmpty(sBoundaryHeaderContentType) Then
                    Me.HeaderContentTypeMethod = HeaderItem.GetHeaderAttribute(sBoundaryHeaderContentType, "method")
                    Me.CharSet = HeaderItem.GetHeaderAttribute(sBoundaryHeaderContentType, "charset")
                End If

                Me.MessageDate = Me.GetHeaderValue("Date", HeaderItem.EncodingType.None, False)
                UnsubscribeCommand = GetHeaderValue("List-Unsubscribe", HeaderItem.EncodingType.None, False)
                Me.MessageDate = Me.GetHeaderValue("Date", HeaderItem.EncodingType.None, False)
                ' Only the address part of Reply-To is kept. If it is empty, it falls back to the
                ' From address further down.
                Me.ReplyTo = GetAddressPart(Me.GetHeaderValue("reply-to", HeaderItem.EncodingType.None, False))
                Me.Importance = Me.GetHeaderValue("Importance", HeaderItem.EncodingType.None, False)

                Me.Attachment = MyBase.HasAttachments
                Me.FlagStatus = Me.GetHeaderValue("X-Read", HeaderItem.EncodingType.None, False)
                Me.ContentClass = Me.GetHeaderValue("X-ME-Class", HeaderItem.EncodingType.None, False)

                If Not MyBase.ToRecipients Is Nothing Then
                    Me.ToRecipients = MyBase.ToRecipients.Render(MIME.Recipient.RecipientAddressFormat.Full, -1, False, "UTF-8")

                Else
                    Me.ToRecipients = ""
                End If

                ' Alias and email renderings default to empty strings when there is no From
                ' recipient, so later code can concatenate them without null checks.
                If Not Me.FromRecipient Is Nothing Then

                    Me.FromRecipientsAlias = Me.FromRecipient.Render(MIME.Recipient.RecipientAddressFormat.AliasOnly, True, True)
                    Me.FromRecipientsEmail = Me.FromRecipient.Render(MIME.Recipient.RecipientAddressFormat.EMailOnly, False, "UTF-8")
                Else

                    Me.FromRecipientsAlias = ""
                    Me.FromRecipientsEmail = ""
                End If

                If Not MyBase.ToRecipients Is Nothing Then

                    Me.ToRecipientsAlias = MyBase.ToRecipients.Render(MIME.Recipient.RecipientAddressFormat.AliasOnly, -1, True, "UTF-8")
                    Me.ToRecipientsEmail = MyBase.ToRecipients.Render(MIME.Recipient.RecipientAddressFormat.EMailOnly, -1, False, "UTF-8")
                Else

                    Me.ToRecipientsAlias = ""
                    Me.ToRecipientsEmail = ""
                End If

                If Not MyBase.CCRecipients Is Nothing Then

                    Me.CCRecipientsAlias = MyBase.CCRecipients.Render(MIME.Recipient.RecipientAddressFormat.AliasOnly, -1, True, "UTF-8")
                    Me.CCRecipientsEmail = MyBase.CCRecipients.Render(MIME.Recipient.RecipientAddressFormat.EMailOnly, -1, False, "UTF-8")
                Else

                    Me.CCRecipientsAlias = ""
                    Me.CCRecipientsEmail = ""
                End If

                If BuildReplyList Then
                    Dim kys As String
                    Dim oRecipient As MIME.Recipient

                    ' The address map lists the mailbox's own addresses in "[SMTP:address]," form,
                    ' and the reply lists below are filtered against it.
                    kys = Common.GetMailboxAddressMaps(Me.Postoffice, Me.UserName)

                    If Not MyBase.ToRecipients Is Nothing Then
                        For Each oRecipient In MyBase.ToRecipients.Items()
                            ' A To recipient is kept only if its address is valid and does not
                            ' appear in the map. The text-mode comparison ignores case, so the
                            ' user's own addresses are excluded from the reply-all list.
                            If Common.ValidEmail(oRecipient.EMailAddress) And InStr(1, kys, "[SMTP:" & oRecipient.EMailAddress & "],", CompareMethod.Text) = 0 Then
                                ' Addresses are joined with ", " and appended to whatever
                                ' ReplyToEmail already holds.
                                If String.IsNullOrEmpty(Me.ReplyToEmail) Then
                                    Me.ReplyToEmail = oRecipient.EMailAddress
                                Else
                                    Me.ReplyToEmail = Me.ReplyToEmail & ", " & oRecipient.EMailAddress
                                End If
                            End If
                        Next
                    End If

                    If Not MyBase.CCRecipients Is Nothing Then
                        For Each oRecipient In MyBase.CCRecipients.Items()

                            ' Applies the same validity and own-address filter to CC recipients,
                            ' building the reply-all CC list.
                            If Common.ValidEmail(oRecipient.EMailAddress) And InStr(1, kys, "[SMTP:" & oRecipient.EMailAddress & "],", CompareMethod.Text) = 0 Then
                                If String.IsNullOrEmpty(Me.ReplyToCCEmail) Then
                                    Me.ReplyToCCEmail = oRecipient.EMailAddress
                                Else
                                    Me.ReplyToCCEmail = Me.ReplyToCCEmail & ", " & oRecipient.EMailAddress
                                End If
                            End If
                        Next
                    End If
                End If

                ' Without a Reply-To header, replies go to the sender's plain email address.
                If Len(Me.ReplyTo) = 0 Then Me.ReplyTo = Me.FromRecipientsEmail
                ' FromRecipients is replaced by the HTML-encoded display alias, overwriting the
                ' raw From header stored earlier.
                Me.FromRecipients = HTMLEncode(FromRecipientsAlias, False)


            Catch ex As Exception
                Return False
            End Try
        End Function


        ''' <summary>
        ''' Resolves the message path, loads and parses the file, then builds Body, ContentClass,
        ''' CharSet and the attachment list. It may also save the message back with X-Read set to 1.
        ''' It returns True only when the load succeeds.
        ''' </summary>
        Public Function GetMessage_MIME( _
            Optional ByVal DecodeQuotedPrintable As Boolean = True, _
            Optional ByVal ReadOnlyMode As Boolean = True, _
            Optional ByVal FetchAttachmentList As Boolean = False, _
            Optional ByVal BuildReplyList As Boolean = True, _
            Optional ByVal JavascriptAllowed As Boolean = True, _
            Optional ByVal HTMLMarkUpBody As Boolean = True, _
            Optional ByVal BlockRemoteImages As Boolean = True, _
            Optional ByVal sTargetInstance As String = "" _
            ) As Boolean

            Dim iMeetingMsgType As Integer
            Dim iHeaderMeetingStatus As Integer
            Dim sCharset As String

            Dim oSw As New Stopwatch
            oSw.Start()

            Dim strData As String
            Dim strFilePath As String
            Dim strBodyPart As String
            Dim sBase As String
            Dim sLanguage As String

            Dim oDT_Attachments As DataTable

            Dim bMarkMessageAsRead As Boolean

            ' Either validation failure returns False before any logging or file access.
            If Not ValidFolderNames() Then
                Exit Function
            End If

            If Not ValidMessageId(MessageID) Then
                Exit Function
            End If

            Updated = False
            ' A read is logged before the file is opened, so it is recorded even when the load
            ' later fails.
            modLogging.LogAction(CStr(5L), "MESSAGE-READ", Postoffice, UserName, RelativeFolderPathEncoded & "\" & MessageID, 0, 0)

            ' These values are cleared so nothing from a previously loaded message remains on this
            ' instance.
            DisplayCharset = ""
            MessageHeader = ""
            CharSet = ""
            Subject = ""
            Dim FolderNameRoot As String = ""

            ' Determine a root path to the message - allow for preceding backslash or forward slash in the folder location
            If RelativeFolderPathEncoded.Equals("\PUBLIC", StringComparison.InvariantCultureIgnoreCase) Or RelativeFolderPathEncoded.StartsWith("\PUBLIC\", StringComparison.InvariantCultureIgnoreCase) Then
                ' Only "\PUBLIC" or a path starting "\PUBLIC\" reaches this branch, so a folder
                ' name such as "\PUBLICX" is treated as a mailbox folder.
                If RelativeFolderPathEncoded.ToUpperInvariant = "\PUBLIC" Then
                    FolderNameRoot = GetPostofficeRootPath() & "\PUBROOT"
                Else
                    FolderNameRoot = GetPostofficeRootPath() & "\PUBROOT\" & Mid(RelativeFolderPathEncoded, 9)
                End If
            Else
                ' The "$FILEROOT" prefix is nine characters, so Mid from position 10 keeps the
                ' remainder: "$FILEROOT\Docs" maps to FILEROOT\<user>\Docs.
                If InStr(1, RelativeFolderPathEncoded.ToUpperInvariant, "$FILEROOT") = 1 Then
                    FolderNameRoot = GetPostofficeRootPath() & "\FILEROOT\" & UserName & Mid(RelativeFolderPathEncoded, 10)
                ElseIf (Not RelativeFolderPathEncoded.StartsWith("\")) And (Not RelativeFolderPathEncoded.StartsWith("/")) Then
                    ' A leading backslash is added to the property itself, so "Inbox" becomes
                    ' "\Inbox" for path building, for the later body rewrite and for the
                    ' completion log.
                    RelativeFolderPathEncoded = RelativeFolderPathEncoded.Insert(0, "\")
                    FolderNameRoot = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPathEncoded
                Else
                    FolderNameRoot = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPathEncoded
                End If
            End If

            strFilePath = FolderNameRoot & "\" & MessageID

            ' Paths of 260 characters or more skip loading entirely. In that case the method
            ' returns False, and Body only receives its empty default at the end.
            If strFilePath.Length < 260 Then
                Try
                    Dim oFI As FileInfo

                    ' Size is taken from the file on disk. Any error, such as a missing file,
                    ' leaves Size unchanged.
                    oFI = New FileInfo(strFilePath)
                    Me.Size = oFI.Length
                    oFI = Nothing
                Catch ex As Exception

                End Try

                ' When the load fails, parsing and rendering are skipped and the function value
                ' stays False.
                If MyBase.Load(New System.IO.DirectoryInfo(strFilePath), True, False) Then
                    ParseHeaders(BuildReplyList)

                    Dim strMarkMessageAsRead As String = GetHeaderValue("X-READ", HeaderItem.EncodingType.None, False)
                    ' When X-READ is already "1", a leading space is added to
                    ' DispositionNotificationTo, so an empty value becomes a single space.
                    If strMarkMessageAsRead = "1" Then
                        Me.DispositionNotificationTo = " " & Me.DispositionNotificationTo
                    End If

                    ' Let's see if we want to have the bit sent back immediately.
                    bMarkMessageAsRead = False
                    ' X-Read is set only when MarkAsRead is non-zero and the header is absent or
                    ' "0". The bMarkMessageAsRead flag makes the save below happen only on that
                    ' first read.
                    If Me.MarkAsRead <> 0 AndAlso (String.IsNullOrEmpty(strMarkMessageAsRead) Or strMarkMessageAsRead = "0") Then
                        bMarkMessageAsRead = True
                        SetHeaderValue("X-Read", "1", True, HeaderItem.EncodingType.None, "utf-8")
                    End If
                    iHeaderMeetingStatus = 0
                    ' The top-level part is checked first, then each boundary, and the last
                    ' non-zero result wins. A top-level invite (1) followed by a reply part (2)
                    ' ends as 2.
                    iMeetingMsgType = GetBoundaryMeetingType(MyBase.GetInstance)
                    ' Typically, the header identifier takes preference over the presence of a mime part
                    If iMeetingMsgType > 0 Then iHeaderMeetingStatus = iMeetingMsgType
                    For Each oBoundary As MIME.MIMEBoundary In BoundaryList
                        iMeetingMsgType = GetBoundaryMeetingType(oBoundary)
                        If iMeetingMsgType > 0 Then iHeaderMeetingStatus = iMeetingMsgType
                    Next

                    ' A detected meeting overrides the X-ME-Class value that ParseHeaders stored
                    ' in ContentClass.
                    If iHeaderMeetingStatus = 1 Then
                        Me.ContentClass = "Appointment"
                    ElseIf iHeaderMeetingStatus = 2 Then
                        Me.ContentClass = "Appointment.Reply"
                    End If

                    ' Retrieve the Charset. Precedence is defined as per email client web portal
                    strBodyPart = MyBase.GetHTMLBody(False, True)
                    ' The charset is read after GetHTMLBody, and "utf-8" is used when none is
                    ' found.
                    Me.CharSet = MyBase.CharSet
                    If String.IsNullOrEmpty(Me.CharSet) Then Me.CharSet = "utf-8"

                    sCharset = Me.CharSet

                    ' Is the charset defined in the portal?
                    If Not String.IsNullOrEmpty(Me.DisplayCharset) Then

                        ' The X-ME-CHARSET header value takes precedence. With a body charset of
                        ' iso-8859-1 and X-ME-CHARSET utf-8, the HTML is processed as utf-8.
                        sCharset = Me.DisplayCharset
                    End If

                    strData = sCharset

                    ' Missing base and language fall back to "default" and "en" for the compose
                    ' link.
                    If Len(Me.CurrentBase) = 0 Then
                        sBase = "default"
                    Else
                        sBase = Me.CurrentBase
                    End If

                    If Len(Me.CurrentLanguage) = 0 Then
                        sLanguage = "en"
                    Else
                        sLanguage = Me.CurrentLanguage
                    End If

                    ' Builds a client-side call that opens the compose form in a 600 by 500
                    ' window. The MsgTo, MsgSubject, MsgCc, MsgBcc and MsgBody values are literal
                    ' placeholder names passed on to the HTML rewrite.
                    Dim sClientNewComposePath As String = Me.ClientNewWindowFunction & "('" & ApplicationPath & "/" & sBase & "/lang/" & CylaTia.Common.GetBaseLangBranch(sBase, sLanguage) & "/Forms/MAI/" & GetEditorPage & "?MsgTo=EmailAddress&MsgSubject=SubjectText&MsgCc=CCText&MsgBcc=BCCText&MsgBody=BodyText',600,500)"

                    ' Three outcomes follow: rewritten HTML, text with highlighted links, or the
                    ' plain text unchanged when markup is not wanted.
                    If HTMLMarkUpBody Then
                        ' Append the body
                        If Me.HTMLFormattingEnabled Then
                            ' When a message has no HTML part, its text body is shown with links
                            ' highlighted, or an empty body if there is no text either.
                            If String.IsNullOrEmpty(strBodyPart) Then
                                ' Try to set the body to a text rendition of the same.
                                Dim sTextContent As String
                                sTextContent = MyBase.GetTextBody(True)
                                If String.IsNullOrEmpty(sTextContent) Then
                                    Body = ""
                                Else
                                    Body = HilightLinks(sTextContent, JavascriptAllowed)
                                End If

                            Else
                                ' HTML bodies always have scripts removed. Remote images are
                                ' blocked according to BlockRemoteImages, and links are rewritten
                                ' using the compose call built above.
                                Me.Body = HTTPMessage.RemoveScriptAndStyleTags(strBodyPart, Me.gGetContentPagePath, Me.MessageID, Me.RelativeFolderPathEncoded, sCharset, sClientNewComposePath, bReadOnlyMode:=ReadOnlyMode, bNoRemoteImages:=BlockRemoteImages, bRemoveScript:=True, sTargetInstance:=sTargetInstance)
                            End If
                        Else

                            Dim sTextContent As String
                            sTextContent = MyBase.GetTextBody(True)

                            Body = HilightLinks(sTextContent, JavascriptAllowed)
                        End If
                    Else
                        Dim sTextContent As String
                        sTextContent = MyBase.GetTextBody(True)
                        ' When HTMLMarkUpBody is False, the decoded text body is returned as is,
                        ' with no link highlighting.
                        Body = sTextContent
                    End If

                    If Me.Attachment Then
                        ' The attachment DataSet is rebuilt only for messages with attachments;
                        ' otherwise oDS_Attachments keeps whatever it already held.
                        Me.oDS_Attachments = New System.Data.DataSet("CylaTia")
                        oDT_Attachments = MyBase.ListAttachments(True, False)
                        ' The table is named "Folders" inside a DataSet named "CylaTia", and
                        ' consumers of this DataSet see those names.
                        oDT_Attachments.TableName = "Folders"
                        Me.oDS_Attachments.Tables.Add(oDT_Attachments)
                    End If

                    ' Success is set before the save, so a mark-as-read save does not change the
                    ' result.
                    GetMessage_MIME = True

                    If bMarkMessageAsRead Then
                        ' The file is written back to the same path only when X-Read was changed
                        ' above.
                        MyBase.Save(New System.IO.DirectoryInfo(strFilePath), True, 0)
                    End If
                End If

                ' Ensures Body is never Nothing after any attempt within the length check,
                ' including a failed load.
                If Body Is Nothing Then Body = ""

                oSw.Stop()

                ' Completion is logged whether or not the load succeeded, using the possibly
                ' adjusted folder path.
                modLogging.LogAction(CStr(12L), "COMPLETED-MESSAGE-READ", Postoffice, UserName, RelativeFolderPathEncoded & "\" & MessageID, 0, 0)

            End If
        End Function
    End Class

#End Region

End Namespace
