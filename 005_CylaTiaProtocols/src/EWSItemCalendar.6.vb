' Builds an EWS calendar item from a stored item by combining store properties with the item's
' stored vCalendar text. The vCalendar is re-serialised, returned as base64 MIME content, and
' parsed again to supply time zones, alarms, attendees, the organizer, recurrence and exception
' data. The time zone name comes from the store property, then from the master event's DTSTART,
' then from the mailbox default. The path's Instance field decides whether the result is a single
' item, a recurring master or an occurrence, and an occurrence becomes an exception when a
' matching exception section exists. Results go out through the ByRef item and occurenceInstance
' parameters, and failures are logged rather than thrown.
Imports System.IO
Imports PriraTo.DAVLIB
Imports CylaTia.Protocols.EWS
Imports CylaTia.Administration
Imports CylaTia.Appointments
Imports CylaTia.Enterprise.Store
Imports PriraTo.Core.Helper

Partial Public Class EWSItemCalendar

#Region " Store Item methods"

    ''' <summary>
    ''' Fills item, creating it when the caller passes Nothing, and for occurrences also fills
    ''' occurenceInstance. pathDetails.FileName keys every store property read. itemShape decides
    ''' which optional fields are marked specified and which extended properties are added.
    ''' bLoadAttachmentContent is passed on to the attachment loader, and oRequest is used only for
    ''' debug logging.
    ''' </summary>
    Public Shared Function SetCalendarItemPropertiesFromStore( _
    ByRef item As CalendarItemType, _
            ByRef occurenceInstance As OccurrenceInfoType, _
            ByVal oStoreItem As StoreItem, _
            ByVal pathDetails As ItemPathDetailsType, _
            ByVal itemShape As ItemResponseShapeType, _
            Optional ByVal bLoadAttachmentContent As Boolean = False, _
            Optional ByVal oRequest As EWSSOAPRequest = Nothing _
            ) As Boolean
        ' bResult is not changed anywhere below, so the caller gets True even when the outer Catch
        ' logs an exception and the item is only partly filled.
        Dim bResult As Boolean = True
        ' Every GetProperty call below uses this file name as its key, so the properties all come
        ' from the same stored item.
        Dim sFileName As String = pathDetails.FileName
        Try

            ' A caller-supplied item is reused, and the fields set below overwrite its earlier
            ' values.
            If item Is Nothing Then
                item = New CalendarItemType
            End If

            ' The property only decides whether a vCalendar exists. The text actually returned is
            ' loaded through TryGetVCalendar from the path details, not taken from this property
            ' value.
            Dim sVCalendar As String = oStoreItem.GetProperty(sFileName, "PR_BNP_vCalendar")
            If Not String.IsNullOrEmpty(sVCalendar) Then
                Dim oVCalendar = New VCalendar
                ' If loading fails, an empty VCALENDAR wrapper is used instead, so the MIME
                ' content below always has a value to encode.
                If TryGetVCalendar(pathDetails, oVCalendar) Then
                    sVCalendar = oVCalendar.Serialise(False, True)
                Else
                    sVCalendar = "BEGIN:VCALENDAR" & vbCrLf & "END:VCALENDAR"
                End If
            Else
                sVCalendar = "BEGIN:VCALENDAR" & vbCrLf & "END:VCALENDAR"
            End If
            item.MimeContent = New MimeContentType
            ' The client receives the vCalendar as base64 text, marked as UTF-8 on the next line.
            item.MimeContent.Value = EWSUtility.EncodeTo64(sVCalendar)
            item.MimeContent.CharacterSet = "UTF-8"
            Dim oVCalendar2 As VCalendar = Nothing
            ' Both branches above leave sVCalendar non-empty, so oVCalendar2 is always created
            ' here. Later code uses oVCalendar2.Master without checking oVCalendar2 itself.
            If Not String.IsNullOrEmpty(sVCalendar) Then
                oVCalendar2 = New VCalendar
                oVCalendar2.Load(sVCalendar)
                ' Parsing the VEVENT sections fills Master and Exceptions, which the rest of the
                ' method reads.
                oVCalendar2.ParseSections(True, True, "VEVENT")
            End If


            Dim sTimeZoneName As String
            ' The store's time zone name has priority. The master DTSTART and then the mailbox are
            ' used only when it is empty.
            sTimeZoneName = oStoreItem.GetProperty(sFileName, "PR_START_DATE_TIMEZONE_NAME")
            Dim sXCategories As String

            item.IsAllDayEventSpecified = True
            ' The store's all-day flag is only a fallback. When the vCalendar has a master event,
            ' its DTSTART overrides it in the next block.
            EWSUtility.StringToBool(oStoreItem.GetProperty(sFileName, "PR_BNP_AllDayEvent"), item.IsAllDayEvent)
            Dim oDateElements = New DateElements
            ' The DTSTART of the master event decides whether the item is all-day and gives the
            ' time zone id when the store has none.
            If oVCalendar2.Master IsNot Nothing Then
                AppointmentItem.ParseDate(oDateElements, oVCalendar2.Master, "DTSTART", oVCalendar2, True)

                item.IsAllDayEvent = oDateElements.IsAllDay
                If String.IsNullOrEmpty(sTimeZoneName) Then
                    sTimeZoneName = oDateElements.TimeZoneId
                End If

            End If
            ' Last fallback: the mailbox's configured time zone. The Mailbox object is disposed by
            ' the Using block once the value has been read.
            If String.IsNullOrEmpty(sTimeZoneName) Then
                Dim oMailbox = New Mailbox
                oMailbox.Postoffice = oStoreItem.Postoffice
                oMailbox.MailboxName = oStoreItem.Mailbox

                Using oMailbox
                    sTimeZoneName = oMailbox.GetTimeZone
                End Using
            End If

            ' When all-day events are rendered in GMT, the name is forced to UTC before TimeZone
            ' and MeetingTimeZone are set, so both report UTC for those items.
            If bRenderAllDayEventsInGMT AndAlso item.IsAllDayEvent Then
                sTimeZoneName = "UTC"
            End If
            item.TimeZone = sTimeZoneName
            If Not String.IsNullOrEmpty(sTimeZoneName) Then
                ' The meeting time zone is built with a bias argument of 0, using the parsed
                ' vCalendar to resolve the name.
                item.MeetingTimeZone = EWSItemCalendar.GetMeetingTimeZone(sTimeZoneName, 0, oVCalendar2)
            End If

            item.DateTimeReceivedSpecified = False

            sXCategories = oStoreItem.GetProperty(pathDetails.FileName, "PR_CATEGORIES")
            If Not String.IsNullOrEmpty(sXCategories) Then
                ' Categories are split on commas without trimming, so "Work, Home" yields "Work"
                ' and " Home".
                item.Categories = sXCategories.Split(New Char() {CType(",", Char)})
            Else
                item.Categories = New String() {}
            End If

            item.DateTimeStamp = System.DateTime.UtcNow
            ' The reminder value is kept as text here. It is compared as a string below and
            ' converted to minutes when the due time is computed.
            item.ReminderMinutesBeforeStart = oStoreItem.GetProperty(sFileName, "PR_BNP_ReminderMinutesBeforeStart")

            ' A missing value becomes 15 minutes with the reminder on. "0" turns the reminder off.
            ' Any other value leaves the reminder flag to the VALARM check further down.
            If String.IsNullOrEmpty(item.ReminderMinutesBeforeStart) Then
                ' NOTE: Outlook caches this, when outlook is running opening a file is a problem, so 
                ' always return a valid value for this
                item.ReminderMinutesBeforeStart = 15
                item.ReminderIsSetSpecified = True
                item.ReminderIsSet = True
            ElseIf item.ReminderMinutesBeforeStart = "0" Then
                item.ReminderIsSetSpecified = True
                item.ReminderIsSet = False
            End If
            item.IsRecurringSpecified = True
            ' The store's recurring flag decides, together with the path's instance, between
            ' RecurringMaster and Single below.
            EWSUtility.StringToBool(oStoreItem.GetProperty(sFileName, "PR_BNP_IsRecurring"), item.IsRecurring)

            ' The creation time reported is the moment of this call, not a stored creation date.
            item.DateTimeCreated = System.DateTime.SpecifyKind(System.DateTime.UtcNow, DateTimeKind.Utc)
            ' set whether this is a calendar item, recurring event, or recurring instance

            item.CalendarItemType1Specified = True

            ' An empty Instance means the path addresses the whole item. A non-empty one addresses
            ' a single occurrence, which may later be changed to Exception when an exception
            ' section matches it.
            If String.IsNullOrEmpty(pathDetails.Instance) Then
                If item.IsRecurring Then
                    item.CalendarItemType1 = CalendarItemTypeType.RecurringMaster
                Else
                    item.CalendarItemType1 = CalendarItemTypeType.Single
                End If 'isrecurring
            Else
                item.CalendarItemType1 = CalendarItemTypeType.Occurrence
            End If

            ' get the bias based on the start / end date of this calendar item so we can parse the VTimeZone
            Dim oMasterItem As New CalendarItemType

            ' All-day starts are tagged Local, or Unspecified when rendering in GMT, and timed
            ' starts are tagged Utc. The later conversion to UTC only acts on Local values, so GMT
            ' rendering leaves all-day dates as stored.
            Try
                If bRenderAllDayEventsInGMT Then
                    item.Start = System.DateTime.SpecifyKind(CDate(oStoreItem.GetProperty(sFileName, "PR_START_DATE")), CType(IIf(item.IsAllDayEvent, DateTimeKind.Unspecified, DateTimeKind.Utc), DateTimeKind))
                Else
                    item.Start = System.DateTime.SpecifyKind(CDate(oStoreItem.GetProperty(sFileName, "PR_START_DATE")), CType(IIf(item.IsAllDayEvent, DateTimeKind.Local, DateTimeKind.Utc), DateTimeKind))
                End If

                item.StartSpecified = True
            Catch ex As Exception
                ' An unreadable or missing start date leaves Start at DateTime.MinValue instead of
                ' aborting the whole conversion.
                item.Start = System.DateTime.MinValue
            End Try
            ' Same kind rules as the start, applied to the end date.
            Try
                If bRenderAllDayEventsInGMT Then
                    item.End = System.DateTime.SpecifyKind(CDate(oStoreItem.GetProperty(sFileName, "PR_END_DATE")), CType(IIf(item.IsAllDayEvent, DateTimeKind.Unspecified, DateTimeKind.Utc), DateTimeKind))
                Else
                    item.End = System.DateTime.SpecifyKind(CDate(oStoreItem.GetProperty(sFileName, "PR_END_DATE")), CType(IIf(item.IsAllDayEvent, DateTimeKind.Local, DateTimeKind.Utc), DateTimeKind))
                End If

                item.EndSpecified = True
            Catch ex As Exception
                item.End = System.DateTime.MinValue
            End Try
            ' oMasterItem carries only the start and end so that the time zone properties loaded
            ' next can be combined with them into tzinfo.
            oMasterItem.Start = item.Start
            oMasterItem.StartSpecified = True

            oMasterItem.End = item.End
            oMasterItem.EndSpecified = True
            Dim oAlarmSection As VDataSection = Nothing
            Try
                If oVCalendar2.Master IsNot Nothing Then
                    ' FirstOrDefault returns an empty pair when there is no VALARM. Its Value is
                    ' then Nothing and the reminder is switched off.
                    Dim oSection As KeyValuePair(Of String, VDataSection) = oVCalendar2.Master.GetSectionsMatching("VALARM").FirstOrDefault
                    oAlarmSection = oSection.Value
                    If oAlarmSection IsNot Nothing Then
                        item.ReminderIsSetSpecified = True
                        item.ReminderIsSet = True
                        ' The alarm section is parsed into the reminder fields of the item.
                        EWSItemBase.ParseAlarm(item, oAlarmSection, Nothing)
                    Else
                        item.ReminderIsSet = False
                    End If
                End If
            Catch ex As Exception
                ' A failure while reading the alarm is ignored, and the reminder flags keep
                ' whatever values were set before it.
                oAlarmSection = Nothing
            End Try

            ' The due time is the start minus the reminder minutes. For example, a 10:00 start
            ' with 15 minutes gives 09:45. Without a valid start, the current UTC time is used.
            If item.ReminderIsSetSpecified AndAlso item.ReminderIsSet Then
                If item.StartSpecified Then
                    item.ReminderDueBySpecified = True
                    item.ReminderDueBy = item.Start.AddMinutes(-1 * item.ReminderMinutesBeforeStart)
                Else
                    item.ReminderDueBySpecified = True
                    item.ReminderDueBy = System.DateTime.UtcNow
                End If
            Else
                item.ReminderDueBySpecified = False
            End If


            ' The stored appointment UID is used when present. Otherwise the file name serves as
            ' the UID, so every item has one.
            item.UID = oStoreItem.GetProperty(sFileName, "PR_BNP_AppointmentUID")

            If String.IsNullOrEmpty(item.UID) Then
                item.UID = pathDetails.FileName
            End If

            ' Subject and location are stored as MIME headers and may hold encoded words, so they
            ' are decoded before being returned.
            item.Subject = PriraTo.TransferEncoding.DecodeMIMEHeader(CStr(oStoreItem.GetProperty(sFileName, "PR_SUBJECT")), "", False, False)
            item.Location = PriraTo.TransferEncoding.DecodeMIMEHeader(CStr(oStoreItem.GetProperty(sFileName, "PR_LOCATION")), "", False, False)
            ' Sensitivity is marked specified only when the stored value parses as an integer.
            If Int32.TryParse(oStoreItem.GetProperty(sFileName, "PR_SENSITIVITY"), item.Sensitivity) Then
                item.SensitivitySpecified = True
            End If

            ' The master's time zone properties are loaded from the store, so tzinfo reflects the
            ' series time zone at the item's start and end.
            GetMasterTimeZoneProperties(oStoreItem, sFileName, oMasterItem, True)
            Dim tzinfo = New EWSItemBase.CalendarItemTimeZoneInfo(oMasterItem, True)

            Try
                ' All-day starts still tagged Local are turned into UTC using the series start
                ' bias. In GMT mode their kind is Unspecified, so they pass through unchanged.
                If item.IsAllDayEvent Then
                    If item.Start.Kind = DateTimeKind.Local Then
                        item.Start = System.DateTime.SpecifyKind(PriraTo.DAVLIB.AppoiontmentBiasInfo.ToUniversalTime(item.Start, tzinfo.StartTime.Bias), DateTimeKind.Utc)
                    End If

                    ' For all-day items the original start comes from the pattern start date,
                    ' shifted by the mailbox's standard UTC bias. That local value is then
                    ' converted to UTC with the series start bias.
                    Dim nShift As Integer = EWSItemBase.GetMailboxStandardUTCBias(New EWSUser With {.Account = oStoreItem.Postoffice, .UserName = oStoreItem.Mailbox})
                    item.OriginalStart = System.DateTime.SpecifyKind(EWSItemBase.ApplyIndexStandardUTCAdjustment(oStoreItem.GetProperty(sFileName, "PR_BNP_PatternStartDate"), nShift), DateTimeKind.Local)

                    item.OriginalStart = System.DateTime.SpecifyKind(PriraTo.DAVLIB.AppoiontmentBiasInfo.ToUniversalTime(item.OriginalStart, tzinfo.StartTime.Bias), DateTimeKind.Utc)
                Else
                    ' For timed items the original start is simply the start, marked as UTC.
                    item.OriginalStart = System.DateTime.SpecifyKind(item.Start, DateTimeKind.Utc)
                End If
                item.StartSpecified = True
                ' Single items and recurring masters never expose OriginalStart. Occurrences
                ' expose it only under the condition on the next line.
                If item.CalendarItemType1 = CalendarItemTypeType.Single Or item.CalendarItemType1 = CalendarItemTypeType.RecurringMaster Then
                    item.OriginalStartSpecified = False
                Else
                    ' This is true when no shape is given, when the base shape is AllProperties or
                    ' Default, or when calendar:OriginalStart is requested explicitly.
                    item.OriginalStartSpecified = Not (Not itemShape Is Nothing AndAlso _
                        Not itemShape.BaseShape = DefaultShapeNamesType.AllProperties AndAlso Not itemShape.BaseShape = DefaultShapeNamesType.Default AndAlso _
                        Not EWSUtility.UnindexedPropertyExists(itemShape.AdditionalProperties, UnindexedFieldURIType.calendarOriginalStart))
                    '' jump authoring will request the original start and end dates explicitly, other times they 
                    '' don't want them to be in the return data

                End If


            Catch ex As Exception
                ' A failure in the all-day conversion marks the start as not specified, so clients
                ' do not receive a half-converted value.
                item.StartSpecified = False
            End Try

            ' Same conversion as for the start, using the end bias of the series time zone.
            Try
                If item.IsAllDayEvent Then
                    If item.End.Kind = DateTimeKind.Local Then
                        item.End = System.DateTime.SpecifyKind(PriraTo.DAVLIB.AppoiontmentBiasInfo.ToUniversalTime(item.End, tzinfo.EndTime.Bias), DateTimeKind.Utc)
                    End If
                End If

                item.EndSpecified = True
            Catch ex As Exception
                item.EndSpecified = False
            End Try


            ' nSeriesBias is passed to the recurrence builder. nAllDayOffset stays 0 and is passed
            ' along with it.
            Dim nStartBias As Int32 = 0
            Dim nSeriesBias As Int32 = 0 ' this is the series bias for the item
            Dim nAllDayOffset As Integer = 0
            Dim oTimeZoneDefinitionMasterTZ As VDataSection = Nothing

            ' Both flags are fixed at True, so the block below runs whenever the vCalendar has a
            ' master event.
            Dim bGetRawBias As Boolean = True
            Dim bGetTimeZoneDefinition As Boolean = True

            ' The UTC override is applied again so that the VTIMEZONE lookup below searches for
            ' "UTC" in GMT mode.
            If bRenderAllDayEventsInGMT AndAlso item.IsAllDayEvent Then
                sTimeZoneName = "UTC"
            End If

            If bGetRawBias AndAlso Not oVCalendar2 Is Nothing AndAlso Not oVCalendar2.Master Is Nothing Then

                If bGetTimeZoneDefinition Then

                    If oVCalendar2 IsNot Nothing Then
                        ' A VTIMEZONE in the file whose id matches the name is preferred as the
                        ' source of the start and end time zone definitions.
                        oTimeZoneDefinitionMasterTZ = oVCalendar2.GetTimeZoneById(sTimeZoneName)
                    End If

                    If oTimeZoneDefinitionMasterTZ IsNot Nothing Then
                        GetTimeZoneDefintion(item.StartTimeZone, sTimeZoneName, oTimeZoneDefinitionMasterTZ)
                        GetTimeZoneDefintion(item.EndTimeZone, sTimeZoneName, oTimeZoneDefinitionMasterTZ)
                    Else
                        ' need to get the timezone from the system
                        GetTimeZoneDefinitionFromSystem(item.StartTimeZone, sTimeZoneName, item.Start.Year)
                        GetTimeZoneDefinitionFromSystem(item.EndTimeZone, sTimeZoneName, item.End.Year)
                    End If

                    ' The series bias is read from the time zone just assigned, at the item's
                    ' start, and feeds GetStoreRecurrence below.
                    nSeriesBias = EWSItemBase.CalendarItemTimeZoneInfo.GetCalendarItemBias(item, item.Start)

                End If

                ' find the timezone in the current VCALENDAR file 
                Dim oTimeZoneDefinition As TimeZoneDefinitionType = Nothing
                Dim oTimeZoneDefinitionData As VDataSection = Nothing
                If oVCalendar2 IsNot Nothing AndAlso Not oVCalendar2.TimeZones Is Nothing Then
                    ' The first VTIMEZONE in the file is used here whatever its id. An empty
                    ' collection yields a default pair whose Value is Nothing, and the definition
                    ' stays Nothing.
                    oTimeZoneDefinitionData = oVCalendar2.TimeZones.FirstOrDefault.Value

                    If Not oTimeZoneDefinitionData Is Nothing Then
                        GetTimeZoneDefintion(oTimeZoneDefinition, oTimeZoneDefinitionData)
                    End If
                End If

                ' When there is no definition, or the bias cannot be read from it, the mailbox's
                ' time zone bias at the start is used instead.
                If Not EWSItemBase.CalendarItemTimeZoneInfo.GetTimeZoneBias(oTimeZoneDefinition, item.Start, "", nStartBias) Then
                    nStartBias = GetMailboxTimeZoneBias(New EWSUser(oStoreItem.Mailbox, oStoreItem.Postoffice), item.Start)
                End If

            End If


            If Not oVCalendar2 Is Nothing Then
                If Not oVCalendar2.Master Is Nothing Then
                    ' The body is taken from the master event's description data and shaped
                    ' according to itemShape.
                    EWSItemBase.SetItemBody(item, oVCalendar2.Master, itemShape)
                End If
                item.SizeSpecified = False
                If Not item.MimeContent Is Nothing Then
                    item.SizeSpecified = True
                    ' Size is the length of the base64 text, not of the decoded calendar. For
                    ' example, 300 bytes of vCalendar encode to 400 characters.
                    item.Size = item.MimeContent.Value.Length
                End If

                If Not oVCalendar2.Master Is Nothing Then
                    ' tzinfo2 is built from the item after its start and end time zones are set.
                    ' The recurrence step uses it to convert occurrence times to local time.
                    Dim tzinfo2 = New EWSItemBase.CalendarItemTimeZoneInfo(item, True)
                    Dim oAppointmentDetails As EWSItemCalendar.AppointmentDetails

                    oAppointmentDetails = New AppointmentDetails
                    oAppointmentDetails.Parse(oVCalendar2.Master, False)

                    ' Attendee lists come from the master event's ATTENDEE data. A response is
                    ' marked as requested only when at least one attendee exists.
                    item.OptionalAttendees = oAppointmentDetails.OptionalAttendees.ToArray
                    item.RequiredAttendees = oAppointmentDetails.RequiredAttendees.ToArray
                    If item.OptionalAttendees.Count + item.RequiredAttendees.Count > 0 Then
                        item.IsResponseRequested = True
                        item.IsResponseRequestedSpecified = True
                    End If
                    item.MeetingRequestWasSentSpecified = True

                    Dim oStatus As VDataValue
                    oStatus = oVCalendar2.Master.GetValue("STATUS", ValueMatchType.Exact, Nothing)
                    If Not oStatus Is Nothing Then
                        ' The meeting request counts as sent only when STATUS is CONFIRMED. A
                        ' missing STATUS means it was not sent.
                        item.MeetingRequestWasSent = (oStatus.Value = "CONFIRMED")
                    Else
                        item.MeetingRequestWasSent = False
                    End If

                    ' The mailbox's default address is both the organizer fallback and the key
                    ' used to find this user's own response.
                    Dim oMailbox As New EWSUser With {.Account = oStoreItem.Postoffice, .UserName = oStoreItem.Mailbox}
                    Dim sDefaultEmail As String = oMailbox.GetDefaultEMailAddress
                    Dim sOrganizer As String = String.Empty
                    Dim oValue As VDataValue = oVCalendar2.Master.GetValue("ORGANIZER", ValueMatchType.Exact, Nothing)
                    If oValue IsNot Nothing Then
                        ' The ORGANIZER value is normalised so that the lower-case comparison
                        ' against the mailbox address below can match.
                        sOrganizer = CylaTiaUtility.NormalizeEmailAddress(oValue.Value)
                        item.Organizer = New SingleRecipientType
                        item.Organizer.Item = EWSUtility.GetEMailAddress(sOrganizer, Nothing, MailboxTypeType.Unknown, False)
                    Else
                        If Not String.IsNullOrEmpty(sDefaultEmail) Then
                            item.Organizer = New SingleRecipientType
                            sOrganizer = CylaTiaUtility.NormalizeEmailAddress(sDefaultEmail)
                            item.Organizer.Item = EWSUtility.GetEMailAddress(sOrganizer, Nothing, MailboxTypeType.Unknown, False)
                        End If

                    End If

                    item.MyResponseTypeSpecified = False

                    ' find where this user is in the attendee list
                    If Not String.IsNullOrEmpty(sDefaultEmail) Then
                        sDefaultEmail = sDefaultEmail.ToLowerInvariant
                        If Not String.IsNullOrEmpty(sOrganizer) AndAlso sOrganizer.ToLowerInvariant = sDefaultEmail Then
                            item.MyResponseTypeSpecified = True
                            item.MyResponseType = ResponseTypeType.Organizer
                        Else

                            If Not oAppointmentDetails.RequiredAttendees Is Nothing Then
                                For Each oAttendee In oAppointmentDetails.RequiredAttendees
                                    If oAttendee.Mailbox.EmailAddress.ToLowerInvariant = sDefaultEmail Then
                                        item.MyResponseTypeSpecified = True
                                        item.MyResponseType = oAttendee.ResponseType
                                        Exit For
                                    End If
                                Next
                            End If
                            If Not item.MyResponseTypeSpecified AndAlso Not oAppointmentDetails.OptionalAttendees Is Nothing Then
                                For Each oAttendee In oAppointmentDetails.OptionalAttendees
                                    If oAttendee.Mailbox.EmailAddress.ToLowerInvariant = sDefaultEmail Then
                                        item.MyResponseTypeSpecified = True
                                        item.MyResponseType = oAttendee.ResponseType
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If


                    ' Recurrence data is built only for masters and occurrences. A non-master
                    ' occurrence gets a pattern only when the store's recurring flag is set.
                    If item.CalendarItemType1 = CalendarItemTypeType.RecurringMaster Or _
                    item.CalendarItemType1 = CalendarItemTypeType.Occurrence Or _
                    item.CalendarItemType1 = CalendarItemTypeType.Exception Then
                        If item.IsRecurring Or item.CalendarItemType1 = CalendarItemTypeType.RecurringMaster Then
                            ' The recurrence pattern is rebuilt from store properties, using the
                            ' series bias and the current start and end.
                            item.Recurrence = GetStoreRecurrence(oStoreItem, sFileName, item.IsAllDayEvent, nSeriesBias, item.Start, item.End, nAllDayOffset)
                            Try
                                ' The original duration is kept so the master's end can be moved
                                ' with its start. For example, 09:00–10:30 gives 90 minutes, and
                                ' if the first occurrence starts at 09:00 the end becomes 10:30.
                                Dim nOriginalDurationMinutes As Int32 = DateDiff(DateInterval.Minute, item.Start, item.End)
                                ' set the recurrence period
                                Dim oOccurence = New OccurrenceInfoType
                                ' Index 1 is the first occurrence of the series. A recurring
                                ' master reports that occurrence as its start.
                                GetOccurenceInfoByIndex(oOccurence, item.Recurrence, item, 1, tzinfo2)
                                If item.CalendarItemType1 = CalendarItemTypeType.RecurringMaster Then
                                    item.Start = oOccurence.OriginalStart
                                    item.End = item.Start.AddMinutes(nOriginalDurationMinutes)
                                End If


                                ' The pattern's start date is expressed in the item's local time.
                                ' A UTC occurrence start is converted through tzinfo2 first.
                                If oOccurence.OriginalStart.Kind = DateTimeKind.Utc Then
                                    item.Recurrence.Item1.StartDate = tzinfo2.GetLocalTime(oOccurence.OriginalStart)
                                Else
                                    item.Recurrence.Item1.StartDate = oOccurence.OriginalStart
                                End If

                            Catch ex As Exception

                            End Try

                        End If
                        ' Recurring items get appointment state 3 when there are attendees and 0
                        ' when there are none.
                        item.AppointmentState = -1

                        If item.OptionalAttendees.Count + item.RequiredAttendees.Count > 0 Then
                            item.AppointmentState = 3
                        Else
                            item.AppointmentState = 0
                        End If

                    Else
                        ' For single items, the state is raised from 0 to 1 only when this mailbox
                        ' is the organizer. Any other value is left unchanged.
                        If item.MyResponseType = ResponseTypeType.Organizer Then
                            If item.AppointmentState = 0 Then
                                item.AppointmentState = 1
                            End If
                        End If

                    End If

                    ' IsMeeting is set only when the master lists at least one required or
                    ' optional attendee. Otherwise it stays unspecified.
                    Dim nAttendeesState As Int32 = 0
                    If Not oAppointmentDetails.RequiredAttendees Is Nothing Then
                        nAttendeesState = nAttendeesState + oAppointmentDetails.RequiredAttendees.LongCount()
                    End If
                    If Not oAppointmentDetails.OptionalAttendees Is Nothing Then
                        nAttendeesState = nAttendeesState + oAppointmentDetails.OptionalAttendees.LongCount()
                    End If
                    If nAttendeesState > 0 Then
                        item.IsMeetingSpecified = True
                        item.IsMeeting = True
                    End If
                End If


                ' Items built here are always reported as not cancelled.
                item.IsCancelledSpecified = True
                item.IsCancelled = False
                Dim oVObject As VDataSection = Nothing
                Select Case item.CalendarItemType1

                    ' An occurrence's times are computed from the pattern at the path's instance
                    ' index. The exception sections are then searched for one whose RECURRENCE-ID
                    ' equals that original start.
                    Case CalendarItemTypeType.Occurrence, CalendarItemTypeType.Exception
                        occurenceInstance = New OccurrenceInfoType
                        GetOccurenceInfoByIndex(occurenceInstance, item.Recurrence, item, pathDetails.Instance, Nothing)
                        Dim oVExcpetionData As VDataSection = Nothing

                        For Each oException In oVCalendar2.Exceptions
                            Dim ex As VDataSection
                            ex = oException


                            Dim eventDate As DateElements = New DateElements
                            Dim vValue As VDataValue = ex.GetValue("RECURRENCE-ID", ValueMatchType.Exact, Nothing)
                            If modTime.GetDateElements(eventDate, vValue, True, 0, oVCalendar2) Then

                                ' A non-UTC RECURRENCE-ID is shifted by the item's bias at that
                                ' time before the comparison. For example, 09:00 with a bias of
                                ' 300 minutes compares as 14:00.
                                Dim nBias As Int32 = EWSItemBase.CalendarItemTimeZoneInfo.GetCalendarItemBias(item, eventDate.value)
                                Dim dt As System.DateTime
                                If eventDate.value.Kind = DateTimeKind.Utc Then
                                    dt = eventDate.value
                                Else
                                    dt = DateAdd(DateInterval.Minute, nBias, eventDate.value)
                                End If

                                ' Only an exact match counts, and the first matching exception
                                ' section is used.
                                If System.DateTime.Compare(dt, occurenceInstance.OriginalStart) = 0 Then
                                    oVExcpetionData = ex
                                    Exit For
                                End If
                            End If
                        Next

                        ' A matching section turns the occurrence into an exception, with its own
                        ' start, end, stamp and overridden fields taken from that section.
                        If Not oVExcpetionData Is Nothing Then

                            ' jump authoring / exchange logic assumes the recurring instances start with a Z (UTC time) but the MS epochs
                            ' form these dates to times, but in the timezone for the recurring instance (expected).  Therefore
                            ' we take the dates and change them back so they are local dates but the kind says they are UTC times
                            ' we rely on the global bias for the entire series having been applied to the series date time so conversions
                            ' between the local times work

                            item.CalendarItemType1 = CalendarItemTypeType.Exception

                            item.IsRecurring = True
                            item.ItemClass = "IPM.OLE.CLASS.{00061055-0000-0000-C000-000000000046}"
                            Try
                                ' The bias of the series time zone at the original start is used
                                ' to read the exception's dates.
                                Dim instancebias = EWSItemBase.CalendarItemTimeZoneInfo.GetCalendarItemBias(item, occurenceInstance.OriginalStart)
                                Dim vValue As VDataValue
                                vValue = oVExcpetionData.GetValue("DTSTART", ValueMatchType.Exact, Nothing)

                                ' A missing or unreadable DTSTART comes back as MinValue, and the
                                ' occurrence's original start is used instead.
                                item.Start = modTime.GetDateValue(vValue, True, instancebias, Nothing)
                                If System.DateTime.Compare(item.Start, System.DateTime.MinValue) = 0 Then
                                    item.Start = occurenceInstance.OriginalStart
                                End If
                                ' The exception is all-day when its DTSTART has a VALUE parameter
                                ' containing "date". Without that parameter it is treated as
                                ' timed.
                                Dim oParams = VDataUtility.ParseAttributes(vValue.Attributes)

                                Dim sFound As String = String.Empty
                                If oParams.TryGetValue("VALUE", sFound) Then
                                    item.IsAllDayEvent = sFound.ToLowerInvariant.Contains("date")
                                Else
                                    item.IsAllDayEvent = False
                                End If
                                Dim sTimeZoneId As String = String.Empty
                                ' When DTSTART names a TZID found in the file, the exception
                                ' reports that time zone for both its start and its end.
                                If oParams.TryGetValue("TZID", sTimeZoneId) Then
                                    Dim otimeZone = oVCalendar2.GetTimeZoneById(sTimeZoneId)
                                    If Not otimeZone Is Nothing Then
                                        GetTimeZoneDefintion(item.StartTimeZone, otimeZone)
                                        GetTimeZoneDefintion(item.EndTimeZone, otimeZone)
                                    End If
                                End If


                                ' The exception's end is read from DTEND with the same instance
                                ' bias as its start.
                                item.End = modTime.GetDateValue(oVExcpetionData, "DTEND", True, instancebias, Nothing)
                                If System.DateTime.Compare(item.Start, System.DateTime.MinValue) = 0 Then
                                End If

                                ' OriginalStart and RecurrenceId both hold the computed original
                                ' start of the occurrence, so the client can link the exception to
                                ' its slot in the series.
                                item.OriginalStartSpecified = True
                                item.OriginalStart = occurenceInstance.OriginalStart
                                item.RecurrenceIdSpecified = True
                                item.RecurrenceId = occurenceInstance.OriginalStart

                                ' A missing DTSTAMP is replaced by the current UTC time.
                                item.DateTimeStamp = modTime.GetDateValue(oVExcpetionData, "DTSTAMP", True, instancebias, Nothing)
                                If System.DateTime.Compare(item.DateTimeStamp, System.DateTime.MinValue) = 0 Then
                                    item.DateTimeStamp = System.DateTime.UtcNow
                                End If

                            Catch ex As Exception
                                ' If reading any of the exception's dates fails, the computed
                                ' occurrence start and end are used.
                                item.Start = occurenceInstance.Start
                                item.End = occurenceInstance.End
                            End Try
                            Dim bGetDescription As Boolean = False

                            'Loop through all the properties looking for data we need to override
                            For Each oEvent In oVExcpetionData.GetValues()

                                ' Property names are lowercased, so the matching does not depend
                                ' on how the vCalendar spells them.
                                Select Case oEvent.Key.ToLowerInvariant
                                    Case "summary"
                                        OverrideValue(item.Subject, oVExcpetionData, "SUMMARY")

                                    Case "location"
                                        OverrideValue(item.Location, oVExcpetionData, "LOCATION")
                                    Case "class"
                                        Dim sOverrideValue As String = GetSensitityClass(item.Sensitivity)
                                        OverrideValue(sOverrideValue, oVExcpetionData, "CLASS")

                                    Case "description"
                                        ' The body is loaded once after the loop, even when both
                                        ' DESCRIPTION and X-ALT-DESC are present.
                                        bGetDescription = True
                                    Case "x-alt-desc"
                                        bGetDescription = True
                                    Case "x-microsoft-cdo-alldayevent"
                                        Try
                                            ' The exception is all-day when the Microsoft all-day
                                            ' value is "true" in any case or "1". An unreadable
                                            ' value means not all-day.
                                            item.IsAllDayEvent = oEvent.Value.Value.ToLowerInvariant = "true" Or oEvent.Value.Value = "1"
                                        Catch ex As Exception
                                            item.IsAllDayEvent = False
                                        End Try
                                End Select

                            Next
                            ' The body comes from the exception section, not the master, so an
                            ' edited description replaces the series text.
                            If bGetDescription Then
                                EWSItemBase.SetItemBody(item, oVExcpetionData, itemShape)
                            End If
                        Else

                            ' this is not an exception
                            item.Start = occurenceInstance.Start
                            ' Without a matching exception section this is a plain occurrence,
                            ' with the times computed from the pattern and fresh stamps.
                            item.End = occurenceInstance.End
                            item.CalendarItemType1 = CalendarItemTypeType.Occurrence
                            item.ItemClass = "IPM.Appointment.Occurrence"
                            item.RecurrenceIdSpecified = True
                            item.RecurrenceId = occurenceInstance.OriginalStart
                            item.DateTimeStamp = System.DateTime.UtcNow
                            item.DateTimeCreated = System.DateTime.SpecifyKind(System.DateTime.UtcNow, DateTimeKind.Utc)

                        End If
                        ' For a plain occurrence this is Nothing, so no attachments are loaded for
                        ' it below.
                        oVObject = oVExcpetionData
                        ' the event is based on a recurring instance
                        item.IsRecurringSpecified = False


                    ' For a master, EXDATE values become deleted occurrences and exception
                    ' sections become modified occurrences.
                    Case CalendarItemTypeType.RecurringMaster
                        Dim sDescription = ""

                        If Not item.MimeContent Is Nothing Then

                            ' The item's start time zone is copied into tzinfo so that the bias
                            ' lookups below use the series zone.
                            tzinfo.StartTimeZone = item.StartTimeZone
                            Dim oDeletedInstances As New List(Of VDataSection), olDeletedOccurrences As New List(Of EWS.DeletedOccurrenceInfoType)

                            If Not oVCalendar2.Master Is Nothing Then
                                oVObject = oVCalendar2.Master

                                Dim oDeletedDates As New List(Of String)

                                ' A missing EXDATE is replaced by an empty value, so the parsing
                                ' below runs without producing any dates.
                                Dim oVValue As VDataValue = oVCalendar2.Master.GetValue("EXDATE", ValueMatchType.Exact, Nothing)
                                If oVValue Is Nothing Then
                                    oVValue = New VDataValue
                                End If
                                Dim oProperties = VDataUtility.ParseAttributes(oVValue.Attributes)
                                Dim tzinfoBase As EWSItemBase.CalendarItemTimeZoneInfo = Nothing
                                Dim sTimeZoneID As String = String.Empty
                                Dim kind As DateTimeKind = DateTimeKind.Unspecified
                                ' With a TZID, dates that carry no zone are treated as local times
                                ' and shifted using tzinfo. Without one, they stay Unspecified and
                                ' are only re-tagged as UTC, with no shift.
                                If oProperties.TryGetValue("TZID", sTimeZoneID) Then
                                    tzinfoBase = tzinfo
                                    kind = DateTimeKind.Local
                                End If
                                If Not oVValue Is Nothing Then
                                    Dim sValue As String = oVValue.Value
                                    If Not String.IsNullOrEmpty(sValue) Then
                                        oDeletedDates = New List(Of String)(sValue.Split(","c))
                                    End If
                                    For Each sDeletedDate In oDeletedDates
                                        Dim oDeletedDateElements = New DateElements
                                        oDeletedDateElements.Parse(sDeletedDate)
                                        ' If the timezone does not exist in these values, then treat as if  the adjustment exists
                                        ' the timezone does exist, but apply the bias from the master event document timezone
                                        If oDeletedDateElements.value.Kind = DateTimeKind.Unspecified Then
                                            oDeletedDateElements.value = System.DateTime.SpecifyKind(oDeletedDateElements.value, kind)

                                        End If
                                        Dim eventBias As Integer = 0

                                        ' When a TZID is present but the bias lookup fails for a
                                        ' UTC value, the master DTSTART's zone bias is used.
                                        If Not tzinfoBase Is Nothing AndAlso Not tzinfoBase.GetBiasForInstance(oDeletedDateElements.value, eventBias) AndAlso oDeletedDateElements.value.Kind = DateTimeKind.Utc Then
                                            eventBias = oDateElements.TimeZoneBias
                                        End If
                                        ' A local deleted date is turned into UTC by adding the
                                        ' bias. For example, 09:00 with a bias of 60 becomes 10:00
                                        ' UTC.
                                        If Not oDeletedDateElements.value.Kind = DateTimeKind.Utc Then
                                            oDeletedDateElements.value = System.DateTime.SpecifyKind(oDeletedDateElements.value.AddMinutes(eventBias), DateTimeKind.Utc)
                                        End If

                                        ' Deleted dates whose UTC start is already in the list are
                                        ' skipped, so repeated EXDATE entries produce one deleted
                                        ' occurrence.
                                        Dim bMatched As Boolean = False
                                        For Each oDeletedOccurrence In olDeletedOccurrences
                                            If System.DateTime.Compare(oDeletedOccurrence.Start, oDeletedDateElements.value) = 0 Then
                                                bMatched = True
                                                Exit For

                                            End If
                                        Next
                                        If Not bMatched Then
                                            olDeletedOccurrences.Add(New EWS.DeletedOccurrenceInfoType With {.Start = oDeletedDateElements.value})
                                        End If

                                    Next
                                End If

                                ' add all the instances, modified and deleted
                                For Each oVExceptionInstance In oVCalendar2.Exceptions
                                    ' Only exception sections with a RECURRENCE-ID are collected.
                                    ' Sections without one cannot be placed in the series.
                                    Dim sOriginalStart As String = oVExceptionInstance.GetStringValue("RECURRENCE-ID", ValueMatchType.Exact, Nothing, True)
                                    If Not String.IsNullOrEmpty(sOriginalStart) Then

                                        oDeletedInstances.Add(oVExceptionInstance)
                                    End If
                                Next


                            End If

                            Dim olDeletedInstance As New List(Of OccurrenceInfoType)

                            For Each oVExceptionInstance In oDeletedInstances

                                ' Each instance works on a clone of the path, so setting its
                                ' Instance does not change the caller's pathDetails.
                                Dim oMailboxPath As ItemPathDetailsType = pathDetails.GetClone
                                Dim oOccurenceInfo As New OccurrenceInfoType
                                ' RECURRENCE-ID is read with a bias of 0. Its value is used below
                                ' both for matching the instance index and for reporting the
                                ' original start.
                                oOccurenceInfo.OriginalStart = modTime.GetDateValue(oVExceptionInstance, "RECURRENCE-ID", True, 0, Nothing)
                                Dim oValue As VDataValue = oVExceptionInstance.GetValue("DTSTART", ValueMatchType.Exact, Nothing)

                                ' value for this event is the bias at this point in time (the date that the event is rescheduled 
                                ' starts) we need to convert this to the local date using the base timezone for the message
                                ' or UTC anyway, it doesn't really matter what we do
                                oOccurenceInfo.Start = modTime.GetDateValue(oValue, True, 0, Nothing)
                                ' By default the instance follows the series all-day flag. The
                                ' DTSTART VALUE parameter overrides that flag.
                                Dim bAllDayevent As Boolean = item.IsAllDayEvent

                                Dim sIsAllDayValue As String = String.Empty

                                Try
                                    ' When DTSTART is missing, its attributes cannot be read, and
                                    ' the catch keeps the series all-day flag.
                                    Dim oParams = VDataUtility.ParseAttributes(oValue.Attributes)

                                    If oParams.TryGetValue("VALUE", sIsAllDayValue) Then
                                        bAllDayevent = sIsAllDayValue.ToLowerInvariant.Contains("date")
                                    Else
                                        bAllDayevent = False
                                    End If
                                Catch ex As Exception
                                    bAllDayevent = item.IsAllDayEvent
                                End Try

                                ' The instance end comes from its DTEND, also read with a bias of
                                ' 0.
                                oOccurenceInfo.End = modTime.GetDateValue(oVExceptionInstance, "DTEND", True, 0, Nothing)

                                Dim nInfoBias As Int32 = 0
                                ' The series bias at the instance's original start is looked up. A
                                ' failed lookup means no shift.
                                If Not tzinfo Is Nothing AndAlso Not tzinfo.GetBiasForInstance(oOccurenceInfo.OriginalStart, nInfoBias) Then
                                    nInfoBias = 0
                                End If

                                ' For an all-day series, the original start is shifted by that
                                ' bias and marked UTC, matching how the series dates were
                                ' converted above.
                                If item.IsAllDayEvent Then
                                    oOccurenceInfo.OriginalStart = oOccurenceInfo.OriginalStart.AddMinutes(nInfoBias)
                                    oOccurenceInfo.OriginalStart = System.DateTime.SpecifyKind(oOccurenceInfo.OriginalStart, DateTimeKind.Utc)
                                End If

                                ' All-day instances are shifted by the series bias at their own
                                ' start unless they are rendered in GMT. Either way they are
                                ' marked UTC.
                                If bAllDayevent Then
                                    If Not bRenderAllDayEventsInGMT Then
                                        ' get local timezone for this instance.

                                        Dim nOccurrenceBias As Int32 = 0
                                        ' When the bias lookup fails, the master DTSTART's zone
                                        ' bias is used for the instance instead.
                                        If Not tzinfo Is Nothing AndAlso Not tzinfo.GetBiasForInstance(oOccurenceInfo.Start, nOccurrenceBias) Then
                                            nOccurrenceBias = oDateElements.TimeZoneBias
                                        End If

                                        oOccurenceInfo.Start = oOccurenceInfo.Start.AddMinutes(nOccurrenceBias)
                                        oOccurenceInfo.End = oOccurenceInfo.End.AddMinutes(nOccurrenceBias)
                                    End If
                                    oOccurenceInfo.Start = System.DateTime.SpecifyKind(oOccurenceInfo.Start, DateTimeKind.Utc)
                                    oOccurenceInfo.End = System.DateTime.SpecifyKind(oOccurenceInfo.End, DateTimeKind.Utc)
                                End If

                                Dim nInstance As Integer = 0
                                ' The instance index is found by matching the original start
                                ' against the pattern. Exceptions whose original start matches no
                                ' index are left out of the result.
                                If GetIndexFromOccurence(nInstance, oOccurenceInfo.OriginalStart, item.Recurrence, tzinfo) Then
                                    oMailboxPath.Instance = nInstance

                                    oOccurenceInfo.ItemId = New ItemIdType
                                    ' The item id encodes the cloned path with its instance
                                    ' number, so it addresses this one occurrence directly.
                                    oOccurenceInfo.ItemId.Id = oMailboxPath.GetEncodedPath(True, "")
                                    oOccurenceInfo.ItemId.ChangeKey = EWSUtility.GetCurrentChangeKey()
                                    If Not oRequest Is Nothing Then
                                        ' When a request is supplied, the original start and the
                                        ' resolved instance number are logged for debugging.
                                        EWSSOAPRequest.LogDebug("OriginalStart: " & oOccurenceInfo.OriginalStart & ",Instance: " & oMailboxPath.Instance, oRequest.User, oRequest.RequestId, Nothing)
                                    End If

                                    olDeletedInstance.Add(oOccurenceInfo)
                                End If
                            Next

                            ' Modified and deleted occurrence arrays are set only when they have
                            ' entries. Otherwise the item keeps its previous values.
                            If Not olDeletedInstance Is Nothing AndAlso olDeletedInstance.Count > 0 Then
                                item.ModifiedOccurrences = olDeletedInstance.ToArray
                            End If
                            If Not olDeletedOccurrences Is Nothing AndAlso olDeletedOccurrences.Count > 0 Then
                                item.DeletedOccurrences = olDeletedOccurrences.ToArray
                            End If
                        End If

                    Case CalendarItemTypeType.Single
                        ' Attachments for a single item come from its master event section.
                        If Not oVCalendar2.Master Is Nothing Then
                            oVObject = oVCalendar2.Master
                        End If
                End Select

                ' Attachments are reported when no shape is given, when the base shape is
                ' AllProperties or Default, or when item:Attachments is requested.
                item.HasAttachmentsSpecified = Not (Not itemShape Is Nothing AndAlso _
                    Not itemShape.BaseShape = DefaultShapeNamesType.AllProperties AndAlso Not itemShape.BaseShape = DefaultShapeNamesType.Default AndAlso _
                    Not EWSUtility.UnindexedPropertyExists(itemShape.AdditionalProperties, UnindexedFieldURIType.itemAttachments))

                If item.HasAttachmentsSpecified AndAlso Not oVObject Is Nothing Then
                    Dim oAttachmentItemPath = New CylaTiaUtility.AttachmentItemPathDetails(pathDetails)
                    Dim olAttachments = New List(Of AttachmentType)


                    ' HasAttachments and Attachments are set only when the loader succeeds. A
                    ' failed load leaves both unchanged.
                    If GetStoreAttachmentsFromSection(olAttachments, oAttachmentItemPath, oVObject, bLoadAttachmentContent, Nothing, Nothing) Then
                        item.HasAttachments = olAttachments.Count > 0
                        item.Attachments = olAttachments.ToArray
                    End If


                End If

                Dim listProperties = New List(Of ExtendedPropertyType)
                ' With no shape, bAllProperties is True, and OrElse then skips the
                ' AdditionalProperties checks, which would otherwise touch the missing shape.
                Dim bAllProperties As Boolean = Not (Not itemShape Is Nothing AndAlso _
                    Not itemShape.BaseShape = DefaultShapeNamesType.AllProperties AndAlso Not itemShape.BaseShape = DefaultShapeNamesType.Default)
                If bAllProperties OrElse _
                    EWSUtility.ExtendedPropertyExists(itemShape.AdditionalProperties, "34049", True, False) Then ' REMINDER TIME
                    ' The reminder minutes go into common property id 34049, which is 0x8501.
                    EWSUtility.AddExtendedPropertyId(listProperties, "34049", MapiPropertyTypeType.Integer, item.ReminderMinutesBeforeStart, True, DistinguishedPropertySetType.Common, "")
                End If

                If bAllProperties OrElse _
                    EWSUtility.ExtendedPropertyExists(itemShape.AdditionalProperties, "33328", True, False) Then ' STORE AND MAILBOX ADDRESS
                    ' The store mailbox name goes into appointment property id 33328.
                    EWSUtility.AddExtendedPropertyId(listProperties, "33328", MapiPropertyTypeType.String, oStoreItem.Mailbox, True, DistinguishedPropertySetType.Appointment, "")
                End If

                If bAllProperties OrElse _
                    EWSUtility.ExtendedPropertyExists(itemShape.AdditionalProperties, "33316", True, False) Then ' appointment State
                    ' The appointment state property is always written as 0 here, whatever
                    ' item.AppointmentState holds.
                    EWSUtility.AddExtendedPropertyId(listProperties, "33316", MapiPropertyTypeType.Integer, 0, True, DistinguishedPropertySetType.Appointment, "")
                End If
                If bAllProperties OrElse _
                   EWSUtility.ExtendedPropertyExists(itemShape.AdditionalProperties, "0xe1d", True, False) Then ' SUBJECT NORMALISED
                    ' The decoded subject is written as the normalised-subject property tag 0xe1d.
                    EWSUtility.AddExtendedPropertyTag(listProperties, "0xe1d", _
                        MapiPropertyTypeType.String, item.Subject, False, DistinguishedPropertySetType.Meeting)
                End If

                If bAllProperties OrElse _
                    EWSUtility.ExtendedPropertyExists(itemShape.AdditionalProperties, "0x8503", True, False) Then
                    ' The request is checked by the hex id 0x8503 and the value written under the
                    ' decimal id 34051; these are the same number.
                    EWSUtility.AddExtendedPropertyId(listProperties, 34051, MapiPropertyTypeType.Boolean, item.ReminderIsSet, True, DistinguishedPropertySetType.Common, "")
                End If

                ' The array replaces any earlier extended properties, even when the list is empty.
                item.ExtendedProperty = listProperties.ToArray
            End If

            ' The last-modified time is taken from the store index. The current UTC time is passed
            ' along with the file name.
            item.LastModifiedTime = StoreIndexUtility.GetStoreItemModifiedDate(oStoreItem, pathDetails.FileName, Now.ToUniversalTime)
            item.LastModifiedTimeSpecified = True

        Catch ex As Exception
            ' The failure is logged with the item's full path when one is available. The item
            ' keeps whatever fields were set before the failure.
            If Not pathDetails Is Nothing Then
                EWSSOAPRequest.LogActivity("Exception: " & ex.ToString & " File: " & pathDetails.GetFullyQualifiedPath(True, Nothing), Nothing, "", Nothing, 5)
            Else
                EWSSOAPRequest.LogActivity("Exception: " & ex.ToString, Nothing, "", Nothing, 5)
            End If

        End Try
        Return bResult
    End Function

#End Region

End Class
