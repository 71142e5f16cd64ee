' Extends the MIME message class with webmail operations on one stored message, located by
' Postoffice, UserName, folder path and MessageID. The Load and Save overloads either pass a given
' location to the base class or resolve the message's own file through GetMessageFilePath.
' GetAttachmentsJSList builds escaped HTML link fragments for embedding in script, and can add
' audio players when a license check and a registry option both allow it. Spam reporting and
' whitelisting read the Received header, append tab-separated lines to per-IP .TAB sink files, and
' move, copy or delete the message. SetProperty changes flags either straight in the index cache
' or through a store notification, depending on a commit mode read once from the registry and
' cached in IndexUpdateMode.
Imports System.Data.SqlClient
Imports CylaTia.MIME
Imports CylaTia.Administration

Imports PriraTo.DAVLIB


Namespace Messages

    Partial Public Class MailMessage
        Inherits CylaTia.MIME.MIMEMessage


        Private Const ForWriting As Short = 2
        Private Const ForReading As Short = 1
        Private Const ForAppending As Short = 8

        ''' <summary>
        ''' Postoffice, UserName and Password identify the mailbox that owns the message; they feed
        ''' the storage paths, the per-postoffice and per-user system options, the index cache
        ''' updates and the folder creation in ReportAsSpam.
        ''' </summary>
        Public Postoffice As String
        Public UserName As String
        Public Password As String
        ''' <summary>
        ''' Filled lazily by GetUserTimeZoneId; a caller may also preset it to skip the mailbox
        ''' lookup.
        ''' </summary>
        Public UserTimeZoneId As String

        ''' <summary>
        ''' Folder of the message relative to the mailbox root, for example "\Inbox" or
        ''' "\PUBLIC\Sales". ReportAsSpam uses it to build the on-disk path, and it is passed as the
        ''' folder to UpdateIndexCache and NotifyStoreOfChange.
        ''' </summary>
        Private RelativeFolderPathEncoded As String

        Private UseMIMELibrary As Boolean

        Public ToRecipients As String
        Public ToRecipientsAlias As String
        Public ToRecipientsEmail As String
        Public CCRecipients As String
        Public CCRecipientsAlias As String
        Public CCRecipientsEmail As String
        Public BCCRecipients As String
        Public FromRecipients As String
        Public FromRecipientsEmail As String
        Public FromRecipientsAlias As String
        Public ReplyTo As String
        Public DispositionNotificationTo As String
        Public EMailAddressMarkupPageURL As String
        Public Size As Integer
        Public Subject As String
        Public ContentClass As String
        Public MessageID As String
        Public Body As String
        Public Importance As String
        Public FlagStatus As String
        Public Attachment As Boolean
        Public MessageDate As String
        Public Received As String
        Public MarkAsRead As Integer
        Public Recipient As String
        Public Recipients As CylaTia.Messages.Message.MailRecipients
        Public MessageHeader As String
        Public ResolvedRecipients As String
        Public UnResolvedRecipients As String
        Public ReplyToEmail As String
        Public ReplyToCCEmail As String
        Public SaveToSentItems As Integer
        Public ComposeMode As Boolean
        Public CharSet As String
        Public ApplicationPath As String
        Public ClientIP As String
        Public ContentType As String
        Public TimezoneOffset As String
        Public HeaderContentType As String
        Public Updated As Boolean
        Public CurrentBase As String
        Public CurrentLanguage As String
        Public Sensitivity As Long
        Public DisplayCharset As String
        Public Priority As String
        Private HeadersForDelivery As Dictionary(Of String, String)
        Public gGetContentPagePath As String
        Public MIMEContentType As String
        Public MIMEBoundary As String
        Public MIMEVersion As String
        Public MIMECharset As String
        Public MIMETransferEncoding As String
        Public PostofficeRootPath As String
        Private marrLocalDomains As Object
        Private WrapLine As Integer
        Private _AttachmentExtension As String

        ''' <summary>
        ''' Looks up the zone only while the field is empty and a postoffice is set, then stores the
        ''' result so later calls return it directly. If Postoffice is empty, the current empty or
        ''' Nothing value is returned unchanged. If the mailbox itself returns an empty zone, the
        ''' next call repeats the lookup.
        ''' </summary>
        Public Function GetUserTimeZoneId() As String

            If (String.IsNullOrEmpty(UserTimeZoneId)) Then
                If (Not String.IsNullOrEmpty(Postoffice)) Then

                    Dim MB As New Mailbox()

                    MB.Postoffice = Postoffice
                    MB.MailboxName = UserName

                    UserTimeZoneId = MB.GetTimeZone()

                End If
            End If

            Return UserTimeZoneId

        End Function

        ''' <summary>
        ''' Plain wrapper over _MaximumRecipientsToRender with no range check; any integer,
        ''' including zero or a negative value, is stored as given.
        ''' </summary>
        Public Property MaximumRecipientsToRender() As Integer
            Get
                Return _MaximumRecipientsToRender
            End Get
            Set(ByVal value As Integer)
                _MaximumRecipientsToRender = value
            End Set
        End Property

        ''' <summary>
        ''' These Load overloads only forward to the base MIME loader; the overloads without a
        ''' location below find the message's own file first.
        ''' </summary>
        Public Overloads Function Load(ByVal MIMEContent As String) As Boolean
            Return MyBase.Load(MIMEContent)
        End Function

        Public Overloads Function Load(ByVal InputFile As System.IO.DirectoryInfo, ByVal bNormalise As Boolean, ByVal bHeadersOnly As Boolean, ByVal ReadBufferSize As Integer) As Boolean
            Return MyBase.Load(InputFile, bNormalise, bHeadersOnly, ReadBufferSize)
        End Function

        Public Overloads Function Load(ByVal InputFile As System.IO.DirectoryInfo, Optional ByVal bNormalise As Boolean = True, Optional ByVal bHeadersOnly As Boolean = False) As Boolean
            Return MyBase.Load(InputFile, bNormalise, bHeadersOnly)
        End Function


        ''' <summary>
        ''' The message file path comes from GetMessageFilePath, so the location fields must be set
        ''' before this call. The path is wrapped in a DirectoryInfo because that is the type the
        ''' base Load accepts.
        ''' </summary>
        Public Overloads Function Load(ByVal bNormalise As Boolean, ByVal bHeadersOnly As Boolean, ByVal ReadBufferSize As Integer) As Boolean

            Dim InputFile As String

            InputFile = GetMessageFilePath()

            Return MyBase.Load(New IO.DirectoryInfo(InputFile), bNormalise, bHeadersOnly, ReadBufferSize)

        End Function

        ''' <summary>
        ''' Same as the overload above, but lets the base class choose its default read buffer size.
        ''' </summary>
        Public Overloads Function Load(Optional ByVal bNormalise As Boolean = True, Optional ByVal bHeadersOnly As Boolean = False) As Boolean

            Dim InputFile As String

            InputFile = GetMessageFilePath()

            Return MyBase.Load(New IO.DirectoryInfo(InputFile), bNormalise, bHeadersOnly)
        End Function

        ''' <summary>
        ''' When a content ID is given, the data becomes an inline base64 part appended directly to
        ''' BoundaryList, and the method returns True without calling the base AddAttachment, so
        ''' sFileName and sDisplayName are ignored on that path. sContentID must not be Nothing,
        ''' because its Length is read first; the default "" selects the ordinary attachment path.
        ''' </summary>
        Public Overloads Function AddAttachment(ByRef arrData() As Byte, ByVal sFileName As String, Optional ByVal sDisplayName As String = Nothing, Optional ByVal sContentType As String = "application/octet-stream", Optional ByVal sContentID As String = "") As Boolean
            If (sContentID.Length > 0) Then
                Dim BoundaryContent As New CylaTia.MIME.MIMEBoundary()
                BoundaryContent.ContentId = sContentID
                BoundaryContent.SetDetails(sContentType, arrData, "base64", Nothing, "", "")
                CType(BoundaryList, List(Of CylaTia.MIME.MIMEBoundary)).Add(BoundaryContent)
                Return True
            End If
            Return MyBase.AddAttachment(arrData, sFileName, sDisplayName, sContentType)
        End Function

        Public Overloads Function Save(ByVal InputFile As System.IO.DirectoryInfo, Optional ByVal UpdateHeadersOnly As Boolean = False, Optional ByVal MIMEFormat As Long = 0) As Boolean
            Return MyBase.Save(InputFile, UpdateHeadersOnly, MIMEFormat)
        End Function

        ''' <summary>
        ''' Saves back to the message's own file, resolved the same way as in the parameterless
        ''' Load, so a Load followed by Save writes to the same location.
        ''' </summary>
        Public Overloads Function Save(Optional ByVal bHeadersOnly As Boolean = False, Optional ByVal MIMEFormat As Long = 0) As Boolean
            Dim InputFile As String
            InputFile = GetMessageFilePath()
            Return MyBase.Save(New IO.DirectoryInfo(InputFile), bHeadersOnly, MIMEFormat)
        End Function

        ''' <summary>
        ''' True only when the registry value is exactly 1; a missing value falls back to 0 and
        ''' gives False.
        ''' </summary>
        Public Shared Function ListHeaderCommandsEnabled() As Boolean
            Return (Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "List Header Commands Enabled", 0, "") = 1)
        End Function

        '<summary>
        'This property wraps the "list-id" and "list-unsubscribe" header.  It extracts the relevant URL from the command.
        '</summary>
        Private _UnsubscribeCommand As String

        ''' <summary>
        ''' Keeps only the target inside the first angle-bracket pair of the header value.
        ''' </summary>
        Public Property UnsubscribeCommand() As String
            Get
                Return _UnsubscribeCommand
            End Get
            Set(ByVal value As String)
                ' Trim is called on value directly, so assigning Nothing raises an exception
                ' instead of clearing the property.
                _UnsubscribeCommand = value.Trim()
                'Empty value is equivalent to setting to blank or null

                If (_UnsubscribeCommand.StartsWith("<") And _UnsubscribeCommand.IndexOf(">") > 0) Then
                    _UnsubscribeCommand = _UnsubscribeCommand.Substring(1, _UnsubscribeCommand.IndexOf(">") - 1)
                Else
                    _UnsubscribeCommand = Nothing
                End If

            End Set
        End Property

        ''' <summary>
        ''' The To, CC and Received parameters shadow the same-named fields. This instance adds only
        ''' its FromRecipientsEmail and Subject before delegating to the shared
        ''' MIMEMessage.GetReplyPrefix.
        ''' </summary>
        Public Function GetReplyPrefix(ByVal MsgFormat As String, ByVal FromRecipient As String, ByVal ToRecipients As String, ByVal CCRecipients As String, ByVal Received As String) As String
            Return MIMEMessage.GetReplyPrefix(MsgFormat, FromRecipient, FromRecipientsEmail, ToRecipients, CCRecipients, Received, Subject)
        End Function


        ''' <summary>
        ''' Cleared at the start of DeleteMessage, MoveMessage and MoveMessages; Err_Append adds
        ''' each error as a new CRLF-separated line.
        ''' </summary>
        Public ErrorData As String
        '<summary>
        'Controls whether the user agent renders HTML in the webmail interface
        '</summary>
        Public HTMLFormattingEnabled As Boolean


        ''' <summary>
        ''' Takes the text after the last dot and compares it to "MP3" ignoring case, so "song.Mp3"
        ''' gives True. With no dot, InStrRev returns 0 and Mid starts at 1, so a bare name "mp3"
        ''' also gives True.
        ''' </summary>
        Public Shared Function IsMP3Ext(ByVal Filename As String) As Boolean
            Dim Ext As String = ""
            Dim bRes As Boolean = False
            Ext = Mid(Filename, InStrRev(Filename, ".") + 1)
            If (Ext.ToUpper() = "MP3") Then bRes = True

            Return bRes
        End Function

        ''' <summary>
        ''' Returns a comma-separated run of attachment links whose quotes are written as \' and \",
        ''' so the result can sit inside a single-quoted JavaScript string. It returns "" when no
        ''' attachment data set can be obtained.
        ''' </summary>
        Public Function GetAttachmentsJSList(ByVal sBaseURL As String, ByRef oRequest As System.Web.HttpRequest) As String

            Dim attNum As Integer
            Dim oDR As System.Data.DataRow
            Dim bPlayerAdded As Boolean

            Dim bChromeJuiceBoxFix, bIsChrome As Boolean

            Dim sConstruction As String = ""

            Dim sURL As String = ""
            Dim strContentType As String = ""

            'get attachment html
            If (oDS_Attachments Is Nothing) Then
                ' The attachment data set is cached in oDS_Attachments, so later calls reuse the
                ' first result instead of reading the message again.
                oDS_Attachments = GetAttachments(True, False)
            End If

            If IsNothing(oDS_Attachments) Then
                Return ""
            End If

            Dim sURIEncoded As String = SessionValidation.ParseArgument(oRequest, "URI", SessionValidation.ArgumentShape.UnSecureString, "", True)

            ' When the request carries a URI argument, it goes first in the query string and ends
            ' with "&", so every link can continue directly with "MessageID=".
            If (Not String.IsNullOrEmpty(sURIEncoded)) Then
                sURL = sBaseURL & "/Mondo/lang/sys/Forms/MAI/GetAttachment.aspx?URI=" & sURIEncoded & "&"
            Else
                sURL = sBaseURL & "/Mondo/lang/sys/Forms/MAI/GetAttachment.aspx?"
            End If

            attNum = 0
            strContentType = ""
            bPlayerAdded = False

            'Chrome javascript functions fix.
            'IMPORTANT: Chrome javascript functions MUST be inserted in the web page instead of document writrite method
            bIsChrome = (Not oRequest.UserAgent Is Nothing) AndAlso oRequest.UserAgent.IndexOf("chrome", StringComparison.CurrentCultureIgnoreCase) >= 0
            ' Switches audio attachments between an inline audio element and a MEMP_Play link, and
            ' makes audio entries start on new lines instead of after ", ".
            bChromeJuiceBoxFix = bIsChrome

            For Each oDR In oDS_Attachments.Tables(0).Rows

                ' The separator goes before every entry except the first. It is also left out
                ' after an entry that ended with an inline player, because that entry already ends
                ' in line breaks.
                If (attNum > 0 AndAlso Not bPlayerAdded) Then
                    sConstruction = sConstruction & ", "
                End If

                bPlayerAdded = False

                Dim sEncodedRelativeFolderPath As String = System.Web.HttpUtility.UrlEncode(RelativeFolderPath)
                ' HttpUtility.UrlEncode leaves single quotes unencoded, so the quote replacements
                ' below are still needed to keep the href attribute, which is delimited by single
                ' quotes, intact.
                Dim sAttachmentFilenameEncoded As String = System.Web.HttpUtility.UrlEncode(oDR("ContentDepositionFileName"))

                strContentType = oDR("ContentType")

                Dim bIsAudioFile As Boolean = False

                'Accept "audio/mpeg" and "audio/mp3" for javascript implementation 
                'Mozilla Browsers don't support audio/mp3.
                If (strContentType = "audio/mpeg" Or strContentType = "audio/mp3") Then
                    bIsAudioFile = True
                ElseIf (strContentType = "application/octet-stream" AndAlso IsMP3Ext(sAttachmentFilenameEncoded)) Then
                    'Mozilla sometimes export mp3 files as an application/octet-stream
                    bIsAudioFile = True
                End If

                If (bIsAudioFile) Then
                    ' In the inline-player mode, the trailing ", " from the previous entry becomes
                    ' two line breaks, so "A, " turns into "A<br/><br/>" and the player block
                    ' starts on its own line.
                    If (bChromeJuiceBoxFix AndAlso sConstruction.EndsWith(", ")) Then
                        sConstruction = sConstruction.Substring(0, sConstruction.Length - 2)
                        sConstruction = sConstruction & "<br/><br/>"
                    End If
                End If

                ' The \' sequences are written literally, so the caller's JavaScript string
                ' decodes them to plain quotes around the href value.
                sConstruction = sConstruction & "<a href=\'" & sURL & "MessageID=" & Me.MessageID

                sConstruction = sConstruction & "&Folder=" & Replace(sEncodedRelativeFolderPath, "'", "%27")
                sConstruction = sConstruction & "&Filename=" & Replace(sAttachmentFilenameEncoded, "'", "%27")
                sConstruction = sConstruction & "&Seq=" & oDR("ContentCount") & "\'>"
                ' The display name is HTML-encoded for the page and then JavaScript-string-encoded
                ' for the enclosing script literal, in that order, so characters such as < and '
                ' survive both layers.
                sConstruction = sConstruction & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.HtmlEncode(Convert.ToString(oDR("ContentTypeName"))))

                sConstruction = sConstruction & "</a>"

                'MediaPlayer Controls Enabled
                Dim oLicensing As New CylaTia.Administration.Licensing

                ' A player is added only when the license check returns 1, the "Media Player
                ' Enabled" registry value is 1 (default 0), and the part was detected as audio.
                If (Administration.Licensing.GrantedLicense(13102) = 1) Then 'License.Cloud.MediaPlayer = 13102
                    If Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", _
                      "Media Player Enabled", 0, "") = 1 Then
                        If (bIsAudioFile) Then

                            Dim sMP3URL As String

                            sMP3URL = sURL & "MessageID=" & Me.MessageID

                            ' Unlike the href, quotes in this URL are replaced with backslash
                            ' sequences, because the URL ends up inside the audio src or the
                            ' single-quoted MEMP_Play argument rather than a plain attribute.
                            sMP3URL = sMP3URL & "&Folder=" & Replace(sEncodedRelativeFolderPath, "'", "\\'")
                            sMP3URL = sMP3URL & "&Filename=" & Replace(sAttachmentFilenameEncoded, "'", "\\'")
                            sMP3URL = sMP3URL & "&Seq=" & oDR("ContentCount")

                            If (bChromeJuiceBoxFix) Then
                                sConstruction = sConstruction & "<br/><br/>" & _
                                    "<audio src=\'" & sMP3URL & "\' controls=\'controls\' " & _
                                                            "style=\'width:280px;height:20px;\'></audio>" & _
                                                            "<br/><br/>"
                                ' Tells the next iteration to skip its ", " separator, since this
                                ' entry already closes with line breaks.
                                bPlayerAdded = True
                            Else
                                sConstruction = sConstruction & "<a href=\""javascript:MEMP_Play('" & sMP3URL & "');\"">" & " (Play)</a>"
                            End If

                        End If
                    End If

                End If

                ' attNum only separates the first entry from the rest; it is not part of the
                ' output.
                attNum = attNum + 1


            Next

            Return sConstruction
        End Function


        '/*************************************************************************/
        ' Routine:         DeleteMessage
        '
        ' Purpose:         Move message to delete items
        '
        ' Parameters:      None
        '
        ' Returns:         0 if operation succeeded,
        '                  definitive error code otherwise
        '
        '/*************************************************************************/
        Public Overloads Function DeleteMessage(ByVal bUseDeletedItems As Boolean, Optional ByVal bForcePermanent As Boolean = False) As Integer

            'initialise Error Data first
            ErrorData = ""
            ' Delegates to pvt_DeleteMessage; failures are reported through the return code and
            ' through ErrorData via Err_Append.
            Return pvt_DeleteMessage(bUseDeletedItems, bForcePermanent)

        End Function

        '/*************************************************************************/
        ' Routine:         MoveMessage
        '
        ' Purpose:         Move message to target folder
        '
        ' Parameters:      RelativeFolder - Target folder
        '
        ' Returns:         0 if operation succeeded,
        '                  definitive error code otherwise
        '
        '/*************************************************************************/
        Public Function MoveMessage(ByVal RelativeTargetFolder As String) As Integer

            'initialise Error Data first
            ErrorData = ""
            ' Single-message move; Nothing is passed where MoveMessages passes its result holder.
            Return pvt_MoveMessage(RelativeTargetFolder, Nothing)
        End Function


        ''' <summary>
        ''' Same move as MoveMessage, but ItemResult is passed ByRef so pvt_MoveMessage can fill in
        ''' per-item outcomes for the caller.
        ''' </summary>
        Public Function MoveMessages(ByVal TargetRelativeFolder As String, ByRef ItemResult As MoveItemsResult) As Integer

            'initialise Error Data first
            ErrorData = ""
            Return pvt_MoveMessage(TargetRelativeFolder, ItemResult)
        End Function

        ''' <summary>
        ''' Computes the outbound recipient policy once and caches it in mRecipientPolicy, where -1
        ''' marks "not yet computed". A registry mode other than 2 is used as the policy directly.
        ''' Mode 2 defers to the postoffice option "Outbound-Recipient-Policy", and then to the
        ''' user's option when the postoffice value is "2" or empty.
        ''' </summary>
        Public Function GetRecipientPolicy() As Long

            On Error Resume Next
            If mRecipientPolicy = -1 Then
                'Not initialised
                On Error Resume Next
                Dim lPolicy As Integer

                ' Under On Error Resume Next, a failed registry read leaves lPolicy at 0, so the
                ' cached policy becomes 0.
                lPolicy = CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Connectors\smtp", _
                            "Send Policy Validation Mode", 0, "")

                If lPolicy = 2 Then
                    'The default value is used - check for individual value
                    Dim sOption As String
                    sOption = Administration.SystemOption.GetSystemOption(1, _
                                Postoffice, "Outbound-Recipient-Policy", "", "", Nothing)
                    ' Example: postoffice option "" and user option "1" give 1. Postoffice "1"
                    ' gives 1 without checking the user. Postoffice "3", or user "2", gives 0.
                    If sOption = "1" Then
                        mRecipientPolicy = 1
                    ElseIf sOption = "2" Or sOption = "" Then
                        sOption = Administration.SystemOption.GetSystemOption(2, _
                                    Postoffice & "/" & UserName, _
                                    "Outbound-Recipient-Policy", "", "", Nothing)
                        If sOption = "1" Then
                            mRecipientPolicy = 1
                        Else
                            mRecipientPolicy = 0
                        End If
                    Else
                        mRecipientPolicy = 0
                    End If

                Else
                    mRecipientPolicy = lPolicy
                End If

            End If

            Return mRecipientPolicy

        End Function

        ''' <summary>
        ''' Example: code 5 with ItemID "abc" and description "busy" adds "Error code: 5 | Message
        ''' ID: abc - busy". Without an ItemID only "5 - busy" is added. Each entry goes on its own
        ''' line in ErrorData.
        ''' </summary>
        Private Function Err_Append(ByVal ErrorCode As Long, Optional ByVal ItemID As String = "", Optional ByVal Description As String = "") As Long

            Dim s As String
            s = CStr(ErrorCode)

            If ItemID.Length > 0 Then
                s = "Error code: " & s & " | Message ID: " & ItemID
            End If

            If Description <> "" Then
                s = s & " - " & Description
            End If

            If ErrorData = "" Then
                ErrorData = s
            Else
                ErrorData = ErrorData & vbCrLf & s
            End If

        End Function

        '<summary>
        'Determines if the machinery should use the dirty flag to write back changes
        '</summary>
        Private Function bUseDirtyFlag() As Boolean
            ' IndexUpdateMode 0 means not yet read. A registry "Index Commit Mode" of 4 caches 4
            ' and returns False, which makes SetProperty write flags directly to the index cache.
            ' Any other value caches 1 and returns True, which leaves the change to
            ' NotifyStoreOfChange.
            If (IndexUpdateMode = 0) Then
                'Use the DirtyFlag by default
                If (RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "Index Commit Mode", 0, "") = 4) Then
                    IndexUpdateMode = 4
                Else
                    IndexUpdateMode = 1
                End If
            End If
            If (IndexUpdateMode = 4) Then
                Return False
            End If
            Return True
        End Function

        '/*************************************************************************/
        ' Routine:         BlockToPostOfficeSinkFile
        '
        ' Purpose:         Block sender if not blocked already
        '
        ' Parameters:      [in] MessageSinkPath   - path to the message sink
        '
        ' Returns:         1 (always)
        '
        '/*************************************************************************/
        Public Function BlockToPostOfficeSinkFile(ByVal MessageInputFileName As String, ByVal Mailbox As String, ByVal Sender As String, ByVal Recipient As String) As Integer
            ' Opens the sink file for appending, creating it if needed. If opening fails,
            ' Err.Number is set, nothing is written, and 1 is still returned. Sender and Recipient
            ' do not affect the output.
            On Error Resume Next
            Dim objStreamWriter As IO.StreamWriter
            objStreamWriter = New IO.StreamWriter(MessageInputFileName, True, Common.GetDefaultFileWriteEncoding())


            If Err.Number = 0 Then
                ' The first field is the whole seconds from 1970-01-01 to the current time
                ' converted by LocalToUTC. It is followed by tab-separated "CLIENT", the mailbox
                ' name and this message's MessageID.
                objStreamWriter.WriteLine(CStr(DateDiff(DateInterval.Second, New System.DateTime(1970, 1, 1), CType(LocalToUTC(System.DateTime.Now), Date)) & Chr(9) & "CLIENT" & Chr(9) & Mailbox & Chr(9) & MessageID))
                objStreamWriter.Close()
            End If

            Return 1
        End Function

        '/*************************************************************************/
        ' Routine:         BlockToSystemSinkFile
        '
        ' Purpose:         Block sender if not blocked already
        '
        ' Parameters:      [in] MessageSinkPath   - path to the message sink
        '
        ' Returns:         1 (always)
        '
        '/*************************************************************************/
        Public Function BlockToSystemSinkFile(ByVal MessageInputFileName As String, ByVal Account As String, ByVal Sender As String, ByVal Recipient As String) As Integer
            ' Same append behaviour as BlockToPostOfficeSinkFile, but the line ends with the
            ' account and carries no MessageID.
            On Error Resume Next
            Dim objStreamWriter As IO.StreamWriter
            objStreamWriter = New IO.StreamWriter(MessageInputFileName, True, Common.GetDefaultFileWriteEncoding())

            If Err.Number = 0 Then
                ' Because the account is the last tab-separated field, HasBeenReported can detect
                ' an earlier report by searching for a tab followed by the account.
                objStreamWriter.WriteLine(CStr(DateDiff(DateInterval.Second, New System.DateTime(1970, 1, 1), CType(LocalToUTC(System.DateTime.Now), Date)) & Chr(9) & "CLIENT" & Chr(9) & Account))
                objStreamWriter.Close()
            End If

            Return 1
        End Function

        '/*************************************************************************/
        ' Routine:         HasBeenReported
        '
        ' Purpose:         Determines if an IP has been reported already
        '
        ' Parameters:      
        '
        ' Returns:         True file exists and given account has been reported
        '                  Else, returns false
        '
        '/*************************************************************************/
        Private Function HasBeenReported(ByVal MessageInputFileName As String, ByVal Account As String) As Boolean
            ' Reads the file line by line and stops at the first line containing a tab followed by
            ' Account, ignoring case. This method has no error handler of its own, so a file that
            ' cannot be opened raises the error to the caller.
            Dim objStreamReader As IO.StreamReader

            objStreamReader = New IO.StreamReader(MessageInputFileName, Common.GetDefaultFileReadEncoding())

            HasBeenReported = False

            Dim strTmp As String

            If Err.Number = 0 Then


                While objStreamReader.Peek <> -1
                    strTmp = objStreamReader.ReadLine()
                    If InStr(strTmp, vbTab & Account, CompareMethod.Text) Then
                        HasBeenReported = True
                        Exit While
                    End If

                End While

                objStreamReader.Close()
            End If

        End Function

        '/*************************************************************************/
        ' Routine:         RecordWhitelistedIP
        '
        ' Purpose:         Record whitelisted IP
        '
        ' Parameters:      
        '
        ' Returns:         0
        '
        '/*************************************************************************/
        Private Function RecordWhitelistedIP(ByVal IPAddress As String, ByVal Account As String, ByVal User As String, ByVal MessageID As String, Optional ByVal Sink As Integer = 3) As Integer

            ' Appends a whitelist line to "<sink root>\<IP>.TAB" under the root returned by
            ' MailboxBlacklist.GetSinkRootPath. Errors are skipped and the function returns 0.
            On Error Resume Next

            Dim szSinkFile As String


            szSinkFile = MailboxBlacklist.GetSinkRootPath(Sink, Account, User, "Whitelist", 1)
            szSinkFile = szSinkFile & "\" & IPAddress & ".TAB"


            ' The line written carries User as the mailbox field and this instance's MessageID.
            BlockToPostOfficeSinkFile(szSinkFile, User, "", "")

        End Function

        '/*************************************************************************/
        ' Routine:         RecordSpammingIP
        '
        ' Purpose:         Record spammer's IP
        '
        ' Parameters:      
        '
        ' Returns:         0
        '
        '/*************************************************************************/
        Private Function RecordSpammingIP(ByVal IPAddress As String, ByVal Account As String, ByVal User As String, ByVal MessageID As String) As Integer

            ' Writes two records under the registry "Configuration Directory". A per-postoffice
            ' record is always appended. A system-wide record is appended only if that account has
            ' not already been reported for the IP. Directories are created level by level before
            ' each file is written.
            On Error Resume Next

            Dim szPOP As String = CylaTia.Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Configuration Directory", "", "")
            Dim szSinkFile As String

            szSinkFile = szPOP & "\Postoffices\" & Account & "\Connections"
            Common.MakeDir(szSinkFile)

            szSinkFile = szSinkFile & "\Spam"
            Common.MakeDir(szSinkFile)


            szSinkFile = szSinkFile & "\" & IPAddress & ".TAB"


            BlockToPostOfficeSinkFile(szSinkFile, User, "", "")

            szSinkFile = szPOP & "\Connections"
            Common.MakeDir(szSinkFile)

            szSinkFile = szSinkFile & "\Spam"
            Common.MakeDir(szSinkFile)
            szSinkFile = szSinkFile & "\" & IPAddress & ".TAB"

            ' The system-wide file is keyed by IP alone, so this check stops repeated reports from
            ' the same postoffice from adding duplicate lines.
            If HasBeenReported(szSinkFile, Account) = False Then
                BlockToSystemSinkFile(szSinkFile, Account, "", "")
            End If

        End Function

        ''' <summary>
        ''' Copies the message file into the registry "Spam Directory", named by MessageID. When the
        ''' setting is empty, nothing is copied. The function returns 0 either way.
        ''' </summary>
        Private Function CopyToSpamRoot(ByVal MessageFile As String) As Integer
            Dim SpamDir As String, szTmp As String
            SpamDir = CylaTia.Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Spam Directory", "", "")
            If SpamDir <> "" Then
                Common.MakeDir((SpamDir))
                szTmp = SpamDir & "\" & MessageID
                FileCopy((MessageFile), (szTmp))

            End If

        End Function

        '/*************************************************************************/
        ' Routine:         Whitelist
        '
        ' Purpose:         Whitelist this message sender's IP
        '
        ' Parameters:      
        '
        ' Returns:         0
        '
        ' Notes:           Will only whitelist if a spam or non-spam action taken.
        '
        '/*************************************************************************/
        Public Function Whitelist(ByVal WhitelistStatus As Integer, Optional ByVal Mode As Integer = 0) As Integer
            ' Only WhitelistStatus 1 does anything, and only when the folder names are valid and
            ' GetMessageSummary succeeds; every path returns 0. Mode 0 whitelists the relaying IP
            ' taken from the Received header, and any other Mode whitelists the sender address.
            Dim IpString As String
            Dim Recpt As String
            Dim wl As Whitelist

            'Make sure folder names are valid first
            If Not ValidFolderNames() Then
                Exit Function
            End If

            Dim wlMode As Integer = WhitelistStatus

            Select Case wlMode
                Case 1 '1 is whitelist sender on action taken
                    If (GetMessageSummary()) Then

                        If Mode = 0 Then
                            IpString = GetHeaderField("Received")
                            ' The bracketed part of the Received header is used only when it has a
                            ' dot after its first character, which excludes empty or unbracketed
                            ' results.
                            Recpt = PriraTo.modStrings.GetSubString(IpString, "[", "]")
                            If Recpt.IndexOf(".") > 0 Then
                                RecordWhitelistedIP(Recpt, Postoffice, UserName, MessageID, 3)
                            End If
                        Else
                            ' Adds the sender's e-mail address as a whitelist entry with Mode 0
                            ' for this postoffice and user.
                            wl = New Whitelist
                            wl.Account = Postoffice
                            wl.User = UserName
                            wl.Mode = 0
                            wl.Value = FromRecipientsEmail
                            wl.Add()
                        End If

                    End If
            End Select

            Return 0
        End Function

  
        ''' <summary>
        ''' Action groups: 1 and 5 move the file into the SPAM mailbox's Reported folder. 3 and 6
        ''' copy the message to the spam root and delete it permanently. 4 and 7 only delete it. All
        ''' other values record the sending IP from the Received header. Values above 5 first copy
        ''' the message to "\Junk E-mail".
        ''' </summary>
        Public Function ReportAsSpam(ByVal SpamAction As Integer) As Integer
            '/*************************************************************************/
            ' Routine:         ReportAsSpam
            '
            ' Purpose:         Report this as spam or not spam
            '
            ' Parameters:      SpamOption - Option selected from the incoming control panel
            '
            ' Returns:         1 if the report was handled,
            '                  0 otherwise
            '
            ' Notes:           Won't break down if error occurs
            '
            '/*************************************************************************/

            Dim bReported As Integer

            bReported = 0

            Dim PreviousMessageFile As String

            Dim UserRoot As String

            'Make sure folder names are valid first
            If Not ValidFolderNames() Then
                Exit Function
            End If


            ' From here on, any failing step is skipped and the next one runs, so bReported can be
            ' 1 even if the rename, copy or delete did not succeed.
            On Error Resume Next

            ' Example: "\PUBLIC" maps to "<root>\PUBROOT". "\PUBLIC\Sales" maps through
            ' Mid(...,9), which skips the eight characters "\PUBLIC\", to "<root>\PUBROOT\Sales".
            ' Any other folder maps to "<root>\MAILROOT\<UserName><folder>".
            If InStr(1, RelativeFolderPathEncoded.ToUpperInvariant(), "\PUBLIC", CompareMethod.Binary) = 1 Then
                If RelativeFolderPathEncoded.ToUpperInvariant() = "\PUBLIC" Then
                    UserRoot = Me.GetPostofficeRootPath() & "\PUBROOT"
                Else
                    UserRoot = Me.GetPostofficeRootPath() & "\PUBROOT\" & Mid(RelativeFolderPathEncoded, 9)
                End If
            Else
                UserRoot = Me.GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPathEncoded
            End If

            'Path in source directory
            PreviousMessageFile = UserRoot & "\" & Me.MessageID


            ' The copy result is ignored, so a failed copy still lets the selected action run.
            If SpamAction > 5 Then
                If CopyMessage(Me.RelativeFolderPath, "\Junk E-mail", Me.MessageID) <> 1 Then
                    'Continue Anyway
                End If
            End If

            ' For the services, use the Action directly.
            Select Case SpamAction
                ' The SPAM mailbox folder and its Reported subfolder are created first so the file
                ' has somewhere to go. The message file is then renamed into it, and the store is
                ' told the item left the original folder.
                Case 1, 5 'REPORT AS SPAM OPTIONS
                    Dim RenameMessage As String
                    RenameMessage = Me.GetPostofficeRootPath() & "\MAILROOT\SPAM\Reported\" & MessageID

                    Dim oFolder As New CylaTia.Folders.MailFolder
                    CylaTia.Folders.MailFolder.CreateFolder((Postoffice), "SPAM", Password, "", "", "IPF.Note")
                    CylaTia.Folders.MailFolder.CreateFolder((Postoffice), "SPAM", Password, "/", "/Reported", "IPF.Note")

                    'Save message in SPAM/Reported user folder
                    Rename(PreviousMessageFile, RenameMessage)


                    NotifyStoreOfChange((Postoffice), UserName, RelativeFolderPathEncoded, MessageID, "ITEM-DEL")
                    bReported = 1
                ' The copy is taken before the permanent delete because it reads the file that the
                ' delete removes.
                Case 3, 6 'ADDRESS BLACKLIST
                    'Copy to "Spam"
                    CopyToSpamRoot(PreviousMessageFile)

                    'Delete message 
                    pvt_DeleteMessage(False, True)

                    bReported = 1
                Case 4, 7 'IP BLACKLIST
                    'Delete message 
                    pvt_DeleteMessage(False, True)
                    bReported = 1
                ' A message fetched by the POP retriever is only deleted, since its Received IP is
                ' not the sender's. A message relayed by the postoffice connector has its first
                ' header line dropped so that the next Received line is read instead.
                Case Else
                    If (GetMessageSummary()) Then
                        Dim IpString As String
                        Dim UntrustedMTAHost As String

                        IpString = GetHeaderField("Received")
                        UntrustedMTAHost = PriraTo.modStrings.GetSubString(IpString, "[", "]")
                        If (IpString.IndexOf("with CylaTia POP Retriever; ") > 0) Then


                            'Delete message 
                            pvt_DeleteMessage(False, True)


                            bReported = 1

                        Else

                            If (IpString.IndexOf("ith CylaTia Postoffice Connector; ") > 0) Then

                                ' If this was relayed from a Postoffice, we need to pull the next line
                                ' out of the header as that will have authenticated details of the host
                                ' machine, the IP address is repeatedly used by the host in the relay
                                ' but that is of no relevence to the spammer.
                                Dim strComparator As Long

                                ' IndexOf gives the 0-based position of CR, and Mid is 1-based, so
                                ' +3 starts just after the CRLF. Example: for "ab" CR LF "cd",
                                ' IndexOf is 2 and Mid from 5 yields "cd". MessageHeader is
                                ' changed in place for the rest of this object's life.
                                strComparator = Me.MessageHeader.IndexOf(vbCrLf)

                                If (strComparator > 0) Then
                                    Me.MessageHeader = Mid(Me.MessageHeader, strComparator + 3)
                                    IpString = GetHeaderField("Received")
                                    UntrustedMTAHost = PriraTo.modStrings.GetSubString(IpString, "[", "]")
                                Else
                                    ' For some reason the message is relayed and has no Received header
                                    ' so we ignore it completely.
                                    UntrustedMTAHost = ""
                                End If

                            End If

                            ' If no usable IP is found, nothing is recorded, the message is kept,
                            ' and 0 is returned.
                            If UntrustedMTAHost.IndexOf(".") > 0 Then

                                RecordSpammingIP(UntrustedMTAHost, Postoffice, UserName, MessageID)

                                'Delete message 
                                pvt_DeleteMessage(False, True)

                                bReported = 1
                            End If

                        End If
                    End If
            End Select

            Return bReported
        End Function

        ''' <summary>
        ''' Returns True exactly when ValidFolderNames fails; SetProperty uses this to refuse
        ''' changes.
        ''' </summary>
        Private Function IllegalProperties() As Boolean

            IllegalProperties = True

            'Make sure folder names are valid first
            If Not ValidFolderNames() Then
                Exit Function
            End If

            IllegalProperties = False
        End Function

        ''' <summary>
        ''' The registry value defaults to 1 when missing, so X-Read headers are added unless the
        ''' option is set to another value.
        ''' </summary>
        Private Function AddReadHeaders() As Boolean

            Dim ReadHeaders As Long

            ReadHeaders = CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Add Read Headers", 1, "")

            AddReadHeaders = CBool(ReadHeaders = 1)

        End Function

        '/*************************************************************************/
        ' Routine:         SetProperty
        '
        ' Purpose:         Set the 'read' status of this entry
        '
        ' Parameters:      PropertyName  -- Property Name,
        '                  PropertyValue --  PropertyValue Value
        ' Returns:         Index cache update count,
        '                  -2 if the properties are illegal
        '
        '/*************************************************************************/
        Public Function SetProperty(ByVal PropertyName As String, Optional ByVal PropertyValue As String = "", Optional ByVal DataType As Integer = 0) As Integer

            ' Property names are uppercased, so matching ignores case. In the commit mode that
            ' returns False from bUseDirtyFlag, the flag change goes straight to the index cache
            ' and its update count is returned. Otherwise NotifyStoreOfChange is called and 0 is
            ' returned. PropertyValue and DataType do not affect the result.
            Dim pProperty As String
            Dim nCount As Integer
            Dim UpdateStore As Boolean

            UpdateStore = True
            nCount = 0

            If Not IllegalProperties() Then

                'does property already exist.
                pProperty = UCase(PropertyName)

                Select Case pProperty
                    Case "READ"
                        ' READ and UNREAD also set X-Read to "1" or "0" in the message headers,
                        ' independent of the commit mode.
                        If AddReadHeaders() Then
                            AddHeader("X-Read", "1")
                        End If


                        If Not bUseDirtyFlag() Then
                            UpdateStore = False
                            nCount = modStore.UpdateIndexCache(Postoffice, UserName, Password, RelativeFolderPathEncoded, "ITEM-MOD", MessageID, "+SEEN", "WEBMAIL")
                        End If


                    Case "UNREAD"
                        If AddReadHeaders() Then
                            AddHeader("X-Read", "0")
                        End If

                        If Not bUseDirtyFlag() Then
                            UpdateStore = False
                            nCount = modStore.UpdateIndexCache(Postoffice, UserName, Password, RelativeFolderPathEncoded, "ITEM-MOD", MessageID, "-SEEN", "WEBMAIL")
                        End If

                    Case "FLAGGED"
                        If Not bUseDirtyFlag() Then
                            UpdateStore = False
                            nCount = modStore.UpdateIndexCache(Postoffice, UserName, Password, RelativeFolderPathEncoded, "ITEM-MOD", MessageID, "+FLAGGED", "WEBMAIL")
                        End If
                    Case "UNFLAGGED"
                        If Not bUseDirtyFlag() Then
                            UpdateStore = False
                            nCount = modStore.UpdateIndexCache(Postoffice, UserName, Password, RelativeFolderPathEncoded, "ITEM-MOD", MessageID, "-FLAGGED", "WEBMAIL")
                        End If

                    Case "DELETED"
                        If Not bUseDirtyFlag() Then
                            UpdateStore = False
                            nCount = modStore.UpdateIndexCache(Postoffice, UserName, Password, RelativeFolderPathEncoded, "ITEM-MOD", MessageID, "+DELETED", "WEBMAIL")
                        End If

                    Case "ANSWERED"
                        If Not bUseDirtyFlag() Then
                            UpdateStore = False
                            nCount = modStore.UpdateIndexCache(Postoffice, UserName, Password, RelativeFolderPathEncoded, "ITEM-MOD", MessageID, "+ANSWERED", "WEBMAIL")
                        End If

                    Case "$FORWARDED"
                        If Not bUseDirtyFlag() Then
                            UpdateStore = False
                            nCount = modStore.UpdateIndexCache(Postoffice, UserName, Password, RelativeFolderPathEncoded, "ITEM-MOD", MessageID, "+$Forwarded", "WEBMAIL")
                        End If

                    Case "UNDELETED"
                        If Not bUseDirtyFlag() Then
                            UpdateStore = False
                            nCount = modStore.UpdateIndexCache(Postoffice, UserName, Password, RelativeFolderPathEncoded, "ITEM-MOD", MessageID, "-DELETED", "WEBMAIL")
                        End If

                End Select

                ' Also runs for property names that match no case, so an unknown name still sends
                ' a store notification and returns 0.
                If UpdateStore Then
                    NotifyStoreOfChange()
                End If
            Else
                ' Signals that the folder names failed validation; no header or index change has
                ' been made.
                Return -2
            End If

            Return nCount


        End Function

        ''' <summary>
        ''' Filled on the first GetAttachmentsJSList call and reused by later calls on the same
        ''' instance.
        ''' </summary>
        Private oDS_Attachments As DataSet
    End Class

End Namespace
