' Handles EWS update requests for calendar items kept in a StoreItem: it applies field changes,
' rewrites the stored vCalendar, and sends meeting requests and cancellations. It also has helpers
' that turn EWS time-zone definitions into VTIMEZONE-style sections and format values.
' UpdateCylaTiaItemProperties drives the flow in order. It builds a reference object from the
' changes with GetChangeReferenceObject and caches the current attendees. It then applies
' deletions and sets through UpdateCylaTiaIndexProperties, DeleteField and SetField, refreshes the
' vCalendar properties and change key, and finally calls SendUpdates when a notifiable field
' changed. Every function is Shared and works only on the store item and objects passed in, so
' there is no state kept between calls.
Imports CylaTia.Administration
Imports CylaTia.Framework
Imports CylaTia.Store
Imports CylaTia.Protocols.EWS

Imports PriraTo.DAVLIB

Partial Public Class EWSItemCalendar

    ''' <summary>
    ''' Applies one set-field change to the store item and reports whether attendees need to hear
    ''' about it. Only unindexed paths are written, through SetCylaTiaIndexProperty, which gets both
    ''' the new value item and the reference object built from the whole change set. Indexed and
    ''' extended paths leave the store unchanged and return Success.
    ''' </summary>
    Public Shared Function SetField(ByVal update As ItemChangeDescriptionType,
                                    ByVal oStoreItem As StoreItem, ByVal pathDetails As ItemPathDetailsType,
                                    ByVal ChangeReferenceObject As CalendarItemType) As CalendarUpdateResult
        Dim cur As CalendarUpdateResult = CalendarUpdateResult.Success

        'we use set instead of append for calendars because we have to handle the vCalendar as well, and setting is a collection property which we're treating as a single value

        Dim setFieldUpdate As SetItemFieldType = update
        If update.Item.GetType Is GetType(PathToUnindexedFieldType) Then

            Dim propertyPath As PathToUnindexedFieldType = update.Item
            SetCylaTiaIndexProperty(oStoreItem, pathDetails.FileName, propertyPath, setFieldUpdate.Item1, ChangeReferenceObject)

            ' These seven fields mark the item as worth re-sending. For example, a new
            ' calendarStart gives SuccessWithNotifiableChange, while a new subject leaves Success.
            ' The store write above happens in both cases.
            If propertyPath.FieldURI = UnindexedFieldURIType.calendarRequiredAttendees Or
                propertyPath.FieldURI = UnindexedFieldURIType.calendarIsAllDayEvent Or
                propertyPath.FieldURI = UnindexedFieldURIType.calendarStart Or
                propertyPath.FieldURI = UnindexedFieldURIType.calendarEnd Or
                propertyPath.FieldURI = UnindexedFieldURIType.calendarRecurrence Or
                propertyPath.FieldURI = UnindexedFieldURIType.itemSensitivity Or
                propertyPath.FieldURI = UnindexedFieldURIType.calendarOptionalAttendees Then

                cur = CalendarUpdateResult.SuccessWithNotifiableChange
            End If
        ElseIf update.Item.GetType Is GetType(PathToIndexedFieldType) Then
            'no known indexes on calendars
        ElseIf update.Item.GetType Is GetType(PathToExtendedFieldType) Then
            Dim propertyPath As PathToExtendedFieldType = update.Item

            If setFieldUpdate.Item1 IsNot Nothing Then
                Try
                    Dim changedItem As ItemType = setFieldUpdate.Item1
                    If changedItem.ExtendedProperty IsNot Nothing AndAlso changedItem.ExtendedProperty.Count() = 1 AndAlso Not String.IsNullOrEmpty(propertyPath.PropertyTag) Then
                    End If
                Catch ex As Exception
                End Try
            End If

        End If

        Return cur
    End Function
    ''' <summary>
    ''' Clears a field named by a delete change. Only required and optional attendees are acted on,
    ''' by passing Nothing as both the value and the reference object. Every other path is left as
    ''' it is. The result is True on every path, so callers can't tell from it whether anything was
    ''' removed.
    ''' </summary>
    Public Shared Function DeleteField(ByVal update As ItemChangeDescriptionType, ByVal oStoreItem As StoreItem, ByVal pathDetails As ItemPathDetailsType) As Boolean

        Dim deleteRet As Boolean = True

        Dim deleteUpdate As DeleteItemFieldType = update
        If update.Item.GetType Is GetType(PathToUnindexedFieldType) Then
            Dim propertyPath As PathToUnindexedFieldType = update.Item


            If propertyPath.FieldURI = UnindexedFieldURIType.calendarRequiredAttendees Or propertyPath.FieldURI = UnindexedFieldURIType.calendarOptionalAttendees Then
                SetCylaTiaIndexProperty(oStoreItem, pathDetails.FileName, propertyPath, Nothing, Nothing)
                deleteRet = True
            End If
        ElseIf update.Item.GetType Is GetType(PathToIndexedFieldType) Then

            'no known indexes on calendars
        ElseIf update.Item.GetType Is GetType(PathToExtendedFieldType) Then
            Dim propertyPath As PathToExtendedFieldType = update.Item

        End If
        Return deleteRet
    End Function


    ''' <summary>
    ''' Gathers the requested timing values (start, end, time zones, recurrence, all-day, meeting
    ''' time zone) from the set changes into RefObj, so later steps work from the target state
    ''' rather than the stored one. RefObj is created when Nothing, and fields that no change names
    ''' keep their existing values. Any exception, such as a value that isn't a CalendarItemType or
    ''' a null array, stops the loop and returns False with RefObj only partly filled.
    ''' </summary>
    Public Shared Function GetChangeReferenceObject(ByVal ItemChanges() As ChangeDescriptionType, ByRef RefObj As CalendarItemType) As Boolean

        Dim Result As Boolean = True

        Try
            If RefObj Is Nothing Then
                RefObj = New CalendarItemType
            End If


            ' The For Each converts every element to ItemChangeDescriptionType, so an element of
            ' another type throws and is caught below.
            For Each itemChange As ItemChangeDescriptionType In ItemChanges
                If itemChange.GetType Is GetType(SetItemFieldType) Then

                    If itemChange.Item.GetType Is GetType(PathToUnindexedFieldType) Then
                        Dim SetUnindexedField As PathToUnindexedFieldType = itemChange.Item
                        Dim PropertyUpdate As SetItemFieldType = itemChange

                        Select Case SetUnindexedField.FieldURI
                            Case UnindexedFieldURIType.calendarStart
                                RefObj.Start = CType(PropertyUpdate.Item1, CalendarItemType).Start
                                ' The value-type fields need their Specified flag set, or the new
                                ' value is treated as absent.
                                RefObj.StartSpecified = True
                            Case UnindexedFieldURIType.calendarEnd
                                RefObj.End = CType(PropertyUpdate.Item1, CalendarItemType).End
                                RefObj.EndSpecified = True
                            Case UnindexedFieldURIType.calendarStartTimeZone
                                ' Time-zone ids, time-zone definitions and recurrence have no
                                ' Specified flag, so they are copied as given, Nothing included.
                                RefObj.StartTimeZone = CType(PropertyUpdate.Item1, CalendarItemType).StartTimeZone
                            Case UnindexedFieldURIType.calendarStartTimeZoneId
                                RefObj.StartTimeZoneId = CType(PropertyUpdate.Item1, CalendarItemType).StartTimeZoneId
                            Case UnindexedFieldURIType.calendarEndTimeZone
                                RefObj.EndTimeZone = CType(PropertyUpdate.Item1, CalendarItemType).EndTimeZone
                            Case UnindexedFieldURIType.calendarEndTimeZoneId
                                RefObj.EndTimeZoneId = CType(PropertyUpdate.Item1, CalendarItemType).EndTimeZoneId
                            Case UnindexedFieldURIType.calendarIsRecurring
                                RefObj.IsRecurring = CType(PropertyUpdate.Item1, CalendarItemType).IsRecurring
                                RefObj.IsRecurringSpecified = True
                            Case UnindexedFieldURIType.calendarRecurrence
                                RefObj.Recurrence = CType(PropertyUpdate.Item1, CalendarItemType).Recurrence
                            Case UnindexedFieldURIType.calendarIsAllDayEvent
                                RefObj.IsAllDayEvent = CType(PropertyUpdate.Item1, CalendarItemType).IsAllDayEvent
                                RefObj.IsAllDayEventSpecified = True
                            Case UnindexedFieldURIType.calendarMeetingTimeZone
                                RefObj.MeetingTimeZone = CType(PropertyUpdate.Item1, CalendarItemType).MeetingTimeZone
                        End Select
                    End If
                End If

            Next

        Catch ex As Exception
            Result = False
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns the new value item of the first set change on the given unindexed field, or Nothing
    ''' when no set change names it. Later changes to the same field are ignored because the loop
    ''' exits on the first match. There is no Try here, so a null array or a foreign element type
    ''' throws to the caller.
    ''' </summary>
    Public Shared Function GetItemChange(ByVal ItemChanges() As ChangeDescriptionType, ByVal URI As UnindexedFieldURIType) As ItemType
        Dim Result As ItemType = Nothing

        For Each itemChange As ItemChangeDescriptionType In ItemChanges
            If itemChange.GetType Is GetType(SetItemFieldType) Then

                If itemChange.Item.GetType Is GetType(PathToUnindexedFieldType) Then
                    Dim SetUnindexedField As PathToUnindexedFieldType = itemChange.Item
                    Dim PropertyUpdate As SetItemFieldType = itemChange

                    If SetUnindexedField.FieldURI = URI Then
                        Result = PropertyUpdate.Item1
                        Exit For
                    End If
                End If
            End If

        Next

        Return Result

    End Function

    ''' <summary>
    ''' Runs the whole change set against the store item in two passes, with all deletions before
    ''' any sets. Append changes are recognised but do nothing.
    ''' </summary>
    Public Shared Function UpdateCylaTiaIndexProperties(ByVal ItemChanges() As ChangeDescriptionType, ByVal oStoreItem As StoreItem,
                                      ByVal pathDetails As ItemPathDetailsType, ByVal ChangeReferenceObject As CalendarItemType) As CalendarUpdateResult

        Dim updateResult As CalendarUpdateResult = CalendarUpdateResult.Success

        Dim sItemClass As String
        Dim sFileName As String


        sItemClass = EWSUtility.GetDefaultItemClass(pathDetails)
        sFileName = pathDetails.FileName
        'deletions are applied first, otherwise display may blow up with missing items

        For Each itemChange As ItemChangeDescriptionType In ItemChanges
            If itemChange.GetType Is GetType(DeleteItemFieldType) Then

                updateResult = DeleteField(itemChange, oStoreItem, pathDetails)
            End If
        Next

        'now, update - this also causes implicit changes (like start/end/all-day stuff)
        'and if the ITEM doesn't set those items. see setField() (above)
        For Each itemChange As ItemChangeDescriptionType In ItemChanges
            If itemChange.GetType Is GetType(SetItemFieldType) Then
                ' SetField is handed the reference object, so each field write has the target
                ' start, end and time-zone values gathered from every change, not only the one
                ' being applied.
                updateResult = SetField(itemChange, oStoreItem, pathDetails, ChangeReferenceObject)
            ElseIf itemChange.GetType Is GetType(AppendToItemFieldType) Then
            End If
        Next

        Return updateResult

    End Function


    ''' <summary>
    ''' Sends the saved meeting to its attendees and cancels it for anyone who was dropped. The item
    ''' is re-read from the store, so this must run after the changes are written, and
    ''' OriginalAttendees must be the list taken before them. Returns True in every case, because
    ''' the send statuses are not checked.
    ''' </summary>
    Public Shared Function SendUpdates(ByVal oStoreItem As StoreItem, ByVal pathDetails As ItemPathDetailsType, ByVal sDefaultSender As String, ByVal OriginalAttendees As List(Of EmailAddressType)) As Boolean

        Dim Result As Boolean = True

        Dim OriginalItem As CalendarItemType = Nothing
        Dim occInfo As OccurrenceInfoType = Nothing
        ' OriginalItem starts as Nothing and is filled here from the stored item, so the
        ' organizer, subject and attendees used below are the updated ones.
        SetCalendarItemPropertiesFromStore(OriginalItem, occInfo, oStoreItem, pathDetails, Nothing, True, Nothing)

        Dim sender As String = ""
        If OriginalItem.Organizer IsNot Nothing Then
            Dim addr As EmailAddressType = OriginalItem.Organizer.Item
            sender = addr.EmailAddress
        End If

        ' The organizer's address is preferred, and sDefaultSender is used only when there is no
        ' organizer or its address is empty. With neither, nothing is sent at all.
        If String.IsNullOrEmpty(sender) Then
            sender = sDefaultSender
        End If

        If Not String.IsNullOrEmpty(sender) Then
            Dim vCal As New VCalendar

            If GenerateVCALENDAR(vCal, OriginalItem, OriginalItem.UID) Then
                ' The request goes to every recipient GetMeetingRecipients returns for the updated
                ' item, with method REQUEST, using the postoffice and mailbox from the request
                ' path.
                Dim ret As EWSItemMessage.SendStatus = DispatchVCalendar(vCal, New EWSUser With {.Account = pathDetails.Postoffice, .UserName = pathDetails.Mailbox}, GetMeetingRecipients(OriginalItem), sender, OriginalItem.Subject, "REQUEST")
            End If

            'look for cancellations
            'better way is to do this in the updateitem, and deal with it from the client side but M$ seem to leave that to the server.....
            Dim removedAttendees As List(Of EmailAddressType) = New List(Of EmailAddressType)
            ' Attendees are compared by address with case ignored, so an old address that differs
            ' from a new one only in letter case counts as kept and is not cancelled. Each old
            ' attendee is checked against every new one.
            Dim newAttendees As List(Of EmailAddressType) = GetMeetingAttendees(vCal, True)
            If OriginalAttendees IsNot Nothing Then
                For Each attendee As EmailAddressType In OriginalAttendees
                    Dim fExists As Boolean = False

                    If newAttendees IsNot Nothing Then

                        For Each newAttendee As EmailAddressType In newAttendees
                            If newAttendee.EmailAddress.ToLowerInvariant = attendee.EmailAddress.ToLowerInvariant Then
                                fExists = True
                                Exit For
                            End If
                        Next
                    End If

                    If Not fExists Then
                        removedAttendees.Add(attendee)
                    End If
                Next

                If removedAttendees.Count > 0 Then
                    ' The same vCalendar is reused for the cancellation. Its METHOD becomes
                    ' CANCEL, the subject gets a "Cancelled: " prefix, and it goes only to the
                    ' removed attendees. Without a master section no cancellation is sent.
                    If vCal.Master IsNot Nothing Then
                        vCal.Master.SetValue("METHOD", New VDataValue("CANCEL"))
                        Dim cancelText As String = "Cancelled: " & OriginalItem.Subject
                        Dim ret As EWSItemMessage.SendStatus = DispatchVCalendar(vCal, New EWSUser With {.Account = pathDetails.Postoffice, .UserName = pathDetails.Mailbox}, removedAttendees, sender, cancelText, "CANCEL")
                    End If
                End If
            End If
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Fills a reference object with the stored start and end of the item, or of the entry named by
    ''' sItemId, plus master time-zone data. Always returns True.
    ''' </summary>
    Public Shared Function LoadStoreReferenceProperties(ByVal oStoreItem As StoreItem, ByRef ChangeReferenceObject As CalendarItemType, Optional ByVal sItemId As String = "") As Boolean

        Dim lRes As Boolean = True

        If ChangeReferenceObject Is Nothing Then
            ChangeReferenceObject = New CalendarItemType
        End If

        ' Time-zone properties load before the dates because IsAllDayEvent, as it stands after
        ' this call, picks the DateTimeKind: all-day dates are tagged Unspecified and others Utc.
        ' SpecifyKind only relabels the value and does no conversion.
        GetMasterTimeZoneProperties(oStoreItem, sItemId, ChangeReferenceObject, False)

        ChangeReferenceObject.Start = DateTime.SpecifyKind(oStoreItem.GetProperty(sItemId, "PR_START_DATE"), CInt(IIf(ChangeReferenceObject.IsAllDayEvent, DateTimeKind.Unspecified, DateTimeKind.Utc)))
        ChangeReferenceObject.StartSpecified = True

        ChangeReferenceObject.End = DateTime.SpecifyKind(oStoreItem.GetProperty(sItemId, "PR_END_DATE"), CInt(IIf(ChangeReferenceObject.IsAllDayEvent, DateTimeKind.Unspecified, DateTimeKind.Utc)))
        ChangeReferenceObject.EndSpecified = True

        Return lRes
    End Function

    ''' <summary>
    ''' Updates a stored calendar item from an EWS change set. It returns False only when the index
    ''' update reports Failed; the vCalendar write and the sending don't affect the result.
    ''' </summary>
    Public Shared Function UpdateCylaTiaItemProperties(ByVal ItemChanges() As ChangeDescriptionType, ByVal oStoreItem As StoreItem,
                                      ByVal pathDetails As ItemPathDetailsType, Optional ByVal SendOptions As CalendarItemUpdateOperationType = CalendarItemUpdateOperationType.SendToNone, Optional ByVal sDefaultSender As String = "", Optional Requestor As EWSSOAPRequest = Nothing) As Boolean
        Dim ChangeReferenceObject As New CalendarItemType

        ' The reference object is built from the changes first and then given the master's
        ' time-zone data, so the index writes below see the requested times together with the
        ' stored zones.
        GetChangeReferenceObject(ItemChanges, ChangeReferenceObject)
        GetMasterTimeZoneProperties(oStoreItem, pathDetails.FileName, ChangeReferenceObject, True)

        Dim updateResult As CalendarUpdateResult = CalendarUpdateResult.Success


        Dim Result As Boolean = True

        'cache the attendees
        Dim OriginalAttendees As List(Of EmailAddressType) = GetMeetingAttendees(oStoreItem, pathDetails.FileName, True)

        ' Only the master, with an empty Instance, gets index updates. For an occurrence,
        ' updateResult stays Success, so no notifications are sent below.
        If String.IsNullOrEmpty(pathDetails.Instance) Then 'Master only
            updateResult = UpdateCylaTiaIndexProperties(ItemChanges, oStoreItem, pathDetails, ChangeReferenceObject)
            Result = Not (updateResult = CalendarUpdateResult.Failed)
        End If


        'update the vcalendar properties only if we're not in non-committing mode.
        If (SendOptions = CalendarItemUpdateOperationType.SendToNone Or SendOptions = CalendarItemUpdateOperationType.SendToAllAndSaveCopy Or SendOptions = CalendarItemUpdateOperationType.SendToChangedAndSaveCopy Or SendOptions = CalendarItemUpdateOperationType.SendOnlyToChanged) Then
            ' Runs for SendToNone, SendToAllAndSaveCopy, SendToChangedAndSaveCopy and
            ' SendOnlyToChanged. SendOnlyToAll skips both the vCalendar write and the
            ' ME_ITEM_MODIFIEDDATE change-key refresh.
            UpdateCylaTiaItemVCalendarProperties(ItemChanges, oStoreItem, pathDetails)

            oStoreItem.SetProperty(pathDetails.FileName, "ME_ITEM_MODIFIEDDATE", EWSUtility.GetStoreItemChangeKey(pathDetails, "", Nothing, False), -1)
        End If


        ' Attendees are notified only when some set change touched a field that SetField counts as
        ' notifiable. Both branches below then call SendUpdates the same way, and SendToNone sends
        ' nothing.
        If updateResult = CalendarUpdateResult.SuccessWithNotifiableChange Then
            'not sure what send to all means in updateItem context
            'update only usually means to the people you intend? hmmm. 
            'if it did, you'd have the option of unchecking attendees and cancelling them here......


            Select Case SendOptions
                Case CalendarItemUpdateOperationType.SendOnlyToChanged, CalendarItemUpdateOperationType.SendToChangedAndSaveCopy
                    EWSSOAPRequest.LogDebug("Notifying Attendees with Update", Requestor)
                    'determine if this update is important to be sent to attendees
                    'that is, once we've set all of the properties, compare them with a cached set of properties - if there's changes, we're notifiable
                    'implicit (regen properties) changes may cause this to change - that is, end time updates if start time is changed and the event is "all day"
                    SendUpdates(oStoreItem, pathDetails, sDefaultSender, OriginalAttendees)

                Case CalendarItemUpdateOperationType.SendToAllAndSaveCopy, CalendarItemUpdateOperationType.SendOnlyToAll
                    EWSSOAPRequest.LogDebug("Notifying Attendees with Update", Requestor)
                    SendUpdates(oStoreItem, pathDetails, sDefaultSender, OriginalAttendees)

            End Select
        End If

        ' Every option other than SendToNone marks the invitation status, whether or not anything
        ' was actually sent.
        If Not SendOptions = CalendarItemUpdateOperationType.SendToNone Then
            SetInvitationStatus(oStoreItem, pathDetails.FileName, True)
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Rebuilds the vCalendar text from the item's current stored properties and saves it in
    ''' PR_BNP_vCalendar. Nothing is written when GenerateVCALENDAR returns False, yet the result is
    ''' True either way.
    ''' </summary>
    Public Shared Function GenerateStoreVCALENDAR(ByVal oStoreItem As StoreItem, ByVal pathDetails As ItemPathDetailsType) As Boolean
        Dim Result As Boolean = True

        If Not String.IsNullOrEmpty(pathDetails.Instance) Then 'Master only
        End If


        Dim localReferenceObject = New CalendarItemType
        Dim occinfo As OccurrenceInfoType = Nothing
        SetCalendarItemPropertiesFromStore(localReferenceObject, occinfo, oStoreItem, pathDetails, Nothing, False, Nothing)
        Dim vCal As New VCalendar
        If GenerateVCALENDAR(vCal, localReferenceObject, localReferenceObject.UID) Then
            oStoreItem.SetProperty(pathDetails.FileName, "PR_BNP_vCalendar", vCal.Serialise(True, True), -1)
        End If

        Return Result
    End Function
    ''' <summary>
    ''' Finds the period a transition points to by matching period Ids against tt.Value. A target of
    ''' another kind, or one with no matching Id, gives Nothing. A Period target with a null periods
    ''' array throws.
    ''' </summary>
    Public Shared Function GetTransitionPeriod(ByVal tt As TransitionTargetType, ByVal periods() As PeriodType) As PeriodType
        Dim Result As PeriodType = Nothing
        If tt.Kind = TransitionTargetKindType.Period Then
            For Each period As PeriodType In periods
                If period.Id = tt.Value Then
                    Result = period
                    Exit For
                End If
            Next
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Turns a period's bias text into offset text through TimeZoneBias; the output format is
    ''' whatever SerializeOffset produces.
    ''' </summary>
    Public Shared Function ParseOffsetFromBias(ByVal sBias As String) As String
        Dim ret As String
        Dim tb As New TimeZoneBias
        tb.Parse(sBias)
        ret = tb.SerializeOffset
        Return ret
    End Function
    ''' <summary>
    ''' Builds the yearly RRULE for a recurring-day transition. For example, Occurrence 2, DayOfWeek
    ''' Sunday and Month 3 give "FREQ=YEARLY;BYDAY=2SU;BYMONTH=3", and Occurrence -1 would give
    ''' "-1SU". A Month of 0 or less leaves BYMONTH out.
    ''' </summary>
    Public Shared Function GetTransitionRecurrenceRule(ByVal recurringDate As RecurringDayTransitionType) As String
        Dim Result As String = "FREQ=YEARLY"

        If Not String.IsNullOrEmpty(recurringDate.DayOfWeek.ToString) Then
            Result = Result & ";BYDAY="
            Result = Result & recurringDate.Occurrence.ToString
            ' The day code is the first two letters of the DayOfWeek name in upper case, so Sunday
            ' becomes SU.
            Result = Result & recurringDate.DayOfWeek.ToString.Substring(0, 2).ToUpperInvariant
        End If

        If recurringDate.Month > 0 Then
            Result = Result & ";BYMONTH=" & CStr(recurringDate.Month)
        End If
        Return Result

    End Function

    Public Shared Function GetTimeZoneInfo(ByVal TimeZoneId As String) As InteropTimeZoneInfo
        ' Returns the result of TimeZones.GetTimeZone for the id unchanged.
        Dim retVal As InteropTimeZoneInfo = TimeZones.GetTimeZone(TimeZoneId)
        Return retVal
    End Function

    ''' <summary>
    ''' Replaces ExistingValue with the MIME-header-decoded value of sLabel, but only when the label
    ''' exists and its value is not empty; otherwise the caller's value is kept. The result is
    ''' always True.
    ''' </summary>
    Public Shared Function OverrideValue(ByRef ExistingValue As String, ByRef section As VDataSection, ByVal sLabel As String) As Boolean
        Dim Result As Boolean = True
        Dim vdv As VDataValue = section.GetValue(sLabel)
        If vdv IsNot Nothing AndAlso Not String.IsNullOrEmpty(vdv.Value) Then
            ExistingValue = PriraTo.TransferEncoding.DecodeMIMEHeader(vdv.Value)
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Produces a DTSTART value for a transition, placed in the year 1601 on the Occurrence-th
    ''' matching weekday of the transition's month.
    ''' </summary>
    Private Shared Function BuildDateFormRecurrancePattern(ByVal recurringDate As RecurringDayTransitionType) As String
        'example text - "DTSTART:19970105T020000"
        'base the transition on the first day of its month in 1601
        Dim RetDate As DateTime = DateSerial(1601, recurringDate.Month, 1)
        'get the dow


        Dim dayOfWeekIndex As Integer = CInt(PriraTo.DAVLIB.VRecurrence.GetVCalDOWNumber(recurringDate.DayOfWeek))

        'need to determine what days need to be added to our day

        'get the BOM - 1 day (which explains the + 1 above)
        Dim flooredDate As DateTime = RetDate.AddDays(0 - (dayOfWeekIndex + 1))

        ' Stepping back index+1 days and then forward 6 minus that day's weekday reaches the first
        ' wanted weekday on or after the first of the month, provided the number follows DayOfWeek
        ' numbering. For example, if Sunday is 0, March 1601 starts on a Thursday: the floored
        ' date is Wednesday 28 February, adding 3 gives Sunday 4 March, and Occurrence 2 adds 7
        ' more to give 11 March.
        RetDate = RetDate.AddDays(6 - CInt(flooredDate.DayOfWeek))
        RetDate = RetDate.AddDays((recurringDate.Occurrence - 1) * 7)

        If DateTime.Compare(RetDate, RetDate.AddMonths(1)) >= 0 Then
            RetDate = RetDate.AddDays(-7)
        End If

        Dim hour As Integer = 0
        Try
            ' The hour comes from GetSubString on TimeOffset with the markers "PT" and "H". Any
            ' conversion failure leaves it at 0, and minutes and seconds are always written as
            ' 0000.
            hour = CInt(GetSubString(recurringDate.TimeOffset, "PT", "H"))
        Catch ex As Exception
        End Try



        ' The year is padded to four digits and the month, day and hour to two, so 11 March 1601
        ' at hour 2 gives "16010311T020000".
        Return RetDate.Year.ToString("0000") & RetDate.Month.ToString("00") & RetDate.Day.ToString("00") & "T" & hour.ToString("00") & "0000"
    End Function
    ''' <summary>
    ''' Fills a time-zone section from an EWS definition: first TZID, then one STANDARD or DAYLIGHT
    ''' subsection for each recurring-day transition whose target period is named "standard" or
    ''' "daylight", with case ignored. A definition without transition groups is first completed
    ''' from the system by its id. Returns False only for a Nothing definition.
    ''' </summary>
    Public Shared Function GenerateVTimeZone(ByRef oTimeZone As VDataSection, ByVal timeZoneDefinition As TimeZoneDefinitionType) As Boolean
        Dim Result As Boolean = True
        If timeZoneDefinition IsNot Nothing Then
            oTimeZone.SetValue("TZID", timeZoneDefinition.Id, "")

            If timeZoneDefinition.TransitionsGroups Is Nothing Then
                GetTimeZoneDefinitionFromSystem(timeZoneDefinition, timeZoneDefinition.Id, 0)
            End If

            If timeZoneDefinition.TransitionsGroups IsNot Nothing Then

                For Each transitionGroup As ArrayOfTransitionsType In timeZoneDefinition.TransitionsGroups
                    Dim siDaylight As VDataSection = Nothing
                    Dim siStandard As VDataSection = Nothing
                    ' The offsets are reset for each transition group, so sections are paired only
                    ' with offsets from their own group. A group without a daylight period leaves
                    ' the STANDARD TZOFFSETFROM empty.
                    Dim dstoffst As String = ""
                    Dim stdoffst As String = ""

                    For Each rule As TransitionType In transitionGroup.Items
                        ' Only RecurringDayTransitionType rules create subsections; other
                        ' transition kinds, and periods with any other name, add nothing.
                        If rule.GetType Is GetType(RecurringDayTransitionType) Then
                            Dim recurringDate As RecurringDayTransitionType = rule
                            Dim targetPeriod As PeriodType = GetTransitionPeriod(recurringDate.To, timeZoneDefinition.Periods)
                            If targetPeriod IsNot Nothing Then

                                ' TZNAME carries the period Id, DTSTART and RRULE come from the
                                ' transition, and the period bias becomes that subsection's own
                                ' offset.
                                Select Case targetPeriod.Name.ToLowerInvariant
                                    Case "daylight"
                                        siDaylight = oTimeZone.AddSection("DAYLIGHT")
                                        siDaylight.SetValue("TZNAME", targetPeriod.Id)
                                        siDaylight.SetValue("DTSTART", BuildDateFormRecurrancePattern(recurringDate))
                                        siDaylight.SetValue("RRULE", GetTransitionRecurrenceRule(recurringDate))

                                        dstoffst = ParseOffsetFromBias(targetPeriod.Bias)
                                    Case "standard"
                                        siStandard = oTimeZone.AddSection("STANDARD")
                                        siStandard.SetValue("TZNAME", targetPeriod.Id)
                                        siStandard.SetValue("DTSTART", BuildDateFormRecurrancePattern(recurringDate))
                                        siStandard.SetValue("RRULE", GetTransitionRecurrenceRule(recurringDate))
                                        stdoffst = ParseOffsetFromBias(targetPeriod.Bias)
                                End Select

                            Else
                                If rule.GetType Is GetType(RecurringDateTransitionType) Then
                                    Dim dateTransitionField As RecurringDayTransitionType = rule


                                End If
                            End If
                        Else
                            If rule.GetType Is GetType(TransitionType) Then
                            End If
                        End If

                    Next

                    'finally, we need the BIAS, which is the current offset from GMT for the time zone
                    'clients add these to translate TO GMT from FROM GMT, etc, so if EST (GMT-5:00) has the daylight offset of +1:00 then offsetTo would be -4:00
                    '   offsetFrom = -5:00

                    If siStandard IsNot Nothing Then
                        ' Offsets are set after the loop because each pair needs both values.
                        ' STANDARD goes from the daylight offset to the standard one, and DAYLIGHT
                        ' goes the other way.
                        siStandard.SetValue("TZOFFSETFROM", dstoffst)
                        siStandard.SetValue("TZOFFSETTO", stdoffst)
                    End If

                    If siDaylight IsNot Nothing Then
                        siDaylight.SetValue("TZOFFSETFROM", stdoffst)
                        siDaylight.SetValue("TZOFFSETTO", dstoffst)
                    End If
                Next
            End If
        Else
            Result = False
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Converts a bias in minutes into a signed hhmm offset, where a positive bias gives "-". For
    ''' example, 300 gives "-0500", or "-05:00" with ":" as Delimiter, and -330 gives "+0530". A
    ''' bias of 0 gives an empty string, not "+0000".
    ''' </summary>
    Public Shared Function FormatBiasAsOffset(ByVal Bias As Integer, Optional ByVal Delimiter As String = "") As String
        Dim hrs As Integer = Math.Abs(Bias) \ 60
        Dim mins As Integer = Math.Abs(Bias) - (hrs * 60)
        Dim offset As String

        If Not Bias = 0 Then
            If Bias > 0 Then
                offset = "-"
            Else
                offset = "+" 'don't read too much into sign conventions here, this is just a normalisation routine
            End If
            offset = offset & hrs.ToString("D2") & Delimiter & mins.ToString("D2")
        Else
            offset = ""
        End If

        Return offset
    End Function

    ''' <summary>
    ''' Returns one HTML line with the label in bold. For example, ("Location", "Room 4") gives
    ''' "&lt;div&gt;&lt;b&gt;Location: &lt;/b&gt;Room 4&lt;/div&gt;" followed by CRLF. An empty or
    ''' Nothing value gives "", so that line is left out of the output.
    ''' </summary>
    Public Shared Function WriteHTMLValuePair(ByVal sLabel As String, ByVal sValue As String) As String
        Dim Result As String = ""

        If Not String.IsNullOrEmpty(sValue) Then
            Result = "<div><b>" & sLabel & ": </b>" & sValue & "</div>" & vbCrLf
        End If

        Return Result
    End Function
End Class
