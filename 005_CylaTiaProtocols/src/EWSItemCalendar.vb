' Builds Exchange Web Services time zone definitions for calendar items and edits the vCalendar
' text kept in a store item's PR_BNP_vCalendar property. GetMasterTimeZoneProperties picks a start
' time zone id in this order: the store property, then the mailbox default, then the vCalendar
' DTSTART. GetMasterVCalendarTimeZoneId turns that DTSTART zone into a full definition. The
' three-argument GetTimeZoneDefintion tries the shared TimeZones cache first and then parses the
' VTIMEZONE section, and both routes end in the DaylightTime overload, which builds the periods
' and transition groups. The writers all follow the same steps: load the stored text, parse its
' VEVENT sections, change the master event, serialise it and store it back.
Imports CylaTia.Protocols.EWS
Imports CylaTia.Administration
Imports CylaTia.Appointments
Imports PriraTo.DAVLIB
Imports System.Globalization

Partial Public Class EWSItemCalendar

       Private Shared bRenderAllDayEventsInGMT As Boolean = False
       ''' <summary>
       ''' One shared cache for every caller of the class; GetTimeZoneDefinitionFromSystem resolves
       ''' time zone ids through it.
       ''' </summary>
       Public Shared TimeZones As New TimeZoneCache()

       Private Shared Function EncodeVDataString(ByVal sValue As String, Optional ByVal sCharset As String = "UTF-8") As String

           ' Nothing becomes an empty string rather than an exception, so callers can pass unset
           ' properties straight in.
           If (sValue Is Nothing) Then
               Return ""
           End If

           'The carriage returns remain un encoded - hard wire replacing the carriage return with an EOL code
           Return sValue.Replace(vbCrLf, "\n")

       End Function


       Public Shared Function GetOccurrenceFromChangeDay(ByVal iOccurence As Integer) As Integer
           ' Clamps an nth-weekday value into the range EWS Occurrence accepts: 0 becomes 1, 5 and
           ' above become 4, -5 and below become -4, and 1..4 or -1..-4 pass through. Because
           ' every output already lies in that range, applying it twice gives the same result,
           ' which matters because callers normalise before calling AddRecurrentDayTransition,
           ' which normalises again.
           If iOccurence = 0 Then
               Return 1 'First
           ElseIf iOccurence >= 5 Then
               Return 4 'Last
           ElseIf iOccurence <= -5 Then
               Return -4 'Last
           End If
           Return iOccurence
       End Function

       Public Shared _
           Sub AddPeriodKindTransition(ByRef TransitionItems As List(Of TransitionType),
                                       ByVal PeriodId As String)
           ' A plain TransitionType carries no date or rule, so the target period applies for as
           ' long as the group is in force; this is used for zones without daylight saving.
           Dim Transition As New TransitionType
           With Transition
               .To = New TransitionTargetType()
               .To.Kind = TransitionTargetKindType.Period
               .To.Value = PeriodId
           End With
           TransitionItems.Add(Transition)
       End Sub

       Public Shared _
           Sub AddRecurrentDayTransition(ByRef TransitionItems As List(Of TransitionType),
                                         ByVal transitionKind As TransitionTargetKindType, ByVal sValue As String,
                                         ByVal sOffset As String, ByVal iMonth As Integer,
                                         Optional ByVal sDayOfWeek As String = "Sunday",
                                         Optional ByVal iNthOccurence As Integer = -1)
           ' The offset string is the local time of day of the change, and Month with DayOfWeek
           ' and Occurrence pick the day; the default Occurrence of -1 survives normalisation, so
           ' the default means the last such weekday.
           Dim Transition As New RecurringDayTransitionType
           With Transition
               .To = New TransitionTargetType()
               .To.Kind = transitionKind
               .To.Value = sValue


               .TimeOffset = sOffset
               .Month = iMonth
               .DayOfWeek = sDayOfWeek
               .Occurrence = GetOccurrenceFromChangeDay(iNthOccurence)
           End With
           TransitionItems.Add(Transition)
       End Sub

       Public Shared _
           Sub AddRecurrentDayTransition(ByRef TransitionItems As List(Of TransitionType),
                                         ByVal transitionKind As TransitionTargetKindType, ByVal sValue As String,
                                         ByVal dtDay As DateTime, Optional ByVal iNthOccurence As Integer = -1)
           ' Derives the rule from a sample change date, e.g. Sunday 6 October 02:00 gives offset
           ' "PT2H0M", month 10 and "Sunday"; DayOfWeek.ToString yields the English enum names the
           ' schema expects.
           AddRecurrentDayTransition(TransitionItems, transitionKind, sValue, FormatOffsetFromDate(dtDay), dtDay.Month,
                                     dtDay.DayOfWeek.ToString, iNthOccurence)
       End Sub


       Public Shared _
           Function GetTimeZoneDefintionFromHardwired(ByRef timeZone As TimeZoneDefinitionType,
                                                      ByVal TimeZoneId As String) As Boolean
           ' Ignores TimeZoneId and always fills the same zone and returns True; timeZone must
           ' already be an instance, because its members are assigned without creating one.
           Dim bReturn As Boolean = True
           timeZone.Name = "(UTC+10:00) Canberra, Melbourne, Sydney"
           timeZone.Id = "AUS Eastern Standard Time"

           Dim lstPeriods As New List(Of PeriodType)
           With lstPeriods
               .Add(New PeriodType With _
                    {
                        .Bias = "-PT11H", .Name = "Daylight",
                        .Id = "trule:Microsoft/Registry/AUS Eastern Standard Time/2007-Daylight"
                    })
               .Add(New PeriodType With _
                    {
                        .Bias = "-PT10H", .Name = "Standard",
                        .Id = "trule:Microsoft/Registry/AUS Eastern Standard Time/2007-Standard"
                    })
               .Add(New PeriodType With _
                    {
                        .Bias = "-PT11H", .Name = "Daylight",
                        .Id = "trule:Microsoft/Registry/AUS Eastern Standard Time/2008-Daylight"
                    })
               .Add(New PeriodType With _
                    {
                        .Bias = "-PT10H", .Name = "Standard",
                        .Id = "trule:Microsoft/Registry/AUS Eastern Standard Time/2008-Standard"
                    })
           End With
           timeZone.Periods = lstPeriods.ToArray()

           ' Group "0" holds the rules in force before the absolute transition added below; group
           ' "1" holds the rules from that date on.
           Dim lstTransGroups As New List(Of ArrayOfTransitionsType)
           Dim TransitionsGroup As New ArrayOfTransitionsType
           TransitionsGroup.Id = "0"

           Dim lstTransitions1 As New List(Of TransitionType)

           ' Group 0: last Sunday of March at 3:00 goes to the standard period, and last Sunday of
           ' October at 2:00 goes to daylight.
           AddRecurrentDayTransition(lstTransitions1, TransitionTargetKindType.Period,
                                     "trule:Microsoft/Registry/AUS Eastern Standard Time/2007-Standard", "PT3H", 3,
                                     "Sunday", -1)
           AddRecurrentDayTransition(lstTransitions1, TransitionTargetKindType.Period,
                                     "trule:Microsoft/Registry/AUS Eastern Standard Time/2007-Daylight", "PT2H", 10,
                                     "Sunday", -1)

           TransitionsGroup.Items = lstTransitions1.ToArray
           lstTransGroups.Add(TransitionsGroup)

           Dim TransitionsGroup1 As New ArrayOfTransitionsType
           TransitionsGroup1.Id = "1"
           Dim lstTransitionsGroup1 As New List(Of TransitionType)

           ' Group 1: first Sunday of April at 3:00 goes to standard, and first Sunday of October
           ' at 2:00 goes to daylight.
           AddRecurrentDayTransition(lstTransitionsGroup1, TransitionTargetKindType.Period,
                                     "trule:Microsoft/Registry/AUS Eastern Standard Time/2008-Standard", "PT3H", 4,
                                     "Sunday", 1)
           AddRecurrentDayTransition(lstTransitionsGroup1, TransitionTargetKindType.Period,
                                     "trule:Microsoft/Registry/AUS Eastern Standard Time/2008-Daylight", "PT2H", 10,
                                     "Sunday", 1)

           TransitionsGroup1.Items = lstTransitionsGroup1.ToArray
           lstTransGroups.Add(TransitionsGroup1)

           timeZone.TransitionsGroups = lstTransGroups.ToArray()

           Dim transitions As New ArrayOfTransitionsType()
           Dim lstTransitions As New List(Of TransitionType)

           ' The first top-level transition has no date, so group 0 is the initial group.
           Dim transStd As New TransitionType()

           transStd.To = New TransitionTargetType()
           transStd.To.Kind = TransitionTargetKindType.Group
           transStd.To.Value = "0"
           lstTransitions.Add(transStd)

           ' From 1 January 2008 the absolute-date transition switches to group 1.
           Dim transTemp As New AbsoluteDateTransitionType()
           transTemp.To = New TransitionTargetType()
           transTemp.To.Kind = TransitionTargetKindType.Group
           transTemp.To.Value = "1"
           transTemp.DateTime = DateSerial(2008, 1, 1)
           lstTransitions.Add(transTemp)

           transitions.Items = lstTransitions.ToArray()
           timeZone.Transitions = transitions

           Return bReturn
       End Function

       ''' <summary>
       ''' EWS bias is UTC minus local time, so the sign is inverted: +10:00 gives "-P0DT10H0M0.0S",
       ''' -05:30 gives "P0DT5H30M0.0S", and zero gives "PT0H". Only the Hours and Minutes parts are
       ''' used, so any whole days in the span are dropped.
       ''' </summary>
       Public Shared Function FormatBiasFromOffset(ByVal ts As System.TimeSpan) As String
           Dim sBias As String = String.Empty
           If ts.TotalMinutes = 0 Then
               sBias = "PT0H"
           Else
               If (ts.TotalMinutes > 0) Then
                   sBias = "-"
               End If
               sBias = sBias & "P0DT" & Math.Abs(ts.Hours) & "H" & Math.Abs(ts.Minutes) & "M0.0S"
           End If
           Return sBias
       End Function

       ''' <summary>
       ''' Writes a date's time of day as a duration: hours only when non-zero, minutes every time
       ''' because Minute is never negative, and seconds only when non-zero. For example 02:00:00
       ''' gives "PT2H0M", 00:30:00 gives "PT30M" and 03:00:15 gives "PT3H0M15.0S".
       ''' </summary>
       Public Shared Function FormatOffsetFromDate(ByVal ts As System.DateTime) As String
           Dim sBias As String = "PT"
           If ts.Hour > 0 Then
               sBias = sBias & ts.Hour & "H"
           End If

           If ts.Minute >= 0 Then
               sBias = sBias & ts.Minute & "M"
           End If

           If (ts.Second > 0) Then
               sBias = sBias & ts.Second.ToString("0.0") & "S"
           End If

           Return sBias
       End Function


       'iNthOccurence
       'First = 1, Second = 2, Third = 3, Fourth = 4, Last = 5
       Public Shared _
           Function GetTimeZoneDefintion(ByRef timeZone As TimeZoneDefinitionType,
                                         ByVal dtDaylight As System.Globalization.DaylightTime,
                                         ByVal StandardUtcOffset As System.TimeSpan,
                                         ByVal DaylightUtcOffset As System.TimeSpan, ByVal sId As String,
                                         ByVal sDisplayName As String, ByVal StandardNthChangeDayOfWeek As Integer,
                                         ByVal DaylightNthChangeDayOfWeek As Integer) As Boolean
           Dim bReturn As Boolean = True

           ' DaylightTime.Start is the switch into daylight time and End is the switch back to
           ' standard; the month, weekday and time of both are turned into recurring rules below.
           Dim EndDST As DateTime = dtDaylight.End
           Dim StartDST As DateTime = dtDaylight.Start
           Dim DeltaDST As System.TimeSpan = dtDaylight.Delta
           ' Equal start and end dates are read as a zone with no daylight saving; the VTIMEZONE
           ' overload produces exactly this when neither section could be read, because both dates
           ' then stay at Now.
           Dim bSupportsDST As Boolean = (EndDST <> StartDST)

           ' An empty id sets the ByRef definition to Nothing, yet the function still returns
           ' True, so callers must check the definition itself.
           If (Not String.IsNullOrEmpty(sId)) Then
               If (timeZone Is Nothing) Then
                   timeZone = New TimeZoneDefinitionType
               End If

               With timeZone
                   .Id = sId
                   .Name = sDisplayName
                   ' Falls back to the id as display name; the VTIMEZONE overload always passes an
                   ' empty name, so its definitions are named by their TZID.
                   If String.IsNullOrEmpty(.Name) Then .Name = .Id

                   Dim lstPeriods As New List(Of PeriodType)
                   With lstPeriods
                       ' "Std" and "Dlt" are local ids that the transitions in group 0 refer to;
                       ' they must match the values passed to the transition helpers.
                       .Add(New PeriodType With _
                            {
                                .Bias = FormatBiasFromOffset(StandardUtcOffset), .Name = "Standard", .Id = "Std"
                            })
                       If bSupportsDST Then
                           .Add(New PeriodType With _
                                {
                                    .Bias = FormatBiasFromOffset(DaylightUtcOffset), .Name = "Daylight",
                                    .Id = "Dlt"
                                })
                       End If
                   End With
                   timeZone.Periods = lstPeriods.ToArray()


                   Dim lstTransGroups As New List(Of ArrayOfTransitionsType)
                   Dim TransitionsGroup As New ArrayOfTransitionsType
                   TransitionsGroup.Id = "0"

                   Dim lstTransitions1 As New List(Of TransitionType)
                   ' With daylight saving, group 0 holds two yearly rules: into "Dlt" on the start
                   ' date's pattern and into "Std" on the end date's pattern. Without it, the
                   ' group holds one unconditional move to "Std".
                   If bSupportsDST Then
                       'Transition to between start of DLT and end of DLT
                       AddRecurrentDayTransition(lstTransitions1, TransitionTargetKindType.Period, "Dlt", StartDST,
                                                 GetOccurrenceFromChangeDay(DaylightNthChangeDayOfWeek))
                       AddRecurrentDayTransition(lstTransitions1, TransitionTargetKindType.Period, "Std", EndDST,
                                                 GetOccurrenceFromChangeDay(StandardNthChangeDayOfWeek))

                   Else
                       'Transition to standard period
                       AddPeriodKindTransition(lstTransitions1, "Std")
                   End If
                   TransitionsGroup.Items = lstTransitions1.ToArray
                   lstTransGroups.Add(TransitionsGroup)


                   timeZone.TransitionsGroups = lstTransGroups.ToArray()

                   Dim transitions As New ArrayOfTransitionsType()
                   Dim lstTransitions As New List(Of TransitionType)

                   ' A single undated top-level transition selects group 0 for all time, unlike
                   ' the hardwired zone, which has two groups.
                   Dim transStd As New TransitionType()

                   transStd.To = New TransitionTargetType()
                   transStd.To.Kind = TransitionTargetKindType.Group
                   transStd.To.Value = "0"
                   lstTransitions.Add(transStd)

                   transitions.Items = lstTransitions.ToArray()
                   .Transitions = transitions
               End With
           Else
               timeZone = Nothing
           End If

           Return bReturn
       End Function

       Public Shared _
           Function GetTimeZoneDefinitionFromSystem(ByRef timeZone As TimeZoneDefinitionType, ByVal TimeZoneId As String,
                                                    Optional ByVal iYear As Integer = 0) As Boolean
           Dim bReturn As Boolean = False

           ' An unknown id returns False and leaves timeZone untouched, which lets the caller fall
           ' back to the VTIMEZONE parse.
           Dim tz As InteropTimeZoneInfo = TimeZones.GetTimeZone(TimeZoneId)
           If (tz IsNot Nothing) Then
               ' Year 0 means the current year; the change dates come from that year's actual
               ' transitions, so the weekday and time of day are taken from real dates.
               If iYear = 0 Then iYear = Now.Year
               GetTimeZoneDefintion(timeZone, tz.GetDaylightChanges(iYear), tz.StandardUtcOffset, tz.DaylightUtcOffset,
                                    tz.Id, tz.DisplayName, tz.StandardChangeDay, tz.DaylightChangeDay)
               ' True as soon as the cache knows the id, whatever the builder produced.
               bReturn = True
           End If

           Return bReturn
       End Function

       Public Shared _
           Function GetTimeZoneDefintion(ByRef timeZone As TimeZoneDefinitionType,
                                         ByVal vTimeZone As PriraTo.DAVLIB.VDataSection) As Boolean
           Dim bReturn As Boolean = True
           Dim tsDST As System.TimeSpan
           Dim dtStart As DateTime
           Dim iStandardNthChangeDayOfWeek As Integer
           Dim dtEnd As DateTime
           Dim utcDST As System.TimeSpan
           Dim utcStd As System.TimeSpan
           Dim dtDaylight As DaylightTime
           Dim iDaylightNthChangeDayOfWeek As Integer
           Dim sId As String
           Dim sDisplayName As String
           Dim vDaylightTime As VDataSection = Nothing
           Dim vStandardTime As VDataSection = Nothing

           ' These defaults apply when a section is missing or parsing fails: zero offsets, an
           ' empty id, and start equal to end, which the builder treats as no daylight saving.
           utcStd = Nothing
           utcDST = Nothing
           sDisplayName = ""
           sId = ""
           dtEnd = Now()
           dtStart = Now()
           iStandardNthChangeDayOfWeek = 1
           iDaylightNthChangeDayOfWeek = 1


           Try
               If (vTimeZone IsNot Nothing) Then
                   sId = vTimeZone.GetStringValue("TZID", ValueMatchType.Exact, Nothing, True)

                   Try
                       ' A missing section or any exception leaves the variable Nothing, and the
                       ' error is swallowed so the other section can still be read.
                       vDaylightTime = vTimeZone.GetSectionsMatching("DAYLIGHT").FirstOrDefault().Value
                   Catch exDaylight As Exception
                   End Try
                   Try
                       vStandardTime = vTimeZone.GetSectionsMatching("STANDARD").FirstOrDefault().Value
                   Catch exStd As Exception
                   End Try
               End If

               If (vStandardTime IsNot Nothing) Then
                   ' TZOFFSETTO is the offset in force during the standard period;
                   ' ParseBiasFromOffset returns minutes, which become the TimeSpan passed on as
                   ' the standard offset.
                   utcStd = System.TimeSpan.FromMinutes(VCalendar.ParseBiasFromOffset(
                       vStandardTime.GetStringValue("TZOFFSETTO", ValueMatchType.Exact, Nothing, True), True))
                   Dim ri As New PriraTo.DAVLIB.VRecurrence.RecurrenceInfo
                   VRecurrence.GetRecurrenceFromRRule(vStandardTime.GetStringValue("RRULE", ValueMatchType.Exact, Nothing, True), ri)
                   ' The first occurrence of the STANDARD rule gives the date of the switch back
                   ' to standard time; it is kept in dtStart.
                   dtStart = CDate(VRecurrence.GetRecurrenceStartDate(ri, 0))
                   ' Which RecurrenceInfo field supplies the nth weekday depends on the recurrence
                   ' type: lNth when the type is 5, lInstance otherwise.
                   If (ri.lRecurType = 5) Then
                       iStandardNthChangeDayOfWeek = ri.lNth
                   Else
                       iStandardNthChangeDayOfWeek = ri.lInstance
                   End If
               End If

               If (vDaylightTime IsNot Nothing) Then

                   utcDST = System.TimeSpan.FromMinutes(VCalendar.ParseBiasFromOffset(
                       vDaylightTime.GetStringValue("TZOFFSETTO", ValueMatchType.Exact, Nothing, True), True))
                   Dim ri1 As New PriraTo.DAVLIB.VRecurrence.RecurrenceInfo
                   VRecurrence.GetRecurrenceFromRRule(vDaylightTime.GetStringValue("RRULE", ValueMatchType.Exact, Nothing, True), ri1)
                   ' The first occurrence of the DAYLIGHT rule gives the switch into daylight time
                   ' and is kept in dtEnd, so the names here are swapped relative to DaylightTime.
                   dtEnd = CDate(VRecurrence.GetRecurrenceStartDate(ri1, 0))
                   If (ri1.lRecurType = 5) Then
                       iDaylightNthChangeDayOfWeek = ri1.lNth
                   Else
                       iDaylightNthChangeDayOfWeek = ri1.lInstance
                   End If
               End If
           Catch ex As Exception
               'Error in timezone
           End Try

           'Bias = The difference, in minutes, between UTC and local time. It is the amount of time that must be added to the local time to arrive at UTC.
           tsDST = dtEnd - dtStart
           ' Arguments are passed swapped so that DaylightTime.Start receives the daylight onset
           ' (dtEnd) and End receives the standard onset (dtStart), as the builder expects.
           dtDaylight = New Globalization.DaylightTime(dtEnd, dtStart, tsDST)
           ' Any exception above has already been swallowed, so the builder always runs on
           ' whatever values were parsed.
           bReturn = GetTimeZoneDefintion(timeZone, dtDaylight, utcStd, utcDST, sId, sDisplayName,
                                          iStandardNthChangeDayOfWeek, iDaylightNthChangeDayOfWeek)


           Return bReturn
       End Function

       Public Shared _
           Function GetTimeZoneDefintion(ByRef timeZone As TimeZoneDefinitionType, ByVal TimeZoneId As String,
                                         ByVal vTimeZone As PriraTo.DAVLIB.VDataSection) As Boolean
           Dim bReturn As Boolean = False

           ' Creates the instance first, because the system path fills the definition without
           ' creating one.
           If (timeZone Is Nothing) Then
               timeZone = New TimeZoneDefinitionType
           End If

           ' The system cache wins whenever it knows the id; the VTIMEZONE text is consulted only
           ' when the lookup returns False.
           bReturn = GetTimeZoneDefinitionFromSystem(timeZone, TimeZoneId)

           If (Not bReturn) Then
               bReturn = GetTimeZoneDefintion(timeZone, vTimeZone)
           End If

           Return bReturn
       End Function

       Private Shared _
           Function GetMasterVCalendarTimeZoneId(ByVal oStoreItem As StoreItem, ByVal ItemId As String,
                                                 ByRef calendarProxyItem As CalendarItemType) As Boolean
           Dim bReturn As Boolean
           Try
               Dim vCalendarString As String
               ' An empty stored vCalendar skips the parse, and the result then depends only on
               ' any start zone id already set.
               vCalendarString = oStoreItem.GetProperty(ItemId, "PR_BNP_vCalendar")
               If (Not String.IsNullOrEmpty(vCalendarString)) Then

                   Dim vCalendar As New PriraTo.DAVLIB.VCalendar
                   Dim dtStart As New PriraTo.DAVLIB.DateElements()
                   Dim sTimeZone As String
                   vCalendar.Load(vCalendarString)
                   vCalendar.ParseSections(True, False, "VEVENT")
                   ' Only the master VEVENT's DTSTART is read; its time zone id becomes the start
                   ' zone id even when no matching VTIMEZONE exists.
                   AppointmentItem.ParseDate(dtStart, vCalendar.Master, "DTSTART", vCalendar, True)

                   If (calendarProxyItem.StartTimeZone Is Nothing) Then
                       calendarProxyItem.StartTimeZone = New TimeZoneDefinitionType
                   End If

                   sTimeZone = dtStart.TimeZoneId
                   calendarProxyItem.StartTimeZone.Id = sTimeZone

                   If (calendarProxyItem.EndTimeZone Is Nothing) Then
                       calendarProxyItem.EndTimeZone = New TimeZoneDefinitionType
                   End If

                   Dim oTimeZone As VDataSection
                   ' When no VTIMEZONE matches the id, StartTimeZone keeps the bare id and
                   ' EndTimeZone stays an empty instance.
                   oTimeZone = vCalendar.GetTimeZoneById(dtStart.TimeZoneId)
                   If (oTimeZone IsNot Nothing) Then
                       With calendarProxyItem
                           ' Both definitions come from the DTSTART zone. Because these are ByRef
                           ' arguments, the builder can replace either with Nothing when it finds
                           ' no id.
                           GetTimeZoneDefintion(.StartTimeZone, sTimeZone, oTimeZone)
                           GetTimeZoneDefintion(.EndTimeZone, sTimeZone, oTimeZone)
                       End With
                   End If
               End If

               ' Success means a start zone id is present; any exception, including one from a
               ' Nothing calendarProxyItem, gives False.
               bReturn = (calendarProxyItem.StartTimeZone IsNot Nothing AndAlso
                          Not String.IsNullOrEmpty(calendarProxyItem.StartTimeZone.Id))
           Catch ex As Exception
               bReturn = False
           End Try
           Return bReturn
       End Function

       Private Shared Function GetMasterTimeZoneProperties(ByVal oStoreItem As StoreItem, ByVal ItemId As String,
                                                           ByRef calendarProxyItem As CalendarItemType,
                                                           Optional ByVal AlwaysLoad As Boolean = False) As Boolean
           ' The result is set through the function name, so every path that ends without an
           ' exception reports True, even when no id was found.
           GetMasterTimeZoneProperties = True
           Try

               With calendarProxyItem
                   ' The all-day flag must be read first, because it decides below whether the
                   ' stored start zone is loaded.
                   EWSUtility.StringToBool(oStoreItem.GetProperty(ItemId, "PR_BNP_AllDayEvent"),
                                           .IsAllDayEvent)

                   If (.StartTimeZone Is Nothing) Then
                       .StartTimeZone = New TimeZoneDefinitionType
                   End If


                   ' For all-day events the zone is skipped unless AlwaysLoad is set, so the later
                   ' steps may fill it from the vCalendar instead.
                   If (AlwaysLoad Or (Not .IsAllDayEvent)) Then
                       'All day event start and end times does not matter
                       'The caller will interpret the start time as in the 
                       'time zone of the calling user
                       .StartTimeZone.Id = oStoreItem.GetProperty(ItemId, "PR_START_DATE_TIMEZONE_NAME")

                       If (String.IsNullOrEmpty(.StartTimeZone.Id)) Then
                           ' The mailbox is opened only to read its default time zone and is
                           ' disposed when the Using block ends.
                           Using oMailbox As New Administration.Mailbox With {.Postoffice = oStoreItem.Postoffice, .MailboxName = oStoreItem.Mailbox}
                               .StartTimeZone.Id = oMailbox.GetTimeZone()
                           End Using
                       End If
                   End If

                   If (String.IsNullOrEmpty(.StartTimeZone.Id)) Then
                       ' The vCalendar is the last resort and is consulted only when both the
                       ' property and the mailbox gave nothing.
                       GetMasterVCalendarTimeZoneId(oStoreItem, ItemId, calendarProxyItem)
                   End If
                   If (.EndTimeZone Is Nothing) Then
                       .EndTimeZone = New TimeZoneDefinitionType
                   End If

                   ' The vCalendar path can set StartTimeZone to Nothing through its ByRef calls;
                   ' otherwise End and TimeZone copy the start id, so one zone governs the whole
                   ' item.
                   If (.StartTimeZone IsNot Nothing) Then
                       .EndTimeZone.Id = .StartTimeZone.Id
                       .TimeZone = .StartTimeZone.Id
                   Else
                       Return False
                   End If

               End With
           Catch ex As Exception
               Return False
           End Try
       End Function

#Region "Modified Event props with vCalendar property"

       'RSVP=TRUE;
       'CN=4;TIME-ZONE
       Private Shared Function GetPartStat(ByVal ResponseType As ResponseTypeType) As String
           ' Returns an attribute fragment with its leading semicolon, ready to be appended;
           ' Organizer, Unknown and NoResponseReceived give an empty string, so no PARTSTAT is
           ' written.
           Dim sValue As String = String.Empty
           Select Case ResponseType
               Case ResponseTypeType.Accept
                   sValue = ";PARTSTAT=ACCEPTED"
               Case ResponseTypeType.Decline
                   sValue = ";PARTSTAT=DECLINED"
               Case ResponseTypeType.Organizer
               Case ResponseTypeType.Tentative
                   sValue = ";PARTSTAT=TENTATIVE"
               Case ResponseTypeType.Unknown
               Case ResponseTypeType.NoResponseReceived
           End Select
           Return sValue
       End Function

       Private Shared Function _
           SetEventAttendees(ByRef vEvent As PriraTo.DAVLIB.VDataSection, ByRef Attendees() As AttendeeType,
                             ByVal bRSVP As Boolean) As Boolean
           Dim bReturn As Boolean = True
           Dim a As AttendeeType
           ' Adds attendees without removing any; entries with no Mailbox are skipped, and a
           ' Nothing array would throw, so the store-level overload checks for it first.
           For Each a In Attendees
               If (a.Mailbox IsNot Nothing) Then
                   Dim sAttribues As String
                   ' For example, a@x that has accepted, with RSVP on, gives the attributes
                   ' "CN=a@x;RSVP=TRUE;PARTSTAT=ACCEPTED" and the value "mailto:a@x"; no ROLE is
                   ' written.
                   sAttribues =
                       "CN=" & a.Mailbox.EmailAddress &
                        IIf(bRSVP, ";RSVP=TRUE", "")
                   If (a.ResponseTypeSpecified) Then
                       sAttribues = sAttribues & GetPartStat(a.ResponseType)
                   End If
                   vEvent.AddValue("ATTENDEE", _
                                   New PriraTo.DAVLIB.VDataValue With _
                                   {
                                       .Attributes = sAttribues, .Value = "mailto:" & a.Mailbox.EmailAddress
                                   })
               End If
           Next
           Return bReturn
       End Function

       Private Shared _
           Function SetMasterVEVENTProperty(ByVal oStoreItem As StoreItem, ByVal ItemId As String, _
                                            ByVal PropName As String, _
                                            ByVal PropValue As String) As Boolean
           Dim bReturn As Boolean = True

           Dim sValue As String


           ' Read, change and write back the whole stored text; when the property is empty nothing
           ' is written and the result is still True.
           sValue = oStoreItem.GetProperty(ItemId, "PR_BNP_vCalendar")
           Dim vCalendar As PriraTo.DAVLIB.VCalendar = Nothing
           If (Not String.IsNullOrEmpty(sValue)) Then
               vCalendar = New PriraTo.DAVLIB.VCalendar()
               vCalendar.Load(sValue)
               vCalendar.ParseSections(True, True, "VEVENT")
               If (vCalendar IsNot Nothing) Then
                   If (vCalendar.Master IsNot Nothing) Then
                       vCalendar.Master.SetValue(PropName, PropValue, "", True, True)
                   End If

                   ' The calendar is re-serialised and stored even when it has no master event, in
                   ' which case the text goes back unchanged apart from serialisation.
                   oStoreItem.SetProperty(ItemId, "PR_BNP_vCalendar", _
                                          vCalendar.Serialise(True, True), -1)
               End If
           End If

           Return bReturn
       End Function

       'iMEMethod
       Private Shared _
           Function SetInvitationStatus(ByVal oStoreItem As StoreItem, ByVal ItemId As String,
                                        ByVal bInvitationsSent As Boolean) As Boolean
           'Applicable only to the master ievnt
           'http://conferences.ienss.uni-hamburg.de/ocs/content/guide/definitions.html
           Dim bReturn As Boolean
           ' STATUS on the master event becomes CONFIRMED once invitations are sent and TENTATIVE
           ' before that.
           bReturn = SetMasterVEVENTProperty(oStoreItem, ItemId, "STATUS", _
                                             IIf(bInvitationsSent, _
                                                 "CONFIRMED", _
                                                 "TENTATIVE"))
           Return bReturn
       End Function

       'iMEMethod
       Private Shared _
           Function SetEventAttendees(ByVal oStoreItem As StoreItem, ByVal ItemId As String,
                                      ByRef Attendees() As AttendeeType, ByVal Scope As AttendeeScope,
                                      Optional ByVal bAppend As Boolean = False) As Boolean
           'Applicable only to the master ievnt
           'http://conferences.ienss.uni-hamburg.de/ocs/content/guide/definitions.html
           Dim bReturn As Boolean = True

           Dim sValue As String


           ' Uses the same load, parse, change and serialise steps as SetMasterVEVENTProperty, but
           ' changes ATTENDEE values instead of one property.
           sValue = oStoreItem.GetProperty(ItemId, "PR_BNP_vCalendar")
           Dim vCalendar As PriraTo.DAVLIB.VCalendar = Nothing
           If (Not String.IsNullOrEmpty(sValue)) Then
               vCalendar = New PriraTo.DAVLIB.VCalendar()
               vCalendar.Load(sValue)
               vCalendar.ParseSections(True, True, "VEVENT")
               If (vCalendar IsNot Nothing) Then
                   If (vCalendar.Master IsNot Nothing) Then
                       ' Without bAppend, the existing attendees of the given scope are removed
                       ' first, so the array replaces that scope rather than being added to it.
                       If (Not bAppend) Then
                           Select Case Scope
                               Case AttendeeScope.OptionalAttendees
                                   ' Optional and non-participating attendees are removed through
                                   ' RemoveValue, with the role text as the second argument.
                                   vCalendar.Master.RemoveValue("ATTENDEE", "OPT-PARTICIPANT")
                               Case AttendeeScope.RequiredAttendees
                                   'In EWS
                                   'Resource has RSVP=TRUE
                                   vCalendar.Master.RemoveValues(AddressOf RemoveNonChairAttendee)
                               Case AttendeeScope.NonParticipatingAttendees
                                   vCalendar.Master.RemoveValue("ATTENDEE", "NON-PARTICIPANT")
                               Case AttendeeScope.AllAttendees
                                   'All required people are added as attendees
                                   vCalendar.Master.RemoveValue("ATTENDEE", "")
                               Case Else
                                   'Nothing
                           End Select
                       End If

                       If (Attendees IsNot Nothing) Then
                           ' Every scope except non-participating gets RSVP=TRUE. The new values
                           ' carry no ROLE, so a later required-scope replace treats all of them
                           ' as required and removes them.
                           SetEventAttendees(vCalendar.Master, Attendees, _
                                             Scope <> AttendeeScope.NonParticipatingAttendees)
                       End If
                   End If

                   ' Written back whether or not a master event was found.
                   oStoreItem.SetProperty(ItemId, "PR_BNP_vCalendar", _
                                          vCalendar.Serialise(True, True), -1)

               End If
           End If

           Return bReturn
       End Function
#End Region

    ''' <summary>
    ''' Selects the required attendees of an event for removal: ATTENDEE values that are neither the
    ''' chair nor optional or non-participants (an attendee without ROLE is required).
    ''' </summary>
    Private Shared Function RemoveNonChairAttendee(ByVal oValue As PriraTo.DAVLIB.VDataValue) As Boolean
        ' The name comparison ignores case, and any value that is not an ATTENDEE is kept.
        If oValue Is Nothing OrElse String.Compare(oValue.Name, "ATTENDEE", True) <> 0 Then Return False
        ' Nothing attributes count as empty, so such an attendee is treated as required and
        ' removed; upper-casing makes the role matching ignore case.
        Dim sAttributes As String = If(oValue.Attributes, "").ToUpperInvariant()
        ' The test is a substring match on the whole attribute text: "CN=b@x;RSVP=TRUE" is
        ' removed, while "ROLE=CHAIR;CN=c@x" is kept, and so is any entry whose CN happens to
        ' contain one of these words.
        Return Not (sAttributes.Contains("CHAIR") OrElse sAttributes.Contains("OPT-PARTICIPANT") OrElse sAttributes.Contains("NON-PARTICIPANT"))
    End Function

   End Class
