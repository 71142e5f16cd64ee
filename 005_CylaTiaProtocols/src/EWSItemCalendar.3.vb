' Turns the recurrence properties stored on a StoreItem into an EWS RecurrenceType, and maps
' between an occurrence's date and its 1-based index within a recurrence in both directions.
' GetStoreRecurrence picks the pattern from the stored type code, fills it from the other
' PR_BNP_Recurrence properties, then hands the range part (Item1) to SetRecurrenceEndCriteria with
' a bias chosen per case. GetIndexFromOccurence and GetOccurenceInfoByIndex both resolve
' per-instance biases through CalendarItemTimeZoneInfo.GetBiasForInstance, falling back to the
' start-time bias, and both rewrite a zero Interval to 1 on the pattern object they are given.
' Attendee building and conversions between bias minutes, offset strings and an EWS TimeZoneType
' complete the helpers.
Imports System.Xml
Imports CylaTia.Administration
Imports CylaTia.Store
Imports CylaTia.Protocols.EWS

Partial Public Class EWSItemCalendar

    'Converts from a Stored (Exchange Standard) Recurrence to and EWS Recurrence
    Public Shared Function GetStoreRecurrence(ByVal oStoreItem As StoreItem, ByVal ItemId As String, ByVal IsAllDayEvent As Boolean, ByVal TimeBias As Integer, ByRef StartDate As Date, ByRef EndDate As Date, ByVal lIndexTimeZoneBias As Integer) As EWS.RecurrenceType
        Dim Recurrence As EWS.RecurrenceType = Nothing
        Dim newRecurrence As New EWS.RecurrenceType

        ' The stored type code selects the pattern: 0 daily, 1 weekly, 2 absolute monthly, 3
        ' relative monthly, 5 absolute yearly, 6 relative yearly. Any other code, including 4,
        ' leaves newRecurrence without a pattern or range, and it is still returned.
        Select Case CType(oStoreItem.GetProperty(ItemId, "PR_BNP_RecurrenceType"), Integer)
            Case 0
                Dim daily As New EWS.DailyRecurrencePatternType
                ' The stored interval is read as a string, so a missing or non-numeric value
                ' leaves the pattern's default interval of 0 for the clamp on the next line.
                EWSUtility.StringToInt(CType(oStoreItem.GetProperty(ItemId, "PR_BNP_RecurrenceInterval"), String), daily.Interval)
                daily.Interval = Math.Max(daily.Interval, 1) 'EWS does not use 0 as a default
                newRecurrence.Item = daily

                ' Daily passes TimeBias unchanged. The other cases pass a zeroed or negated bias,
                ' so the sign and value given to SetRecurrenceEndCriteria depend on the pattern.
                SetRecurrenceEndCriteria(oStoreItem, ItemId, newRecurrence.Item1, TimeBias, IsAllDayEvent, lIndexTimeZoneBias)
            Case 1
                Dim weekly As New EWS.WeeklyRecurrencePatternType
                EWSUtility.StringToInt(CType(oStoreItem.GetProperty(ItemId, "PR_BNP_RecurrenceInterval"), String), weekly.Interval)
                weekly.Interval = Math.Max(weekly.Interval, 1) 'EWS does not use 0 as a default


                Dim dayOfWeekMask As Integer = CType(oStoreItem.GetProperty(ItemId, "PR_BNP_RecurrenceDayOfWeekMask"), Integer)
                ' For all-day events the bias is forced to 0, so the day-of-week mask and the
                ' range are not shifted across midnight by the time zone.
                Dim localTimeBias As Integer = TimeBias
                If (IsAllDayEvent) Then
                    localTimeBias = 0 'Dont adjust for anything
                End If
                ' DaysOfWeek is filled from the stored bit mask, using StartDate and the chosen
                ' bias.
                EWSItemBase.GetDaysOfWeekFromDOWMask(weekly.DaysOfWeek, dayOfWeekMask, StartDate, localTimeBias, False)

                'EWS does not like to have an empty selection for the generation of weekly occurences
                If (String.IsNullOrEmpty(weekly.DaysOfWeek)) Then
                    ' A zero mask, or one that yields no day name, ends up as Sunday, whatever
                    ' weekday StartDate falls on.
                    weekly.DaysOfWeek = "Sunday"
                End If

                ' The first day of the week is always Monday; no stored property is read for it.
                weekly.FirstDayOfWeek = "Monday"
                newRecurrence.Item = weekly
                SetRecurrenceEndCriteria(oStoreItem, ItemId, newRecurrence.Item1, localTimeBias, IsAllDayEvent, lIndexTimeZoneBias)
            Case 2
                Dim absoluteMonthly As New EWS.AbsoluteMonthlyRecurrencePatternType

                Dim StoredValue As Integer = 0
                ' A missing value becomes Nothing after CType, TryParse then fails, and the day
                ' falls back to 1.
                If (Not Integer.TryParse(CType(oStoreItem.GetProperty(ItemId, "PR_BNP_RecurrenceDayOfMonth"), String), StoredValue)) Then
                    StoredValue = 1
                End If

                Dim StoreTimeBias As Integer = (TimeBias * -1)
                If (IsAllDayEvent) Then
                    StoreTimeBias = 0
                End If

                ' AdjustRecurrenceDayOfMonth gets the stored day together with StartDate and the
                ' store-signed bias, and its result becomes the EWS DayOfMonth.
                absoluteMonthly.DayOfMonth = AppointmentItems.AdjustRecurrenceDayOfMonth(StoredValue, StartDate, StoreTimeBias)
                EWSUtility.StringToInt(CType(oStoreItem.GetProperty(ItemId, "PR_BNP_RecurrenceInterval"), String), absoluteMonthly.Interval)
                absoluteMonthly.Interval = Math.Max(absoluteMonthly.Interval, 1) 'EWS does not use 0 as a default
                newRecurrence.Item = absoluteMonthly

                SetRecurrenceEndCriteria(oStoreItem, ItemId, newRecurrence.Item1, StoreTimeBias, IsAllDayEvent, lIndexTimeZoneBias)

            Case 3
                Dim relativeMonthly As New EWS.RelativeMonthlyRecurrencePatternType
                EWSUtility.StringToInt(CType(oStoreItem.GetProperty(ItemId, "PR_BNP_RecurrenceInterval"), String), relativeMonthly.Interval)
                relativeMonthly.Interval = Math.Max(relativeMonthly.Interval, 1) 'EWS does not use 0 as a default
                Dim dayOfWeekMask As Integer = CType(oStoreItem.GetProperty(ItemId, "PR_BNP_RecurrenceDayOfWeekMask"), Integer)
                ' Unlike the weekly and absolute monthly cases, the negated bias here is not
                ' zeroed for all-day events.
                dayOfWeekMask = AppointmentItems.AdjustDOWMask(dayOfWeekMask, StartDate, TimeBias * -1)
                ' The adjusted mask is reduced to the single DaysOfWeek value that the relative
                ' monthly pattern holds.
                relativeMonthly.DaysOfWeek = GetDayOfWeekFromMask(dayOfWeekMask)
                Dim dayOfWeekIndexSourceValue As Integer = 0
                EWSUtility.StringToInt(CType(oStoreItem.GetProperty(ItemId, "PR_BNP_RecurrenceInstance"), String), dayOfWeekIndexSourceValue)
                ' Stored instance 5 means the last week. Stored values 1 to 4 become enum values 0
                ' to 3, e.g. 2 becomes 1 (Second). A value of 0 or below keeps the pattern's
                ' default index, and any conversion failure is swallowed.
                Select Case dayOfWeekIndexSourceValue
                    Case 5
                        relativeMonthly.DayOfWeekIndex = EWS.DayOfWeekIndexType.Last
                    Case Else
                        Try
                            If (dayOfWeekIndexSourceValue > 0) Then
                                relativeMonthly.DayOfWeekIndex = dayOfWeekIndexSourceValue - 1 'Enum starts at 0
                            End If
                        Catch ex As Exception
                        End Try
                End Select

                newRecurrence.Item = relativeMonthly

                SetRecurrenceEndCriteria(oStoreItem, ItemId, newRecurrence.Item1, TimeBias, IsAllDayEvent, lIndexTimeZoneBias)
            ' No pattern and no end criteria are set for this code, so the caller gets a
            ' RecurrenceType whose Item and Item1 stay unset.
            Case 4 'Not supported on EWS
            Case 5
                If IsAllDayEvent AndAlso StartDate.Kind <> DateTimeKind.Utc Then 'On the UI, a yearly recurring all day event may be created, but when it is saved, in the CAS, the event is turned into UTC for transmission which conseqeuently does not contain a bias. All yearly recurring all day events need to be flagged as UTC so they are not treated differently
                    ' StartDate and EndDate are ByRef, so the caller's dates change too. E.g. with
                    ' TimeBias 300, a local 00:00 start becomes 05:00 marked Utc.
                    StartDate = DateTime.SpecifyKind(StartDate.AddMinutes(TimeBias), DateTimeKind.Utc)
                    EndDate = DateTime.SpecifyKind(EndDate.AddMinutes(TimeBias), DateTimeKind.Utc)
                End If

                Dim yearly As New EWS.AbsoluteYearlyRecurrencePatternType
                ' Unlike the day of month, the month has no fallback: a missing or non-numeric
                ' value makes Integer.Parse throw out of this function.
                yearly.Month = EWSUtility.GetMonthNameByOrdinal(Integer.Parse(CType(oStoreItem.GetProperty(ItemId, "PR_BNP_RecurrenceMonthOfYear"), String)))
                Dim sDayOfMonth As String = CType(oStoreItem.GetProperty(ItemId, "PR_BNP_RecurrenceDayOfMonth"), String)
                ' A day of month that cannot be parsed becomes 1.
                If (Not Integer.TryParse(sDayOfMonth, yearly.DayOfMonth)) Then
                    yearly.DayOfMonth = 1
                End If

                newRecurrence.Item = yearly
                SetRecurrenceEndCriteria(oStoreItem, ItemId, newRecurrence.Item1, TimeBias, IsAllDayEvent, lIndexTimeZoneBias)
            Case 6
                Dim relativeYearly As New EWS.RelativeYearlyRecurrencePatternType

                Dim MonthNumber As Integer = 0
                Try
                    ' E.g. a stored 3 becomes the string "2", which Enum.Parse turns into March.
                    ' Values outside 1 to 12, unparsable text or a failed parse all fall back to
                    ' January.
                    If (Integer.TryParse(CType(oStoreItem.GetProperty(ItemId, "PR_BNP_RecurrenceMonthOfYear"), String), MonthNumber)) Then
                        'EWS uses 0 based month enums
                        If (MonthNumber >= 1 And MonthNumber <= 12) Then
                            relativeYearly.Month = System.Enum.Parse(GetType(MonthNamesType), CStr(MonthNumber - 1))
                        Else
                            relativeYearly.Month = MonthNamesType.January
                        End If
                    Else
                        relativeYearly.Month = MonthNamesType.January
                    End If

                Catch ex As Exception
                    relativeYearly.Month = MonthNamesType.January
                End Try

                Dim dayOfWeekMask As Integer = CType(oStoreItem.GetProperty(ItemId, "PR_BNP_RecurrenceDayOfWeekMask"), Integer)

                Dim StoreTimeBias As Integer = (TimeBias * -1)
                If (IsAllDayEvent) Then
                    StoreTimeBias = 0
                End If

                ' This passes TimeBias as given, so all-day relative yearly events are not forced
                ' to a bias of 0 here, unlike the weekly case.
                EWSItemBase.GetDaysOfWeekFromDOWMask(relativeYearly.DaysOfWeek, dayOfWeekMask, StartDate, TimeBias, False)

                'EWS does not like to have an empty selection for the generation of weekly occurences
                If (String.IsNullOrEmpty(relativeYearly.DaysOfWeek)) Then
                    ' As with weekly, an empty day selection falls back to Sunday.
                    relativeYearly.DaysOfWeek = "Sunday"
                End If

                newRecurrence.Item = relativeYearly
                SetRecurrenceEndCriteria(oStoreItem, ItemId, newRecurrence.Item1, TimeBias, IsAllDayEvent, lIndexTimeZoneBias)
        End Select

        Recurrence = newRecurrence
        Return Recurrence
    End Function

#Region "Occurrences And Index Calculations"

    ''' <summary>
    ''' Returns the 1-based position of an instance in a daily series. The UTC instance date is
    ''' brought into local time only when StartDate is of Local kind; otherwise it is compared as
    ''' given. The whole-day difference is divided by Interval as a Double and then rounded into the
    ''' Integer. E.g. 6 days at interval 2 gives 4. 5 days at interval 2 gives 3.5, which rounds
    ''' half to even to 4.
    ''' </summary>
    Public Shared Function GetIndexFromDailyOccurence(ByRef StartDate As Date, ByVal UTCInstanceDate As Date, ByVal tzInfo As EWSItemBase.CalendarItemTimeZoneInfo, Optional ByVal Interval As Integer = 1) As Integer
        Dim InstanceIndex As Integer

        'Adj for bias
        Dim InstanceBiasDate As Date = UTCInstanceDate
        If (StartDate.Kind = DateTimeKind.Local) Then
            Dim InstanceBias As Integer = 0
            ' The bias in effect at the instance date is used when tzInfo can resolve one;
            ' otherwise the zone's standard start bias is used.
            If (Not tzInfo.GetBiasForInstance(UTCInstanceDate, InstanceBias)) Then
                InstanceBias = tzInfo.StartTime.Bias
            End If
            InstanceBiasDate = PriraTo.DAVLIB.AppoiontmentBiasInfo.ToLocalTime(UTCInstanceDate, InstanceBias)
        End If

        'The server appears to return the original start date as the start date. If this is the case, the instance index is 1
        If (StartDate = InstanceBiasDate) Then
            InstanceIndex = 1
        Else
            InstanceIndex = (DateDiff(DateInterval.Day, StartDate, InstanceBiasDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) / Interval) + 1
        End If
        Return InstanceIndex
    End Function
    ''' <summary>
    ''' Maps an instance date to its 1-based OccurrenceIndex for the pattern in recurrence. It
    ''' returns False, with index 0, only when a weekly instance falls on no selected day. A Nothing
    ''' recurrence, or a pattern type not listed, leaves index 1 and returns True.
    ''' </summary>
    Public Shared Function GetIndexFromOccurence(ByRef OccurrenceIndex As Integer, ByRef UTCInstanceDate As Date, ByVal recurrence As EWS.RecurrenceType, ByVal tzInfo As EWSItemBase.CalendarItemTimeZoneInfo) As Boolean
        Dim bReturn As Boolean = True
        OccurrenceIndex = 1

        If (recurrence IsNot Nothing) Then

            'Adj for bias
            Dim InstanceBias As Integer = 0
            If (Not tzInfo.GetBiasForInstance(UTCInstanceDate, InstanceBias)) Then
                InstanceBias = tzInfo.StartTime.Bias
            End If
            ' InstanceBiasDate is the local-time form of the instance, used by the weekly and
            ' monthly branches. The daily branch converts on its own and the yearly branches use
            ' the UTC date.
            Dim InstanceBiasDate As Date = PriraTo.DAVLIB.AppoiontmentBiasInfo.ToLocalTime(UTCInstanceDate, InstanceBias)

            If (recurrence.Item.GetType() Is GetType(EWS.DailyRecurrencePatternType)) Then
                Dim daily As EWS.DailyRecurrencePatternType = recurrence.Item
                ' This writes 1 into the caller's pattern object, so the zero interval is gone
                ' after this call.
                If (daily.Interval = 0) Then
                    daily.Interval = 1 'Fix incorrect clients
                End If
                OccurrenceIndex = GetIndexFromDailyOccurence(recurrence.Item1.StartDate, UTCInstanceDate, tzInfo, daily.Interval)
            ElseIf (recurrence.Item.GetType() Is GetType(EWS.WeeklyRecurrencePatternType)) Then
                Dim Weekly As EWS.WeeklyRecurrencePatternType = recurrence.Item
                Dim weeklyInstance As New InstanceOccurrenceDetails(recurrence.Item1.StartDate)
                ' The mask is set with bias 0 because InstanceBiasDate is already in local time.
                weeklyInstance.SetMask(Weekly.DaysOfWeek, InstanceBiasDate, 0)
                If (weeklyInstance.FindIndexOfDOWInstance(InstanceBiasDate)) Then
                    OccurrenceIndex = weeklyInstance.InstanceIndex
                Else
                    OccurrenceIndex = 0
                    bReturn = False
                End If
            ElseIf (recurrence.Item.GetType() Is GetType(EWS.AbsoluteMonthlyRecurrencePatternType)) Then
                Dim absoluteMonthly As EWS.AbsoluteMonthlyRecurrencePatternType = recurrence.Item
                If (absoluteMonthly.Interval = 0) Then
                    absoluteMonthly.Interval = 1 'Fix incorrect clients
                End If
                ' DateDiff by month counts calendar months crossed, ignoring the day. E.g. a start
                ' on Jan 15 and an instance on Jul 15 at interval 2 give 6 / 2 + 1 = 4.
                OccurrenceIndex = (DateDiff(DateInterval.Month, recurrence.Item1.StartDate, InstanceBiasDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) / absoluteMonthly.Interval) + 1
            ElseIf (recurrence.Item.GetType() Is GetType(EWS.RelativeMonthlyRecurrencePatternType)) Then
                Dim RelativeMonthly As EWS.RelativeMonthlyRecurrencePatternType = recurrence.Item
                If (RelativeMonthly.Interval = 0) Then
                    RelativeMonthly.Interval = 1 'Fix incorrect clients
                End If
                OccurrenceIndex = (DateDiff(DateInterval.Month, recurrence.Item1.StartDate, InstanceBiasDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) / RelativeMonthly.Interval) + 1
            ElseIf (recurrence.Item.GetType() Is GetType(EWS.AbsoluteYearlyRecurrencePatternType)) Then
                Dim AbsoluteYearly As EWS.AbsoluteYearlyRecurrencePatternType = recurrence.Item
                ' Yearly patterns are indexed one per calendar year with no interval, so a start
                ' in 2020 and an instance in 2023 give index 4.
                OccurrenceIndex = (DateDiff(DateInterval.Year, recurrence.Item1.StartDate, UTCInstanceDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)) + 1
            ElseIf (recurrence.Item.GetType() Is GetType(EWS.RelativeYearlyRecurrencePatternType)) Then
                Dim RelativeYearly As EWS.RelativeYearlyRecurrencePatternType = recurrence.Item
                OccurrenceIndex = (DateDiff(DateInterval.Year, recurrence.Item1.StartDate, UTCInstanceDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)) + 1
            End If
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Builds the OccurrenceInfo for the OccurrenceIndex-th instance, starting from
    ''' item.OriginalStart and keeping the item's duration. Index 1 and below map to no move from
    ''' the master. Any index at or below 0 is also written back to the caller as 0. occurrenceInfo
    ''' is created when the caller passes Nothing, and tzInfo is built from the item when not
    ''' supplied.
    ''' </summary>
    Public Shared Function GetOccurenceInfoByIndex(ByRef occurrenceInfo As EWS.OccurrenceInfoType, ByVal recurrence As EWS.RecurrenceType, ByVal item As EWS.CalendarItemType, ByRef OccurrenceIndex As Integer, Optional ByVal tzInfo As EWSItemBase.CalendarItemTimeZoneInfo = Nothing) As Boolean
        Dim bReturn As Boolean = True
        Dim occurenceMove As Integer
        If (OccurrenceIndex <= 0) Then
            occurenceMove = 0
            OccurrenceIndex = 0
        ElseIf (OccurrenceIndex = 1) Then
            occurenceMove = 0
        Else
            occurenceMove = OccurrenceIndex - 1 'Start at 0 references master
        End If

        Dim iEventDuration As Integer = DateDiff(DateInterval.Minute, item.Start, item.End, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)

        If (occurrenceInfo Is Nothing) Then
            occurrenceInfo = New EWS.OccurrenceInfoType
        End If
        occurrenceInfo.Start = item.OriginalStart

        If (recurrence IsNot Nothing) Then
            If (tzInfo Is Nothing) Then
                tzInfo = New EWSItemBase.CalendarItemTimeZoneInfo(item, True)
            End If

            Dim newBias As Integer = 0
            ' newBias is the bias at the master's original start. Each branch adds (instance bias
            ' minus newBias) so an instance after a daylight change keeps the master's wall-clock
            ' time.
            If (Not tzInfo.GetBiasForInstance(item.OriginalStart, newBias)) Then
                newBias = tzInfo.StartTime.Bias
            End If

            If (recurrence.Item.GetType() Is GetType(EWS.DailyRecurrencePatternType)) Then
                Dim Daily As EWS.DailyRecurrencePatternType = recurrence.Item
                If (Daily.Interval = 0) Then
                    Daily.Interval = 1 'Fix incorrect clients
                End If
                ' E.g. index 4 at interval 2 moves 3 × 2 = 6 days. A master bias of 300 with an
                ' instance bias of 240 then moves the result 60 minutes earlier.
                Dim initialDate As Date = item.OriginalStart.AddDays(occurenceMove * Daily.Interval)
                Dim dailyInstanceBias As Integer = 0
                If (Not tzInfo.GetBiasForInstance(initialDate, dailyInstanceBias)) Then
                    dailyInstanceBias = tzInfo.StartTime.Bias
                End If
                occurrenceInfo.OriginalStart = initialDate.AddMinutes(dailyInstanceBias - newBias)
            ElseIf (recurrence.Item.GetType() Is GetType(EWS.WeeklyRecurrencePatternType)) Then

                Dim Weekly As EWS.WeeklyRecurrencePatternType = recurrence.Item

                'Get the instance occurence details
                Dim LocalBiasedStarDate As Date = PriraTo.DAVLIB.AppoiontmentBiasInfo.ToLocalTime(item.OriginalStart, newBias)

                Dim weeklyInstance As New InstanceOccurrenceDetails(item.OriginalStart)
                ' The weekly branch searches by the 1-based OccurrenceIndex itself, not by
                ' occurenceMove. The start is given in local time with the zone's start bias.
                weeklyInstance.SetMask(Weekly.DaysOfWeek, LocalBiasedStarDate, tzInfo.StartTime.Bias)

                If (weeklyInstance.FindRelativeDOWInstance(OccurrenceIndex)) Then
                    occurrenceInfo.OriginalStart = weeklyInstance.InstanceDate
                    Dim instanceBias As Integer = 0
                    If (Not tzInfo.GetBiasForInstance(weeklyInstance.InstanceDate, instanceBias)) Then
                        instanceBias = tzInfo.StartTime.Bias
                    End If
                    occurrenceInfo.OriginalStart = occurrenceInfo.OriginalStart.AddMinutes(instanceBias - newBias)
                End If


            ElseIf (recurrence.Item.GetType() Is GetType(EWS.AbsoluteMonthlyRecurrencePatternType)) Then
                Dim monthly As EWS.AbsoluteMonthlyRecurrencePatternType = recurrence.Item
                ' The clamp writes back into the pattern object from recurrence.
                monthly.Interval = Math.Max(monthly.Interval, 1)
                ' AddMonths keeps the day of month where it can and otherwise clamps it. E.g. Jan
                ' 31 plus one month gives Feb 28, or Feb 29 in a leap year.
                Dim bCheckInstance As Date = item.OriginalStart.AddMonths(occurenceMove * monthly.Interval)
                Dim monthyInstanceBias As Integer = 0
                If (Not tzInfo.GetBiasForInstance(bCheckInstance, monthyInstanceBias)) Then
                    monthyInstanceBias = tzInfo.StartTime.Bias
                End If
                occurrenceInfo.OriginalStart = bCheckInstance.AddMinutes(monthyInstanceBias - newBias)

            ElseIf (recurrence.Item.GetType() Is GetType(EWS.RelativeMonthlyRecurrencePatternType)) Then
                Dim monthly As EWS.RelativeMonthlyRecurrencePatternType = recurrence.Item
                monthly.Interval = Math.Max(monthly.Interval, 1)
                Dim bCheckInstance As Date = DateSerial(item.OriginalStart.Year, item.OriginalStart.Month, 1)
                bCheckInstance = bCheckInstance.AddMonths(occurenceMove * monthly.Interval)

                Dim LocalBiasedStarDate As Date = PriraTo.DAVLIB.AppoiontmentBiasInfo.ToLocalTime(item.OriginalStart, newBias)
                Dim monthlyInstance As New InstanceOccurrenceDetails(item.OriginalStart)
                ' The single DaysOfWeek enum value is turned into its name, the string form
                ' SetMask takes.
                Dim monthlyDow As String = [Enum].GetName(GetType(DayOfWeekType), monthly.DaysOfWeek)
                monthlyInstance.SetMask(monthlyDow, LocalBiasedStarDate, tzInfo.StartTime.Bias)

                'Get the instance index from the MonthlyDOW
                Dim DowFromIndex As Integer = (CType(monthly.DayOfWeekIndex, Integer) + 1)
                If (monthly.DayOfWeekIndex = DayOfWeekIndexType.Last) Then
                End If


                ' As in the weekly branch, the instance is found by the 1-based index, and
                ' OriginalStart is only set when the search succeeds.
                If (monthlyInstance.FindRelativeDOWInstance(OccurrenceIndex)) Then
                    occurrenceInfo.OriginalStart = monthlyInstance.InstanceDate
                    Dim instanceBias As Integer = 0
                    If (Not tzInfo.GetBiasForInstance(monthlyInstance.InstanceDate, instanceBias)) Then
                        instanceBias = tzInfo.StartTime.Bias
                    End If
                    occurrenceInfo.OriginalStart = occurrenceInfo.OriginalStart.AddMinutes(instanceBias - newBias)
                End If

            ElseIf (recurrence.Item.GetType() Is GetType(EWS.AbsoluteYearlyRecurrencePatternType)) Then
                Dim yearly As EWS.AbsoluteYearlyRecurrencePatternType = recurrence.Item 'No interval should be specified for a yearly recurrence
                ' Yearly instances move by whole years with no interval; AddYears turns Feb 29
                ' into Feb 28 in a non-leap year.
                occurrenceInfo.OriginalStart = item.OriginalStart.AddYears(occurenceMove)
            ElseIf (recurrence.Item.GetType() Is GetType(EWS.RelativeYearlyRecurrencePatternType)) Then
                Dim yearly As EWS.RelativeYearlyRecurrencePatternType = recurrence.Item 'No interval should be specified for a yearly recurrence
                occurrenceInfo.OriginalStart = item.OriginalStart.AddYears(occurenceMove)
            End If
        End If

        occurrenceInfo.Start = occurrenceInfo.OriginalStart
        occurrenceInfo.End = occurrenceInfo.OriginalStart.AddMinutes(iEventDuration)

        Return bReturn
    End Function
#End Region

#Region "Attendees - Changes and Responses"

    ''' <summary>
    ''' Appends a new attendee whose address is normalized before the mailbox is built. The function
    ''' returns True whenever it finishes.
    ''' </summary>
    Public Shared Function AddAttendee(ByVal Attendees As List(Of EWS.AttendeeType), ByVal sEmailAddress As String, Optional ByVal ResponseType As EWS.ResponseTypeType = ResponseTypeType.Unknown) As Boolean
        Dim bReturn As Boolean = True

        Dim newAttendee As New EWS.AttendeeType
        ' The *Specified flags stay False for an Unknown response, so the response fields are left
        ' out when the attendee is serialized.
        newAttendee.ResponseTypeSpecified = False
        newAttendee.ProposedStartSpecified = False
        newAttendee.ProposedEndSpecified = False
        newAttendee.ProposedStartSpecified = False
        newAttendee.LastResponseTimeSpecified = False
        newAttendee.Mailbox = EWSUtility.GetEMailAddress(CylaTiaUtility.NormalizeEmailAddress(sEmailAddress), Nothing, EWS.MailboxTypeType.Unknown, False)
        newAttendee.ResponseType = ResponseType

        If (ResponseType <> ResponseTypeType.Unknown) Then
            newAttendee.ResponseTypeSpecified = True
            newAttendee.LastResponseTimeSpecified = True
            ' Any known response is stamped with the current time as UTC.
            newAttendee.LastResponseTime = DateTime.SpecifyKind(Now.ToUniversalTime(), DateTimeKind.Utc)
        End If

        Attendees.Add(newAttendee)

        Return bReturn
    End Function
#End Region

#Region "TimeZone"

    ''' <summary>
    ''' Parses an offset such as "+05:30" into minutes: colons and the sign are removed, "0530" is
    ''' split into 5 hours and 30 minutes, and TotalMinutes becomes 330. Empty input or a length
    ''' other than four digits leaves TotalMinutes untouched and still returns True. Only a parse
    ''' exception returns False.
    ''' </summary>
    Public Shared Function GetBiasFromOffset(ByVal sHHMM As String, ByRef TotalMinutes As Integer) As Boolean
        Dim bResult As Boolean = True
        Try
            If (Not String.IsNullOrEmpty(sHHMM)) Then
                sHHMM = sHHMM.Replace(":", "")
                Dim FactorMultiplier As Integer = 1

                If (sHHMM.StartsWith("-")) Then
                    FactorMultiplier = -1
                    sHHMM = sHHMM.Substring(1)
                ElseIf (sHHMM.StartsWith("+")) Then
                    sHHMM = sHHMM.Substring(1)
                End If

                If (sHHMM.Length = 4) Then
                    Dim UTCHours As Integer = Integer.Parse(sHHMM.Substring(0, 2))
                    Dim UTCMinutes As Integer = Integer.Parse(sHHMM.Substring(2))
                    TotalMinutes = (UTCHours * 60) + UTCMinutes
                End If
            Else
                bResult = True
            End If
        Catch ex As Exception
            bResult = False
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Writes minutes as a duration string, e.g. 330 gives "PT330M" and -60 gives "-PT60M". Zero
    ''' takes the else branch and gives "-PT0M".
    ''' </summary>
    Public Shared Function GetOffsetFromBias(ByVal TotalMinutes As Integer) As String
        Dim offset As String
        If (TotalMinutes > 0) Then
            offset = "PT" & TotalMinutes & "M"
        Else
            offset = "-PT" & Math.Abs(TotalMinutes) & "M"
        End If
        Return offset
    End Function

    ''' <summary>
    ''' Builds an EWS time zone from the user zone's transitions in iYear; a year of 0 means the
    ''' current year. Any exception returns Nothing.
    ''' </summary>
    Public Shared Function GetMeetingTimeZone(ByVal UserTimeZone As InteropTimeZoneInfo, Optional ByVal iYear As Integer = 0) As EWS.TimeZoneType
        If (iYear = 0) Then
            iYear = Now.Year
        End If

        Try
            'Get the daylight changes for the CURRENT system time year. The UserTimeZone object has no references to the user year, so more than likely starts of this year. IF a comparison between recurring daylights starts of next year and this year is being made, the difference will remain equal by the year offsets, with the hour being identical, and so therefore will work
            Dim daylightChanges As System.Globalization.DaylightTime = UserTimeZone.GetDaylightChanges(iYear)
            Dim daylightEnd As Date = daylightChanges.End
            Dim daylightStart As Date = daylightChanges.Start
            Dim retTimeZone As New EWS.TimeZoneType
            With retTimeZone
                .TimeZoneName = UserTimeZone.DisplayName
                'This will be the standard offset
                .BaseOffset = GetOffsetFromBias((UserTimeZone.StandardUtcOffset.TotalMinutes * -1))
                .Daylight = New EWS.TimeChangeType
                .Daylight.TimeZoneName = UserTimeZone.DaylightName
                ' The daylight offset is the gap between the daylight and standard UTC offsets,
                ' e.g. -240 minus -300 gives 60, written "PT60M".
                .Daylight.Offset = GetOffsetFromBias(UserTimeZone.DaylightUtcOffset.TotalMinutes - UserTimeZone.StandardUtcOffset.TotalMinutes)
                Dim daylightPattern As New EWS.RelativeYearlyRecurrencePatternType
                daylightPattern.DaysOfWeek = [Enum].GetName(GetType(DayOfWeek), daylightStart.DayOfWeek)
                daylightPattern.DayOfWeekIndex = EWS.DayOfWeekIndexType.First
                daylightPattern.Month = CType((daylightStart.Month - 1), EWS.MonthNamesType) 'UI is 1-based while the XML on the wire is 0 based according to the XSD
                .Daylight.Item = daylightPattern
                ' Time carries the whole transition date from iYear, not just its time of day.
                .Daylight.Time = daylightStart
                .Standard = New EWS.TimeChangeType
                .Standard.TimeZoneName = UserTimeZone.StandardName
                ' The standard period's offset is always "PT0M", so the base offset alone
                ' describes standard time.
                .Standard.Offset = "PT0M"
                Dim standardDaylightPattern As New EWS.RelativeYearlyRecurrencePatternType
                standardDaylightPattern.DaysOfWeek = [Enum].GetName(GetType(DayOfWeek), daylightEnd.DayOfWeek)
                standardDaylightPattern.DayOfWeekIndex = EWS.DayOfWeekIndexType.First
                standardDaylightPattern.Month = CType((daylightEnd.Month - 1), EWS.MonthNamesType) 'UI is 1-based while the XML on the wire is 0 based according to the XSD
                .Standard.Item = standardDaylightPattern
                .Standard.Time = daylightEnd
            End With
            Return retTimeZone
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region
End Class
