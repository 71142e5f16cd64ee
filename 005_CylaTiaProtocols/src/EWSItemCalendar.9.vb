#Region "Imports"

Imports System.IO
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports PriraTo.DAVLIB.Calendar
Imports CylaTia.Protocols.EWS
Imports CylaTia.Protocols.EWS.Validation
Imports CylaTia.Protocols.EWS.Services
Imports PriraTo.DAVLIB
Imports PriraTo.DAVLIB.VCalendar
Imports CylaTia.Protocols.DAV
Imports PriraTo.TransferEncoding
Imports CylaTia.Administration
Imports System.Reflection
Imports CylaTia.MIME
Imports CylaTia.Protocols.EWS.MethodResponses
Imports CylaTia.Protocols.EWS.MailItems
Imports PriraTo.Core.Helper
Imports CylaTia.Utilities.DateAndTime

#End Region

Partial Public Class EWSItemCalendar

#Region "Utility"

    ''' <summary>
    ''' Get HTML Summary of the appointment - used for message body
    ''' </summary>
    ''' <param name="oVCalendar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetEventSynopsis(ByVal oVCalendar As VCalendar) As String
        Dim Body As String = ""

        ' Without a calendar or a master event the body is only the fallback text pointing at
        ' the attachment.
        If (Not (oVCalendar) Is Nothing AndAlso Not (oVCalendar.Master) Is Nothing) Then
            Dim oOrganizer As VDataValue = oVCalendar.Master.GetValue("ORGANIZER")
            If (Not oOrganizer Is Nothing) Then Body &= WriteHTMLValuePair("Organiser", CylaTiaUtility.NormalizeEmailAddress(oOrganizer.Value))

            Dim oSubject As VDataValue = oVCalendar.Master.GetValue("SUBJECT")
            If (Not oSubject Is Nothing) Then Body &= WriteHTMLValuePair("Subject", oSubject.Value)

            Dim oAttendees As List(Of KeyValuePair(Of String, VDataValue)) = oVCalendar.Master.GetValuesMatching("ATTENDEE")
            If (Not oAttendees Is Nothing AndAlso oAttendees.LongCount > 0) Then
                Dim AttendeeList As String = ""
                For Each Attendee As KeyValuePair(Of String, VDataValue) In oAttendees
                    ' Commas go only between entries, so a single attendee gives no separator.
                    If String.IsNullOrEmpty(AttendeeList) = False Then AttendeeList &= ","
                    AttendeeList &= CylaTiaUtility.NormalizeEmailAddress(Attendee.Value.Value)
                Next
                Body &= WriteHTMLValuePair("Attendees", AttendeeList)
            End If

            ' A DTSTART that cannot be read only drops the When line; the rest of the summary
            ' is still built. The "f" format gives full date and short time in the current
            ' culture.
            Try
                Dim StartDate As Date
                StartDate = GetDateValue(oVCalendar.Master, "DTSTART", False, 0, Nothing)
                Body &= WriteHTMLValuePair("When", StartDate.ToString("f"))
            Catch ex As Exception

            End Try

            ' Same for DTEND: a failure drops only the Finish line.
            Try
                Dim EndDate As Date
                EndDate = GetDateValue(oVCalendar.Master, "DTEND", False, 0, Nothing)
                Body &= WriteHTMLValuePair("Finish", EndDate.ToString("f"))
            Catch ex As Exception

            End Try

            Dim oLocation As VDataValue = oVCalendar.Master.GetValue("LOCATION")
            If (Not oLocation Is Nothing) Then Body &= WriteHTMLValuePair("Location", oLocation.Value)

            Dim oNotes As VDataValue = oVCalendar.Master.GetValue("DESCRIPTION")
            ' Only DESCRIPTION is unescaped; the other values go into the HTML as stored.
            If (Not oNotes Is Nothing) Then Body &= WriteHTMLValuePair("Notes", VDataSection.UnEscapeVDataValue(oNotes.Value))
        Else
            EWSSOAPRequest.LogActivity("Please see attached calendar file for more information", Nothing, "", Nothing, 5)
            Body = "Please see attached calendar file for more information"
        End If

        Return Body
    End Function

#Region "Mail Request/Response"

    Public Shared Function DispatchVCalendar(ByVal oVcal As PriraTo.DAVLIB.VCalendar, ByVal oUser As EWSUser, ByVal lstRecipients As List(Of EmailAddressType), Optional ByVal sFrom As String = "", Optional ByVal sSubject As String = "", Optional ByVal sMethod As String = "REQUEST") As EWSItemMessage.SendStatus

        If oVcal Is Nothing Then
            EWSSOAPRequest.LogActivity("Missing VCalendar", oUser, "", Nothing, 5)
            Dim retStatus As New EWSItemMessage.SendStatus
            retStatus.Success = False

            Return retStatus
        End If

        ' Nothing removes METHOD, an empty string keeps whatever METHOD the calendar already
        ' has, and any other value is stored upper-cased.
        If sMethod Is Nothing Then
            oVcal.RemoveValue("METHOD")
        ElseIf Not String.IsNullOrEmpty(sMethod) Then
            oVcal.SetValue("METHOD", New VDataValue With {.Value = sMethod.ToUpper})
        End If

        Dim oMessage As New MessageType
        oMessage.From = New SingleRecipientType
        oMessage.From.Item = New EmailAddressType

        ' Without an explicit sender the mailbox's default sender is used; if that is empty
        ' too, nothing is sent and a failed status is returned.
        If (String.IsNullOrEmpty(sFrom)) Then sFrom = Mailbox.GetDefaultSender(oUser.GetPostoffice, oUser.GetMailboxName)
        If Not String.IsNullOrEmpty(sFrom) Then
            oMessage.From.Item.EmailAddress = sFrom
            ' lstRecipients must not be Nothing; an empty list ends below with No Recipients
            ' and a failed status.
            oMessage.ToRecipients = lstRecipients.ToArray

            If oMessage.ToRecipients.Count > 0 Then
                oMessage.MimeContent = New EWS.MimeContentType

                Dim oMIME As New CylaTia.MIME.MIMEMessage
                ' Add recipients to MIME
                EWSItemMessage.SetMIMERecipients(oMIME.ToRecipients, oMessage.ToRecipients)

                If String.IsNullOrEmpty(sSubject) Then
                    sSubject = "Meeting Request"
                End If
                oMIME.Subject = sSubject


                Dim Body As String = GetEventSynopsis(oVcal)
                oMIME.SetBodyHTML(Body)

                'set the from 
                oMIME.FromRecipient = New Recipient With {.EMailAddress = sFrom, .DisplayName = sFrom}

                oMIME.UID = Guid.NewGuid
                oMIME.SetDate(Now)

                ' The content type carries sMethod as passed, not upper-cased.
                oMIME.AddAttachment(System.Text.Encoding.UTF8.GetBytes(oVcal.Serialise(False, True)), "", "", "text/calendar;method=" & sMethod & ";component=vevent")

                ' Inserted at index 0 so the Received header comes before every header already
                ' on the message.
                oMIME.HeaderValues.Insert(0, New HeaderItem("Received", "from (" & EWSConfig.ReceivedIPAddress.Value & ") by " & Common.GetLocalDomainName() & " with CylaTia EWS; " & Common.FormatMailTime(Now())))
                oMessage.MimeContent.Value = EWSUtility.EncodeTo64(oMIME.SerialiseMessage)

                Dim FolderDetails As ItemPathDetailsType
                FolderDetails = New ItemPathDetailsType With {.Postoffice = oUser.GetPostoffice, .Mailbox = oUser.GetMailboxName}
                ' A copy of the dispatched message is stored in the sender's sent items
                ' folder.
                FolderDetails.RelativePath = "/sent items"

                Return EWSItemMessage.CreateMessage(oMessage, oUser, FolderDetails, True, True)
            Else
                EWSSOAPRequest.LogActivity("No Recipients", oUser, "", Nothing, 5)
                Dim retStatus As New EWSItemMessage.SendStatus
                retStatus.Success = False
                Return retStatus
            End If
        Else
            EWSSOAPRequest.LogActivity("No Sender", oUser, "", Nothing, 5)
            Dim retStatus As New EWSItemMessage.SendStatus
            retStatus.Success = False
            Return retStatus
        End If

    End Function

#End Region

#End Region


#Region "Store Read"
    ''' <summary>
    ''' returns UTC dates, based on importing EWS item - acts as 'Read'
    ''' </summary>
    ''' <param name="item"></param>
    ''' <param name="timeZoneInfo"></param>
    ''' <param name="IndexStartDate"></param>
    ''' <param name="IndexEndDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetIndexDates(ByVal item As CalendarItemType, ByVal timeZoneInfo As EWSItemBase.CalendarItemTimeZoneInfo, ByRef IndexStartDate As Date, ByRef IndexEndDate As Date) As Boolean
        ' Always returns True; the dates reach the caller only through the ByRef arguments.
        Dim result As Boolean = True

        ' All-day events ending exactly at midnight keep their times; other all-day events are
        ' shifted to local time using the start bias for both start and end.
        If (item.IsAllDayEvent) Then
            If item.End.Hour = 0 Then
                IndexStartDate = item.Start
                IndexEndDate = item.End
            Else
                IndexStartDate = AppoiontmentBiasInfo.ToLocalTime(item.Start, timeZoneInfo.StartTime.Bias)
                IndexEndDate = AppoiontmentBiasInfo.ToLocalTime(item.End, timeZoneInfo.StartTime.Bias)
            End If
        Else
            ' Only Local times are converted to UTC, with the start bias for both ends; Utc
            ' and Unspecified times are taken as they are. The end follows Start.Kind, not
            ' End.Kind.
            If item.Start.Kind = DateTimeKind.Local Then
                IndexStartDate = AppoiontmentBiasInfo.ToUniversalTime(item.Start, timeZoneInfo.StartTime.Bias)
            Else
                IndexStartDate = item.Start
            End If
            If item.Start.Kind = DateTimeKind.Local Then
                IndexEndDate = AppoiontmentBiasInfo.ToUniversalTime(item.End, timeZoneInfo.StartTime.Bias)
            Else
                IndexEndDate = item.End
            End If
        End If

        Return result
    End Function
#End Region


#Region "Store Creation"

    Public Shared Function CreateCylaTiaItem(ByRef item As CalendarItemType, _
                                                oStoreItem As StoreItem, ByRef pathDetails As ItemPathDetailsType, _
                                                Optional ByVal SendOptions As CalendarItemCreateOrDeleteOperationType = CalendarItemCreateOrDeleteOperationType.SendToNone, Optional ByVal sOrganiser As String = "") As Boolean
        Dim bError As Boolean = False

        'set fields value
        Dim UidGuid As String = StoreLibrary.getGUID
        ' must set the file name here because we are getting the UID - which needs to be same as the filename
        Dim msgFileName As String = UidGuid & ".CAL"
        pathDetails.FileName = msgFileName

        item.ItemClass = "IPM.Appointment"

#Region "CylaTia Properties"


        Dim IndexStartDate, IndexEndDate As Date

        ' All properties, the vCalendar and any dispatch happen only when CreateItem returns a
        ' positive value.
        If (oStoreItem.CreateItem(msgFileName) > 0) Then
            ' When the client sends no UID, the file name is used, so UID and file name match.
            If String.IsNullOrEmpty(item.UID) Then
                item.UID = msgFileName
            End If
            oStoreItem.SetProperty(pathDetails.FileName, "PR_BNP_AppointmentUID", item.UID)

            ' Location
            oStoreItem.SetProperty(pathDetails.FileName, "PR_LOCATION", EncodeMIMEHeader(item.Location))

            ' Sensitivity
            oStoreItem.SetProperty(msgFileName, "PR_SENSITIVITY", CInt(item.Sensitivity).ToString)

            ' Name order is TimeZone first, then StartTimeZone.Id, and only when both are
            ' empty the MeetingTimeZone name below.
            Dim TimeZoneName As String = ""
            If Not String.IsNullOrEmpty(item.TimeZone) Then
                TimeZoneName = item.TimeZone
            ElseIf Not item.StartTimeZone Is Nothing AndAlso Not String.IsNullOrEmpty(item.StartTimeZone.Id) Then
                TimeZoneName = item.StartTimeZone.Id
            End If

            ' A MeetingTimeZone only fills in a start or end zone that is missing; zones the
            ' client already sent are kept as they are.
            If (Not item.MeetingTimeZone Is Nothing) Then
                ' convert to start/end
                If String.IsNullOrEmpty(TimeZoneName) Then TimeZoneName = item.MeetingTimeZone.TimeZoneName
                If item.EndTimeZone Is Nothing Then
                    item.EndTimeZone = New TimeZoneDefinitionType
                    item.EndTimeZone.Id = item.MeetingTimeZone.TimeZoneName
                End If
                If item.StartTimeZone Is Nothing Then
                    item.StartTimeZone = New TimeZoneDefinitionType
                    item.StartTimeZone.Id = item.MeetingTimeZone.TimeZoneName
                End If
                ' null the meeting time zone so that the times are used directly from the xml
                item.MeetingTimeZone = Nothing
            End If
            ' The time zone info is built only after MeetingTimeZone has been folded into the
            ' start and end zones and cleared, so it reads those zones and not the meeting
            ' zone.
            Dim timeZoneInfo As New EWSItemBase.CalendarItemTimeZoneInfo(item, True)

            oStoreItem.SetProperty(msgFileName, "PR_BNP_AllDayEvent", item.IsAllDayEvent)


            ' Title
            oStoreItem.SetProperty(pathDetails.FileName, "PR_SUBJECT", EncodeMIMEHeader(item.Subject))

            GetIndexDates(item, timeZoneInfo, IndexStartDate, IndexEndDate)

            'indexed dates
            If item.MeetingTimeZone IsNot Nothing Then
                item.Start = IndexStartDate
                item.End = IndexEndDate
            End If
            If (item.StartSpecified) Then
                oStoreItem.SetProperty(msgFileName, "PR_START_DATE", IndexStartDate)
            End If

            If (item.EndSpecified) Then
                oStoreItem.SetProperty(msgFileName, "PR_END_DATE", IndexEndDate)
            End If

            ' TIMEZONE
            If Not String.IsNullOrEmpty(TimeZoneName) Then
                oStoreItem.SetProperty(msgFileName, "PR_START_DATE_TIMEZONE_NAME", TimeZoneName)
            End If

            If String.IsNullOrEmpty(item.UID) Then
                item.UID = msgFileName
            End If

            EWSItemBase.SetCylaTiaBodyProperty(oStoreItem, msgFileName, item.Body, True)
            oStoreItem.SetProperty(msgFileName, "PR_BNP_IsRecurring", item.IsRecurring)


            'OK this may seem a bit confusing!

            'The recurrence pattern will have a start date - this is date as shown by the user...so it may have a time of 5PM
            'That is all well and good if we are provide the start date as local time...because the time zone properties are used
            'in the CylaTia API when querying to correctly join the time zones

            'But - if we are providing UTC times this can cause some pretty funny results
            'This is because our UTC times do not match the time of the recurrence start date pattern...thus when generating recurrences
            'these *may* be excluded.

            'Solution = for appointments that are not all day the recurrence start date is set to the indexed start date
            'while the recurrence properties are written, and restored afterwards.
            If item.IsRecurring Then
                ' The original recurrence start is kept in oDt, so only the stored recurrence
                ' properties see the indexed start and the item leaves this block with its
                ' start unchanged.
                Dim oDt As Date = item.Recurrence.Item1.StartDate
                If item.IsAllDayEvent Then
                    If item.Recurrence.Item1.StartDate.Hour <> 0 Then
                        ' an all day appointment with a time
                    End If
                    item.Recurrence.Item1.StartDate = oDt
                Else
                    item.Recurrence.Item1.StartDate = IndexStartDate
                End If

                EWSItemBase.SetCylaTiaRecurrenceProperties(item.Recurrence.Item, item.Recurrence.Item1, oStoreItem, msgFileName, timeZoneInfo)
                ' Restoring here matters because GenerateVCALENDAR below receives this same
                ' item.
                item.Recurrence.Item1.StartDate = oDt
            End If
            ' Any organizer sent by the client is replaced by sOrganiser; with the empty
            ' default the address is empty, and the dispatch below then falls back to the
            ' mailbox's default sender.
            item.Organizer = New SingleRecipientType
            item.Organizer.Item = New EmailAddressType
            item.Organizer.Item.EmailAddress = sOrganiser

            'REMINDER - only set if the minutes are actually being sent - some clients (google calendar for example) set the ReminderIsSet
            'to true...even though it is set to 0 minutes!
            If item.ReminderIsSet AndAlso (Not item.ReminderMinutesBeforeStart Is Nothing AndAlso CDbl(item.ReminderMinutesBeforeStart) > 0) Then
                oStoreItem.SetProperty(msgFileName, "PR_BNP_ReminderMinutesBeforeStart", item.ReminderMinutesBeforeStart)
            End If
#End Region

#Region "vCalendar"

            Dim oVCalendar As New VCalendar

            ' The UID argument is UidGuid without the .CAL extension, while the stored UID
            ' property holds item.UID.
            If GenerateVCALENDAR(oVCalendar, item, UidGuid) Then
                'record the file
                oStoreItem.SetProperty(msgFileName, "PR_BNP_vCalendar", oVCalendar.Serialise(True, True))
            End If
#End Region

            'send appointment to attendees
            Select Case SendOptions
                ' Only SendToAllAndSaveCopy dispatches; every other option stores the item
                ' without mailing anyone.
                Case CalendarItemCreateOrDeleteOperationType.SendToAllAndSaveCopy
                    Dim Organiser As String = ""
                    If Not item.Organizer Is Nothing Then Organiser = item.Organizer.Item.EmailAddress
                    Dim oRecipients As List(Of EmailAddressType) = GetMeetingRecipients(item)
                    ' With no required or optional attendees nothing is sent and the
                    ' invitation status is left unset.
                    If Not oRecipients Is Nothing AndAlso oRecipients.Count > 0 Then
                        ' The sending user is built from the target path, so the message goes
                        ' out as the mailbox the item is stored in.
                        Dim dispatchResult As EWSItemMessage.SendStatus = DispatchVCalendar(oVCalendar, New EWSUser With {.Account = pathDetails.Postoffice, .UserName = pathDetails.Mailbox}, oRecipients, Organiser, item.Subject)
                        If SendOptions <> CalendarItemCreateOrDeleteOperationType.SendToNone Then SetInvitationStatus(oStoreItem, pathDetails.FileName, True)
                    End If
            End Select

            ' Save(1) returning anything but 0 counts as an error, so this function returns
            ' True on failure and False on success.
            bError = Not (oStoreItem.Save(1) = 0)
        End If

        ' The item id is set from the path even when CreateItem did not create the item.
        If (item.ItemId Is Nothing) Then item.ItemId = New ItemIdType()
        item.ItemId.Id = pathDetails.GetEncodedPath(True, "")

        Return bError
    End Function

#End Region


#Region "Utility - Meeting Recipients"

#Region "Get mail recipients"

    ''' <summary>
    ''' Populate the mail recipients (required & optional) from the Attendees type values
    ''' </summary>
    ''' <param name="item"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetMeetingRecipients(ByRef item As CalendarItemType) As List(Of EmailAddressType)
        ' Required come before optional; duplicates are kept and each mailbox is added as it
        ' is, including Nothing.
        Dim lstRecipients As New List(Of EmailAddressType)

        If Not item.RequiredAttendees Is Nothing Then
            Dim attendee As AttendeeType
            For Each attendee In item.RequiredAttendees
                lstRecipients.Add(attendee.Mailbox)
            Next
        End If

        If Not item.OptionalAttendees Is Nothing Then
            Dim attendee As AttendeeType
            For Each attendee In item.OptionalAttendees
                lstRecipients.Add(attendee.Mailbox)
            Next
        End If

        Return lstRecipients
    End Function

#End Region


#End Region

#Region "VCalendar"

    Public Shared Function GenerateVCALENDAR(ByRef oVcal As VCalendar, _
                                      ByRef item As CalendarItemType, ByVal ItemUID As String) As Boolean
        ' IsOk is never changed, so this always returns True.
        Dim IsOk As Boolean = True

        Dim TimeZoneInfo As EWSItemBase.CalendarItemTimeZoneInfo = New EWSItemBase.CalendarItemTimeZoneInfo(item, True)

        'VCALENDAR
        oVcal.SetValue("PRODID", "-//CylaTia//EWS 1.0//EN")
        oVcal.SetValue("VERSION", "2.0")

#Region "Outlook bug with CDO - VCALENDAR Timezones"
        'CDO cannot handle VCALENDAR timezones
        'Furthermore CDO/Events are inconsistant and searching for recurrences does not use the timezone to adjust returned dates
        'This is especially the case when the recurrence goes over date ranges (e.g. a weekly event called monday for 6 months)

        '1) here I add the from Timezone into the root vcalendar
        If (Not item.IsAllDayEvent AndAlso Not item.StartTimeZone Is Nothing) Then
            ' The VTIMEZONE is added before the VEVENT and only for timed events with a start
            ' time zone; all-day events carry none.
            Dim oVTimeZone As VDataSection = oVcal.AddSection("VTIMEZONE")
            'Set the TimeZone Values found in the XML to the Vcalendar File
            GenerateVTimeZone(oVTimeZone, item.StartTimeZone)
        End If
#End Region

        '2) vevent timezone (TZID=)
        oVcal.Master = oVcal.AddSection("VEVENT")
        ' DTSTAMP is set after SetVEventProperties and SetAlarm, so the UTC stamp replaces any
        ' DTSTAMP they may have set.
        SetVEventProperties(oVcal.Master, item, ItemUID, TimeZoneInfo.StartTime.TimeZoneId)
        EWSItemBase.SetAlarm(item, oVcal.Master, Nothing)

        ' We need to set dtstamp again in this object
        oVcal.Master.SetValue("DTSTAMP", PriraTo.DAVLIB.VDataUtility.FormatVDataDate(Date.UtcNow))

        Return IsOk
    End Function

#Region "ATTENDEES"

    ''' <summary>
    ''' Sets only the REQUIRED or OPTIONAL attendees (parameter)...not both at the same time
    ''' </summary>
    ''' <param name="vEvent"></param>
    ''' <param name="Attendees"></param>
    ''' <param name="Required"></param>
    ''' <returns></returns>
    ''' <remarks>Returns the number of attendees that were added</remarks>
    Public Shared Function SetAttendees(ByRef vEvent As VDataSection, _
                                        ByRef Attendees() As AttendeeType, _
                                       Optional ByVal Required As Boolean = False) As Integer
        Dim iCount As UInt32 = 0

        If Not Attendees Is Nothing Then

            Dim CNString As String
            Dim attendee As AttendeeType
            For Each attendee In Attendees

                ' The CN is quoted when a display name is present, otherwise the bare address
                ' is used.
                If Not attendee.Mailbox.Name Is Nothing AndAlso attendee.Mailbox.Name.Length > 0 Then
                    CNString = "CN=""" & attendee.Mailbox.Name & """"
                Else
                    CNString = "CN=" & attendee.Mailbox.EmailAddress
                End If

                If attendee.ResponseTypeSpecified Then
                    CNString &= GetPartStat(attendee.ResponseType)
                End If

                'OK lets prepare the attendee associated status
                ' ROLE=OPT-PARTICIPANT

                If Not attendee.Mailbox Is Nothing Then
                    ' Required attendees get RSVP=TRUE and no ROLE, which iCalendar reads as
                    ' the default required role; optional ones get ROLE=OPT-PARTICIPANT and no
                    ' RSVP.
                    If Required Then
                        vEvent.AddValue("ATTENDEE", New VDataValue With {.Attributes = CNString & ";RSVP=TRUE", .Value = "mailto:" & attendee.Mailbox.EmailAddress})
                    Else
                        vEvent.AddValue("ATTENDEE", New VDataValue With {.Attributes = CNString & ";ROLE=OPT-PARTICIPANT", .Value = "mailto:" & attendee.Mailbox.EmailAddress})
                    End If
                    ' Only attendees with a mailbox are counted, so the result can be lower
                    ' than the array length.
                    iCount += 1
                End If
            Next

        End If

        Return CInt(iCount)

    End Function

    ''' <summary>
    ''' Sets both the required and optional attendees....only one of the attendee types contains values
    ''' if an attendee value is not of type REQUIRED or OPTIONAL no value will be set
    ''' </summary>
    ''' <param name="vEvent"></param>
    ''' <param name="RequiredAttendees"></param>
    ''' <param name="OptionalAttendees"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SetAttendees(ByRef vEvent As VDataSection, _
                                        ByRef RequiredAttendees() As AttendeeType, _
                                        ByRef OptionalAttendees() As AttendeeType) As Integer
        ' Required attendees are added before optional ones, so their ATTENDEE lines come
        ' first; the result is the sum, for example 2 required and 1 optional give 3.
        Dim cRequired, cOptional As Integer

        ' Add required attendees
        cRequired = SetAttendees(vEvent, RequiredAttendees, True)

        ' Add optional attendees
        cOptional = SetAttendees(vEvent, OptionalAttendees, False)


        Return cRequired + cOptional
    End Function

    Public Shared Function SetAttendees(ByRef vEvent As VDataSection, _
                                        ByRef item As CalendarItemType) As Integer
        Return SetAttendees(vEvent, item.RequiredAttendees, item.OptionalAttendees)
    End Function
#End Region

#End Region
End Class
