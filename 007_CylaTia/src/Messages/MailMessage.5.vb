' Builds the XML fragment that describes one stored mail message for the web interface, and loads
' that message's headers from disk. GetMessageDetails resolves the message path under the user's
' mail root, reads the file size and copies header values into the properties that
' SerialiseProperties later reads, so loading must come first for those elements to appear.
' SerialiseProperties writes sender, recipient, date, attachment and body elements. Calendar items
' get an HTML summary and an embedded preview frame, while other messages get their body plus
' optional inline images from GetImageList. Both body paths also store the body in the session's
' "HTML_BODY" entry.
Imports System.IO
Imports System.Text
Imports PriraTo.TransferEncoding
Imports PriraTo.modStrings

Imports PriraTo.DAVLIB
Imports CylaTia.Appointments
Imports CylaTia.Administration

Namespace Messages

    Partial Public Class MailMessage
        Inherits CylaTia.MIME.MIMEMessage

        ' Public vars, available to the public.
        ' Untidy to do this, but a little bit faster

        Public Function SerialiseProperties(Optional ByVal sURI As String = Nothing, Optional ByVal GMT_Offset As Long = 0, Optional ByVal bSendBody As Boolean = False, Optional ByRef oSession As System.Web.SessionState.HttpSessionState = Nothing) As String
            ' Elements are appended in a fixed order with no enclosing root element, so the caller
            ' must wrap the returned string.
            Dim s As New StringBuilder
            s.Append(WriteElement("FOLDER", RelativeFolderPath, True, False))

            ' UseMIMELibrary switches between recipient objects rendered by the MIME base class
            ' and raw header strings that are decoded here by hand.
            If UseMIMELibrary Then

                If FromRecipient IsNot Nothing Then
                    ' FROM carries the encoded display name with the address, while FROM_ADDRESS
                    ' below carries only the bare address.
                    s.Append(WriteElement("FROM", FromRecipient.Render(MIME.Recipient.RecipientAddressFormat.DisplayNameAndAddressEncoded), True, False))
                End If

                Dim EnvelopeSender As String = MyBase.GetHeaderValue("X-Envelope-Sender")
                Dim FromAddress As String = ""
                If FromRecipient IsNot Nothing Then
                    FromAddress = FromRecipient.Render(MIME.Recipient.RecipientAddressFormat.AddressOnly)
                End If

                ' FROM_ADDRESS is left out entirely when the address renders empty.
                If String.IsNullOrEmpty(FromAddress) = False Then
                    s.Append(WriteElement("FROM_ADDRESS", FromAddress, True, False))
                End If
            Else

                If FromRecipients IsNot Nothing Then
                    ' Raw header path: decode MIME encoded-words, undo XML escaping, reduce to
                    ' alias form capped at MaximumRecipientsToRender, then turn backslash-quote
                    ' into a plain quote, so \"Smith\" becomes "Smith", before wrapping in CDATA.
                    s.Append("<FROM>" & CDATA(Replace(ExtractAddressAlias(MailMessages.UnEncodeXMLString(DecodeMIMEHeader(FromRecipients, "", False, False)), Me.MaximumRecipientsToRender), Chr(92) & Chr(34), Chr(34))) & "</FROM>")
                End If

                If FromRecipientsEmail IsNot Nothing Then
                    s.Append("<FROM_ADDRESS>" & CDATA(Replace(ExtractAddressAlias(MailMessages.UnEncodeXMLString(DecodeMIMEHeader(FromRecipientsEmail, "", False, False)), Me.MaximumRecipientsToRender), Chr(92) & Chr(34), Chr(34))) & "</FROM_ADDRESS>")
                End If

            End If


            ' Sensitivity is written only when nonzero, as a bare number without CDATA.
            If Sensitivity <> 0 Then
                s.Append("<SENSITIVITY>" & Sensitivity & "</SENSITIVITY>")
            End If

            If DispositionNotificationTo <> "" Then
                ' A value that starts with a space is skipped, so no RECEIPTTO element is written
                ' for it.
                If Left(DispositionNotificationTo, 1) <> " " Then
                    s.Append("<RECEIPTTO>" & CDATA(Replace(ExtractAddressAlias(MailMessages.UnEncodeXMLString(DecodeMIMEHeader(DispositionNotificationTo, "", False, False)), Me.MaximumRecipientsToRender), Chr(92) & Chr(34), Chr(34))) & "</RECEIPTTO>")
                End If
            End If

            ' TO, CC and BCC follow the same split, with the MIME path rendering display names and
            ' addresses unencoded, capped at MaximumRecipientsToRender.
            If UseMIMELibrary Then
                If MyBase.ToRecipients IsNot Nothing Then
                    s.Append("<TO>" & CDATA(MyBase.ToRecipients.Render(MIME.Recipient.RecipientAddressFormat.DisplayNameAndAddress, Me.MaximumRecipientsToRender)) & "</TO>")
                End If

                If MyBase.CCRecipients IsNot Nothing Then
                    s.Append("<CC>" & CDATA(MyBase.CCRecipients.Render(MIME.Recipient.RecipientAddressFormat.DisplayNameAndAddress, Me.MaximumRecipientsToRender)) & "</CC>")
                End If

                If MyBase.BCCRecipients IsNot Nothing Then
                    s.Append("<BCC>" & CDATA(MyBase.BCCRecipients.Render(MIME.Recipient.RecipientAddressFormat.DisplayNameAndAddress, Me.MaximumRecipientsToRender)) & "</BCC>")
                End If
            Else
                If ToRecipientsAlias IsNot Nothing Then
                    s.Append("<TO>" & CDATA(Replace(ExtractAddressAlias(MailMessages.UnEncodeXMLString(DecodeMIMEHeader(ToRecipientsAlias, "", False, False)), Me.MaximumRecipientsToRender), Chr(92) & Chr(34), Chr(34))) & "</TO>")
                End If

                If CCRecipients IsNot Nothing Then
                    s.Append("<CC>" & CDATA(Replace(ExtractAddressAlias(MailMessages.UnEncodeXMLString(DecodeMIMEHeader(CCRecipientsAlias, "", False, False)), Me.MaximumRecipientsToRender), Chr(92) & Chr(34), Chr(34))) & "</CC>")
                End If

                If BCCRecipients IsNot Nothing Then
                    s.Append("<BCC>" & CDATA(Replace(ExtractAddressAlias(MailMessages.UnEncodeXMLString(DecodeMIMEHeader(BCCRecipients, "", False, False)), Me.MaximumRecipientsToRender), Chr(92) & Chr(34), Chr(34))) & "</BCC>")
                End If
            End If

            If Subject IsNot Nothing Then
                s.Append(WriteElement("SUBJECT", MailMessages.UnEncodeXMLString(DecodeMIMEHeader(Subject, "", False, False)), True, True))
            End If

            ' LOCALDATE is written only when the Date header parses, and any error during
            ' conversion is discarded, so RECEIVED still carries the raw header text.
            If MessageDate IsNot Nothing Then
                Try
                    Dim dtHeaderDate As DateTime
                    If modTime.ParseMimeDate(MessageDate, dtHeaderDate) Then
                        ' GMT_Offset is in minutes and is replaced by the bias of the user's time
                        ' zone at the message date whenever a zone id exists.
                        Dim GMT_OffsetUsed As Long = GMT_Offset ' Retain default if one has not been explicitly set for a user
                        Dim sTimeZoneId As String = GetUserTimeZoneId()
                        If String.IsNullOrEmpty(sTimeZoneId) = False Then
                            GMT_OffsetUsed = modTimeZone.GetTimeZoneBias(sTimeZoneId, dtHeaderDate)
                        End If
                        ' The bias is subtracted, so a bias of -60 moves 10:00 to 11:00.
                        dtHeaderDate = dtHeaderDate.AddMinutes(-1 * GMT_OffsetUsed) ' Switch GMT offset
                        Dim cLanguage As New System.Globalization.CultureInfo(Localization.GetCultureCodeFromLangId(oSession("lang")))
                        ' Format "f" gives the long date with short time in the culture matching
                        ' the session language.
                        s.Append("<LOCALDATE>" & CDATA(dtHeaderDate.ToString("f", cLanguage)) & "</LOCALDATE>")
                    End If
                Catch ex As Exception

                End Try

                s.Append("<RECEIVED>" & CDATA(MessageDate) & "</RECEIVED>")
            End If


            ' The And here evaluates both operands, and the element appears only when list
            ' commands are enabled and the header was non-empty.
            If ListHeaderCommandsEnabled And String.IsNullOrEmpty(Me.UnsubscribeCommand) = False Then
                s.Append("<UNSUBSCRIBE>" & CDATA(Me.UnsubscribeCommand) & "</UNSUBSCRIBE>")
            End If

            If String.IsNullOrEmpty(ContentClass) = False Then
                s.Append("<CLASS>" & CDATA(ContentClass) & "</CLASS>")
            End If

            ' The ATTACHMENTS container is always opened and closed, even when the dataset is
            ' Nothing or row writing fails, so the output stays balanced.
            If Attachment Then
                s.Append("<ATTACHMENTS EXISTS=""1"">")

                Dim oDS As DataSet = Nothing
                ' Does not return Body Content to be Displayed into the user interface 
                oDS = GetAttachments(True, False)

                Try
                    If oDS IsNot Nothing Then
                        s.Append("<FOLDER>" & CDATA(RelativeFolderPath) & "</FOLDER>")
                        s.Append("<MESSAGEID>" & CDATA(MessageID) & "</MESSAGEID>")
                        Try
                            ' A failure while writing rows is logged, but the FOLDER and MESSAGEID
                            ' already appended stay in the output.
                            s.Append(WriteAttachmentRows(oDS.Tables(0), sURI))
                        Catch ex As Exception
                            LogException(ex)
                        End Try
                    End If

                Catch ex As Exception
                    LogException(ex)
                End Try

                s.Append("</ATTACHMENTS>")
            Else

                s.Append("<ATTACHMENTS EXISTS=""0""></ATTACHMENTS>")
            End If

            ' Treated as calendar when the content type is text/calendar in any case, or the class
            ' is Appointment, Appointment.Reply or starts with IPM.Schedule.
            If (UCase(HeaderContentType) = "TEXT/CALENDAR") OrElse ContentClass = "Appointment" OrElse ContentClass = "Appointment.Reply" OrElse ContentClass.StartsWith("IPM.Schedule") Then
                ' This is a calendar object
                Dim sCalendarData As String = GetFirstVCalendar()
                Dim sMethod As String = ""
                ' With no calendar text, METHOD stays empty and is still written as an empty
                ' attribute below.
                If sCalendarData.Length > 0 Then
                    sMethod = AppointmentItem.GetVCALPropVal(sCalendarData, "METHOD", 0, 0)
                End If

                Dim sBody As String = ""
                Dim sLocation As String
                Dim sDescription As String
                Dim sAttendee As String

                Dim bWriteDescription As Boolean = False

                sAttendee = AppointmentItem.GetVCALPropVal(sCalendarData, "ATTENDEE", 0, 0)
                sDescription = AppointmentItem.GetVCALPropertyValueAsUTF8(sCalendarData, "DESCRIPTION", "VALARM")
                sLocation = AppointmentItem.GetVCALPropertyValueAsUTF8(sCalendarData, "LOCATION", "")
                ' Undo iCalendar text escapes, newline, backslash and comma, before stripping tags
                ' from the notes.
                sDescription = sDescription.Replace("\n", vbCrLf)
                sDescription = sDescription.Replace("\\", "\")
                sDescription = sDescription.Replace("\,", ",")
                sDescription = StripTags(sDescription, True)


                ' Add an update to the display of the calendar item to show time as well
                Dim sDuration As String = AppointmentItem.GetVCALDurationSummary(sCalendarData, Me.Postoffice, Me.UserName)

                ' The template holds the $WHEN, $WHERE and $DESCRIPTION placeholders that are
                ' substituted into sBody further down; Where and Notes lines are added only when
                ' their values are present.
                Dim sHTMLString As String = "<span style=""font-family:Calibra,Helvetica;"">" & _
                                            "<span style=""color:#888888;"">When:</span> $WHEN" & _
                                            ""
                If String.IsNullOrEmpty(sLocation) = False Then
                    sHTMLString &= "<br /><span style=""color:#888888;"">Where:</span> $WHERE" & _
                    ""
                End If

                ' Notes needs real content: a description of only CRLFs, spaces and tabs collapses
                ' to length 0 and adds no Notes line.
                If String.IsNullOrEmpty(sDescription) = False AndAlso sDescription.Replace(vbCrLf, "").Replace(" ", "").Replace(vbTab, "").Length > 0 Then
                    sHTMLString &= "<br /><span style=""color:#888888;"">Notes:</span> $DESCRIPTION" & _
                    ""
                End If


                ' The separator line is appended whatever the description holds.
                sHTMLString &= "<br /><br />*~*~*~*~*~*~*~*~*~*"

                ' bWriteDescription is set only for a non-empty description that does not already
                ' contain the separator followed by two CRLFs, checked without regard to case.
                If String.IsNullOrEmpty(sDescription) Then
                    ' No description
                ElseIf InStr(sDescription, "*~*~*~*~*~*~*~*~*~*" & vbCrLf & vbCrLf, CompareMethod.Text) = 0 Then

                    bWriteDescription = True
                End If


                ' For a non-UTF-8 charset the text is re-decoded from bytes before HTML
                ' formatting; otherwise it is only formatted, and the location is converted
                ' whenever present.
                If String.IsNullOrEmpty(CharSet) = False AndAlso CharSet.ToLower <> "utf-8" Then
                    If bWriteDescription Then sDescription = HTMLFormatText(Common.MakeUTF8ResponseString(Common.ConvertStringToByteArray(sDescription, ""), CharSet))
                    If String.IsNullOrEmpty(sLocation) = False Then sLocation = HTMLFormatText(Common.MakeUTF8ResponseString(Common.ConvertStringToByteArray(sLocation, ""), CharSet))
                Else
                    ' conetent is utf-8 , therefore convert already !
                    If bWriteDescription Then sDescription = HTMLFormatText(sDescription)
                    If String.IsNullOrEmpty(sLocation) = False Then sLocation = HTMLFormatText(sLocation)
                End If


                ' The placeholders are replaced in turn; when bWriteDescription is False the
                ' description goes in without HTML formatting.
                sBody = sHTMLString.Replace("$WHEN", sDuration).Replace("$WHERE", sLocation).Replace("$DESCRIPTION", sDescription)
                If bWriteDescription Then sBody &= "<br /><br />"

                ' The original message body follows the summary after two line breaks.
                If Body IsNot Nothing Then
                    sBody &= "<br/><br/>" & Body
                End If

                ' QWebSmartClient can not display the appt Viewer, therefore hide the iFrame
                If UseQWSCalendar() = False Then

                    ' Create a control to inject into the email body, to display the HTML appointment view
                    Dim sAppointmentControl As String = ""
                    ' The preview frame is built only when this client mode is off and calendar
                    ' text exists.
                    Dim oVc As New PriraTo.DAVLIB.VCalendar()
                    Dim startDate As New PriraTo.DAVLIB.DateElements()


                    If sCalendarData.Length > 0 Then

                        ' Fetch the default time zone, to handle events with no Time Zone specified
                        Dim sTzId As String = ""
                        ' The mailbox's own time zone is looked up, and the Using block disposes
                        ' the Mailbox afterwards.
                        Using oMb As New Mailbox
                            oMb.Postoffice = Postoffice
                            oMb.MailboxName = UserName
                            sTzId = oMb.GetTimeZone
                        End Using

                        Dim sysTimeZone As InteropTimeZoneInfo = Nothing
                        sysTimeZone = modTimeZone.GetTimeZonebyID(sTzId)
                        ' Falls back to the machine's time zone, and sTzId then takes that zone's
                        ' display name.
                        If sysTimeZone Is Nothing Then
                            ' Use computer time zone if one is not found
                            sysTimeZone = modTimeZone.GetCurrentTimeZone
                            sTzId = sysTimeZone.DisplayName
                        End If


                        ' The calendar text is parsed into VEVENT sections, and the Master event
                        ' supplies the start and end below.
                        oVc.Load(sCalendarData)
                        oVc.ParseSections(True, False, "VEVENT")

                        Dim dtEnd As Date = Nothing

                        ' startDate is reused for DTEND further down, so after that parse its
                        ' IsAllDay reflects the end value when the URL is built.
                        AppointmentItem.ParseDate(startDate, oVc.Master, "DTSTART", oVc, True)

                        Dim iOffset As Integer = 0
                        Dim dtAdjusted As DateTime
                        Dim dtStartUTC As DateTime
                        ' Two steps: the event's own zone offset is applied, then the user zone's
                        ' UTC offset, taken at the current instant, is applied negated, so a zone
                        ' at +60 minutes passes -60.
                        iOffset = VCalendar.GetTimeZoneOffsetForDate(oVc, startDate.value, startDate.TimeZoneId)
                        dtAdjusted = modTime.ApplyTimeZoneOffsetToDate(startDate.value, "", iOffset)
                        dtStartUTC = modTime.ApplyTimeZoneOffsetToDate(dtAdjusted, "", sysTimeZone.GetUtcOffset(System.DateTime.Now.ToUniversalTime, DateTimeKind.Utc).TotalMinutes * -1)


                        AppointmentItem.ParseDate(startDate, oVc.Master, "DTEND", oVc, True)

                        iOffset = VCalendar.GetTimeZoneOffsetForDate(oVc, startDate.value, startDate.TimeZoneId)
                        dtAdjusted = modTime.ApplyTimeZoneOffsetToDate(startDate.value, "", iOffset)
                        dtEnd = modTime.ApplyTimeZoneOffsetToDate(dtAdjusted, "", sysTimeZone.GetUtcOffset(System.DateTime.Now.ToUniversalTime, DateTimeKind.Utc).TotalMinutes * -1)


                        ' With no session the language is empty and GetCalendarLocale gets an
                        ' empty string.
                        Dim sLanguage As String = If(oSession Is Nothing, "", CStr(oSession("lang")))
                        Dim sLocaleId As String = Localization.GetCalendarLocale(sLanguage, UserName, Postoffice)

                        ' Start and End use the pattern of eight date digits, a T and six time
                        ' digits; AllDay=1 is added only for all-day events, and LocaleId is
                        ' appended without encoding.
                        Dim sAppointmentPreviewUrl As String = "./forms/CAL/preview.htm?Start=" & System.Web.HttpUtility.HtmlEncode(dtStartUTC.ToString("yyyyMMddTHHmmss")) & "&End=" & System.Web.HttpUtility.HtmlEncode(dtEnd.ToString("yyyyMMddTHHmmss")) & IIf(startDate.IsAllDay, "&AllDay=1", "") & "&ID=" & System.Web.HttpUtility.HtmlEncode(MessageID) & "&Folder=" & System.Web.HttpUtility.HtmlEncode(RelativeFolderPath) & "&LocaleId=" & sLocaleId

                        ' Create the IFRAME that will host the appointment viewer
                        sAppointmentControl = "<iframe src=""" & sAppointmentPreviewUrl & """ frameborder=""0"" scrolling=""no"""
                        ' The frame fills the width and 70 percent of the height, with scrolling
                        ' turned off.
                        sAppointmentControl &= " allowtransparency=""true"""
                        sAppointmentControl &= " style =""overflow:hidden;height:70%;width:100%"" height=""70%"" width=""100%""></iframe>"


                        sBody &= sAppointmentControl
                    End If
                End If

                ' On the calendar path the session keeps the composed HTML summary, while the
                ' other path stores the raw Body.
                If oSession IsNot Nothing Then
                    oSession("HTML_BODY") = sBody
                End If

                Try
                    s.Append("<BODY>" & CDATA(sBody) & "</BODY>")

                    ' VCAL_APPOINTMENT is always written on the calendar path, even with an empty
                    ' METHOD; ATTENDEE is added only when found.
                    s.Append("<VCAL_APPOINTMENT METHOD='" & sMethod & "'>")
                    If sAttendee <> "" Then
                        s.Append("<ATTENDEE>" & PriraTo.TransferEncoding.CDATA(sAttendee) & "</ATTENDEE>")
                    End If

                    s.Append("</VCAL_APPOINTMENT>")


                Catch ex As Exception
                    ' An exception here is logged, and anything appended before it stays in the
                    ' output.
                    LogException(ex)
                End Try


            Else
                ' Include the pics as images appended in the body 
                Dim sImages As String = ""

                ' Inline images need the body requested, an attachment present, and the user
                ' option DisplayImagesInline set to 1, with 0 as its default.
                If bSendBody AndAlso Attachment Then
                    sImages = ""
                    Dim bDisplayImages As Boolean = Options.GetOptionValue("DisplayImagesInline", Postoffice, UserName, 0, "WebMail") = 1
                    If bDisplayImages Then

                        ' The flags passed here differ from the attachment listing above, so this
                        ' dataset is fetched separately.
                        Dim oImageDs As DataSet = GetAttachments(False, True)
                        sImages = GetImageList(oImageDs, "", "Forms/MAI/")

                    End If
                End If

                If bSendBody AndAlso Body IsNot Nothing Then
                    Try
                        ' The images are placed inside the same BODY element after the body, and
                        ' nothing is written when Body is Nothing, even if images were found.
                        s.Append(WriteElement("BODY", CStr(Body & sImages), True, True))
                    Catch ex As Exception
                        LogException(ex)
                    End Try

                End If

                If Not (oSession Is Nothing) Then
                    oSession("HTML_BODY") = Body
                End If
            End If

            Return s.ToString()
        End Function

        ''' <summary>
        ''' Walks the first table and renders JPEG, GIF, PNG and progressive JPEG rows as numbered
        ''' img tags, image1, image2 and so on; it returns an empty string when nothing qualifies.
        ''' </summary>
        Public Function GetImageList(ByVal oAttachmentsDS As DataSet, ByVal sURI As String, Optional ByVal RelativePrefix As String = "") As String
            Dim iImageCount As Integer
            Dim sHTML As String = ""

            ' A Nothing dataset or an empty first table yields an empty string.
            If oAttachmentsDS IsNot Nothing AndAlso oAttachmentsDS.Tables(0).Rows.Count > 0 Then
                For Each oRow As DataRow In oAttachmentsDS.Tables(0).Rows
                    Dim sContentType As String = LCase(oRow("ContentType").ToString())
                    If sContentType = "image/jpeg" OrElse sContentType = "image/gif" OrElse sContentType = "image/png" OrElse sContentType = "image/pjpeg" Then
                        ' Rows whose file name plus type name contain "<script" in any case, or
                        ' that have a ContentID, are skipped.
                        If InStr(oRow("ContentDepositionFileName") & oRow("ContentTypeName"), "<script", CompareMethod.Text) = 0 AndAlso Len(oRow("ContentID")) = 0 Then
                            iImageCount += 1
                            sHTML &= "<hr><center>"
                            ' sURI has spaces turned into plus signs and is joined directly before
                            ' "ID=", so it must be empty or end in a separator;
                            ' SerialiseProperties passes an empty string.
                            sHTML += "<img alt='" & System.Web.HttpUtility.HtmlEncode(CStr(oRow("ContentTypeName"))) & "' id=image" & iImageCount & " src=""" & RelativePrefix & "getcontent.aspx?" & Replace(sURI, " ", "+") & "ID=" & MessageID & "&FLD=" & System.Web.HttpUtility.UrlEncode(RelativeFolderPath) & "&CLOC=" & System.Web.HttpUtility.UrlEncode(oRow("ContentDepositionFileName")) & "&Seq=" & oRow("ContentCount") & """>"
                            sHTML += "<br><div class=ME_StandardText>" & System.Web.HttpUtility.HtmlEncode(oRow("ContentTypeName").ToString()) & "</div>"
                            sHTML &= "</center>"
                        End If
                    End If
                Next

                If iImageCount > 0 Then
                    ' A hidden form records the count, so three images give maximages value 3.
                    sHTML = sHTML & "<form name=imagecount method=post action=''><input type=hidden name=maximages value=" & iImageCount & "></form>"
                End If
            End If

            Return sHTML
        End Function

        ''' <summary>
        ''' Nothing is loaded or logged when the folder names fail validation.
        ''' </summary>
        Public Sub GetMessageDetails()
            If Not ValidFolderNames() Then
                Exit Sub
            End If

            CylaTia.modLogging.LogAction(7, "MESSAGE-GETDETAILS", Postoffice, UserName, RelativeFolderPathEncoded & "\" & MessageID, 0, 0)

            Dim sMessagePath As String
            ' An empty folder path means the Inbox; otherwise the encoded folder, which must begin
            ' with a backslash, sits directly after the user name.
            If Len(RelativeFolderPathEncoded) <= 0 Then
                sMessagePath = GetPostofficeRootPath() & "\MAILROOT\" & UserName & "\Inbox\" & MessageID
            Else
                sMessagePath = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPathEncoded & "\" & MessageID
            End If

            Clear()

            Try
                ' Any failure, such as the path being a directory or a length too large for CInt,
                ' is swallowed and leaves Size unassigned here.
                Dim oFile As New FileInfo(sMessagePath)
                Size = CInt(oFile.Length)
                oFile = Nothing
            Catch ex As Exception

            End Try

            Try
                ' The message is loaded as a directory, and properties are copied only on success;
                ' any exception is swallowed, so callers see them unset.
                If MyBase.Load(New DirectoryInfo(sMessagePath), True, False) Then
                    Importance = MyBase.GetHeaderValue("Importance")
                    ToRecipients = MyBase.GetHeaderValue("To")
                    CCRecipients = MyBase.GetHeaderValue("CC")
                    FromRecipients = MyBase.GetHeaderValue("From")
                    DispositionNotificationTo = GetAddressPart(MyBase.GetHeaderValue("Disposition-Notification-To"))
                    ' Attachment is True unless the lowercased Content-Type is exactly
                    ' "text/plain;", so "text/plain; charset=utf-8" still counts as having
                    ' attachments.
                    Attachment = Not (LCase(MyBase.GetHeaderValue("Content-Type")) = "text/plain;")
                    Subject = MyBase.GetHeaderValue("Subject")
                    FlagStatus = MyBase.GetHeaderValue("X-Read")
                    ContentClass = MyBase.GetHeaderValue("X-ME-Class")
                    MessageDate = MyBase.GetHeaderValue("Date")
                    UnsubscribeCommand = MyBase.GetHeaderValue("List-Unsubscribe")
                    Try
                        ' An empty or non-numeric X-Sensitivity makes CLng throw, which is ignored
                        ' and leaves Sensitivity unchanged.
                        Sensitivity = CLng(MyBase.GetHeaderValue("X-Sensitivity"))
                    Catch ex As Exception

                    End Try
                End If
            Catch ex As Exception

            End Try

            ' The completion entry is logged even when loading failed, but never after the early
            ' exit for invalid folders.
            CylaTia.modLogging.LogAction(12, "COMPLETED-MESSAGE-GETDETAILS", Postoffice, UserName, RelativeFolderPathEncoded & "\" & MessageID, 0, 0)
        End Sub

    End Class

End Namespace
