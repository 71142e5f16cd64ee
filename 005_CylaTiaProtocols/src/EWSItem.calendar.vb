' Applies EWS UpdateItem field changes to a calendar item's stored iCalendar text. It also
' provides helpers for event times, sensitivity classes, VTIMEZONE sections, attendee lists and
' cancellation mail. The update path reads the stored vCalendar and loads the item's current
' values through the store helpers. It then picks the event section for the requested occurrence
' and walks the change list in order, editing that section's properties and collecting reminder
' values on a scratch item. Attendee edits rebuild every ATTENDEE line from both parsed lists, and
' time-zone edits add VTIMEZONE sections through the AddTimeZone overloads. The alarm is rebuilt
' and the text written back to the same store property only after all changes are applied.
Imports CylaTia.Administration
Imports System.Web
Imports CylaTia.Protocols.EWS
Imports CylaTia.Protocols.ActiveSync
Imports CylaTia.Appointments
Imports PriraTo.DAVLIB

Partial Public Class EWSItemCalendar

    ''' <summary>
    ''' Edits the stored vCalendar of one calendar item or occurrence from a list of set and delete
    ''' field changes. Changes are applied in list order to the event section chosen for
    ''' pathDetails.Instance. A later change to the same property therefore overwrites an earlier
    ''' one, and start or end changes see only time-zone and all-day changes listed before them.
    ''' </summary>
    Public Shared Function UpdateCylaTiaItemVCalendarProperties(ByVal ItemChanges() As ChangeDescriptionType, _
                                                                   ByVal oStoreItem As StoreItem, ByVal pathDetails As ItemPathDetailsType) As CalendarUpdateResult

        ' UpdateResult is not reassigned after this line, so a normal return reports Success.
        Dim UpdateResult As CalendarUpdateResult = CalendarUpdateResult.Success

        Dim origVCal As String = CStr(oStoreItem.GetProperty(pathDetails.FileName, "PR_BNP_vCalendar"))

        Dim oVCalendar As VCalendar = Nothing
        ' If the store yields no calendar, a new empty 2.0 calendar is used so the changes still
        ' produce serialisable output; the DTSTART parse below is skipped whenever Master is
        ' Nothing.
        If Not EWSItemBase.GetVCalendarFromStore(oVCalendar, oStoreItem, pathDetails.FileName) Then
            oVCalendar = New VCalendar("-//CylaTia//EWS 1.0//EN", "2.0")
        End If

        Dim oCalendarItem As New CalendarItemType
        ' The cloned path has its Instance cleared so the current values are read for the series
        ' item rather than the occurrence, while pathDetails itself keeps the instance id for the
        ' lookup below.
        Dim pathDetailsRoot As ItemPathDetailsType = pathDetails.GetClone
        pathDetailsRoot.Instance = ""
        Dim occurrence As OccurrenceInfoType = Nothing
        SetCalendarItemPropertiesFromStore(oCalendarItem, occurrence, oStoreItem, pathDetailsRoot, Nothing, False, Nothing)

        Dim calelement As New PriraTo.DAVLIB.DateElements()
        If Not oVCalendar.Master Is Nothing Then
            CylaTia.Appointments.AppointmentItem.ParseDate(calelement, oVCalendar.Master, "DTSTART", oVCalendar, True)
        End If

        ' The bias of the master DTSTART is the fallback offset for every start, end and
        ' recurrence date written below; without a master it stays at the DateElements default.
        Dim iCalTimeZoneBias As Integer = calelement.TimeZoneBias
        Dim CalendarItemTimeZoneInfo As New EWSItemBase.CalendarItemTimeZoneInfo()
        ' Time-zone ids of the current item are what GetBiasForInstance uses in the start and end
        ' cases to find a per-occurrence bias.
        CalendarItemTimeZoneInfo.GetTimeZoneIds(oCalendarItem)

        ' Default parameter text for DTSTART and DTEND when the event is not all-day and no new
        ' start or end time zone has been seen.
        Dim DateStartAttributes As String = GetTimeZoneAttribute(oCalendarItem)

        occurrence = New OccurrenceInfoType()
        Dim occurrenceIndex As Integer = 0
        Dim vEvent As VDataSection = Nothing
        ' Resolves the event section and occurrence times for the instance named in pathDetails;
        ' occurrence is reused by the start, end and recurrence cases.
        GetEventInstance(vEvent, occurrenceIndex, occurrence, oVCalendar, pathDetails, oCalendarItem, CalendarItemTimeZoneInfo, iCalTimeZoneBias, True)
        If Not String.IsNullOrEmpty(pathDetails.Instance) Then
            If vEvent Is Nothing Then
                vEvent.AddValue("SUMMARY", oCalendarItem.Subject, "")
                If oCalendarItem.IsAllDayEvent AndAlso iCalTimeZoneBias = 0 Then
                    iCalTimeZoneBias = GetMailboxTimeZoneBias(New EWSUser(oStoreItem.Mailbox, oStoreItem.Postoffice), occurrence.Start)
                End If
                vEvent.RemoveValue("ATTENDEE", "")
                Dim attCount As Integer = SetAttendees(vEvent, oCalendarItem)
            ElseIf oCalendarItem.IsAllDayEvent AndAlso iCalTimeZoneBias = 0 Then
                iCalTimeZoneBias = GetMailboxTimeZoneBias(New EWSUser(oStoreItem.Mailbox, oStoreItem.Postoffice), occurrence.Start)
            End If
        Else
            ' Without an instance id the master section is edited and the occurrence spans the
            ' item's own start and end, which sets the meeting length used by the recurrence case.
            vEvent = oVCalendar.Master
            occurrence.Start = oCalendarItem.Start
            occurrence.End = oCalendarItem.End
        End If

        Dim defaultItemClass As String = EWSUtility.GetDefaultItemClass(pathDetails)
        Dim FileName As String = pathDetails.FileName

        ' Current attendees are parsed once so that replacing only the required or only the
        ' optional list can rebuild the ATTENDEE lines with the other list kept.
        Dim existingAttendees As New EWSItemCalendar.AppointmentDetails
        existingAttendees.Parse(vEvent)
        Dim calChangesHasActions As Boolean = False
        Dim isAllDayEvent As Boolean = oCalendarItem.IsAllDayEvent
        Dim instanceTimeZone As TimeZoneDefinitionType = Nothing
        ' Scratch item holding the times and reminder settings the alarm is built from. Start
        ' changes, reminder changes and extended-property changes update it; end changes do not.
        Dim o As New CalendarItemType
        o.Start = oCalendarItem.Start
        o.End = oCalendarItem.End
        o.ReminderIsSet = oCalendarItem.ReminderIsSet
        o.ReminderMinutesBeforeStart = oCalendarItem.ReminderMinutesBeforeStart
        Dim updateAlarm = False

        ' Only SetItemFieldType and DeleteItemFieldType entries are acted on; changes of any other
        ' type pass through without effect.
        For Each ItemChange As ItemChangeDescriptionType In ItemChanges
            If ItemChange.GetType Is GetType(SetItemFieldType) Then
                Dim setItemField As SetItemFieldType = ItemChange
                If ItemChange.Item.GetType Is GetType(PathToUnindexedFieldType) Then
                    Dim pathToUnindexedField As PathToUnindexedFieldType = ItemChange.Item
                    Dim calendarItem As CalendarItemType = DirectCast(setItemField.Item1, CalendarItemType)

                    Select Case pathToUnindexedField.FieldURI

                        Case UnindexedFieldURIType.calendarStart
                            Dim iInstanceBias As Integer = 0
                            ' Bias choice: the occurrence's original start is looked up in the
                            ' item's time-zone data, and the calendar bias is used when that
                            ' lookup fails. For example, a failed lookup with a calendar bias of
                            ' -60 gives -60.
                            If CalendarItemTimeZoneInfo Is Nothing OrElse Not CalendarItemTimeZoneInfo.GetBiasForInstance(occurrence.OriginalStart, iInstanceBias) Then
                                iInstanceBias = iCalTimeZoneBias
                            End If
                            Dim instanceAttributes As String = DateStartAttributes
                            ' All-day dates take VALUE=DATE. Otherwise a StartTimeZone or
                            ' EndTimeZone seen earlier in the list replaces the default attributes
                            ' with its TZID, and a Local start is written with zero bias because
                            ' the TZID already names the zone.
                            If (isAllDayEvent) Then
                                instanceAttributes = "VALUE=DATE"
                            ElseIf Not instanceTimeZone Is Nothing Then
                                instanceAttributes = "TZID=" & instanceTimeZone.Id
                                If calendarItem.Start.Kind = DateTimeKind.Local Then
                                    iInstanceBias = 0
                                End If
                            End If
                            ' o.Start follows the new start so the EXDATE check in the recurrence
                            ' case and the alarm rebuilt after the loop both use it.
                            o.Start = calendarItem.Start
                            SetEventTime(vEvent, "DTSTART", calendarItem.Start, iInstanceBias, isAllDayEvent, instanceAttributes)

                        Case UnindexedFieldURIType.calendarEnd
                            Dim iInstanceBias As Integer = 0
                            If CalendarItemTimeZoneInfo Is Nothing OrElse Not CalendarItemTimeZoneInfo.GetBiasForInstance(occurrence.OriginalStart, iInstanceBias) Then
                                iInstanceBias = iCalTimeZoneBias
                            End If
                            Dim instanceAttributes As String = DateStartAttributes
                            ' Same attribute and bias rules as the start case, applied to the end
                            ' value; o.End is left unchanged.
                            If (isAllDayEvent) Then
                                instanceAttributes = "VALUE=DATE"
                            ElseIf Not instanceTimeZone Is Nothing Then
                                instanceAttributes = "TZID=" & instanceTimeZone.Id
                                If calendarItem.End.Kind = DateTimeKind.Local Then
                                    iInstanceBias = 0
                                End If
                            End If
                            SetEventTime(vEvent, "DTEND", calendarItem.End, iInstanceBias, isAllDayEvent, instanceAttributes)

                        Case UnindexedFieldURIType.itemSubject
                            ' Update the Summary property
                            vEvent.SetValue("SUMMARY", EncodeVDataString(calendarItem.Subject, "UTF-8"), "")
                        ' Location is encoded the same way as the subject before being stored.
                        Case UnindexedFieldURIType.calendarLocation
                            vEvent.SetValue("LOCATION", EncodeVDataString(calendarItem.Location, "UTF-8"), "")

                        Case UnindexedFieldURIType.calendarIsAllDayEvent
                            ' The updated flag also governs how later start or end changes in the
                            ' list format their dates; changes earlier in the list already used
                            ' the old value.
                            isAllDayEvent = calendarItem.IsAllDayEvent
                            Dim currentValue As String = vEvent.GetStringValue("X-MICROSOFT-CDO-ALLDAYEVENT")
                            Dim newValue As String = String.Empty
                            If isAllDayEvent Then
                                newValue = "TRUE"
                            Else
                                newValue = "FALSE"
                            End If
                            vEvent.SetValue("X-MICROSOFT-CDO-ALLDAYEVENT", newValue)

                            Dim VEventValue As VDataValue = Nothing
                            ' Existing DTSTART and DTEND values keep their text but have their
                            ' parameters replaced with VALUE=DATE.
                            VEventValue = vEvent.GetValue("DTSTART")
                            If Not VEventValue Is Nothing Then
                                VEventValue.Attributes = "VALUE=DATE"
                                vEvent.SetValue("DTSTART", VEventValue)
                            End If

                            VEventValue = vEvent.GetValue("DTEND")
                            If Not VEventValue Is Nothing Then
                                VEventValue.Attributes = "VALUE=DATE"
                                vEvent.SetValue("DTEND", VEventValue)
                            End If

                            ' A flag that differs, compared case-insensitively, marks the calendar
                            ' so recurrence exceptions are removed after the loop. For example,
                            ' stored "true" and new "TRUE" count as unchanged.
                            calChangesHasActions = (calChangesHasActions OrElse Not CaseInsensitiveStringsMatch(currentValue, newValue))

                        Case UnindexedFieldURIType.itemSensitivity
                            ' The EWS sensitivity number is mapped to an iCalendar CLASS value by
                            ' GetSensitityClass.
                            vEvent.SetValue("CLASS", GetSensitityClass(calendarItem.Sensitivity))

                        Case UnindexedFieldURIType.calendarRecurrence
                            Try
                                Dim currentValue As String = vEvent.GetStringValue("RRULE")
                                ' A missing RRULE is normalised to empty, so the comparison at the
                                ' end of this case sees no change when neither old nor new has a
                                ' rule.
                                If String.IsNullOrEmpty(currentValue) Then
                                    currentValue = String.Empty
                                End If
                                Dim newValue As String = String.Empty

                                If IsRecurring(calendarItem) Then
                                    ' Length of the current occurrence in minutes. For example,
                                    ' 09:00 to 10:30 gives 90.
                                    Dim meetingWindowInMin As Integer = CInt(DateDiff(DateInterval.Minute, occurrence.Start, occurrence.End))
                                    If calendarItem.Start <> Nothing Then
                                        ' DTSTART and DTEND are rewritten from the changed item's
                                        ' times, offset by the negated calendar bias. They use the
                                        ' all-day state read from the store before any change.
                                        vEvent.SetValue("DTSTART", VDataUtility.FormatVDataDate(calendarItem.Start, oCalendarItem.IsAllDayEvent, -1 * iCalTimeZoneBias, False), DateStartAttributes)
                                        vEvent.SetValue("DTEND", VDataUtility.FormatVDataDate(calendarItem.End.AddMinutes(meetingWindowInMin), oCalendarItem.IsAllDayEvent, -1 * iCalTimeZoneBias, False), DateStartAttributes)
                                    End If
                                    ' The RRULE is built from the recurrence pattern and last
                                    ' occurrence; a non-recurring item gets an empty RRULE, which
                                    ' clears the rule.
                                    newValue = GetRRule(calendarItem.Recurrence, calendarItem.LastOccurrence)
                                    vEvent.SetValue("RRULE", newValue)
                                Else
                                    vEvent.SetValue("RRULE", newValue)
                                End If

                                ' When the recurrence range starts after the item's current start,
                                ' that start is added to EXDATE so the slot before the series is
                                ' excluded. For example, a start on 3 March with a range starting
                                ' 5 March adds 3 March.
                                If Not calendarItem.Recurrence Is Nothing AndAlso o.Start > Date.MinValue Then
                                    Dim exdates As List(Of String) = Nothing
                                    Dim seriesStartDate As Date = calendarItem.Recurrence.Item1.StartDate
                                    If seriesStartDate > o.Start Then
                                        Dim vDataExDates As VDataValue = vEvent.GetValue("EXDATE")
                                        If vDataExDates Is Nothing Then
                                            vDataExDates = New VDataValue()
                                        End If
                                        If (Not String.IsNullOrEmpty(vDataExDates.Value)) Then
                                            exdates = vDataExDates.Value.Split(","c).ToList
                                        Else
                                            exdates = New List(Of String)
                                        End If

                                        ' The body ends with Exit While, so it runs once and adds
                                        ' at most one date per change.
                                        While seriesStartDate > o.Start
                                            Dim seriesStartDateTime As Date = o.Start
                                            ' When the existing EXDATE carries a TZID and the
                                            ' start is not Local, the start is shifted by the
                                            ' negated calendar bias and marked Local before
                                            ' formatting. For example, a bias of -60 moves 09:00
                                            ' to 10:00.
                                            If Not String.IsNullOrEmpty(vDataExDates.Attributes) AndAlso vDataExDates.Attributes.Contains("TZID=") AndAlso o.Start.Kind <> DateTimeKind.Local Then
                                                seriesStartDateTime = DateTime.SpecifyKind(DateAdd(DateInterval.Minute, -1 * iCalTimeZoneBias, o.Start), DateTimeKind.Local)
                                            End If
                                            Dim StartOfInstanceStartDate As String = VDataUtility.FormatVDataDate(seriesStartDateTime, oCalendarItem.IsAllDayEvent, 0, False)
                                            If exdates.Contains(StartOfInstanceStartDate) = False Then
                                                exdates.Add(StartOfInstanceStartDate)
                                            End If
                                            Exit While
                                        End While

                                        ' The merged list is written back comma-separated; all-day
                                        ' items get VALUE=DATE parameters.
                                        If Not exdates Is Nothing AndAlso exdates.Count > 0 Then
                                            vDataExDates.Value = String.Join(",", exdates.ToArray)
                                            If oCalendarItem.IsAllDayEvent Then
                                                vDataExDates.Attributes = "VALUE=DATE"
                                            End If
                                            vEvent.SetValue("EXDATE", vDataExDates.Value, vDataExDates.Attributes)
                                        Else
                                            calChangesHasActions = True
                                        End If
                                    End If
                                End If
                                ' A different RRULE text also marks the calendar for removal of
                                ' its recurrence exceptions.
                                calChangesHasActions = (calChangesHasActions OrElse Not CaseInsensitiveStringsMatch(currentValue, newValue))
                            Catch ex As Exception
                                ' Any failure while rewriting the recurrence is treated as a
                                ' change, so exceptions are still removed after the loop.
                                calChangesHasActions = True
                            End Try

                        Case UnindexedFieldURIType.itemCategories
                            ' Categories are joined with commas; an empty list writes an empty
                            ' CATEGORIES value.
                            Dim categories As String = ""
                            If calendarItem.Categories.Count() > 0 Then
                                categories = String.Join(",", calendarItem.Categories)
                            End If
                            vEvent.SetValue("CATEGORIES", categories)

                        Case UnindexedFieldURIType.itemBody
                            ' Update the description field
                            EWSItemBase.SetVDATABodyProperty(vEvent, calendarItem.Body)

                        Case UnindexedFieldURIType.calendarRequiredAttendees
                            ' The required list is replaced wholesale. All ATTENDEE lines are then
                            ' removed and rebuilt from both lists, so optional attendees survive.
                            existingAttendees.RequiredAttendees.Clear()
                            If Not calendarItem.RequiredAttendees Is Nothing Then
                                For Each User As AttendeeType In calendarItem.RequiredAttendees
                                    existingAttendees.RequiredAttendees.Add(User)
                                Next
                            End If
                            vEvent.RemoveValue("ATTENDEE", "")
                            SetAttendees(vEvent, existingAttendees.RequiredAttendees.ToArray, existingAttendees.OptionalAttendees.ToArray)

                        Case UnindexedFieldURIType.calendarOptionalAttendees
                            ' Mirror of the required case: the optional list is replaced and all
                            ' ATTENDEE lines are rebuilt from both lists.
                            existingAttendees.OptionalAttendees.Clear()
                            If Not calendarItem.OptionalAttendees Is Nothing Then
                                For Each User As AttendeeType In calendarItem.OptionalAttendees
                                    existingAttendees.OptionalAttendees.Add(User)
                                Next
                            End If
                            vEvent.RemoveValue("ATTENDEE", "")
                            SetAttendees(vEvent, existingAttendees.RequiredAttendees.ToArray, existingAttendees.OptionalAttendees.ToArray)

                        Case UnindexedFieldURIType.calendarTimeZone
                            ' Both this and the next case add the MeetingTimeZone through the
                            ' name-based overload, which adds nothing when the name is empty.
                            AddTimeZone(oVCalendar, calendarItem.MeetingTimeZone)

                        Case UnindexedFieldURIType.calendarMeetingTimeZone
                            AddTimeZone(oVCalendar, calendarItem.MeetingTimeZone)

                        Case UnindexedFieldURIType.calendarStartTimeZone
                            ' The first start or end time zone in the list becomes
                            ' instanceTimeZone; a later one is added to the calendar but does not
                            ' replace it.
                            AddTimeZone(oVCalendar, calendarItem.StartTimeZone)
                            If instanceTimeZone Is Nothing Then
                                instanceTimeZone = calendarItem.StartTimeZone
                            End If

                        Case UnindexedFieldURIType.calendarEndTimeZone
                            AddTimeZone(oVCalendar, calendarItem.EndTimeZone)
                            If instanceTimeZone Is Nothing Then
                                instanceTimeZone = calendarItem.EndTimeZone
                            End If

                        Case UnindexedFieldURIType.itemReminderIsSet
                            ' Reminder changes only record values on o and set updateAlarm; the
                            ' alarm itself is rebuilt once after the loop.
                            o.ReminderIsSet = calendarItem.ReminderIsSet
                            o.ReminderIsSetSpecified = True
                            updateAlarm = True

                        Case UnindexedFieldURIType.itemReminderMinutesBeforeStart
                            o.ReminderMinutesBeforeStart = calendarItem.ReminderMinutesBeforeStart
                            updateAlarm = True

                        Case UnindexedFieldURIType.itemReminderDueBy
                            o.ReminderDueBy = calendarItem.ReminderDueBy
                            o.ReminderDueBySpecified = True
                            updateAlarm = True

                        Case UnindexedFieldURIType.itemReminderNextTime
                            o.ReminderNextTime = calendarItem.ReminderNextTime
                            o.ReminderNextTimeSpecified = True
                            updateAlarm = True

                    End Select
                ElseIf ItemChange.Item.GetType Is GetType(PathToExtendedFieldType) Then
                    ' Extended properties are copied onto o for the alarm rebuild; any failure
                    ' while copying is swallowed and the remaining changes still apply.
                    Dim pathToExtendedField As PathToExtendedFieldType = ItemChange.Item
                    If Not setItemField.Item1 Is Nothing Then
                        Try
                            Dim item As ItemType = setItemField.Item1

                            If Not item.ExtendedProperty Is Nothing Then
                                For Each extendedProperty As ExtendedPropertyType In item.ExtendedProperty
                                    EWSItemBase.SetExtendedProperty(o, extendedProperty)
                                Next
                            End If
                            updateAlarm = True
                        Catch ex As Exception
                        End Try
                    End If
                End If

            ElseIf ItemChange.GetType Is GetType(DeleteItemFieldType) Then
                Dim deleteItemField As DeleteItemFieldType = ItemChange
                ' Deleting one attendee list empties it and rebuilds the ATTENDEE lines from the
                ' list that remains.
                If ItemChange.Item.GetType Is GetType(PathToUnindexedFieldType) Then
                    Dim pathToUnindexedField As PathToUnindexedFieldType = DirectCast(ItemChange.Item, PathToUnindexedFieldType)
                    Select Case pathToUnindexedField.FieldURI
                        Case UnindexedFieldURIType.calendarRequiredAttendees
                            existingAttendees.RequiredAttendees.Clear()
                            vEvent.RemoveValue("ATTENDEE", "")
                            SetAttendees(vEvent, existingAttendees.RequiredAttendees.ToArray, existingAttendees.OptionalAttendees.ToArray)

                        Case UnindexedFieldURIType.calendarOptionalAttendees
                            existingAttendees.OptionalAttendees.Clear()
                            vEvent.RemoveValue("ATTENDEE", "")
                            SetAttendees(vEvent, existingAttendees.RequiredAttendees.ToArray, existingAttendees.OptionalAttendees.ToArray)
                        ' Deleting recurrence or a start or end time zone only marks the calendar;
                        ' no RRULE or VTIMEZONE is removed here.
                        Case UnindexedFieldURIType.calendarRecurrence
                            calChangesHasActions = True
                        Case UnindexedFieldURIType.calendarStartTimeZone
                            calChangesHasActions = True
                        Case UnindexedFieldURIType.calendarEndTimeZone
                            calChangesHasActions = True
                    End Select

                End If
            End If
        Next

        ' The alarm is written to the master section, built from the values collected on o.
        If updateAlarm Then
            EWSItemBase.SetAlarm(o, oVCalendar.Master, Nothing)
        End If

        ' Exceptions are removed when an all-day flag or RRULE changed, recurrence handling
        ' failed, or a recurrence or time-zone field was deleted.
        If calChangesHasActions Then
            oVCalendar.RemoveRecurrenceExceptions()
        End If

        ' The whole calendar, including any added VTIMEZONE sections, is serialised back into the
        ' property it was read from.
        oStoreItem.SetProperty(pathDetails.FileName, "PR_BNP_vCalendar", oVCalendar.Serialise(True, True))

        Return UpdateResult
    End Function

    ''' <summary>
    ''' Writes one date property with the given parameter text. The bias is negated before
    ''' formatting, so a bias of 60 is passed as -60. For a Local time with a TZID parameter the
    ''' bias is zeroed, because the zone already gives the offset.
    ''' </summary>
    Public Shared Sub SetEventTime(ByVal vEvent As VDataSection, _
                                   ByVal sLabel As String, _
                                   ByVal dt As Date, _
                                   ByVal iPropInstanceBias As Int32, _
                                   ByVal bInstanceIsAllDayEvent As Boolean, _
                                   ByVal sInstanceAttributes As String)

        If dt.Kind = DateTimeKind.Local AndAlso Not String.IsNullOrEmpty(sInstanceAttributes) AndAlso sInstanceAttributes.ToUpperInvariant.Contains("TZID=") Then
            iPropInstanceBias = 0
        End If
        vEvent.SetValue(sLabel, VDataUtility.FormatVDataDate(dt, bInstanceIsAllDayEvent, -1 * iPropInstanceBias, bInstanceIsAllDayEvent), sInstanceAttributes)

    End Sub

    ''' <summary>
    ''' Maps EWS sensitivity numbers to iCalendar CLASS values: 0 gives PUBLIC, 1 and 2 both give
    ''' PRIVATE, 3 gives CONFIDENTIAL, and any other number gives an empty string.
    ''' </summary>
    Public Shared Function GetSensitityClass(ByVal iSensitivity As Integer) As String
        Dim sensitivity As String = ""
        Select Case iSensitivity
            Case 3 'CONFIDENTIAL
                sensitivity = "CONFIDENTIAL"
            Case 0 ' Normal
                sensitivity = "PUBLIC"
            Case 1 'PERSONAL
                sensitivity = "PRIVATE"
            Case 2 'PRIVATE
                sensitivity = "PRIVATE"
        End Select
        Return sensitivity
    End Function

    ''' <summary>
    ''' Reports whether the calendar already has a VTIMEZONE with this id; a Nothing calendar or
    ''' empty id returns False without a lookup.
    ''' </summary>
    Public Shared Function HasTimeZone(ByVal oVCalendar As VCalendar, _
                                       ByVal TimeZoneId As String) As Boolean
        Dim TimeZoneExists As Boolean = False

        If Not oVCalendar Is Nothing AndAlso Not String.IsNullOrEmpty(TimeZoneId) Then
            Dim vTimeZone As VDataSection
            vTimeZone = oVCalendar.GetTimeZoneById(TimeZoneId)
            If Not vTimeZone Is Nothing Then
                TimeZoneExists = True
            End If
        End If
        Return TimeZoneExists
    End Function

    ''' <summary>
    ''' Adds a zone by name. It returns True at once when the zone is present; otherwise it builds a
    ''' definition from the system and delegates to the definition overload. It returns False when
    ''' the system lookup fails or anything throws.
    ''' </summary>
    Public Shared Function AddTimeZone(ByVal oVCalendar As VCalendar, ByVal TimeZoneName As String) As Boolean

        Dim TimeZoneAdded As Boolean = True
        Try

            If Not HasTimeZone(oVCalendar, TimeZoneName) Then
                Dim tzDef As New TimeZoneDefinitionType
                If GetTimeZoneDefinitionFromSystem(tzDef, TimeZoneName, 0) Then
                    TimeZoneAdded = AddTimeZone(oVCalendar, tzDef)
                Else
                    TimeZoneAdded = False
                End If
            Else
                TimeZoneAdded = True
            End If
        Catch ex As Exception
            TimeZoneAdded = False
        End Try

        Return TimeZoneAdded

    End Function

    ''' <summary>
    ''' Uses the zone's name through the string overload; an empty name returns False.
    ''' </summary>
    Public Shared Function AddTimeZone(ByVal oVCalendar As VCalendar, ByVal tz As TimeZoneType) As Boolean

        If Not String.IsNullOrEmpty(tz.TimeZoneName) Then
            Return AddTimeZone(oVCalendar, tz.TimeZoneName)
        End If
        Return False

    End Function

    ''' <summary>
    ''' Adds a VTIMEZONE generated from the definition unless one with the same id exists. It
    ''' returns True in both cases and False for a Nothing calendar, definition or empty id.
    ''' </summary>
    Public Shared Function AddTimeZone(ByVal oVCalendar As VCalendar, ByVal tzDef As TimeZoneDefinitionType) As Boolean

        Dim TimeZoneAdded As Boolean = True
        If Not oVCalendar Is Nothing Then
            If Not tzDef Is Nothing Then
                If Not String.IsNullOrEmpty(tzDef.Id) Then
                    Dim vTimeZone As VDataSection
                    vTimeZone = oVCalendar.GetTimeZoneById(tzDef.Id)
                    If vTimeZone Is Nothing Then
                        Dim vTz As VDataSection = oVCalendar.AddSection("VTIMEZONE", 0)

                        GenerateVTimeZone(vTz, tzDef)

                        ' The TimeZones list is created on first use so the new section can be
                        ' registered.
                        If oVCalendar.TimeZones Is Nothing Then
                            oVCalendar.TimeZones = New System.Collections.Generic.List(Of KeyValuePair(Of String, VDataSection))
                        End If
                        oVCalendar.AddTimeZone(vTz, False)
                    End If
                Else
                    TimeZoneAdded = False
                End If
            Else
                TimeZoneAdded = False
            End If
        Else
            TimeZoneAdded = False
        End If

        Return TimeZoneAdded
    End Function

    ''' <summary>
    ''' Parses the master event's attendees and returns their mailboxes, required first then
    ''' optional. It returns Nothing when neither list exists, and an empty list when both exist but
    ''' are empty.
    ''' </summary>
    Public Shared Function GetMeetingAttendees(ByVal oVcal As VCalendar, Optional ByVal bIncludeOrganiser As Boolean = True) As List(Of CylaTia.Protocols.EWS.EmailAddressType)
        Dim addresses As List(Of CylaTia.Protocols.EWS.EmailAddressType) = Nothing

        Dim meetingDetails As New EWSItemCalendar.AppointmentDetails
        meetingDetails.Parse(oVcal.Master, bIncludeOrganiser)

        If Not meetingDetails.RequiredAttendees Is Nothing Then
            If addresses Is Nothing Then
                addresses = New List(Of CylaTia.Protocols.EWS.EmailAddressType)
            End If
            For Each att As CylaTia.Protocols.EWS.AttendeeType In meetingDetails.RequiredAttendees
                addresses.Add(att.Mailbox)
            Next
        End If

        If Not meetingDetails.OptionalAttendees Is Nothing Then
            If addresses Is Nothing Then
                addresses = New List(Of EmailAddressType)
            End If
            For Each att As AttendeeType In meetingDetails.OptionalAttendees
                addresses.Add(att.Mailbox)
            Next
        End If

        Return addresses
    End Function

    ''' <summary>
    ''' Loads the stored calendar text, parses its VEVENT sections and delegates to the calendar
    ''' overload. It returns Nothing when the property is empty or any step throws.
    ''' </summary>
    Public Shared Function GetMeetingAttendees(ByVal oStoreItem As StoreItem, ByVal ItemId As String, Optional ByVal bIncludeOrganiser As Boolean = True) As List(Of CylaTia.Protocols.EWS.EmailAddressType)
        Dim retVal As List(Of CylaTia.Protocols.EWS.EmailAddressType)
        Try
            retVal = Nothing

            Dim sVCalendar As String = CStr(oStoreItem.GetProperty(ItemId, "PR_BNP_vCalendar"))

            If Not String.IsNullOrEmpty(sVCalendar) Then
                Dim oVCalendar As New VCalendar
                oVCalendar.Load(sVCalendar)
                oVCalendar.ParseSections(True, True, "VEVENT")
                retVal = GetMeetingAttendees(oVCalendar, bIncludeOrganiser)
            End If

        Catch ex As Exception
            retVal = Nothing
        End Try

        Return retVal
    End Function

    Public Shared Function EMailAddressesMatch(ByVal s1 As String, ByVal s2 As String) As Boolean
        Dim retVal As Boolean
        Try
            If s1 = s2 Then
                retVal = True
            ElseIf Not (s1 Is Nothing OrElse s2 Is Nothing) Then
                retVal = s1.ToLowerInvariant = s2.ToLowerInvariant
            Else
                retVal = False
            End If
        Catch ex As Exception
            retVal = False
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Builds a cancellation from the stored calendar: the subject is "Cancelled: " plus the
    ''' decoded PR_SUBJECT, and the master gets METHOD set to CANCEL. It returns True unless an
    ''' exception occurs, whether or not a message was dispatched.
    ''' </summary>
    Public Shared Function SendCancellationNotification(ByVal oStoreItem As StoreItem, _
                                                        ByVal ItemId As String, _
                                                        ByVal sOwnerEmailAddress As String) As Boolean
        Dim retval As Boolean
        Try
            retval = True
            Dim subject As String = "Cancelled: "

            Dim s1 As String = CStr(oStoreItem.GetProperty(ItemId, "PR_SUBJECT"))
            Dim charset1 As String = ""
            subject = subject & PriraTo.TransferEncoding.DecodeMIMEHeader(s1, charset1, False, False)

            Dim sVCalendar As String = CStr(oStoreItem.GetProperty(ItemId, "PR_BNP_vCalendar"))
            If Not String.IsNullOrEmpty(sVCalendar) Then

                Dim oVCalendar As New VCalendar
                oVCalendar.Load(sVCalendar)
                oVCalendar.ParseSections(True, True, "VEVENT")

                oVCalendar.Master.SetValue("METHOD", New VDataValue("CANCEL"))
                Dim calChange As New EWSItemCalendar.AppointmentDetails
                calChange.Parse(oVCalendar.Master)

                Dim participants As New List(Of CylaTia.Protocols.EWS.EmailAddressType)

                If Not calChange.RequiredAttendees Is Nothing Then
                    For Each att As CylaTia.Protocols.EWS.AttendeeType In calChange.RequiredAttendees
                        participants.Add(att.Mailbox)
                    Next
                End If

                If Not calChange.OptionalAttendees Is Nothing Then
                    For Each att As CylaTia.Protocols.EWS.AttendeeType In calChange.OptionalAttendees
                        participants.Add(att.Mailbox)
                    Next
                End If


                ' Dispatch happens only when exactly one participant was collected and that
                ' address differs from the owner's, compared case-insensitively.
                If participants.Count = 1 AndAlso Not EMailAddressesMatch(participants(0).EmailAddress, sOwnerEmailAddress) Then
                    Dim sendResult As EWSItemMessage.SendStatus = DispatchVCalendar(oVCalendar, New EWSUser() With {.Account = oStoreItem.Postoffice, .UserName = oStoreItem.Mailbox}, participants, sOwnerEmailAddress, subject, "CANCEL")
                End If

            End If

        Catch ex As Exception
            retval = False
        End Try
        Return retval
    End Function
End Class
