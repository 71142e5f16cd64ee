' Maps EWS calendar field updates onto named properties of a stored item, and turns EWS recurrence
' patterns and ranges into iCalendar RRULE text. GetRRule builds the rule by joining
' GetRRulePattern, which starts with FREQ, to GetRRuleRange, whose text always starts with a
' semicolon when it is not empty. The pattern branches use SerializeDaysOfIndex and
' GetRRULEDaysOfWeek to build BYDAY values. SetRecurrenceEndCriteria goes the other way: it reads
' the stored recurrence properties back into an EWS range and shifts its dates by the mailbox's
' standard UTC bias. Every store read and write goes through a StoreItem and is keyed by the item
' id.
Imports CylaTia.Protocols.EWS
Imports PriraTo.eXpress.Development.CDO
Imports PriraTo.DAVLIB
Imports System.Web.HttpUtility
Imports CylaTia.Administration
Imports CylaTia.MIME

Partial Public Class EWSItemCalendar

    ''' <summary>
    ''' Dispatches on the field URI of one changed field and writes the matching store property for
    ''' ItemId. PropertyValue carries the new value, and ChangeReferenceObject supplies the current
    ''' start, end, all-day flag and time zone context. The result variable is never set to False,
    ''' so the method returns True whenever it returns at all.
    ''' </summary>
    Private Shared Function SetCylaTiaIndexProperty(ByVal oStoreItem As StoreItem, ByVal ItemId As String, ByVal PropertyItem As Protocols.EWS.PathToUnindexedFieldType, ByVal PropertyValue As Protocols.EWS.CalendarItemType, ByVal ChangeReferenceObject As Protocols.EWS.CalendarItemType) As Boolean
        Dim response As Boolean = True
        Select Case (PropertyItem.FieldURI)
            Case UnindexedFieldURIType.calendarIsRecurring
                ' Unlike the other cases, this one reads the stored flag and hands it to
                ' PropertyValue instead of writing to the store.
                Dim IsRecurring As String = oStoreItem.GetProperty(ItemId, "PR_BNP_IsRecurring")
                EWSUtility.StringToBool(IsRecurring, PropertyValue.IsRecurring)
            Case UnindexedFieldURIType.calendarRecurrence
                ' The item is flagged as recurring before its recurrence pattern and range are
                ' written.
                oStoreItem.SetProperty(ItemId, "PR_BNP_IsRecurring", True, -1)
                Dim ReferenceTimeZoneSettings As New CalendarItemType
                Try
                    ' The reference start is taken from the first source that is not
                    ' Date.MinValue, which stands for unset: the change reference, then the new
                    ' value, then the start date of the recurrence range. If ChangeReferenceObject
                    ' is Nothing, the exception here sends control to the catch, which uses
                    ' PropertyValue.Start.
                    ReferenceTimeZoneSettings.Start = ChangeReferenceObject.Start
                    If ReferenceTimeZoneSettings.Start = Date.MinValue Then
                        ReferenceTimeZoneSettings.Start = PropertyValue.Start
                    End If

                    If ReferenceTimeZoneSettings.Start = Date.MinValue Then
                        ReferenceTimeZoneSettings.Start = PropertyValue.Recurrence.Item1.StartDate
                    End If
                Catch ex As Exception
                    ReferenceTimeZoneSettings.Start = PropertyValue.Start
                End Try

                ' The start is settled before this call and before the bias object is built from
                ' the same reference object on the next line.
                GetMasterTimeZoneProperties(oStoreItem, ItemId, ReferenceTimeZoneSettings, False)
                Dim TimeZoneBias As New EWSItemBase.CalendarItemTimeZoneInfo(ReferenceTimeZoneSettings, True)
                ' Item is the recurrence pattern and Item1 is the range; the bias built from the
                ' reference start is passed along for the date conversions.
                EWSItemBase.SetCylaTiaRecurrenceProperties(PropertyValue.Recurrence.Item, PropertyValue.Recurrence.Item1, oStoreItem, ItemId, TimeZoneBias)
            Case UnindexedFieldURIType.itemBody
                Call EWSItemBase.SetCylaTiaBodyProperty(oStoreItem, ItemId, PropertyValue.Body, True)
            Case UnindexedFieldURIType.itemSubject
                ' The subject is stored as a UTF-8 MIME-encoded header, not as raw text; the
                ' location below is stored the same way.
                oStoreItem.SetProperty(ItemId, "PR_SUBJECT", PriraTo.TransferEncoding.EncodeMIMEHeader(PropertyValue.Subject, "UTF-8", False, False), -1)
            Case UnindexedFieldURIType.calendarStartTimeZone
                If PropertyValue.StartTimeZone IsNot Nothing Then
                    oStoreItem.SetProperty(ItemId, "PR_START_DATE_TIMEZONE_NAME", PropertyValue.StartTimeZone.Id, -1)
                End If
            Case UnindexedFieldURIType.calendarEndTimeZone
            Case UnindexedFieldURIType.calendarStart

                ' A temporary item pairs the new start with the existing end, so GetIndexDates
                ' sees a complete span under the reference time zone. Only the computed index
                ' start is stored from it.
                Dim NewCalendarItem As New Protocols.EWS.CalendarItemType
                NewCalendarItem.Start = PropertyValue.Start
                If ChangeReferenceObject IsNot Nothing Then
                    NewCalendarItem.End = ChangeReferenceObject.End
                End If

                NewCalendarItem.IsAllDayEvent = ChangeReferenceObject.IsAllDayEvent
                Dim IndexStart As Date = Date.MinValue
                Dim IndexEnd As Date = Date.MinValue
                Dim ChangeReferenceTimeBias As New EWSItemBase.CalendarItemTimeZoneInfo(ChangeReferenceObject, True)
                GetIndexDates(NewCalendarItem, ChangeReferenceTimeBias, IndexStart, IndexEnd)
                oStoreItem.SetProperty(ItemId, "PR_START_DATE", IndexStart, -1)

            Case UnindexedFieldURIType.calendarEnd
                ' This mirrors the start case: the existing start is paired with the new end, and
                ' only IndexEnd is stored.
                Dim NewCalendarItem As New Protocols.EWS.CalendarItemType
                If ChangeReferenceObject IsNot Nothing Then
                    NewCalendarItem.Start = ChangeReferenceObject.Start
                End If

                NewCalendarItem.End = PropertyValue.End
                NewCalendarItem.IsAllDayEvent = ChangeReferenceObject.IsAllDayEvent
                Dim IndexStart As Date = Date.MinValue
                Dim IndexEnd As Date = Date.MinValue
                Dim ChangeReferenceTimeBias As New EWSItemBase.CalendarItemTimeZoneInfo(ChangeReferenceObject, True)
                GetIndexDates(NewCalendarItem, ChangeReferenceTimeBias, IndexStart, IndexEnd)
                oStoreItem.SetProperty(ItemId, "PR_END_DATE", IndexEnd, -1)
            Case UnindexedFieldURIType.calendarIsAllDayEvent
                oStoreItem.SetProperty(ItemId, "PR_BNP_AllDayEvent", PropertyValue.IsAllDayEvent, -1)
                ' Marking the value as specified on the input object lets later code that checks
                ' the Specified flag see the all-day change.
                PropertyValue.IsAllDayEventSpecified = True
            Case UnindexedFieldURIType.calendarLocation
                oStoreItem.SetProperty(ItemId, "PR_LOCATION", PriraTo.TransferEncoding.EncodeMIMEHeader(PropertyValue.Location, "UTF-8", False, False), -1)


            Case UnindexedFieldURIType.calendarRequiredAttendees
                ' When the whole value object is missing, Nothing is passed as the attendee list
                ' for this scope.
                If PropertyValue Is Nothing Then
                    SetEventAttendees(oStoreItem, ItemId, Nothing, EWSItemCalendar.AttendeeScope.RequiredAttendees, False)
                Else
                    SetEventAttendees(oStoreItem, ItemId, PropertyValue.RequiredAttendees, EWSItemCalendar.AttendeeScope.RequiredAttendees, False)
                End If
            Case UnindexedFieldURIType.itemSensitivity
                ' The enum is stored as the decimal text of its underlying value, so a member
                ' whose value is 2 is written as "2".
                Dim sensitivity As Integer = PropertyValue.Sensitivity
                oStoreItem.SetProperty(ItemId, "PR_SENSITIVITY", sensitivity.ToString(), -1)
            Case UnindexedFieldURIType.calendarOptionalAttendees
                If PropertyValue Is Nothing Then
                    SetEventAttendees(oStoreItem, ItemId, Nothing, EWSItemCalendar.AttendeeScope.OptionalAttendees, False)
                Else
                    SetEventAttendees(oStoreItem, ItemId, PropertyValue.OptionalAttendees, EWSItemCalendar.AttendeeScope.OptionalAttendees, False)
                End If
            Case UnindexedFieldURIType.calendarMeetingTimeZone
        End Select

        Return response
    End Function

    ''' <summary>
    ''' Converts an EWS week index to the RRULE ordinal: First to Fourth become 1 to 4. Last becomes
    ''' -1, which callers treat as a sentinel meaning "use BYSETPOS=-1". Any other value falls back
    ''' to 1.
    ''' </summary>
    Public Shared Function SerializeDaysOfIndex(DayOfWeekIndex As DayOfWeekIndexType) As Integer
        Dim lDaysOfIndex As Integer
        Select Case DayOfWeekIndex
            Case Protocols.EWS.DayOfWeekIndexType.First
                lDaysOfIndex = 1
            Case Protocols.EWS.DayOfWeekIndexType.Second
                lDaysOfIndex = 2
            Case Protocols.EWS.DayOfWeekIndexType.Third
                lDaysOfIndex = 3
            Case Protocols.EWS.DayOfWeekIndexType.Fourth
                lDaysOfIndex = 4
            Case Protocols.EWS.DayOfWeekIndexType.Last
                lDaysOfIndex = -1 'not used by RRULE
            Case Else
                lDaysOfIndex = 1
        End Select

        Return lDaysOfIndex
    End Function

    ''' <summary>
    ''' For example, Second with "Monday Wednesday" gives "BYDAY=2MO,WE", because the ordinal is
    ''' placed only before the joined list. Last with the same days gives "BYDAY=MO,WE;BYSETPOS=-1".
    ''' </summary>
    Public Shared Function SerializeNthDaysOfWeek(DayOfWeekIndex As DayOfWeekIndexType, DaysOfWeek As String) As String
        Dim lDaysOfIndex As Integer
        Dim strRRule As String = String.Empty
        lDaysOfIndex = SerializeDaysOfIndex(DayOfWeekIndex)
        If Not lDaysOfIndex = -1 Then
            strRRule &= "BYDAY=" & lDaysOfIndex & GetRRULEDaysOfWeek(DaysOfWeek)
        Else
            strRRule &= "BYDAY=" & GetRRULEDaysOfWeek(DaysOfWeek)
            strRRule &= ";BYSETPOS=-1"
        End If
        Return strRRule

    End Function
    ''' <summary>
    ''' An INTERVAL part is emitted only for a positive interval, so the default of -1 leaves it
    ''' out. For example, First, Tuesday and interval 2 give "INTERVAL=2;BYDAY=1TU", taking the
    ''' first two letters of the enum name in upper case.
    ''' </summary>
    Public Shared Function SerializeNthDayOfWeek(DayOfWeekIndex As DayOfWeekIndexType, DaysOfWeek As DayOfWeekType, Optional Interval As Integer = -1) As String
        Dim lDaysOfIndex As Integer
        Dim strRRule As String = String.Empty
        If Interval > 0 Then
            strRRule = "INTERVAL=" & Interval.ToString
            strRRule &= ";"
        End If
        lDaysOfIndex = SerializeDaysOfIndex(DayOfWeekIndex)

        If Not lDaysOfIndex = -1 Then
            strRRule &= "BYDAY=" & lDaysOfIndex & Left(System.Enum.GetName(GetType(DayOfWeekType), DaysOfWeek), 2).ToUpperInvariant
        Else
            strRRule += "BYDAY=" & System.Enum.Parse(GetType(DayOfWeekType), DaysOfWeek)
            strRRule &= ";BYSETPOS=-1"
        End If
        Return strRRule
    End Function

    ''' <summary>
    ''' The interval and ordinal handling matches SerializeNthDayOfWeek, but both branches here
    ''' build the day text with Enum.Parse instead of the two-letter enum name.
    ''' </summary>
    Public Shared Function SerializeNthWeekDayOfMonth(DayOfWeekIndex As DayOfWeekIndexType, DaysOfWeek As DayOfWeekType, Optional Interval As Integer = -1) As String

        Dim lDaysOfIndex As Integer
        Dim strRRule As String = String.Empty
        If Interval > 0 Then
            strRRule = "INTERVAL=" & Interval.ToString
            strRRule &= ";"
        End If

        lDaysOfIndex = SerializeDaysOfIndex(DayOfWeekIndex)
        If Not lDaysOfIndex = -1 Then
            strRRule += "BYDAY=" & lDaysOfIndex & System.Enum.Parse(GetType(DayOfWeekType), DaysOfWeek)
        Else
            strRRule += "BYDAY=" & System.Enum.Parse(GetType(DayOfWeekType), DaysOfWeek)
            strRRule &= ";BYSETPOS=-1"
        End If
        Return strRRule

    End Function
    ''' <summary>
    ''' Returns a comma delimeted list of byday values
    ''' </summary>
    ''' <param name="DaysOfWeek">Space delimeted list of days of week</param>
    ''' <returns>Comma delimeted list of days of week to be used for the RRULE </returns>
    ''' <remarks>RRULE BYDAY value will be a comma delimeted list. This function is used to process days of week values from</remarks>
    Public Shared Function GetRRULEDaysOfWeek(DaysOfWeek As String) As String
        ' Each space-separated token contributes its first two letters in upper case, and tokens
        ' are joined with commas, so "Monday Friday" becomes "MO,FR". A token shorter than two
        ' characters, such as the empty token left by a double space, makes Substring throw.
        Dim RRULEDaysOfWeek As String = ""
        For Each strDaysOfWeek As String In DaysOfWeek.Split(" "c)
            If Not String.IsNullOrEmpty(RRULEDaysOfWeek) Then
                RRULEDaysOfWeek &= ","
            End If
            RRULEDaysOfWeek &= strDaysOfWeek.Substring(0, 2).ToUpperInvariant
        Next
        Return RRULEDaysOfWeek
    End Function

    ''' <summary>
    ''' The branch is chosen by exact runtime type, so a subclass of a listed pattern type matches
    ''' no branch. An unknown type returns just "FREQ=".
    ''' </summary>
    Public Shared Function GetRRulePattern(ByVal Pattern As RecurrencePatternBaseType) As String
        Dim RRule As String = ""
        RRule = "FREQ="
        If Pattern.GetType() Is GetType(DailyRecurrencePatternType) Then
            RRule &= "DAILY"
            Dim DailyPattern As DailyRecurrencePatternType = Pattern
            If DailyPattern.Interval > 0 Then
                RRule &= ";INTERVAL=" & DailyPattern.Interval
            End If

        ElseIf Pattern.GetType Is GetType(WeeklyRecurrencePatternType) Then
            Dim WeekklyPattern As WeeklyRecurrencePatternType = Pattern
            RRule &= "WEEKLY"
            If WeekklyPattern.Interval > 0 Then
                RRule &= ";INTERVAL=" & WeekklyPattern.Interval
            End If
            RRule &= ";BYDAY=" & GetRRULEDaysOfWeek(WeekklyPattern.DaysOfWeek)
            ' WKST is appended unconditionally; per the existing note, it matters only when a
            ' weekly rule has an interval above one.
            RRule &= ";WKST=SU" 'Always force this, it does not have any effect for weekly recurrence unless the recurrence is of the form RRULE:FREQ=WEEKLY;INTERVAL=2;UNTIL=20130210T142317Z;WKST=SU;BYDAY=TU,TH
        ElseIf Pattern.GetType Is GetType(RelativeMonthlyRecurrencePatternType) Then

            Dim MonthlyPattern As RelativeMonthlyRecurrencePatternType = Pattern
            RRule &= "MONTHLY"
            ' The interval is passed to SerializeNthDayOfWeek, which emits INTERVAL only when it
            ' is positive.
            RRule &= ";" & SerializeNthDayOfWeek(MonthlyPattern.DayOfWeekIndex, MonthlyPattern.DaysOfWeek, MonthlyPattern.Interval)
            RRule &= ";WKST=SU" 'Always force this, it does not have any effect for weekly recurrence.
        ElseIf Pattern.GetType Is GetType(AbsoluteMonthlyRecurrencePatternType) Then
            Dim MonthlyPattern As AbsoluteMonthlyRecurrencePatternType = Pattern
            RRule &= "MONTHLY"
            If MonthlyPattern.Interval > 0 Then
                RRule &= ";INTERVAL=" & MonthlyPattern.Interval
            End If
            ' A DayOfMonth of zero or less leaves BYMONTHDAY out entirely.
            If MonthlyPattern.DayOfMonth > 0 Then
                RRule &= ";BYMONTHDAY=" & MonthlyPattern.DayOfMonth
            End If

        ElseIf Pattern.GetType Is GetType(RelativeYearlyRecurrencePatternType) Then
            Dim YearlyPattern As RelativeYearlyRecurrencePatternType = Pattern

            RRule &= "YEARLY"
            ' The month enum is zero-based here: one is added to its numeric value, so 0 would
            ' become BYMONTH=1. The Month > 0 test, however, drops BYMONTH completely when the
            ' value is 0.
            If YearlyPattern.Month > 0 Then
                RRule &= ";BYMONTH=" & YearlyPattern.Month + 1
            End If
            RRule &= ";" & SerializeNthDaysOfWeek(YearlyPattern.DayOfWeekIndex, YearlyPattern.DaysOfWeek)
            RRule &= ";WKST=SU" 'Always force this, it does not have any effect for weekly recurrence.

        ElseIf Pattern.GetType Is GetType(AbsoluteYearlyRecurrencePatternType) Then
            Dim YearlyPattern As AbsoluteYearlyRecurrencePatternType = Pattern
            RRule &= "YEARLY"
            RRule &= ";BYMONTHDAY=" & YearlyPattern.DayOfMonth
            ' Unlike the relative yearly branch, both BYMONTHDAY and BYMONTH are always emitted
            ' here, again with the month value plus one.
            RRule &= ";BYMONTH=" & YearlyPattern.Month + 1

        End If
        Return RRule
    End Function

    ''' <summary>
    ''' Returns a suffix to append to the pattern: empty for a range with no end, ";COUNT=n" for a
    ''' numbered range, or ";UNTIL=..." for an end-date range.
    ''' </summary>
    Public Shared Function GetRRuleRange(ByVal Range As RecurrenceRangeBaseType, LastOccurence As OccurrenceInfoType) As String
        Dim RRule As String = ""

        If Range.GetType Is GetType(NoEndRecurrenceRangeType) Then
        ElseIf Range.GetType Is GetType(NumberedRecurrenceRangeType) Then

            Dim NumberedRange As NumberedRecurrenceRangeType = Range
            RRule &= ";COUNT=" & NumberedRange.NumberOfOccurrences
        ElseIf Range.GetType Is GetType(EndDateRecurrenceRangeType) Then
            Dim EndDateRange As EndDateRecurrenceRangeType = Range
            ' When LastOccurence is supplied, its start time is used as the UNTIL value in place
            ' of the range's end date. Either value is formatted as yyyyMMddTHHmmss with a literal
            ' Z appended.
            If LastOccurence Is Nothing Then
                RRule &= ";UNTIL=" & EndDateRange.EndDate.ToString("yyyyMMddTHHmmss") & "Z"
            Else
                RRule &= ";UNTIL=" & LastOccurence.Start.ToString("yyyyMMddTHHmmss") & "Z"
            End If
        End If

        Return RRule
    End Function

    ''' <summary>
    ''' Returns an RRULE for the specified recurrence
    ''' </summary>
    ''' <param name="recurrence">The recurrence which the rule is generated from</param>
    ''' <returns></returns>
    ''' <remarks>If LastOccurence is sepecifed this method will create an until value in the rules. include this if possible for best performance</remarks>
    Public Shared Function GetRRule(ByVal recurrence As EWS.RecurrenceType, LastOccurence As OccurrenceInfoType) As String
        Dim RRule As String = ""


        ' A Nothing recurrence yields an empty rule. Otherwise, the pattern text and the range
        ' suffix are joined in that order.
        If recurrence IsNot Nothing Then
            Dim Pattern = recurrence.Item
            Dim Range = recurrence.Item1
            RRule = GetRRulePattern(Pattern)

            'At this point we know the end of recurrence.

            RRule &= GetRRuleRange(Range, LastOccurence)
        End If

        Return RRule
    End Function
    ''' <summary>
    ''' Bit 1 is Sunday, doubling through bit 64 for Saturday. The exact masks 62 (Monday to
    ''' Friday), 65 (Sunday and Saturday) and 127 (all days) map to the group values. Any other mask
    ''' returns the lowest set day, so 10 (Monday and Wednesday) gives Monday. A mask with none of
    ''' the seven bits set, such as 0, falls through to Sunday.
    ''' </summary>
    Public Shared Function GetDayOfWeekFromMask(ByVal IMask As Integer) As Protocols.EWS.DayOfWeekType
        Select Case IMask
            Case 62
                Return Protocols.EWS.DayOfWeekType.Weekday
            Case 65
                Return DayOfWeekType.WeekendDay
            Case 127
                Return Protocols.EWS.DayOfWeekType.Day
            Case Else
                If (IMask And 1) <> 0 Then
                    Return Protocols.EWS.DayOfWeekType.Sunday
                ElseIf (IMask And 2) <> 0 Then
                    Return Protocols.EWS.DayOfWeekType.Monday
                ElseIf (IMask And 4) <> 0 Then
                    Return Protocols.EWS.DayOfWeekType.Tuesday
                ElseIf (IMask And 8) <> 0 Then
                    Return Protocols.EWS.DayOfWeekType.Wednesday
                ElseIf (IMask And 16) <> 0 Then
                    Return Protocols.EWS.DayOfWeekType.Thursday
                ElseIf (IMask And 32) <> 0 Then
                    Return Protocols.EWS.DayOfWeekType.Friday
                ElseIf (IMask And 64) <> 0 Then
                    Return Protocols.EWS.DayOfWeekType.Saturday
                End If
        End Select

        Return Protocols.EWS.DayOfWeekType.Sunday
    End Function

    'Get event range and number of occurrences from R
    Public Shared Function SetRecurrenceEndCriteria(ByVal oStoreItem As StoreItem, ByVal ItemId As String, ByRef range As Protocols.EWS.RecurrenceRangeBaseType, lBias As Integer, ByVal bIsAllDayEvent As Boolean, IndexBias As Integer) As Boolean
        ' Rebuilds the EWS recurrence range from the stored end flag, occurrence count and pattern
        ' dates, and assigns it through the ByRef range argument. The returned flag is initialised
        ' True and never changed.
        Dim EndUndefined As Integer
        Dim bIsTask As Boolean = False
        Try
            ' Tasks are recognised by a ".tsk" suffix on the item id. A Nothing id throws here and
            ' is caught, so it counts as not a task.
            bIsTask = ItemId.ToLower.EndsWith(".tsk")
        Catch ex As Exception
            bIsTask = False
        End Try

        Dim oEWSUser As EWSUser
        oEWSUser = New EWSUser
        With oEWSUser
            .Account = oStoreItem.Postoffice
            .UserName = oStoreItem.Mailbox
        End With

        ' The standard bias comes from the mailbox that owns the store item, identified by its
        ' postoffice and mailbox name.
        Dim StandardBias As Integer = EWSItemBase.GetMailboxStandardUTCBias(oEWSUser)
        Dim bRecurrencePropertiesValid As Boolean = True
        EndUndefined = CInt(oStoreItem.GetProperty(ItemId, "PR_BNP_NoEndDate"))

        'This condition check is important, please ensure that it is executed first
        If (EndUndefined = -1 Or EndUndefined = 1) Then
            ' A stored PR_BNP_NoEndDate of -1 or 1 means the recurrence has no end, and this test
            ' comes before the occurrence count is read.
            Dim NoEndRange As New NoEndRecurrenceRangeType
            range = NoEndRange
        Else
            Dim Occurrences As Integer
            Occurrences = CInt(oStoreItem.GetProperty(ItemId, "PR_BNP_Occurrences"))

            ' A count of zero or less means the range ends on a date. A positive count produces a
            ' numbered range instead.
            If Not (Occurrences > 0) Then
                Occurrences = 1 'To stop outlook client from crashing
                Dim EndRange As New EndDateRecurrenceRangeType

                EndRange.EndDate = EWSItemBase.ApplyIndexStandardUTCAdjustment(CDate(oStoreItem.GetProperty(ItemId, "PR_BNP_PatternEndDate")), StandardBias)
                If bIsAllDayEvent Then
                    'After applying index standard bias.
                    EndRange.EndDate = Date.SpecifyKind(EndRange.EndDate, DateTimeKind.Local)
                    'Check if its midnight or not
                    If EndRange.EndDate.Hour <> 0 Then
                        'Adjust to be midnight
                        EndRange.EndDate = Date.SpecifyKind(EndRange.EndDate.AddMinutes(-1 * lBias), DateTimeKind.Unspecified)
                    End If
                Else
                    ' Subtracting lBias minutes moves the end date, so an lBias of -60 adds an
                    ' hour. All-day events are shifted this way only when the adjusted time is not
                    ' already midnight.
                    EndRange.EndDate = Date.SpecifyKind(EndRange.EndDate.AddMinutes(-1 * lBias), DateTimeKind.Local)
                End If
                If bIsTask Then
                    ' For tasks, the end date is marked as UTC after the adjustments, whatever
                    ' kind they left it with.
                    EndRange.EndDate = Date.SpecifyKind(EndRange.EndDate, DateTimeKind.Utc)
                End If

                range = EndRange
            Else
                Dim NumberRange As New Protocols.EWS.NumberedRecurrenceRangeType
                NumberRange.NumberOfOccurrences = Occurrences
                range = NumberRange
            End If
        End If

        'Restore STARTDATE start date and time adjustment.
        range.StartDate = CDate(oStoreItem.GetProperty(ItemId, "PR_BNP_PatternStartDate"))
        ' Non-task items get the same standard-bias adjustment as the end date and are marked
        ' Local. Tasks keep only the date part and are marked UTC.
        If Not bIsTask Then
            range.StartDate = EWSItemBase.ApplyIndexStandardUTCAdjustment(range.StartDate, StandardBias)

            range.StartDate = Date.SpecifyKind(range.StartDate, DateTimeKind.Local)
        Else
            range.StartDate = Date.SpecifyKind(range.StartDate.Date, DateTimeKind.Utc)
        End If
        If (bIsAllDayEvent) Then
            If range.StartDate.Hour <> 0 Then
            End If
        End If
        Return bRecurrencePropertiesValid
    End Function


    ''' <summary>
    ''' Gets the timeone bias for the specified date
    ''' </summary>
    ''' <param name="oUser">The user whose mailbox timezone is used</param>
    ''' <param name="LocalDate">The DateTime object expressed in local time</param>
    ''' <returns></returns>
    ''' <remarks>This returns the bias in minutes to convert times from the specified timezone to UTC.</remarks>
    Public Shared Function GetMailboxTimeZoneBias(oUser As EWSUser, ByVal LocalDate As DateTime) As Integer
        ' Opens the user's mailbox only long enough to read its time zone name; the Using block
        ' disposes it afterwards. LocalDate is passed to the lookup, so the bias is computed for
        ' that date rather than being a fixed offset.
        Dim nTempBias As Integer
        Dim sTimeZone As String
        Using oMailbox As New CylaTia.Administration.Mailbox
            oMailbox.Postoffice = oUser.Account
            oMailbox.MailboxName = oUser.GetMailboxName

            sTimeZone = oMailbox.GetTimeZone()
            nTempBias = modTimeZone.GetTimeZoneBias(sTimeZone, LocalDate)
        End Using
        Return nTempBias
    End Function
End Class
