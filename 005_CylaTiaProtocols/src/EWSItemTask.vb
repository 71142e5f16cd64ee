' Maps task items between a mail store and EWS TaskType objects, and keeps two copies of the task
' in step: the store's flat PR_* properties and a serialised iCalendar VTODO held in
' PR_BNP_vCalendar. SetTaskItemPropertiesFromStore does the reading: it fills a TaskType from the
' flat properties and then overlays the body and alarm details from the parsed VTODO.
' CreateCylaTiaItem writes the flat properties, builds a new VCALENDAR through GenerateVCALENDAR
' and SetVTODOProperties, and saves the item. UpdateCylaTiaItemProperties reads a baseline
' TaskType from the store and applies each change first to the flat properties and then to the
' VTODO master section, then refreshes the change key. A pair of mapping functions translates
' status values between TaskStatusType and VTODO STATUS strings.
Imports PriraTo.DAVLIB
Imports System.IO
Imports System.Xml.Serialization
Imports CylaTia.Protocols.EWS
Imports System.Globalization
Imports System.Web

''' <summary>
''' Every member is Shared and the class keeps no fields, so calls share state only through the
''' StoreItem and the TaskType objects passed to them.
''' </summary>
Public Class EWSItemTask
    ''' <summary>
    ''' Turns each CRLF into the literal two-character sequence backslash-n used for escaped
    ''' newlines in iCalendar text, so "a" CRLF "b" becomes a\nb on one line. A lone LF or CR is
    ''' left as it is, and Nothing gives an empty string.
    ''' </summary>
    Private Shared Function EncodeVDataString(ByVal sValue As String, Optional sCharset As String = "UTF-8") As String
        If sValue Is Nothing Then
            Return ""
        End If

        Return sValue.Replace(vbCrLf, "\n")
    End Function

    ''' <summary>
    ''' Converts a raw store value to a DateTime and reports whether it is a real date. A value that
    ''' cannot be converted throws, and the Catch turns that into False. The conversion writes dDate
    ''' before the sentinel check, so callers receive the sentinel value even when the function
    ''' returns False.
    ''' </summary>
    Private Shared Function TryGetDatePropertyValue(ByRef DateObj As Object, ByRef dDate As DateTime) As Boolean
        Dim IsValidDate As Boolean = False

        Try
            dDate = DateObj
            ' Null store date values are held as the year 4501 or as 1970-1-1
            If Year(dDate) <> 4501 AndAlso Date.Compare(dDate, New DateTime(1970, 1, 1, 0, 0, 0)) <> 0 Then IsValidDate = True
        Catch Ex As Exception
            IsValidDate = False
        End Try

        Return IsValidDate
    End Function

    ''' <summary>
    ''' Fills a TaskType from the store item named by pathDetails.FileName. Each flat property is
    ''' read inside its own Try, so one bad value only clears its own Specified flag. When
    ''' PR_BNP_vCalendar holds text, the VTODO also supplies the MIME content, the body and the
    ''' alarm. itemShape decides which reminder extended properties are returned, and passing
    ''' Nothing, as the callers in this class do, returns none. Returns True whenever it completes.
    ''' </summary>
    Public Shared Function SetTaskItemPropertiesFromStore(ByRef item As TaskType, ByVal oStoreItem As StoreItem, ByVal pathDetails As ItemPathDetailsType, itemShape As ItemResponseShapeType) As Boolean
        Dim IsValid As Boolean = True
        Dim TaskItemPath As String = pathDetails.FileName
        ' The stored VTODO text is used twice: here as base64 MIME content, and further down it is
        ' parsed for the body and the alarm.
        Dim vData As String = oStoreItem.GetProperty(TaskItemPath, "PR_BNP_vCalendar")

        If Not String.IsNullOrEmpty(vData) Then
            item.MimeContent = New MimeContentType
            item.MimeContent.Value = EWSUtility.EncodeTo64(vData)
            item.MimeContent.CharacterSet = "UTF-8"
        End If

        Dim info As InteropTimeZoneInfo

        With item
            .Subject = PriraTo.TransferEncoding.DecodeMIMEHeader(oStoreItem.GetProperty(TaskItemPath, "PR_SUBJECT"), "", False, False)

            ' The mailbox time zone is used later to shift the start date when ReminderDueBy is
            ' derived, and it is also passed to ParseAlarm.
            info = EWSItemBase.GetMailboxTimeZone(New EWSUser() With {.Account = oStoreItem.Postoffice, .UserName = oStoreItem.Mailbox})

            Try
                Dim intStatus As Integer = 0
                ' TryParse decides StatusSpecified. A missing or non-numeric value leaves Status
                ' untouched and reported as unspecified.
                .StatusSpecified = Integer.TryParse(oStoreItem.GetProperty(TaskItemPath, "PR_BNP_Status"), intStatus)
                If .StatusSpecified Then .Status = [Enum].Parse(GetType(TaskStatusType), intStatus)
            Catch Ex As Exception
                .StatusSpecified = False
            End Try

            Try
                ' Get the store date and check that it is a valid DateTime entry
                Dim StoreDate As Object
                StoreDate = oStoreItem.GetProperty(TaskItemPath, "PR_BNP_StartDate")
                ' VB passes the .StartDate property ByRef by copying it back afterwards, so
                ' StartDate receives the converted value even when that value is a null sentinel.
                ' Only StartDateSpecified tells the two cases apart.
                .StartDateSpecified = TryGetDatePropertyValue(StoreDate, .StartDate)

                ' Store dates are treated as UTC: only the Kind is changed and the clock value
                ' stays as it is.
                If .StartDateSpecified Then .StartDate = DateTime.SpecifyKind(.StartDate, DateTimeKind.Utc)
            Catch Ex As Exception
                .StartDateSpecified = False
            End Try

            Try
                ' Get the store date and check that it is a valid DateTime entry
                Dim StoreDate As Object
                StoreDate = oStoreItem.GetProperty(TaskItemPath, "PR_BNP_DueDate")
                .DueDateSpecified = TryGetDatePropertyValue(StoreDate, .DueDate)

                ' Due dates are handled the same way as the start date: the Kind is stamped UTC
                ' and the time is not shifted.
                If .DueDateSpecified Then .DueDate = DateTime.SpecifyKind(.DueDate, DateTimeKind.Utc)
            Catch Ex As Exception
                .DueDateSpecified = False
            End Try

            Try
                ' Get the store date and check that it is a valid DateTime entry
                Dim StoreDate As Object
                StoreDate = oStoreItem.GetProperty(TaskItemPath, "PR_BNP_CompleteDate")
                .CompleteDateSpecified = TryGetDatePropertyValue(StoreDate, .CompleteDate)

                If .CompleteDateSpecified Then
                    .CompleteDate = DateTime.SpecifyKind(.CompleteDate, DateTimeKind.Utc)
                ' A task whose status is Completed but which has no stored completion date is
                ' reported as completed now. This method does not write that value back to the
                ' store.
                ElseIf .StatusSpecified AndAlso .Status = TaskStatusType.Completed Then
                    .CompleteDateSpecified = True
                    .CompleteDate = DateTime.UtcNow
                End If
            Catch Ex As Exception
                .CompleteDateSpecified = False
            End Try

            Dim sCategories As String = oStoreItem.GetProperty(pathDetails.FileName, "PR_CATEGORIES")
            If Not String.IsNullOrEmpty(sCategories) Then
                ' Split keeps whitespace and empty entries, so "Red, Blue" gives "Red" and "
                ' Blue". A missing value gives an empty array rather than Nothing.
                .Categories = sCategories.Split(",")
            Else
                .Categories = New String() {}
            End If

            .PercentCompleteSpecified = True
            Try
                Dim percentComplete As String = oStoreItem.GetProperty(TaskItemPath, "PR_BNP_PercentComplete")
                ' When the text is missing or not numeric, Double.TryParse sets PercentComplete to
                ' 0 and the flag becomes False.
                .PercentCompleteSpecified = Double.TryParse(percentComplete, .PercentComplete)
            Catch
                .PercentCompleteSpecified = False
            End Try

            ' This empty text body is a placeholder, replaced below when the VTODO carries a
            ' non-empty DESCRIPTION.
            .Body = New BodyType
            .Body.Value = ""
            .Body.BodyType1 = BodyTypeType.Text

            Try
                ' The stored flag is written straight into IsRecurring; only an exception marks it
                ' unspecified.
                EWSUtility.StringToBool(oStoreItem.GetProperty(TaskItemPath, "PR_BNP_IsRecurring"), .IsRecurring)
                .IsRecurringSpecified = True
            Catch Ex As Exception
                .IsRecurringSpecified = False
            End Try

            ' We normally replicate store data to the indexd slots, so far we certainly cant
            ' calculate the end date for a recurring appointment, so live with it.
            Dim lngEndDate As Integer = 0
            If .IsRecurring Then
                ' The recurrence reader is shared with appointments and takes the task's start and
                ' due dates as the bounds of the first occurrence. Only its pattern (Item) and
                ' range (Item1) are copied into the task-specific TaskRecurrenceType.
                Dim EventRecurrence As RecurrenceType = EWSItemCalendar.GetStoreRecurrence(oStoreItem, TaskItemPath, False, 0, .StartDate, .DueDate, lngEndDate)

                .Recurrence = New TaskRecurrenceType
                .Recurrence.Item = EventRecurrence.Item
                .Recurrence.Item1 = EventRecurrence.Item1
            End If

        End With

        Dim oVCal As VCalendar = Nothing
        If Not String.IsNullOrEmpty(vData) Then

            ' The VTODO is parsed as the master section, so oVCal.Master below is the task
            ' component. When there is no stored text, oVCal stays Nothing and the body, alarm and
            ' extended-property steps are all skipped.
            oVCal = New VCalendar()
            oVCal.Load(vData)
            oVCal.ParseSections(True, True, "VTODO")
        End If

        ' ReminderMinutesBeforeStart is a string here, so the checks below compare text. Empty
        ' means unset and gets the 15-minute default with the reminder switched on. "0" switches
        ' the reminder off. Any other value leaves ReminderIsSet for ParseAlarm to decide.
        item.ReminderMinutesBeforeStart = oStoreItem.GetProperty(pathDetails.FileName, "PR_BNP_ReminderMinutesBeforeStart")

        If String.IsNullOrEmpty(item.ReminderMinutesBeforeStart) Then
            ' Tasks always have a reminder due unless its explicitly set to false.
            item.ReminderMinutesBeforeStart = "15"
            item.ReminderIsSetSpecified = True
            item.ReminderIsSet = True
        ElseIf item.ReminderMinutesBeforeStart = "0" Then
            item.ReminderIsSetSpecified = True
            item.ReminderIsSet = False
        End If

        ' Apply the secondary properties inside the master Vdata section,
        ' so that the alarm properties can be correctly derived from...
        If oVCal IsNot Nothing AndAlso oVCal.Master IsNot Nothing Then
            ' A DESCRIPTION in the VTODO replaces the placeholder body; an empty description keeps
            ' the placeholder.
            Dim sDescription = oVCal.Master.GetStringValue("DESCRIPTION", ValueMatchType.ExactMatch, Nothing, True)
            If Not String.IsNullOrEmpty(sDescription) Then
                item.Body = New BodyType()

                Dim HasHTMLBody As Boolean = False
                If HasHTMLBody Then
                    item.Body.Value = HttpUtility.HtmlEncode(sDescription)
                    item.Body.BodyType1 = BodyTypeType.HTML
                Else
                    item.Body.Value = sDescription
                    item.Body.BodyType1 = BodyTypeType.Text
                End If
            End If

            Dim alarmSection As VDataSection = Nothing

            Try
                ' We currently only store the first VALARM section.
                alarmSection = oVCal.Master.GetSectionsMatching("VALARM").FirstOrDefault().Value
                ' ParseAlarm fills the reminder fields from the first VALARM using the mailbox
                ' zone. If the section lookup or the parsing throws, the reminder values set above
                ' are kept.
                EWSItemBase.ParseAlarm(item, alarmSection, info)
            Catch
                alarmSection = Nothing
            End Try

            ' Runs only when the reminder is on and ReminderDueBy is either flagged as specified
            ' or still at its minimum value. The due time then comes from ReminderNextTime if it
            ' is specified, otherwise from the start date, otherwise from the current UTC time.
            If item.ReminderIsSetSpecified AndAlso item.ReminderIsSet AndAlso (item.ReminderDueBySpecified Or (item.ReminderDueBy <= Date.MinValue)) Then
                'Check the Reminder NextTime where the alarm is recurring.
                If item.ReminderNextTimeSpecified Then
                    item.ReminderDueBySpecified = True
                    item.ReminderDueBy = item.ReminderNextTime
                ElseIf item.StartDateSpecified Then
                    ' Shifts the start by the negated mailbox offset for that date and stamps the
                    ' result UTC. Example: a start of 09:00 with an offset of +60 minutes gives
                    ' 08:00.
                    item.ReminderDueBy = DateTime.SpecifyKind(item.StartDate.AddMinutes(info.GetUtcOffset(item.StartDate).TotalMinutes * -1), DateTimeKind.Utc)
                    ' The text in ReminderMinutesBeforeStart is converted to a number for this
                    ' subtraction, so it must be numeric. With "15", 08:00 becomes 07:45.
                    item.ReminderDueBy = item.ReminderDueBy.AddMinutes(-1 * item.ReminderMinutesBeforeStart)
                    item.ReminderDueBySpecified = True
                Else
                    item.ReminderDueBySpecified = True
                    item.ReminderDueBy = DateTime.UtcNow
                End If
            End If

            ' Collects only the reminder extended properties that the caller's response shape
            ' asked for.
            Dim values As New List(Of ExtendedPropertyType)

            If itemShape IsNot Nothing Then
                If item.ReminderNextTimeSpecified Then
                    ' The reminder next time is exposed through two extended properties
                    If EWSUtility.ExtendedPropertyExists(itemShape.AdditionalProperties, "0x8560", True, False) Then
                        ' Each tag is looked up in AdditionalProperties by its hex id and emitted
                        ' under the same id written in decimal; for example, 0x8560 is emitted as
                        ' 34144. Both of these tags carry ReminderNextTime in the Common property
                        ' set.
                        EWSUtility.AddExtendedPropertyId(values, 34144, MapiPropertyTypeType.SystemTime, item.ReminderNextTime, True, DistinguishedPropertySetType.Common, "")
                    End If

                    If EWSUtility.ExtendedPropertyExists(itemShape.AdditionalProperties, "0x8502", True, False) Then
                        EWSUtility.AddExtendedPropertyId(values, 34050, MapiPropertyTypeType.SystemTime, item.ReminderNextTime, True, DistinguishedPropertySetType.Common, "")
                    End If
                End If

                If item.ReminderIsSetSpecified Then
                    If EWSUtility.ExtendedPropertyExists(itemShape.AdditionalProperties, "0x8107", True, False) Then
                        ' ReminderIsSet is exposed under one tag in the Task property set and
                        ' another in the Common property set, and each is added only when it was
                        ' requested.
                        EWSUtility.AddExtendedPropertyId(values, 33031, MapiPropertyTypeType.Boolean, item.ReminderIsSet, True, DistinguishedPropertySetType.Task, "")
                    End If

                    If EWSUtility.ExtendedPropertyExists(itemShape.AdditionalProperties, "0x8503", True, False) Then
                        EWSUtility.AddExtendedPropertyId(values, 34051, MapiPropertyTypeType.Boolean, item.ReminderIsSet, True, DistinguishedPropertySetType.Common, "")
                    End If
                End If
            End If

            ' This assignment runs whenever a VTODO master exists, so ExtendedProperty is an empty
            ' array rather than Nothing when there is no shape or no matching request.
            item.ExtendedProperty = values.ToArray()
        End If

        item.LastModifiedTimeSpecified = True
        Try
            ' The store's modified date is stamped UTC, and the current UTC time is passed as the
            ' value to use when none is found.
            item.LastModifiedTime = DateTime.SpecifyKind(StoreIndexUtility.GetStoreItemModifiedDate(oStoreItem, pathDetails.FileName, Now.ToUniversalTime()), DateTimeKind.Utc)
        Catch ex As Exception
            ' We have had a proplem retrieving the store date, however, we dont want to return
            ' it as invalid. Normally we get this when the sort index has been busted around.
            item.LastModifiedTime = Now.ToUniversalTime()
        End Try

        If item.StartDateSpecified AndAlso item.DueDateSpecified Then
            ' Keeps DueDate no earlier than StartDate: a start on day 10 with a due on day 8 is
            ' returned with a due on day 10. Only the returned item changes, not the store.
            If Date.Compare(item.StartDate, item.DueDate) > 0 Then
                item.DueDate = item.StartDate
            End If
        End If

        ' Tasks have no received time, so this field is always left out of the response.
        item.DateTimeReceivedSpecified = False
        Return IsValid
    End Function

    ''' <summary>
    ''' Fills a CalendarItemType proxy with the all-day flag and the start time-zone id, so that
    ''' CalendarItemTimeZoneInfo can compute biases for task dates. The zone id is loaded for timed
    ''' items, and for all-day items only when AlwaysLoad is True. A missing id falls back to the
    ''' mailbox's zone. Returns False when a store read or the mailbox lookup throws, in which case
    ''' the proxy may be only partly filled.
    ''' </summary>
    Private Shared Function GetMasterTimeZoneProperties(ByVal oStoreItem As StoreItem, ByVal ItemId As String, ByRef calendarProxyItem As CalendarItemType, Optional ByVal AlwaysLoad As Boolean = False) As Boolean
        Dim bRet As Boolean = True
        Try
            Dim sAllDay As String = oStoreItem.GetProperty(ItemId, "PR_BNP_AllDayEvent")

            Call EWSUtility.StringToBool(sAllDay, calendarProxyItem.IsAllDayEvent)

            ' StartTimeZone is created even when the id is not loaded, so once the all-day flag
            ' has been read the proxy carries a zone object.
            If calendarProxyItem.StartTimeZone Is Nothing Then calendarProxyItem.StartTimeZone = New TimeZoneDefinitionType

            If AlwaysLoad Or Not calendarProxyItem.IsAllDayEvent Then
                calendarProxyItem.StartTimeZone.Id = oStoreItem.GetProperty(ItemId, "PR_START_DATE_TIMEZONE_NAME")

                ' If we cant find the timezone.. use the default mailbox
                If String.IsNullOrEmpty(calendarProxyItem.StartTimeZone.Id) Then
                    ' The Mailbox object is disposable, and Using releases it as soon as the zone
                    ' id has been read.
                    Using mbox As New CylaTia.Administration.Mailbox With {.Postoffice = oStoreItem.Postoffice, .MailboxName = oStoreItem.Mailbox}
                        calendarProxyItem.StartTimeZone.Id = mbox.GetTimeZone()
                    End Using
                End If
            End If

        Catch Ex As Exception
            bRet = False
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Writes a task date to a store property, using the given bias so that timed dates are stored
    ''' in UTC and all-day dates in local time. For a timed date, a UTC value is stored unchanged
    ''' and any other Kind goes through ToUniversalTime. For an all-day date, a UTC value goes
    ''' through ToLocalTime and any other Kind is stored unchanged. Returns True whenever it
    ''' completes; store errors propagate to the caller.
    ''' </summary>
    Private Shared Function SetIndexDate(ByVal oStoreItem As StoreItem, _
                                                ByVal ItemId As String, _
                                                ByVal sStorePropName As String, _
                                                ByVal dDate As Date, _
                                                ByVal bIsAllDayEvent As Boolean, iBias As Integer) As Boolean
        Dim bRet As Boolean = True

        If bIsAllDayEvent Then
            ' Hanle all day events differently, we want to be able to store
            ' These in the database with no time value. We expect that the other
            ' clients build the appointment using the local time value. We
            ' expect no conversion applied on the value.

            If dDate.Kind = DateTimeKind.Utc Then
                ' Applying the correct Midnight time when converting from UTC to local time
                oStoreItem.SetProperty(ItemId, sStorePropName, PriraTo.DAVLIB.AppoiontmentBiasInfo.ToLocalTime(dDate, iBias), -1)
            Else
                oStoreItem.SetProperty(ItemId, sStorePropName, dDate, -1)
            End If
        Else
            If dDate.Kind = DateTimeKind.Utc Then
                oStoreItem.SetProperty(ItemId, sStorePropName, dDate, -1)
            Else
                ' A timed date whose Kind is not UTC, including Unspecified, is treated as local
                ' to the item's zone and shifted by the bias.
                oStoreItem.SetProperty(ItemId, sStorePropName, PriraTo.DAVLIB.AppoiontmentBiasInfo.ToUniversalTime(dDate, iBias), -1)
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Applies one task field from PropertyValue to the store item and mirrors it onto
    ''' ReferenceItem, so later steps of the same update see the new value. Date fields go through
    ''' SetIndexDate with a bias taken from the item's stored zone, recurrence goes through the
    ''' shared recurrence writer, and the body goes through the shared body writer. Fields without a
    ''' case, and taskOwner, write nothing. Returns True on every path; exceptions from store writes
    ''' propagate.
    ''' </summary>
    Public Shared Function SetCylaTiaTaskProperty(ByVal oStoreItem As StoreItem, ByVal ItemId As String, ByVal PropertyItem As PathToUnindexedFieldType, ByVal PropertyValue As TaskType, ByRef ReferenceItem As TaskType) As Boolean
        Dim bRet As Boolean = True

        Dim ProxyItem As CalendarItemType, TimeBiasInfo As EWSItemBase.CalendarItemTimeZoneInfo
        ' A proxy calendar item is built only in the cases that need a time-zone bias, from the
        ' one date that case writes.
        Select Case PropertyItem.FieldURI
            Case UnindexedFieldURIType.taskIsRecurring
                ReferenceItem.IsRecurring = PropertyValue.IsRecurring
                ReferenceItem.IsRecurringSpecified = True
                ' After the request's flag is copied into ReferenceItem, PropertyValue.IsRecurring
                ' is overwritten with the value currently in the store. This case makes no store
                ' write.
                Call EWSUtility.StringToBool(oStoreItem.GetProperty(ItemId, "PR_BNP_IsRecurring"), PropertyValue.IsRecurring)
            Case UnindexedFieldURIType.taskRecurrence
                ReferenceItem.Recurrence = PropertyValue.Recurrence
                ReferenceItem.IsRecurring = True
                ReferenceItem.IsRecurringSpecified = True

                ' Setting a recurrence also forces the stored recurring flag on, so readers of
                ' PR_BNP_IsRecurring agree with the new pattern.
                oStoreItem.SetProperty(ItemId, "PR_BNP_IsRecurring", True, -1)
                ProxyItem = New CalendarItemType() With {.Start = PropertyValue.StartDate}

                ' With AlwaysLoad False, the zone id is loaded only for timed tasks; the date
                ' cases below pass True instead.
                GetMasterTimeZoneProperties(oStoreItem, ItemId, ProxyItem, False)

                TimeBiasInfo = New EWSItemBase.CalendarItemTimeZoneInfo(ProxyItem, True)
                EWSItemBase.SetCylaTiaRecurrenceProperties(PropertyValue.Recurrence.Item, PropertyValue.Recurrence.Item1, oStoreItem, ItemId, TimeBiasInfo)
            Case UnindexedFieldURIType.taskPercentComplete
                ReferenceItem.PercentComplete = PropertyValue.PercentComplete
                ReferenceItem.PercentCompleteSpecified = True
                oStoreItem.SetProperty(ItemId, "PR_BNP_PercentComplete", PropertyValue.PercentComplete, -1)

                ' If we get 100% complete, we need to mark the task as completed
                If PropertyValue.PercentComplete >= 100 Then
                    ' Example: a value of 100 or 120 sets the status to Completed, while 99.5
                    ' leaves the stored status unchanged. Lowering the percent does not reset the
                    ' status in this case.
                    oStoreItem.SetProperty(ItemId, "PR_BNP_Status", TaskStatusType.Completed, -1)
                End If
            ' taskOwner is accepted but writes nothing.
            Case UnindexedFieldURIType.taskOwner
            Case UnindexedFieldURIType.taskStartDate
                ReferenceItem.StartDate = PropertyValue.StartDate
                ReferenceItem.StartDateSpecified = True

                ProxyItem = New CalendarItemType() With {.Start = PropertyValue.StartDate}
                PropertyValue.StartDateSpecified = True
                ' AlwaysLoad is True here, so even all-day tasks load the stored zone id before
                ' the bias is computed.
                GetMasterTimeZoneProperties(oStoreItem, ItemId, ProxyItem, True)
                TimeBiasInfo = New EWSItemBase.CalendarItemTimeZoneInfo(ProxyItem, True)
                SetIndexDate(oStoreItem, ItemId, "PR_BNP_StartDate", PropertyValue.StartDate, ProxyItem.IsAllDayEvent, TimeBiasInfo.StartTime.Bias)
            Case UnindexedFieldURIType.taskDueDate
                ProxyItem = New CalendarItemType() With {.End = PropertyValue.DueDate}
                GetMasterTimeZoneProperties(oStoreItem, ItemId, ProxyItem, True)
                TimeBiasInfo = New EWSItemBase.CalendarItemTimeZoneInfo(ProxyItem, True)

                PropertyValue.DueDateSpecified = True
                SetIndexDate(oStoreItem, ItemId, "PR_BNP_DueDate", PropertyValue.DueDate, ProxyItem.IsAllDayEvent, TimeBiasInfo.StartTime.Bias)

                ReferenceItem.DueDate = PropertyValue.DueDate
                ReferenceItem.DueDateSpecified = True
            Case UnindexedFieldURIType.taskStatus
                ReferenceItem.Status = PropertyValue.Status
                ReferenceItem.StatusSpecified = True
                oStoreItem.SetProperty(ItemId, "PR_BNP_Status", PropertyValue.Status, -1)
                PropertyValue.StatusSpecified = True
            Case UnindexedFieldURIType.taskCompleteDate
                ReferenceItem.CompleteDate = PropertyValue.CompleteDate
                ReferenceItem.CompleteDateSpecified = True

                ProxyItem = New CalendarItemType() With {.Start = PropertyValue.CompleteDate}
                PropertyValue.CompleteDateSpecified = True
                GetMasterTimeZoneProperties(oStoreItem, ItemId, ProxyItem, True)
                TimeBiasInfo = New EWSItemBase.CalendarItemTimeZoneInfo(ProxyItem, True)
                SetIndexDate(oStoreItem, ItemId, "PR_BNP_CompleteDate", PropertyValue.CompleteDate, ProxyItem.IsAllDayEvent, TimeBiasInfo.StartTime.Bias)

            Case UnindexedFieldURIType.itemBody
                ReferenceItem.Body = PropertyValue.Body
                ' The flat body properties are written by the shared item body writer; the VTODO
                ' DESCRIPTION is updated later, in the instance pass.
                EWSItemBase.SetCylaTiaBodyProperty(oStoreItem, ItemId, PropertyValue.Body, True)
            Case UnindexedFieldURIType.itemSubject
                oStoreItem.SetProperty(ItemId, "PR_SUBJECT", PropertyValue.Subject, -1)
        End Select
        Return bRet
    End Function

    ''' <summary>
    ''' First pass of an update: walks the changes and writes them to the flat store properties
    ''' while keeping ProxyTaskItem in step. Set-field changes on unindexed paths go to the
    ''' item-level setter or the task-level setter, depending on whether the new value is an
    ''' ItemType or a TaskType. Extended-path changes are applied to the request's own item object,
    ''' with errors swallowed. Indexed paths are ignored. Returns True whenever it completes.
    ''' </summary>
    Public Shared Function UpdateCylaTiaMasterProperties(ByVal ItemChanges() As ChangeDescriptionType, ByVal oStoreItem As StoreItem, ByVal pathDetails As ItemPathDetailsType, ByRef ProxyTaskItem As TaskType) As Boolean
        Dim bRet As Boolean = True

        Dim ItemClass As String = EWSUtility.GetDefaultItemClass(pathDetails)
        Dim TaskItemPath As String = pathDetails.FileName
        For Each Change As ItemChangeDescriptionType In ItemChanges
            ' The type checks are exact (GetType Is), so a subclass of a tested type matches none
            ' of the branches.
            If Change.GetType Is GetType(SetItemFieldType) Then
                Dim PropertyChange As SetItemFieldType = Change

                If Change.Item.GetType Is GetType(PathToUnindexedFieldType) Then
                    Dim UnindexedProperty As PathToUnindexedFieldType = Change.Item
                    If PropertyChange.Item1.GetType Is GetType(ItemType) Then
                        Call EWSItemBase.SetCylaTiaItemProperty(oStoreItem, TaskItemPath, UnindexedProperty, PropertyChange.Item1, ProxyTaskItem)
                    ElseIf PropertyChange.Item1.GetType Is GetType(TaskType) Then
                        ' The item-level setter runs only as a fallback, when the task setter
                        ' returns False.
                        If Not SetCylaTiaTaskProperty(oStoreItem, TaskItemPath, UnindexedProperty, PropertyChange.Item1, ProxyTaskItem) Then _
                        EWSItemBase.SetCylaTiaItemProperty(oStoreItem, TaskItemPath, UnindexedProperty, PropertyChange.Item1, ProxyTaskItem)
                    End If
                ElseIf Change.Item.GetType Is GetType(PathToIndexedFieldType) Then
                ElseIf Change.Item.GetType Is GetType(PathToExtendedFieldType) Then
                    ' Process the changes to the Extended properties
                    If PropertyChange.Item1 IsNot Nothing Then
                        Try
                            Dim UpdatedItem As ItemType = PropertyChange.Item1
                            If UpdatedItem.ExtendedProperty IsNot Nothing Then
                                ' Each extended value is applied to the incoming item object from
                                ' the request. A failure stops the remaining values of this
                                ' change, but the other changes still run.
                                For Each Values As ExtendedPropertyType In UpdatedItem.ExtendedProperty
                                    EWSItemBase.SetExtendedProperty(UpdatedItem, Values)
                                Next
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If
            ElseIf Change.GetType Is GetType(DeleteItemFieldType) Then
                If Change.Item.GetType Is GetType(PathToUnindexedFieldType) Then
                    Dim UnindexedProperty As PathToUnindexedFieldType = Change.Item
                    If UnindexedProperty.FieldURI = UnindexedFieldURIType.calendarRequiredAttendees Or UnindexedProperty.FieldURI = UnindexedFieldURIType.calendarOptionalAttendees Then
                        ' Neither attendee URI has a case in SetCylaTiaTaskProperty, so this call
                        ' only returns True and the Nothing value is never read.
                        SetCylaTiaTaskProperty(oStoreItem, TaskItemPath, UnindexedProperty, Nothing, ProxyTaskItem)
                        bRet = True
                    End If
                End If
            End If
        Next

        Return bRet
    End Function

    ''' <summary>
    ''' Returns the request item's own IsRecurring flag without checking IsRecurringSpecified, so an
    ''' unset flag reads as False.
    ''' </summary>
    Public Shared Function IsRecurring(TaskItem As TaskType)
        Return TaskItem.IsRecurring
    End Function

    ''' <summary>
    ''' Second pass of an update: applies the same changes to the VTODO master in PR_BNP_vCalendar
    ''' and saves the result. Stored text is parsed when present; otherwise a VTODO is generated
    ''' from proxyMaster. Date changes are formatted with the master DTSTART bias. Reminder changes
    ''' are collected on a proxy and turned into a VALARM once, after the loop. Recurrence changes
    ''' clear the stored exceptions. If no master section is found, nothing is written.
    ''' </summary>
    Public Shared Function UpdateCylaTiaItemInstanceProperties(ByVal ItemChanges() As ChangeDescriptionType, ByVal oStoreItem As StoreItem, ByVal pathDetails As ItemPathDetailsType, ByRef proxyMaster As TaskType) As Boolean
        Dim bRet As Boolean = True
        Dim sTaskVcal As String = oStoreItem.GetProperty(pathDetails.FileName, "PR_BNP_vCalendar")
        Dim vCal As VCalendar = Nothing, ItemUID As String
        Dim MasterDates As New DateElements()

        If String.IsNullOrEmpty(sTaskVcal) Then
            vCal = New VCalendar
            ItemUID = oStoreItem.GetProperty(pathDetails.FileName, "PR_BNP_AppointmentUID")

            ' For some reason the store has call and doesn't have the UID...
            If String.IsNullOrEmpty(ItemUID) Then ItemUID = Path.GetFileNameWithoutExtension(pathDetails.FileName)
            GenerateVCALENDAR(vCal, proxyMaster, ItemUID)
        Else
            vCal = New VCalendar
            vCal.Load(sTaskVcal)
            vCal.ParseSections(True, False, "VTODO")
        End If

        ' Always set the values on the vEvent, so that we can access the timebias
        ' info. from the VEvent also..
        If vCal.Master IsNot Nothing Then

            ' Parse the date value for the section so that we can extract the timebias
            ' value for the appointment.
            Call CylaTia.Appointments.AppointmentItem.ParseDate(MasterDates, vCal.Master, "DTSTART", Nothing, True)

            Dim TimeZoneInfo As New EWSItemBase.CalendarItemTimeZoneInfo

            Dim OccurrenceKey As New OccurrenceInfoType

            ' Retrieve the unique ID for the master appointment
            ItemUID = vCal.Master.GetStringValue("UID", ValueMatchType.ExactMatch, Nothing, True)

            ' The bias parsed from the master DTSTART is the fallback for every date written
            ' below.
            Dim lngMasterBias As Integer = MasterDates.TimeZoneBias
            Dim proxyMasterRemoteItem As VDataSection = Nothing

            ' Retrieve the section representing the master definition.
            proxyMasterRemoteItem = vCal.Master

            ' OccurrenceKey holds the start and due dates as they were before the change; they are
            ' used below to keep the task's duration when a recurrence is set.
            OccurrenceKey.Start = proxyMaster.StartDate
            OccurrenceKey.End = proxyMaster.DueDate

            Dim ItemClass As String = EWSUtility.GetDefaultItemClass(pathDetails)
            Dim TaskItemPath As String = pathDetails.FileName

            Dim AppointmentDetails As New EWSItemCalendar.AppointmentDetails()

            Call AppointmentDetails.Parse(proxyMasterRemoteItem, True)

            Dim ChangesAreRecurrence As Boolean = False, IsAllDayEvent As Boolean = False, TimeZoneDef As TimeZoneDefinitionType = Nothing
            Dim TimeZoneIdentifier As String = "", ProxyTaskItem As New TaskType()

            ' ProxyTaskItem starts with the current reminder state, so SetAlarm after the loop
            ' rebuilds the VALARM from the old values merged with only the reminder fields that
            ' changed.
            ProxyTaskItem.StartDate = proxyMaster.StartDate
            ProxyTaskItem.DueDate = proxyMaster.DueDate
            ProxyTaskItem.ReminderIsSet = proxyMaster.ReminderIsSet
            ProxyTaskItem.ReminderMinutesBeforeStart = proxyMaster.ReminderMinutesBeforeStart
            ProxyTaskItem.ReminderNextTime = proxyMaster.ReminderNextTime
            ProxyTaskItem.ReminderNextTimeSpecified = proxyMaster.ReminderNextTimeSpecified
            ProxyTaskItem.ReminderDueBy = proxyMaster.ReminderDueBy
            ProxyTaskItem.ReminderDueBySpecified = proxyMaster.ReminderDueBySpecified

            Dim ReminderChanges As Boolean = False

            For Each Change As ItemChangeDescriptionType In ItemChanges
                If Change.GetType Is GetType(SetItemFieldType) Then
                    Dim PropertyChange As SetItemFieldType = Change

                    If Change.Item.GetType Is GetType(PathToUnindexedFieldType) Then
                        Dim UnindexedProperty As PathToUnindexedFieldType = Change.Item

                        If PropertyChange.Item1.GetType Is GetType(TaskType) Then
                            Dim TaskProperty As TaskType = PropertyChange.Item1

                            ' Set the property on the master section
                            Select Case UnindexedProperty.FieldURI
                                Case UnindexedFieldURIType.taskStartDate
                                    Dim StartBias As Integer = 0
                                    ' The bias for the instance is tried first, and the master
                                    ' DTSTART bias is used when that lookup fails. The bias is
                                    ' passed negated, the same convention SetVTODOProperties uses;
                                    ' for example, a master bias of -60 is passed as 60.
                                    If TimeZoneInfo Is Nothing OrElse Not TimeZoneInfo.GetBiasForInstance(OccurrenceKey.OriginalStart, StartBias) Then
                                        StartBias = lngMasterBias
                                    End If

                                    ' Parameters default to TimeZoneIdentifier. When a zone
                                    ' definition is present, an all-day date gets VALUE=DATE and a
                                    ' timed date gets a TZID parameter.
                                    Dim StartParameters As String = TimeZoneIdentifier
                                    If TimeZoneDef IsNot Nothing Then
                                        If IsAllDayEvent Then
                                            StartParameters = "VALUE=DATE"
                                        Else
                                            StartParameters = "TZID=" & TimeZoneDef.Id
                                        End If
                                    End If

                                    proxyMasterRemoteItem.SetValue("DTSTART", VDataUtility.FormatVDataDate(TaskProperty.StartDate, IsAllDayEvent, -1 * StartBias, IsAllDayEvent), StartParameters, True, True)
                                Case UnindexedFieldURIType.taskDueDate
                                    Dim DueBias As Integer = 0
                                    If TimeZoneInfo Is Nothing OrElse Not TimeZoneInfo.GetBiasForInstance(OccurrenceKey.OriginalStart, DueBias) Then
                                        DueBias = lngMasterBias
                                    End If

                                    Dim DueParameters As String = TimeZoneIdentifier
                                    If TimeZoneDef IsNot Nothing Then
                                        If IsAllDayEvent Then
                                            DueParameters = "VALUE=DATE"
                                        Else
                                            DueParameters = "TZID=" & TimeZoneDef.Id
                                        End If
                                    End If

                                    proxyMasterRemoteItem.SetValue("DUE", VDataUtility.FormatVDataDate(TaskProperty.DueDate, IsAllDayEvent, -1 * DueBias, IsAllDayEvent), DueParameters, True, True)
                                Case UnindexedFieldURIType.itemSubject
                                    ' EncodeVDataString escapes line breaks in the subject so
                                    ' SUMMARY stays on one line.
                                    proxyMasterRemoteItem.SetValue("SUMMARY", EncodeVDataString(TaskProperty.Subject, "UTF-8"), "", True, True)
                                Case UnindexedFieldURIType.itemSensitivity
                                    proxyMasterRemoteItem.SetValue("CLASS", EWSItemCalendar.GetSensitityClass(TaskProperty.Sensitivity), "", True, True)
                                Case UnindexedFieldURIType.taskRecurrence
                                    Try
                                        Dim OldRRule As String = proxyMasterRemoteItem.GetStringValue("RRULE", ValueMatchType.ExactMatch, Nothing, True)
                                        If String.IsNullOrEmpty(OldRRule) Then OldRRule = String.Empty

                                        Dim NewRRule As String = String.Empty
                                        If IsRecurring(TaskProperty) Then
                                            ' Duration in minutes between the original start and
                                            ' due. For example, 09:00 to 11:00 gives 120, and DUE
                                            ' is then written as the request's due date plus 120
                                            ' minutes.
                                            Dim DurationMinutes As Integer = CInt(DateDiff(DateInterval.Minute, OccurrenceKey.Start, OccurrenceKey.End))
                                            ' A start equal to Date.MinValue means the request
                                            ' carried no start date, so DTSTART and DUE are left
                                            ' as they are stored.
                                            If Date.Compare(TaskProperty.StartDate, Date.MinValue) <> 0 Then
                                                proxyMasterRemoteItem.SetValue("DTSTART", VDataUtility.FormatVDataDate(TaskProperty.StartDate, False, -1 * lngMasterBias, False), TimeZoneIdentifier, True, True)
                                                proxyMasterRemoteItem.SetValue("DUE", VDataUtility.FormatVDataDate(TaskProperty.DueDate.AddMinutes(DurationMinutes), False, -1 * lngMasterBias, False), TimeZoneIdentifier, True, True)
                                            End If

                                            ' GetRRule builds the rule text from the request's
                                            ' pattern and range; a request that is not recurring
                                            ' writes an empty RRULE instead.
                                            NewRRule = GetRRule(TaskProperty.Recurrence, Nothing)
                                            proxyMasterRemoteItem.SetValue("RRULE", NewRRule, "", True, True)
                                        Else
                                            proxyMasterRemoteItem.SetValue("RRULE", NewRRule, "", True, True)
                                        End If

                                        ' ChangesAreRecurrence becomes True when
                                        ' CaseInsensitiveStringsMatch reports True for the old and
                                        ' new rule texts, or when anything in this block throws.
                                        ' Once True, it stays True for the rest of the loop.
                                        ChangesAreRecurrence = ChangesAreRecurrence OrElse EWSItemCalendar.CaseInsensitiveStringsMatch(OldRRule, NewRRule)
                                    Catch ex As Exception
                                        ChangesAreRecurrence = True
                                    End Try
                                Case UnindexedFieldURIType.itemCategories
                                    Dim Categories As String = ""
                                    ' Count() needs an array, so a categories change must carry
                                    ' one. An empty array writes an empty CATEGORIES value.
                                    If TaskProperty.Categories.Count() > 0 Then
                                        Categories = String.Join(",", TaskProperty.Categories)
                                    End If
                                    proxyMasterRemoteItem.SetValue("CATEGORIES", Categories, "", True, True)
                                Case UnindexedFieldURIType.itemBody
                                    EWSItemBase.SetVDATABodyProperty(proxyMasterRemoteItem, TaskProperty.Body)
                                Case UnindexedFieldURIType.taskPercentComplete
                                    ' PERCENT-COMPLETE is written in the current culture's number
                                    ' format. At 100 or above, STATUS becomes COMPLETED, the same
                                    ' rule the flat-property pass applies.
                                    proxyMasterRemoteItem.SetValue("PERCENT-COMPLETE", TaskProperty.PercentComplete.ToString(), "", True, True)
                                    If TaskProperty.PercentComplete >= 100 Then
                                        proxyMasterRemoteItem.SetValue("STATUS", "COMPLETED", "", True, True)
                                    End If
                                Case UnindexedFieldURIType.itemReminderIsSet
                                    ' Reminder fields only update the proxy and raise
                                    ' ReminderChanges; the VALARM is rebuilt once, after all
                                    ' changes have been read.
                                    ProxyTaskItem.ReminderIsSet = TaskProperty.ReminderIsSet
                                    ProxyTaskItem.ReminderIsSetSpecified = True
                                    ReminderChanges = True
                                Case UnindexedFieldURIType.itemReminderMinutesBeforeStart
                                    ProxyTaskItem.ReminderMinutesBeforeStart = TaskProperty.ReminderMinutesBeforeStart
                                    ReminderChanges = True
                                Case UnindexedFieldURIType.itemReminderDueBy
                                    ProxyTaskItem.ReminderDueBy = TaskProperty.ReminderDueBy
                                    ProxyTaskItem.ReminderDueBySpecified = True
                                    ReminderChanges = True
                                Case UnindexedFieldURIType.itemReminderNextTime
                                    ProxyTaskItem.ReminderNextTime = TaskProperty.ReminderNextTime
                                    ProxyTaskItem.ReminderNextTimeSpecified = True
                                    ReminderChanges = True
                            End Select
                        ElseIf PropertyChange.Item1.GetType Is GetType(ItemType) Then
                            Dim ItemProperty As ItemType = PropertyChange.Item1

                            ' Set the property on the master section
                            Select Case UnindexedProperty.FieldURI
                                Case UnindexedFieldURIType.itemSensitivity
                                    ' Values of plain ItemType reach only the four item-level
                                    ' fields below, and any other field is ignored in this pass.
                                    proxyMasterRemoteItem.SetValue("CLASS", EWSItemCalendar.GetSensitityClass(ItemProperty.Sensitivity), "", True, True)
                                Case UnindexedFieldURIType.itemCategories
                                    Dim Categories As String = ""
                                    If ItemProperty.Categories.Count() > 0 Then
                                        Categories = String.Join(",", ItemProperty.Categories)
                                    End If
                                    proxyMasterRemoteItem.SetValue("CATEGORIES", Categories, "", True, True)
                                Case UnindexedFieldURIType.itemSubject
                                    proxyMasterRemoteItem.SetValue("SUMMARY", EncodeVDataString(ItemProperty.Subject, "UTF-8"), "", True, True)
                                Case UnindexedFieldURIType.itemBody
                                    EWSItemBase.SetVDATABodyProperty(proxyMasterRemoteItem, ItemProperty.Body)
                            End Select
                        End If
                    ElseIf Change.Item.GetType Is GetType(PathToExtendedFieldType) Then
                        Dim SetProperty As PathToExtendedFieldType = Change.Item

                        ' Set the extended property on the instance
                        If PropertyChange.Item1.ExtendedProperty.Count() = 1 Then
                            Call EWSItemBase.SetExtendedProperty(ProxyTaskItem, SetProperty, PropertyChange.Item1.ExtendedProperty(0).Item)
                            ReminderChanges = True
                        End If
                    End If
                ElseIf Change.GetType Is GetType(DeleteItemFieldType) Then
                    If Change.Item.GetType Is GetType(PathToUnindexedFieldType) Then
                        Dim DeletedProperty As PathToUnindexedFieldType = Change.Item
                        If DeletedProperty.FieldURI = UnindexedFieldURIType.taskRecurrence Then
                            ' Deleting the recurrence field also counts as a recurrence change, so
                            ' the stored exceptions are cleared after the loop.
                            ChangesAreRecurrence = True
                        End If
                    End If
                End If
            Next

            ' SetAlarm receives the merged reminder state, so one VALARM reflects every reminder
            ' change in the request.
            If ReminderChanges Then Call EWSItemBase.SetAlarm(ProxyTaskItem, vCal.Master, Nothing)
            ' Exceptions tied to the old pattern are dropped when the rule was touched or deleted.
            If ChangesAreRecurrence Then Call vCal.RemoveRecurrenceExceptions()

            ' The whole calendar is serialised back into PR_BNP_vCalendar, replacing the text that
            ' was stored.
            oStoreItem.SetProperty(pathDetails.FileName, "PR_BNP_vCalendar", vCal.Serialise(True, True), -1)
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Entry point for an update, and only a master item (empty Instance) is changed. A baseline
    ''' TaskType is read from the store, the flat properties are updated, and then the VTODO text is
    ''' updated. Both passes receive the same baseline, so the second pass sees the values the first
    ''' pass set. The change key in ME_ITEM_MODIFIEDDATE is refreshed in every case, including when
    ''' Instance is set and nothing else changes.
    ''' </summary>
    Public Shared Function UpdateCylaTiaItemProperties(ByVal ItemChanges() As ChangeDescriptionType, ByVal oStoreItem As StoreItem, ByVal pathDetails As ItemPathDetailsType) As Boolean
        Dim bRet As Boolean = True

        ' See if we need to apply changes to the database or to the Calendar contents
        If String.IsNullOrEmpty(pathDetails.Instance) Then
            ' Set up the common properties... these would be used to decalre a new
            ' Master instance....
            Dim CalendarItem As New TaskType()

            'Set the baseline properties 
            Call SetTaskItemPropertiesFromStore(CalendarItem, oStoreItem, pathDetails, Nothing)

            bRet = UpdateCylaTiaMasterProperties(ItemChanges, oStoreItem, pathDetails, CalendarItem)
            ' bRet keeps only the result of the instance pass.
            bRet = UpdateCylaTiaItemInstanceProperties(ItemChanges, oStoreItem, pathDetails, CalendarItem)
        End If
        oStoreItem.SetProperty(pathDetails.FileName, "ME_ITEM_MODIFIEDDATE", EWSUtility.GetStoreItemChangeKey(pathDetails, "", Nothing, False), -1)

        Return bRet
    End Function

    ''' <summary>
    ''' Applies each extended property on the item to that same item through the shared setter.
    ''' Returns False if any setter throws and True otherwise, including when there are no extended
    ''' properties.
    ''' </summary>
    Public Shared Function ApplyExtendedProperties(ByRef item As TaskType) As Boolean

        Try
            Dim bRet As Boolean = True

            ' Process the changes to the Extended properties
            If item.ExtendedProperty IsNot Nothing AndAlso item.ExtendedProperty.Count() > 0 Then
                For Each value As ExtendedPropertyType In item.ExtendedProperty
                    EWSItemBase.SetExtendedProperty(item, value)
                Next
            End If
            Return bRet

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Creates a task file named after a fresh GUID plus .TSK, writes its flat properties and a
    ''' generated VCALENDAR, and saves it. pathDetails.FileName is set to the new name for the
    ''' caller before creation is attempted. Status and percent complete are made consistent before
    ''' they are written. When CreateItem fails, nothing is written and True is returned; when the
    ''' save reports zero, False is returned.
    ''' </summary>
    Public Shared Function CreateCylaTiaItem(ByRef item As TaskType, _
                                                ByVal oStoreItem As StoreItem, _
                                                ByRef pathDetails As ItemPathDetailsType) As Boolean


        Dim bRet As Boolean = True

        Dim TaskItemFileName As String
        Dim ItemUID As String = StoreLibrary.getGUID()
        ' The GUID also serves as the VTODO UID and is stored in PR_BNP_AppointmentUID, which
        ' UpdateCylaTiaItemInstanceProperties reads when no VTODO text exists.
        TaskItemFileName = ItemUID & ".TSK"

        item.ItemClass = "IPM.Task"
        pathDetails.FileName = TaskItemFileName

        If oStoreItem.CreateItem(TaskItemFileName) > 0 Then

            ' Populate the store specific properties, so that the
            ' EWS object cache can be updated..
            oStoreItem.SetProperty(TaskItemFileName, "PR_SUBJECT", PriraTo.TransferEncoding.EncodeMIMEHeader(item.Subject, "UTF-8", False, False), -1)

            ' We must ensure that the time values are captured by the vdata properties
            If item.StartDateSpecified Then
                ' Start and due dates are stored as given, without the bias conversion that is
                ' applied to the completion date below.
                oStoreItem.SetProperty(TaskItemFileName, "PR_BNP_StartDate", item.StartDate, -1)
            End If

            If item.DueDateSpecified Then
                oStoreItem.SetProperty(TaskItemFileName, "PR_BNP_DueDate", item.DueDate, -1)
            End If

            If item.CompleteDateSpecified Then
                ' The completion date is written through a proxy calendar item, so its zone bias
                ' is computed from the item's all-day flag and stored zone.
                Dim CalendarItem As New CalendarItemType With {.Start = item.CompleteDate}

                item.StartDateSpecified = True
                GetMasterTimeZoneProperties(oStoreItem, TaskItemFileName, CalendarItem, True)
                Dim TimeBiasInfo As New EWSItemBase.CalendarItemTimeZoneInfo(CalendarItem, True)

                ' A completion date implies Completed only when the request gave no status.
                If SetIndexDate(oStoreItem, TaskItemFileName, "PR_BNP_CompleteDate", item.CompleteDate, CalendarItem.IsAllDayEvent, TimeBiasInfo.StartTime.Bias) _
                    AndAlso Not item.StatusSpecified Then
                    ' Set the Status as completed
                    item.StatusSpecified = True
                    item.Status = TaskStatusType.Completed
                End If
            End If

            ' Example: a status of Completed with no percent gives 100 and marks it specified. A
            ' status of NotStarted sets 0 but leaves it unspecified, so no percent is written
            ' below.
            If Not item.PercentCompleteSpecified AndAlso item.StatusSpecified Then
                If item.Status = TaskStatusType.Completed Then
                    item.PercentComplete = 100
                    item.PercentCompleteSpecified = True
                ElseIf item.Status = TaskStatusType.NotStarted Then
                    item.PercentComplete = 0
                End If
            End If
            'Apply Extended Property
            ApplyExtendedProperties(item)

            If item.PercentCompleteSpecified Then
                oStoreItem.SetProperty(TaskItemFileName, "PR_BNP_PercentComplete", item.PercentComplete, -1)

                ' Adjust task status
                If item.Status = TaskStatusType.NotStarted Then
                    ' Any specified percent, including 0, moves a NotStarted task to InProgress.
                    item.StatusSpecified = True
                    item.Status = TaskStatusType.InProgress
                End If
            End If

            If item.StatusSpecified Then
                ' The status is stored as its integer value, which SetTaskItemPropertiesFromStore
                ' parses back with Integer.TryParse.
                Dim iStatus As Integer = item.Status
                oStoreItem.SetProperty(TaskItemFileName, "PR_BNP_Status", iStatus, -1)
            End If

            EWSItemBase.SetCylaTiaBodyProperty(oStoreItem, TaskItemFileName, item.Body, True)

            ' IsRecurring is always written, and it is False when the request left it out.
            oStoreItem.SetProperty(TaskItemFileName, "PR_BNP_IsRecurring", item.IsRecurring, -1)

            ' When IsRecurring is True, Recurrence must be present, because its pattern and range
            ' are read directly here.
            If item.IsRecurring Then Call EWSItemBase.SetCylaTiaRecurrenceProperties(item.Recurrence.Item, item.Recurrence.Item1, oStoreItem, TaskItemFileName, Nothing)

            If Not String.IsNullOrEmpty(ItemUID) Then
                oStoreItem.SetProperty(TaskItemFileName, "PR_BNP_AppointmentUID", ItemUID, -1)
            End If

            Dim vCal As New VCalendar()
            ' The VTODO is built from the request item using the same UID, and it is stored only
            ' when generation succeeds.
            If GenerateVCALENDAR(vCal, item, ItemUID) Then oStoreItem.SetProperty(pathDetails.FileName, "PR_BNP_vCalendar", vCal.Serialise(True, True), -1)

            ' Save(1) commits all the properties set above, and a zero result is reported as
            ' failure.
            bRet = oStoreItem.Save(1) <> 0
        End If
        ' This runs whether or not the item was created; an ItemId already present on the request
        ' is kept.
        If item.ItemId Is Nothing Then
            item.ItemId = New ItemIdType
            item.ItemId.Id = pathDetails.GetEncodedPath(True, "")
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Builds an RRULE value by appending the range text to the pattern text, both produced by the
    ''' shared calendar helpers. A recurrence of Nothing yields an empty string.
    ''' </summary>
    Public Shared Function GetRRule(recurrence As TaskRecurrenceType, LastOccurence As OccurrenceInfoType) As String
        Dim Rrule As String = ""

        Dim PatternDetails = recurrence
        If PatternDetails IsNot Nothing Then
            Rrule = EWSItemCalendar.GetRRulePattern(PatternDetails.Item)
            Rrule &= EWSItemCalendar.GetRRuleRange(PatternDetails.Item1, Nothing)
        End If

        Return Rrule
    End Function

    ''' <summary>
    ''' Maps VTODO STATUS text to TaskStatusType, ignoring case. Unknown or empty text gives
    ''' NotStarted. It round-trips with GetTaskStatusValue: CANCELLED pairs with Deferred, and
    ''' NEEDS-ACTION pairs with WaitingOnOthers.
    ''' </summary>
    Public Shared Function GetTaskStatus(ByVal sTaskStatus As String) As TaskStatusType
        If Not String.IsNullOrEmpty(sTaskStatus) Then
            Select Case sTaskStatus.ToUpperInvariant()
                Case "COMPLETED"
                    Return TaskStatusType.Completed
                Case "CANCELLED"
                    Return TaskStatusType.Deferred
                Case "IN-PROGRESS"
                    Return TaskStatusType.InProgress
                Case "NEEDS-ACTION"
                    Return TaskStatusType.WaitingOnOthers
                Case Else
                    Return TaskStatusType.NotStarted
            End Select
        Else
            Return TaskStatusType.NotStarted
        End If
    End Function

    ''' <summary>
    ''' The inverse of GetTaskStatus. NotStarted, and any member without a case, gives an empty
    ''' string, which GetTaskStatus maps back to NotStarted.
    ''' </summary>
    Public Shared Function GetTaskStatusValue(ByVal TaskStatus As TaskStatusType) As String
        Dim sTaskStatus As String = ""
        Select Case TaskStatus
            Case TaskStatusType.Completed
                sTaskStatus = "COMPLETED"
            Case TaskStatusType.Deferred
                sTaskStatus = "CANCELLED"
            Case TaskStatusType.NotStarted
                sTaskStatus = ""
            Case TaskStatusType.InProgress
                sTaskStatus = "IN-PROGRESS"
            Case TaskStatusType.WaitingOnOthers
                sTaskStatus = "NEEDS-ACTION"
        End Select
        Return sTaskStatus
    End Function

    ''' <summary>
    ''' Writes the task's fields into a VTODO section. Each date is formatted with the bias of
    ''' TimeZoneId looked up for that date and then negated. The item is ByRef and may be changed: a
    ''' positive percent on a NotStarted task sets the status to InProgress before STATUS is
    ''' written. CATEGORIES and LAST-MODIFIED are always written; SUMMARY and UID are written only
    ''' when non-empty.
    ''' </summary>
    Public Shared Function SetVTODOProperties(ByRef vEvent As VDataSection, _
                                     ByRef item As TaskType, _
                                     ByVal ItemUID As String, _
                                     ByVal TimeZoneId As String) As Boolean


        Dim bRet As Boolean = True
        Dim TimeZoneBias As Integer = 0

        If item.StartDateSpecified Then
            modTime.TimeZoneBias.GetTimeZoneBiasById(item.StartDate, TimeZoneId, TimeZoneBias)
            TimeZoneBias = TimeZoneBias * -1
            Dim strTransferValue As String = ""

            vEvent.SetValue("DTSTART", _
                            VDataUtility.FormatVDataDate(item.StartDate, False, TimeZoneBias, False), _
                            strTransferValue, True, False)
        End If

        If item.DueDateSpecified Then
            Dim strTransferValue As String = ""
            Dim EndBias As Integer = 0
            modTime.TimeZoneBias.GetTimeZoneBiasById(item.DueDate, TimeZoneId, EndBias)
            EndBias = EndBias * -1
            vEvent.SetValue("DUE", _
                       VDataUtility.FormatVDataDate(item.DueDate, False, EndBias, False), strTransferValue, True, False)
        End If

        'Percent-complete set
        If item.PercentCompleteSpecified Then
            ' CStr formats the percent in the current culture's number format.
            vEvent.SetValue("PERCENT-COMPLETE", CStr(item.PercentComplete), "", True, True)

            ' If the percentage is > 0, then the status cannot be in "NOT-STARTED" state
            If item.PercentComplete > 0 AndAlso item.Status = TaskStatusType.NotStarted Then
                item.StatusSpecified = True
                item.Status = TaskStatusType.InProgress
            End If
        End If

        'States of the Task
        If item.StatusSpecified Then vEvent.SetValue("STATUS", GetTaskStatusValue(item.Status), "", True, True)

        'Recurrence properties
        If item.IsRecurring Then
            ' A recurring task without a Recurrence writes an empty RRULE, because GetRRule
            ' returns an empty string for Nothing.
            vEvent.SetValue("RRULE", GetRRule(item.Recurrence, Nothing), "", True, True)
        End If


        ' The subject is escaped so a multi-line subject fits the single-line SUMMARY value.
        If Not String.IsNullOrEmpty(item.Subject) Then
            ' Store the subject of the task
            vEvent.SetValue("SUMMARY", New VDataValue() With {.Value = EncodeVDataString(item.Subject, "UTF-8")}, ValueMatchType.ExactMatch)
        End If


        ' The body goes to the shared body writer, which receives Nothing when the request has no
        ' body.
        EWSItemBase.SetVDATABodyProperty(vEvent, item.Body)

        Dim Categories As String = ""
        If item.Categories IsNot Nothing AndAlso item.Categories.Count() > 0 Then
            Categories = String.Join(",", item.Categories)
        End If

        ' CATEGORIES is written even when empty, which clears any earlier value in the section.
        vEvent.SetValue("CATEGORIES", Categories, "", True, True)

        If item.SensitivitySpecified Then vEvent.SetValue("CLASS", EWSItemCalendar.GetSensitityClass(item.Sensitivity), "", True, True)


        If Not String.IsNullOrEmpty(ItemUID) Then
            vEvent.SetValue("UID", New VDataValue() With {.Value = ItemUID}, ValueMatchType.ExactMatch)
        End If

        ' LAST-MODIFIED is written in UTC with a zero bias.
        vEvent.SetValue("LAST-MODIFIED", VDataUtility.FormatVDataDate(DateTime.UtcNow, False, 0, False), "", True, True)

        Return bRet
    End Function

    ''' <summary>
    ''' Generates the vData proerty of the VTODO Section in the VCalendar
    ''' </summary>
    ''' <param name="oVcal">VCalendar Object</param>
    ''' <param name="item">TaskType</param>
    ''' <param name="ItemUID">String</param>
    ''' <remarks>The VTODO section specify a to-do entry for communicating 
    ''' events between the Machine and the Calendar system.</remarks>
    Public Shared Function GenerateVCALENDAR(ByRef oVcal As VCalendar, ByRef item As TaskType, ByVal ItemUID As String) As Boolean
        Dim bRet As Boolean = True
        ' PRODID and VERSION are set at calendar level first. The VTODO section is then added and
        ' made Master, and it must exist before SetVTODOProperties and SetAlarm write into it.
        oVcal.SetValue("PRODID", "-//CylaTia//EWS 1.0//EN", "", True, True)
        oVcal.SetValue("VERSION", "2.0", "", True, True)

        ' Add a single VTODO section with no occurence id
        oVcal.Master = oVcal.AddSection("VTODO", -1)

        ' Generate the VTODO section.
        SetVTODOProperties(oVcal.Master, item, ItemUID, "")

        ' The VALARM is built from the item's reminder fields, after SetVTODOProperties has run.
        EWSItemBase.SetAlarm(item, oVcal.Master, Nothing)

        ' DTSTAMP records the generation time in UTC.
        oVcal.Master.SetValue("DTSTAMP", VDataUtility.FormatVDataDate(DateTime.UtcNow, False, 0, False), "", True, True)

        Return bRet
    End Function

    ''' <summary>
    ''' Rebuilds VCALENDAR text with no UID from the values SetTaskItemPropertiesFromStore reads.
    ''' The stored PR_BNP_vCalendar contributes only the body and alarm values picked up during that
    ''' read. Returns Nothing when generation reports failure.
    ''' </summary>
    Public Shared Function SerialiseVCALENDAR(ByVal oStoreItem As StoreItem, ByVal pathDetails As ItemPathDetailsType) As String
        Dim default_commonTaskitem As New TaskType()
        ' Retrieve the common settings for the item...
        Call SetTaskItemPropertiesFromStore(default_commonTaskitem, oStoreItem, pathDetails, Nothing)

        Dim vCal As New VCalendar()

        If GenerateVCALENDAR(vCal, default_commonTaskitem, "") Then
            Return vCal.Serialise(True, True)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Performs the same rebuild as SerialiseVCALENDAR but writes the text back to
    ''' PR_BNP_vCalendar, replacing the stored VTODO with one that carries no UID. Always returns
    ''' True.
    ''' </summary>
    Public Shared Function GenerateStoreVCALENDAR(ByVal oStoreItem As StoreItem, ByVal pathDetails As ItemPathDetailsType) As Boolean
        Dim default_commonCalendarItem As New TaskType()
        Call SetTaskItemPropertiesFromStore(default_commonCalendarItem, oStoreItem, pathDetails, Nothing)

        Dim vCal As New VCalendar()

        ' Store the version of the calendar object that includes the updated properties
        If GenerateVCALENDAR(vCal, default_commonCalendarItem, "") Then
            ' store the calendar object
            oStoreItem.SetProperty(pathDetails.FileName, "PR_BNP_vCalendar", vCal.Serialise(True, True), -1)
        End If

        Return True
    End Function


End Class
