Imports CylaTia.Administration
Imports CylaTia.Protocols.EWS
Imports PriraTo.DAVLIB

''' <summary>
''' Shared helpers of the item classes (EWSItemMessage, EWSItemCalendar, EWSItemContact,
''' EWSItemTask, EWSItemNote): item objects by message class, bodies, reminders, extended
''' properties, recurrence properties of the store index and time zone biases. A bias is in
''' minutes and is the negative of the UTC offset: UTC = local time + bias.
''' </summary>
Public Class EWSItemBase

    ' MAPI reminder properties of the common named property set, as clients send them.
    Public Const PidLidReminderDelta As Integer = &H8501
    Public Const PidLidReminderSet As Integer = &H8503
    Public Const PidLidReminderSignalTime As Integer = &H8560

    Private Shared ReadOnly DayNames() As String = {"Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"}

#Region "Item objects"

    ''' <summary>
    ''' The EWS item class of a stored class name: "Appointment" gives "IPM.Appointment",
    ''' "Contact" "IPM.Contact", "Task" "IPM.Task", "Note" "IPM.Note"; a meeting class is settled
    ''' by GetAppointmentClass; other names starting "IPM." are kept, anything else gives "".
    ''' </summary>
    Public Shared Function NormalizeMessageClass(ByVal sMessageClass As String, ByVal sSubject As String) As String
        If String.IsNullOrEmpty(sMessageClass) Then Return ""
        Dim sClass As String = sMessageClass.Trim()

        Select Case sClass.ToLowerInvariant()
            Case "appointment" : Return GetAppointmentClass(sClass, sSubject)
            Case "contact" : Return "IPM.Contact"
            Case "task" : Return "IPM.Task"
            Case "note", "message" : Return "IPM.Note"
            Case "distlist", "group" : Return "IPM.DistList"
        End Select

        If sClass.ToLowerInvariant().StartsWith("ipm.schedule") Then Return GetAppointmentClass(sClass, sSubject)
        If sClass.ToLowerInvariant().StartsWith("ipm.") Then Return sClass
        Return ""
    End Function

    ''' <summary>
    ''' "Appointment" gives "IPM.Appointment". A meeting response whose class does not say how
    ''' it was answered takes it from its subject prefix: "Accepted:" gives
    ''' "IPM.Schedule.Meeting.Resp.Pos", "Tentative:" ".Resp.Tent", "Declined:" ".Resp.Neg", and
    ''' "Canceled:" gives "IPM.Schedule.Meeting.Canceled". Other classes are kept.
    ''' </summary>
    Public Shared Function GetAppointmentClass(ByVal sItemClass As String, ByVal sSubject As String) As String
        If String.IsNullOrEmpty(sItemClass) OrElse sItemClass = "Appointment" Then Return "IPM.Appointment"

        Dim sLower As String = sItemClass.ToLowerInvariant()
        If sLower = "ipm.schedule.meeting.resp" OrElse sLower = "ipm.schedule.meeting" Then
            Dim sSubjectLower As String = If(sSubject, "").TrimStart().ToLowerInvariant()
            If sSubjectLower.StartsWith("accepted:") Then Return "IPM.Schedule.Meeting.Resp.Pos"
            If sSubjectLower.StartsWith("tentative:") Then Return "IPM.Schedule.Meeting.Resp.Tent"
            If sSubjectLower.StartsWith("declined:") Then Return "IPM.Schedule.Meeting.Resp.Neg"
            If sSubjectLower.StartsWith("canceled:") OrElse sSubjectLower.StartsWith("cancelled:") Then Return "IPM.Schedule.Meeting.Canceled"
        End If
        Return sItemClass
    End Function

    ''' <summary>
    ''' A new item object of the EWS type that the class names, with ItemClass (and the subject, when
    ''' given) set. With no class,
    ''' the kind of folder in pathDetails decides (calendar, contacts, tasks), else a message.
    ''' </summary>
    Public Shared Function CreateFolderItemObject(ByVal pathDetails As ItemPathDetailsType, ByVal sMessageClass As String, ByVal sSubject As String) As ItemType
        Dim sClass As String = NormalizeMessageClass(sMessageClass, sSubject)
        If String.IsNullOrEmpty(sClass) AndAlso pathDetails IsNot Nothing Then
            sClass = EWSUtility.GetDefaultItemClass(pathDetails)
        End If

        Dim item As ItemType
        Dim sLower As String = If(sClass, "").ToLowerInvariant()
        If sLower.StartsWith("ipm.appointment") Then
            item = New CalendarItemType
        ElseIf sLower.StartsWith("ipm.schedule.meeting.request") Then
            item = New MeetingRequestMessageType
        ElseIf sLower.StartsWith("ipm.schedule.meeting.canceled") Then
            item = New MeetingCancellationMessageType
        ElseIf sLower.StartsWith("ipm.schedule.meeting.resp") Then
            item = New MeetingResponseMessageType
        ElseIf sLower.StartsWith("ipm.contact") Then
            item = New ContactItemType
        ElseIf sLower.StartsWith("ipm.distlist") Then
            item = New DistributionListType
        ElseIf sLower.StartsWith("ipm.task") Then
            item = New TaskType
        ElseIf sLower.StartsWith("ipm.stickynote") Then
            item = New ItemType
        Else
            item = New MessageType
        End If

        item.ItemClass = sClass
        If Not String.IsNullOrEmpty(sSubject) Then item.Subject = sSubject
        Return item
    End Function

    ''' <summary>
    ''' Creates the item object for the store item selected in oStoreFolder. The store message
    ''' class decides: 2 calendar, 3 task, 54 distribution list, 1 and 55 contact; for any other
    ''' class the item's stored class (PR_ME_CLASS) does. The item gets its id and change key.
    ''' </summary>
    Public Shared Function CreateObjectFromStore(ByRef item As ItemType, ByVal oStoreFolder As StoreItem, ByVal pathDetails As ItemPathDetailsType, ByVal iMessageType As Integer, ByVal itemShape As ItemResponseShapeType) As Boolean
        Select Case iMessageType
            Case 2 : item = CreateFolderItemObject(pathDetails, "IPM.Appointment", "")
            Case 3 : item = CreateFolderItemObject(pathDetails, "IPM.Task", "")
            Case 54 : item = CreateFolderItemObject(pathDetails, "IPM.DistList", "")
            Case 1, 55 : item = CreateFolderItemObject(pathDetails, "IPM.Contact", "")
            Case Else
                Dim sClass As String = CStr(oStoreFolder.GetProperty(pathDetails.FileName, "PR_ME_CLASS"))
                Dim sSubject As String = PriraTo.TransferEncoding.DecodeMIMEHeader(CStr(oStoreFolder.GetProperty(pathDetails.FileName, "PR_SUBJECT")), "", False, False)
                sClass = NormalizeMessageClass(sClass, sSubject)
                If String.IsNullOrEmpty(sClass) Then sClass = "IPM.Note"
                item = CreateFolderItemObject(pathDetails, sClass, sSubject)
        End Select
        If item IsNot Nothing Then item.ItemId = New ItemIdType With {.Id = pathDetails.GetEncodedPath(True, ""), .ChangeKey = EWSUtility.GetStoreItemChangeKey(oStoreFolder, pathDetails)}
        Return item IsNot Nothing
    End Function

#End Region

#Region "Bodies"

    ''' <summary>
    ''' The body text of an EWS body: HTML is reduced to its text.
    ''' </summary>
    Private Shared Function GetBodyText(ByVal body As BodyType) As String
        If body Is Nothing OrElse body.Value Is Nothing Then Return ""
        If body.BodyType1 = BodyTypeType.HTML Then
            Dim sText As String = System.Text.RegularExpressions.Regex.Replace(body.Value, "<(br|/p|/div)[^>]*>", vbCrLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            sText = System.Text.RegularExpressions.Regex.Replace(sText, "<[^>]*>", "")
            Return System.Web.HttpUtility.HtmlDecode(sText).Trim()
        End If
        Return body.Value
    End Function

    ''' <summary>
    ''' Stores the body text: contacts keep it in PR_NOTE_UNICODE, which EWSItemContact reads;
    ''' other items in PR_BODY, MIME-header encoded when bEncode is True.
    ''' </summary>
    Public Shared Function SetCylaTiaBodyProperty(ByVal oStoreItem As StoreItem, ByVal sItemId As String, ByVal body As BodyType, ByVal bEncode As Boolean) As Boolean
        Dim sText As String = GetBodyText(body)
        If oStoreItem.MessageClass = 1 OrElse oStoreItem.MessageClass = 55 Then
            oStoreItem.SetProperty(sItemId, "PR_NOTE_UNICODE", sText, -1)
        ElseIf bEncode Then
            oStoreItem.SetProperty(sItemId, "PR_BODY", PriraTo.TransferEncoding.EncodeMIMEHeader(sText, "UTF-8", False, False), -1)
        Else
            oStoreItem.SetProperty(sItemId, "PR_BODY", sText, -1)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sets DESCRIPTION of a vCalendar section from the body; an empty body removes it.
    ''' </summary>
    Public Shared Function SetVDATABodyProperty(ByVal vSection As VDataSection, ByVal body As BodyType) As Boolean
        If vSection Is Nothing Then Return False
        Dim sText As String = GetBodyText(body)
        If String.IsNullOrEmpty(sText) Then
            vSection.RemoveValue("DESCRIPTION")
        Else
            vSection.SetValue("DESCRIPTION", VDataSection.EscapeVDataValue(sText), "", True, True)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sets the item body from DESCRIPTION of a vCalendar section, as HTML when the shape asks
    ''' for it, else as text.
    ''' </summary>
    Public Shared Function SetItemBody(ByRef item As ItemType, ByVal vSection As VDataSection, ByVal itemShape As ItemResponseShapeType) As Boolean
        Dim sText As String = ""
        Dim oValue As VDataValue = vSection.GetValue("DESCRIPTION")
        If oValue IsNot Nothing Then sText = VDataSection.UnEscapeVDataValue(oValue.Value)

        item.Body = New BodyType
        If itemShape IsNot Nothing AndAlso itemShape.BodyTypeSpecified AndAlso itemShape.BodyType = BodyTypeResponseType.HTML Then
            item.Body.BodyType1 = BodyTypeType.HTML
            item.Body.Value = TextToHtml(sText)
        Else
            item.Body.BodyType1 = BodyTypeType.Text
            item.Body.Value = sText
        End If
        Return True
    End Function

    ''' <summary>
    ''' Plain text as an HTML document: characters are escaped and line breaks become br.
    ''' </summary>
    Public Shared Function TextToHtml(ByVal sText As String) As String
        Dim sBody As String = System.Web.HttpUtility.HtmlEncode(If(sText, ""))
        sBody = sBody.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, "<br>" & vbCrLf)
        Return "<html><body>" & sBody & "</body></html>"
    End Function

#End Region

#Region "Store properties"

    ''' <summary>
    ''' Writes the common item fields of one SetItemField change to the store: subject, body,
    ''' categories, sensitivity and importance. Returns False for a field it does not store.
    ''' </summary>
    Public Shared Function SetItemUnindexedProperty(ByVal oStoreItem As StoreItem, ByVal sItemId As String, ByVal PropertyItem As PathToUnindexedFieldType, ByVal item As ItemType) As Boolean
        If item Is Nothing OrElse PropertyItem Is Nothing Then Return False
        Select Case PropertyItem.FieldURI
            Case UnindexedFieldURIType.itemSubject
                oStoreItem.SetProperty(sItemId, "PR_SUBJECT", PriraTo.TransferEncoding.EncodeMIMEHeader(If(item.Subject, ""), "UTF-8", False, False), -1)
            Case UnindexedFieldURIType.itemBody
                SetCylaTiaBodyProperty(oStoreItem, sItemId, item.Body, True)
            Case UnindexedFieldURIType.itemCategories
                oStoreItem.SetProperty(sItemId, "PR_CATEGORIES", If(item.Categories Is Nothing, "", String.Join(",", item.Categories)), -1)
            Case UnindexedFieldURIType.itemSensitivity
                oStoreItem.SetProperty(sItemId, "PR_SENSITIVITY", CInt(item.Sensitivity), -1)
            Case UnindexedFieldURIType.itemImportance
                oStoreItem.SetProperty(sItemId, "PR_IMPORTANCE", CInt(item.Importance), -1)
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' As SetItemUnindexedProperty, and the same field is copied to the task object that
    ''' carries the task's vCalendar.
    ''' </summary>
    Public Shared Function SetCylaTiaItemProperty(ByVal oStoreItem As StoreItem, ByVal sItemId As String, ByVal PropertyItem As PathToUnindexedFieldType, ByVal item As ItemType, ByRef ProxyItem As TaskType) As Boolean
        Dim bResult As Boolean = SetItemUnindexedProperty(oStoreItem, sItemId, PropertyItem, item)
        If ProxyItem IsNot Nothing AndAlso bResult Then
            Select Case PropertyItem.FieldURI
                Case UnindexedFieldURIType.itemSubject : ProxyItem.Subject = item.Subject
                Case UnindexedFieldURIType.itemBody : ProxyItem.Body = item.Body
                Case UnindexedFieldURIType.itemCategories : ProxyItem.Categories = item.Categories
                Case UnindexedFieldURIType.itemSensitivity
                    ProxyItem.Sensitivity = item.Sensitivity
                    ProxyItem.SensitivitySpecified = True
                Case UnindexedFieldURIType.itemImportance
                    ProxyItem.Importance = item.Importance
                    ProxyItem.ImportanceSpecified = True
            End Select
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Reads the item's stored vCalendar (PR_BNP_vCalendar). False when there is none or it
    ''' does not load.
    ''' </summary>
    Public Shared Function GetVCalendarFromStore(ByRef oVCalendar As VCalendar, ByVal oStoreItem As StoreItem, ByVal sFileName As String) As Boolean
        Dim sData As String = CStr(oStoreItem.GetProperty(sFileName, "PR_BNP_vCalendar"))
        If String.IsNullOrEmpty(sData) Then Return False
        Dim oCalendar As New VCalendar
        If Not oCalendar.Load(sData) Then Return False
        oCalendar.ParseSections(True, True, "VEVENT")
        oVCalendar = oCalendar
        Return True
    End Function

    ''' <summary>
    ''' Writes the recurrence of an item to the store index, the inverse of
    ''' EWSItemCalendar.GetRecurrence: PR_BNP_RecurrenceType 0 daily, 1 weekly, 2 absolute
    ''' monthly, 3 relative monthly, 5 absolute yearly, 6 relative yearly; interval, weekday
    ''' mask, day, month, instance; and the range (pattern start, end date or occurrences, or no
    ''' end). Pattern dates are kept at the mailbox's standard bias.
    ''' </summary>
    Public Shared Function SetCylaTiaRecurrenceProperties(ByVal Pattern As RecurrencePatternBaseType, ByVal Range As RecurrenceRangeBaseType, ByVal oStoreItem As StoreItem, ByVal sItemId As String, ByVal tzInfo As CalendarItemTimeZoneInfo) As Boolean
        If Pattern Is Nothing OrElse Range Is Nothing Then Return False

        Dim iBias As Integer = 0
        If tzInfo IsNot Nothing AndAlso tzInfo.StartTime IsNot Nothing Then iBias = tzInfo.StartTime.Bias
        Dim dStart As Date = Range.StartDate
        Dim iMask As Integer = 0

        If TypeOf Pattern Is IntervalRecurrencePatternBaseType Then
            oStoreItem.SetProperty(sItemId, "PR_BNP_RecurrenceInterval", DirectCast(Pattern, IntervalRecurrencePatternBaseType).Interval, -1)
        End If

        If TypeOf Pattern Is DailyRecurrencePatternType Then
            oStoreItem.SetProperty(sItemId, "PR_BNP_RecurrenceType", 0, -1)
        ElseIf TypeOf Pattern Is WeeklyRecurrencePatternType Then
            oStoreItem.SetProperty(sItemId, "PR_BNP_RecurrenceType", 1, -1)
            ParseDOWMaskFromDaysOfWeek(iMask, DirectCast(Pattern, WeeklyRecurrencePatternType).DaysOfWeek, dStart, iBias)
            oStoreItem.SetProperty(sItemId, "PR_BNP_RecurrenceDayOfWeekMask", iMask, -1)
        ElseIf TypeOf Pattern Is AbsoluteMonthlyRecurrencePatternType Then
            oStoreItem.SetProperty(sItemId, "PR_BNP_RecurrenceType", 2, -1)
            oStoreItem.SetProperty(sItemId, "PR_BNP_RecurrenceDayOfMonth", DirectCast(Pattern, AbsoluteMonthlyRecurrencePatternType).DayOfMonth, -1)
        ElseIf TypeOf Pattern Is RelativeMonthlyRecurrencePatternType Then
            Dim relative As RelativeMonthlyRecurrencePatternType = DirectCast(Pattern, RelativeMonthlyRecurrencePatternType)
            oStoreItem.SetProperty(sItemId, "PR_BNP_RecurrenceType", 3, -1)
            ParseDOWMaskFromDaysOfWeek(iMask, relative.DaysOfWeek.ToString(), dStart, iBias)
            oStoreItem.SetProperty(sItemId, "PR_BNP_RecurrenceDayOfWeekMask", iMask, -1)
            oStoreItem.SetProperty(sItemId, "PR_BNP_RecurrenceInstance", GetInstanceNumber(relative.DayOfWeekIndex), -1)
        ElseIf TypeOf Pattern Is AbsoluteYearlyRecurrencePatternType Then
            Dim yearly As AbsoluteYearlyRecurrencePatternType = DirectCast(Pattern, AbsoluteYearlyRecurrencePatternType)
            oStoreItem.SetProperty(sItemId, "PR_BNP_RecurrenceType", 5, -1)
            oStoreItem.SetProperty(sItemId, "PR_BNP_RecurrenceDayOfMonth", yearly.DayOfMonth, -1)
            oStoreItem.SetProperty(sItemId, "PR_BNP_RecurrenceMonthOfYear", CInt(yearly.Month) + 1, -1)
        ElseIf TypeOf Pattern Is RelativeYearlyRecurrencePatternType Then
            Dim yearly As RelativeYearlyRecurrencePatternType = DirectCast(Pattern, RelativeYearlyRecurrencePatternType)
            oStoreItem.SetProperty(sItemId, "PR_BNP_RecurrenceType", 6, -1)
            ParseDOWMaskFromDaysOfWeek(iMask, yearly.DaysOfWeek, dStart, iBias)
            oStoreItem.SetProperty(sItemId, "PR_BNP_RecurrenceDayOfWeekMask", iMask, -1)
            oStoreItem.SetProperty(sItemId, "PR_BNP_RecurrenceMonthOfYear", CInt(yearly.Month) + 1, -1)
            oStoreItem.SetProperty(sItemId, "PR_BNP_RecurrenceInstance", GetInstanceNumber(yearly.DayOfWeekIndex), -1)
        Else
            Return False
        End If

        ' The index keeps the pattern dates at the mailbox's standard bias, which the reader
        ' takes off again with ApplyIndexStandardUTCAdjustment.
        Dim iStandardBias As Integer = GetMailboxStandardUTCBias(New EWSUser(oStoreItem.Mailbox, oStoreItem.Postoffice))
        oStoreItem.SetProperty(sItemId, "PR_BNP_PatternStartDate", dStart.AddMinutes(-iStandardBias), -1)

        If TypeOf Range Is NoEndRecurrenceRangeType Then
            oStoreItem.SetProperty(sItemId, "PR_BNP_NoEndDate", 1, -1)
            oStoreItem.SetProperty(sItemId, "PR_BNP_Occurrences", 0, -1)
        ElseIf TypeOf Range Is NumberedRecurrenceRangeType Then
            oStoreItem.SetProperty(sItemId, "PR_BNP_NoEndDate", 0, -1)
            oStoreItem.SetProperty(sItemId, "PR_BNP_Occurrences", DirectCast(Range, NumberedRecurrenceRangeType).NumberOfOccurrences, -1)
        ElseIf TypeOf Range Is EndDateRecurrenceRangeType Then
            oStoreItem.SetProperty(sItemId, "PR_BNP_NoEndDate", 0, -1)
            oStoreItem.SetProperty(sItemId, "PR_BNP_Occurrences", 0, -1)
            oStoreItem.SetProperty(sItemId, "PR_BNP_PatternEndDate", DirectCast(Range, EndDateRecurrenceRangeType).EndDate.AddMinutes(-iStandardBias), -1)
        End If
        Return True
    End Function

    ' The stored instance is 1 to 4 for First to Fourth and 5 for Last.
    Private Shared Function GetInstanceNumber(ByVal index As DayOfWeekIndexType) As Integer
        If index = DayOfWeekIndexType.Last Then Return 5
        Return CInt(index) + 1
    End Function

#End Region

#Region "Days of week"

    ''' <summary>
    ''' The EWS day list of a weekday mask (1 Sunday, 2 Monday ... 64 Saturday), for example 10
    ''' gives "Monday Wednesday". The mask is stored against UTC; with a bias the days are
    ''' moved to the local day of dDate.
    ''' </summary>
    Public Shared Function GetDaysOfWeekFromDOWMask(ByRef sDaysOfWeek As String, ByVal iMask As Integer, ByVal dDate As Date, ByVal iBias As Integer, ByVal bUseSpecialDays As Boolean) As Boolean
        If iBias <> 0 Then iMask = CInt(AppointmentItems.AdjustDOWMask(iMask, dDate, -iBias))

        If bUseSpecialDays Then
            Select Case iMask
                Case 127 : sDaysOfWeek = "Day" : Return True
                Case 62 : sDaysOfWeek = "Weekday" : Return True
                Case 65 : sDaysOfWeek = "WeekendDay" : Return True
            End Select
        End If

        Dim days As New List(Of String)
        For i As Integer = 0 To 6
            If (iMask And (1 << i)) <> 0 Then days.Add(DayNames(i))
        Next
        sDaysOfWeek = String.Join(" ", days)
        Return days.Count > 0
    End Function

    ''' <summary>
    ''' The weekday mask of an EWS day list (names separated by spaces; "Day", "Weekday" and
    ''' "WeekendDay" included), moved from the local day of dDate to UTC by the bias.
    ''' </summary>
    Public Shared Function ParseDOWMaskFromDaysOfWeek(ByRef iMask As Integer, ByVal sDaysOfWeek As String, ByVal dDate As Date, ByVal iBias As Integer) As Boolean
        iMask = 0
        For Each sDay As String In If(sDaysOfWeek, "").Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            Select Case sDay.ToLowerInvariant()
                Case "day" : iMask = iMask Or 127
                Case "weekday" : iMask = iMask Or 62
                Case "weekendday" : iMask = iMask Or 65
                Case Else
                    For i As Integer = 0 To 6
                        If String.Compare(DayNames(i), sDay, True) = 0 Then iMask = iMask Or (1 << i)
                    Next
            End Select
        Next
        If iBias <> 0 AndAlso iMask <> 0 Then iMask = CInt(AppointmentItems.AdjustDOWMask(iMask, dDate.AddMinutes(-iBias), iBias))
        Return iMask <> 0
    End Function

#End Region

#Region "Reminders"

    ''' <summary>
    ''' Takes the reminder fields of an item from its VALARM section: a relative TRIGGER such
    ''' as "-PT15M" gives 15 minutes before start; an absolute one the due-by time.
    ''' </summary>
    Public Shared Function ParseAlarm(ByRef item As ItemType, ByVal alarmSection As VDataSection, ByVal info As InteropTimeZoneInfo) As Boolean
        If alarmSection Is Nothing Then Return False
        Dim oTrigger As VDataValue = alarmSection.GetValue("TRIGGER")
        If oTrigger Is Nothing OrElse String.IsNullOrEmpty(oTrigger.Value) Then Return False

        item.ReminderIsSet = True
        item.ReminderIsSetSpecified = True
        Dim sValue As String = oTrigger.Value.Trim()
        If sValue.StartsWith("-P") OrElse sValue.StartsWith("P") OrElse sValue.StartsWith("+P") Then
            Dim ts As TimeSpan = System.Xml.XmlConvert.ToTimeSpan(sValue.TrimStart("+"c))
            item.ReminderMinutesBeforeStart = CStr(CInt(Math.Abs(ts.TotalMinutes)))
        Else
            Dim oDate As New DateElements
            If oDate.Parse(sValue) Then
                item.ReminderDueBy = oDate.GetUniversalTime()
                item.ReminderDueBySpecified = True
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes the item's reminder as the VALARM section of a vCalendar section; with the
    ''' reminder off the VALARM sections are removed.
    ''' </summary>
    Public Shared Function SetAlarm(ByVal item As ItemType, ByVal vSection As VDataSection, ByVal info As InteropTimeZoneInfo) As Boolean
        If vSection Is Nothing Then Return False
        For Each alarm As KeyValuePair(Of String, VDataSection) In vSection.GetSectionsMatching("VALARM")
            vSection.RemoveSection(alarm)
        Next
        If Not item.ReminderIsSet Then Return True

        Dim iMinutes As Integer = 15
        If Not String.IsNullOrEmpty(item.ReminderMinutesBeforeStart) Then Integer.TryParse(item.ReminderMinutesBeforeStart, iMinutes)

        Dim oAlarm As VDataSection = vSection.AddSection("VALARM")
        oAlarm.SetValue("ACTION", "DISPLAY", "", True, True)
        oAlarm.SetValue("DESCRIPTION", "Reminder", "", True, True)
        oAlarm.SetValue("TRIGGER", "-PT" & iMinutes & "M", "", True, True)
        Return True
    End Function

    ''' <summary>
    ''' Applies an extended property to the item's own fields (the reminder properties
    ''' PidLidReminderSet, PidLidReminderDelta, PidLidReminderSignalTime) and keeps it in the
    ''' item's extended property list, replacing one with the same id.
    ''' </summary>
    Public Shared Function SetExtendedProperty(ByRef item As ItemType, ByVal oProperty As ExtendedPropertyType) As Boolean
        If oProperty Is Nothing OrElse oProperty.ExtendedFieldURI Is Nothing Then Return False
        SetExtendedProperty(item, oProperty.ExtendedFieldURI, oProperty.Item)

        Dim properties As New List(Of ExtendedPropertyType)
        If item.ExtendedProperty IsNot Nothing Then
            For Each existing As ExtendedPropertyType In item.ExtendedProperty
                If existing.ExtendedFieldURI Is Nothing OrElse Not IsSameProperty(existing.ExtendedFieldURI, oProperty.ExtendedFieldURI) Then properties.Add(existing)
            Next
        End If
        properties.Add(oProperty)
        item.ExtendedProperty = properties.ToArray()
        Return True
    End Function

    Public Shared Function SetExtendedProperty(ByRef item As ItemType, ByVal oPath As PathToExtendedFieldType, ByVal oValue As Object) As Boolean
        If oPath Is Nothing OrElse Not oPath.PropertyIdSpecified Then Return False
        Dim sValue As String = If(TypeOf oValue Is String(), String.Join(",", DirectCast(oValue, String())), CStr(oValue))

        Select Case oPath.PropertyId
            Case PidLidReminderSet
                item.ReminderIsSet = EWSUtility.StringToBool(sValue, item.ReminderIsSet) AndAlso item.ReminderIsSet
                item.ReminderIsSetSpecified = True
            Case PidLidReminderDelta
                item.ReminderMinutesBeforeStart = sValue
            Case PidLidReminderSignalTime
                Dim dDue As Date
                If Date.TryParse(sValue, Nothing, Globalization.DateTimeStyles.AdjustToUniversal, dDue) Then
                    item.ReminderDueBy = dDue
                    item.ReminderDueBySpecified = True
                End If
            Case Else
                Return False
        End Select
        Return True
    End Function

    Private Shared Function IsSameProperty(ByVal a As PathToExtendedFieldType, ByVal b As PathToExtendedFieldType) As Boolean
        If a.PropertyIdSpecified AndAlso b.PropertyIdSpecified Then Return a.PropertyId = b.PropertyId
        If Not String.IsNullOrEmpty(a.PropertyTag) Then Return String.Compare(a.PropertyTag, b.PropertyTag, True) = 0
        Return String.Compare(a.PropertyName, b.PropertyName, True) = 0
    End Function

#End Region

#Region "Mailbox time zone"

    ''' <summary>
    ''' The mailbox's time zone, or this machine's when the mailbox names none it knows.
    ''' </summary>
    Public Shared Function GetMailboxTimeZone(ByVal oUser As EWSUser) As InteropTimeZoneInfo
        Dim info As InteropTimeZoneInfo = Nothing
        Try
            Using oMailbox As New CylaTia.Administration.Mailbox
                oMailbox.Postoffice = oUser.Account
                oMailbox.MailboxName = oUser.GetMailboxName
                info = modTimeZone.GetTimeZonebyID(oMailbox.GetTimeZone())
            End Using
        Catch ex As Exception
        End Try
        If info Is Nothing Then info = modTimeZone.GetCurrentTimeZone()
        Return info
    End Function

    ''' <summary>
    ''' The standard (not daylight) bias of the mailbox's time zone: UTC+01:00 gives -60.
    ''' </summary>
    Public Shared Function GetMailboxStandardUTCBias(ByVal oUser As EWSUser) As Integer
        Dim info As InteropTimeZoneInfo = GetMailboxTimeZone(oUser)
        If info Is Nothing Then Return 0
        Return -CInt(info.StandardUtcOffset.TotalMinutes)
    End Function

    ''' <summary>
    ''' An index date kept at the mailbox's standard bias, as UTC.
    ''' </summary>
    Public Shared Function ApplyIndexStandardUTCAdjustment(ByVal dIndexDate As Date, ByVal iStandardBias As Integer) As Date
        Return dIndexDate.AddMinutes(iStandardBias)
    End Function

#End Region

    ''' <summary>
    ''' The time zones of a calendar item's start and end and their biases. The zone comes from
    ''' the item's StartTimeZone/EndTimeZone definitions, else their ids, else MeetingTimeZone.
    ''' </summary>
    Public Class CalendarItemTimeZoneInfo

        Public Class TimeZoneBias
            Public TimeZoneId As String = ""
            Public Bias As Integer = 0
        End Class

        Public StartTime As New TimeZoneBias
        Public EndTime As New TimeZoneBias
        Public StartTimeZone As TimeZoneDefinitionType = Nothing
        Public EndTimeZone As TimeZoneDefinitionType = Nothing

        Public Sub New()
        End Sub

        Public Sub New(ByVal item As CalendarItemType, ByVal bCalculate As Boolean)
            GetTimeZoneIds(item)
            If bCalculate Then CalculateBiases(item, item.Start, item.End)
        End Sub

        Public Function GetTimeZoneIds(ByVal item As CalendarItemType) As Boolean
            If item Is Nothing Then Return False
            StartTimeZone = item.StartTimeZone
            EndTimeZone = If(item.EndTimeZone, item.StartTimeZone)

            If StartTimeZone IsNot Nothing AndAlso Not String.IsNullOrEmpty(StartTimeZone.Id) Then
                StartTime.TimeZoneId = StartTimeZone.Id
            ElseIf Not String.IsNullOrEmpty(item.StartTimeZoneId) Then
                StartTime.TimeZoneId = item.StartTimeZoneId
            ElseIf item.MeetingTimeZone IsNot Nothing AndAlso Not String.IsNullOrEmpty(item.MeetingTimeZone.TimeZoneName) Then
                StartTime.TimeZoneId = item.MeetingTimeZone.TimeZoneName
            End If

            If EndTimeZone IsNot Nothing AndAlso Not String.IsNullOrEmpty(EndTimeZone.Id) Then
                EndTime.TimeZoneId = EndTimeZone.Id
            ElseIf Not String.IsNullOrEmpty(item.EndTimeZoneId) Then
                EndTime.TimeZoneId = item.EndTimeZoneId
            Else
                EndTime.TimeZoneId = StartTime.TimeZoneId
            End If
            Return Not String.IsNullOrEmpty(StartTime.TimeZoneId)
        End Function

        Public Sub CalculateBiases(ByVal item As CalendarItemType, ByVal dStart As Date, ByVal dEnd As Date)
            If Not GetTimeZoneBias(StartTimeZone, dStart, StartTime.TimeZoneId, StartTime.Bias) Then StartTime.Bias = 0
            If Not GetTimeZoneBias(EndTimeZone, dEnd, EndTime.TimeZoneId, EndTime.Bias) Then EndTime.Bias = StartTime.Bias
        End Sub

        ''' <summary>
        ''' The bias of the start time zone at the given (UTC) date of an occurrence.
        ''' </summary>
        Public Function GetBiasForInstance(ByVal dInstance As Date, ByRef iBias As Integer) As Boolean
            Return GetTimeZoneBias(StartTimeZone, dInstance, StartTime.TimeZoneId, iBias)
        End Function

        Public Function GetLocalTime(ByVal dUniversal As Date) As Date
            Dim iBias As Integer = StartTime.Bias
            GetBiasForInstance(dUniversal, iBias)
            Return Date.SpecifyKind(dUniversal.AddMinutes(-iBias), DateTimeKind.Local)
        End Function

        ''' <summary>
        ''' The bias at dDate of the zone named by sTimeZoneId, else of the definition: a known
        ''' id is looked up, otherwise the definition's standard period gives the bias.
        ''' </summary>
        Public Shared Function GetTimeZoneBias(ByVal oDefinition As TimeZoneDefinitionType, ByVal dDate As Date, ByVal sTimeZoneId As String, ByRef iBias As Integer) As Boolean
            Dim sId As String = sTimeZoneId
            If String.IsNullOrEmpty(sId) AndAlso oDefinition IsNot Nothing Then sId = oDefinition.Id

            Dim tz As InteropTimeZoneInfo = modTimeZone.GetTimeZonebyID(sId)
            If tz Is Nothing AndAlso oDefinition IsNot Nothing Then tz = modTimeZone.GetTimeZonebyID(oDefinition.Name)
            If tz IsNot Nothing Then
                iBias = -CInt(tz.GetUtcOffset(dDate, DateTimeKind.Utc).TotalMinutes)
                Return True
            End If

            If oDefinition IsNot Nothing AndAlso oDefinition.Periods IsNot Nothing Then
                For Each period As PeriodType In oDefinition.Periods
                    If String.IsNullOrEmpty(period.Bias) Then Continue For
                    If period.Name Is Nothing OrElse period.Name.ToLowerInvariant().Contains("standard") OrElse oDefinition.Periods.Length = 1 Then
                        iBias = CInt(System.Xml.XmlConvert.ToTimeSpan(period.Bias).TotalMinutes)
                        Return True
                    End If
                Next
            End If
            Return False
        End Function

        ''' <summary>
        ''' The bias of a calendar item's start zone at a date; 0 when the item names no zone.
        ''' </summary>
        Public Shared Function GetCalendarItemBias(ByVal item As CalendarItemType, ByVal dDate As Date) As Integer
            Dim info As New CalendarItemTimeZoneInfo()
            info.GetTimeZoneIds(item)
            Dim iBias As Integer = 0
            If Not info.GetBiasForInstance(dDate, iBias) Then iBias = 0
            Return iBias
        End Function

        ''' <summary>
        ''' A UTC time as local time of the requester's zone (GetUserAvailability's TimeZone):
        ''' bias plus the daylight or standard bias of the period the time falls in.
        ''' </summary>
        Public Shared Function ApplyTimeZone(ByVal dUniversal As Date, ByVal oTimeZone As SerializableTimeZone) As Date
            If oTimeZone Is Nothing Then Return dUniversal
            Dim iBias As Integer = oTimeZone.Bias
            If oTimeZone.StandardTime IsNot Nothing AndAlso oTimeZone.DaylightTime IsNot Nothing AndAlso oTimeZone.DaylightTime.Month > 0 Then
                Dim dStandardLocal As Date = dUniversal.AddMinutes(-(iBias + oTimeZone.StandardTime.Bias))
                Dim dDaylightStart As Date = GetTransitionDate(oTimeZone.DaylightTime, dStandardLocal.Year)
                Dim dStandardStart As Date = GetTransitionDate(oTimeZone.StandardTime, dStandardLocal.Year)
                Dim bDaylight As Boolean
                If dDaylightStart < dStandardStart Then
                    bDaylight = dStandardLocal >= dDaylightStart AndAlso dStandardLocal < dStandardStart
                Else
                    bDaylight = dStandardLocal >= dDaylightStart OrElse dStandardLocal < dStandardStart
                End If
                iBias += If(bDaylight, oTimeZone.DaylightTime.Bias, oTimeZone.StandardTime.Bias)
            ElseIf oTimeZone.StandardTime IsNot Nothing Then
                iBias += oTimeZone.StandardTime.Bias
            End If
            Return dUniversal.AddMinutes(-iBias)
        End Function

        ' The date of a yearly transition: DayOrder 1 to 4 is the n-th weekday of the month, 5 the last.
        Private Shared Function GetTransitionDate(ByVal oTime As SerializableTimeZoneTime, ByVal iYear As Integer) As Date
            Dim iDayOfWeek As Integer = CInt(oTime.DayOfWeek)
            Dim dDate As New Date(iYear, Math.Max(1, Math.Min(12, CInt(oTime.Month))), 1)
            Do While CInt(dDate.DayOfWeek) <> iDayOfWeek
                dDate = dDate.AddDays(1)
            Loop
            dDate = dDate.AddDays(7 * (Math.Max(1, CInt(oTime.DayOrder)) - 1))
            Do While dDate.Month <> oTime.Month
                dDate = dDate.AddDays(-7)
            Loop
            Dim ts As TimeSpan
            If TimeSpan.TryParse(oTime.Time, ts) Then dDate = dDate.Add(ts)
            Return dDate
        End Function

    End Class

End Class
