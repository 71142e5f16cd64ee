' Computes a mailbox's calendar availability by reading appointment items from a store folder and
' expanding recurring ones into concrete occurrences inside a requested date range. The result is
' returned in one of four forms: a list of UTC ranges, a per-interval status mask, a single busy
' flag, or a DataView. GetAppointmentItemProps turns one store item and its vCalendar text into an
' AppointmentItemProps record, normalising dates, recurrence fields and modified or deleted
' exceptions. GetAppointmentOccurrencesForRange scans the folder, passes each record to
' AddAppointmentOccurrencesToList, and returns the sorted list that every public output method
' starts from. The recurring path steps through a pattern by calling GetNextAppointmentOccurrence
' repeatedly, carrying a daylight-saving correction from one call to the next.
Imports CylaTia.Administration
Imports PriraTo.DAVLIB
Imports CylaTia.Appointments
Imports System.Web.HttpUtility
Imports System.Text.RegularExpressions
Imports System.Collections.Generic
Imports System.Data
Imports PriraTo.TransferEncoding
Imports PriraTo.modStrings

Public Class FreeBusy

    ''' <summary>
    ''' VB's numeric value for True; NoEndDate is compared with it, and GetAppointmentItemProps
    ''' stores this same -1 when a pattern end year exceeds 4500.
    ''' </summary>
    Const TrueAsLong As Integer = -1
    ''' <summary>
    ''' Cached registry setting shared by all instances; -1 means it has not been read yet, and it
    ''' is assigned only in GetLoggingState.
    ''' </summary>
    Private Shared LoggingStatus As Integer = -1

    ''' <summary>
    ''' Reads the registry value on the first call, with 0 as the default, and reuses the cached
    ''' value afterwards. Only a stored 1 enables logging: 0, 2 or any other value give False. If
    ''' the registry itself returns -1, the value is read again on every call.
    ''' </summary>
    Public Shared Function GetLoggingState() As Boolean
        If LoggingStatus = -1 Then
            LoggingStatus = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "Debug Free Busy", 0, "")
        End If
        If LoggingStatus = 1 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Clamps lValue into the MinVal..MaxVal range using CompareTo. For example, 5 with bounds 1
    ''' and 3 becomes 3. The minimum is applied first, so if MinVal is above MaxVal the value ends
    ''' at MaxVal.
    ''' </summary>
    Private Sub SetMinMax(ByRef lValue As IComparable, ByVal MinVal As IComparable, ByVal MaxVal As IComparable)
        If lValue.CompareTo(MinVal) < 0 Then
            lValue = MinVal
        End If
        If lValue.CompareTo(MaxVal) > 0 Then
            lValue = MaxVal
        End If
    End Sub
    ''' <summary>
    ''' Builds the string by appending one character per pass, indexing k - 1 because the loop
    ''' counts from 1. An empty array yields "".
    ''' </summary>
    Private Function CharArrayToString(ByVal CharArray() As Char) As String
        Dim k As Long, NumChars As Long
        NumChars = CharArray.Length
        Dim sTemp As String = ""
        For k = 1 To NumChars
            sTemp = sTemp & CharArray(k - 1)
        Next
        Return sTemp
    End Function

    ''' <summary>
    ''' Fills AppProps from a store item and its vCalendar text, and returns 1 when both date blocks
    ''' ran without an exception. It returns 0 when either block threw, and in that case only the
    ''' ID, flags, dates read so far and the subject are set. lTargetBias is a minute offset
    ''' supplied by the caller. Because sVCalendar is ByRef, text loaded here from the store is
    ''' handed back to the caller.
    ''' </summary>
    Public Shared Function GetAppointmentItemProps(ByRef AppProps As AppointmentItem.AppointmentItemProps, ByVal oStoreItem As StoreItem, Optional ByVal lTargetBias As Long = 0, Optional ByVal UserTimeZone As InteropTimeZoneInfo = Nothing, Optional ByRef sVCalendar As String = "") As Long
        Dim StartDate As DateTime
        Dim EndDate As DateTime
        Dim VCalValue As VDataValue
        Dim bDatesAreOK As Boolean = False

        ' Defaults set before reading: a missing busy-status property leaves BusyStatus at 1. The
        ' ID read has no Try, so a failure there leaves the method and is caught by the caller's
        ' per-item handler.
        AppProps.AllDayEvent = False
        AppProps.BusyStatus = 1
        AppProps.ID = oStoreItem.GetProperty("", "ME_ITEM_ID")
        Try
            AppProps.AllDayEvent = oStoreItem.GetProperty("", "PR_BNP_AllDayEvent")
        Catch ex As Exception

        End Try
        ' StartDateOffset starts as the caller's bias; the all-day branch below may replace it
        ' with a zone offset.
        AppProps.StartDateOffset = lTargetBias

        Dim localOffset As Integer = 0

        ' localOffset is later subtracted from the pattern dates. With a user zone it is the
        ' negated standard offset, so UTC+2 gives -120 and AddMinutes(-localOffset) adds 120
        ' minutes. Without a zone, the caller's bias is used unchanged.
        If UserTimeZone IsNot Nothing Then
            localOffset = -(UserTimeZone.StandardUtcOffset.TotalMinutes)
        Else
            localOffset = lTargetBias
        End If
        ' While True, the start and end are passed through ApplyTimeZoneOffsetToDate at the lines
        ' further down and labelled UTC. The checks that follow can turn it off, which keeps the
        ' stored dates unshifted.
        Dim bFixAllDayAppointment As Boolean = True

        Try
            Dim sCalTypeTemp As String
            ' An agenda entry type of ANNIVERSARY keeps the stored dates unshifted.
            sCalTypeTemp = oStoreItem.GetProperty("", "PR_BNP_X-EPOCAGENDAENTRYTYPE")
            If Not sCalTypeTemp = "" And sCalTypeTemp = "ANNIVERSARY" Then bFixAllDayAppointment = False

            ' Both dates are read as Unspecified so that the later SpecifyKind calls alone decide
            ' how they are labelled.
            StartDate = DateTime.SpecifyKind(oStoreItem.GetProperty("", "PR_START_DATE"), DateTimeKind.Unspecified)
            EndDate = DateTime.SpecifyKind(oStoreItem.GetProperty("", "PR_END_DATE"), DateTimeKind.Unspecified)

            If AppProps.AllDayEvent = False Then
                ' An item not flagged all-day can still be treated as all-day when its start and
                ' end suggest it.
                AppProps.AllDayEvent = AppointmentItems.AppointmentDatesSuggestAllDayEvent(StartDate, EndDate)
            End If

            ' For all-day items with zero target bias, StartDateOffset becomes the zone's UTC
            ' offset in minutes at the start date. For example, UTC+1 gives lOffset -60 and then
            ' StartDateOffset 60. Without a user zone, the machine's current offset is used rather
            ' than the offset on the appointment date. A nonzero bias turns shifting off instead.
            If AppProps.AllDayEvent Then
                StartDate = DateTime.SpecifyKind(StartDate, DateTimeKind.Local)
                If lTargetBias <> 0 Then
                    bFixAllDayAppointment = False
                Else
                    Dim lOffset As Long = 0
                    If UserTimeZone Is Nothing Then
                        lOffset = -1 * (DateTimeOffset.Now.Offset.Hours * 60 + DateTimeOffset.Now.Offset.Minutes)
                    ElseIf UserTimeZone IsNot Nothing Then
                        lOffset = -1 * (UserTimeZone.GetUtcOffset(StartDate, DateTimeKind.Utc).TotalMinutes)
                    End If
                    AppProps.StartDateOffset = lOffset * -1
                End If

            Else
                ' Timed starts are labelled UTC, while EndDate keeps the Unspecified kind set
                ' above.
                StartDate = DateTime.SpecifyKind(StartDate, DateTimeKind.Utc)
            End If

        Catch ex As Exception
            ' A True value marks a failure. It skips every property read guarded by the check
            ' further down and makes the method return 0.
            bDatesAreOK = True
        End Try

        Dim oParsedVCal As VCalendar = Nothing
        Dim oVCalDateElements As New DateElements()

        ' The vCalendar text is fetched only when the caller passed none. Only VEVENT sections are
        ' parsed, and the master event and its exceptions are read from that parse.
        If String.IsNullOrEmpty(sVCalendar) Then sVCalendar = oStoreItem.GetProperty("", "PR_BNP_vCalendar")
        If Not String.IsNullOrEmpty(sVCalendar) Then
            oParsedVCal = New VCalendar
            oParsedVCal.Load(sVCalendar)
            oParsedVCal.ParseSections(True, True, "VEVENT")
        End If


        Try
            ' Decides whether the dates are floating, meaning they should keep their stored
            ' wall-clock values. All-day items are always floating. A timed item is floating only
            ' when no start-time-zone name is stored and its vCalendar DTSTART either carries
            ' VALUE=DATE, or has no TZID and does not end in Z.
            If bFixAllDayAppointment Then

                Dim bIsFloating As Boolean = False

                If AppProps.AllDayEvent = False Then
                    Dim sTzName = oStoreItem.GetProperty("", "PR_START_DATE_TIMEZONE_NAME")
                    If String.IsNullOrEmpty(sTzName) Then
                        If oParsedVCal IsNot Nothing AndAlso oParsedVCal.Master IsNot Nothing Then
                            VCalValue = oParsedVCal.Master.GetValue("DTSTART", ValueMatchType.MatchName, Nothing)
                            If VCalValue IsNot Nothing Then
                                Dim oUserValue As Dictionary(Of String, String) = VDataUtility.ParseAttributes(VCalValue.Attributes)
                                Dim bIsADateType As Boolean = False
                                Dim sTemp As String = String.Empty
                                If oUserValue.TryGetValue("VALUE", sTemp) Then
                                    bIsADateType = Not String.IsNullOrEmpty(sTemp) AndAlso sTemp.ToLowerInvariant = "date"
                                End If
                                If bIsADateType = False Then
                                    Dim sTZID As String = String.Empty
                                    ' A TZID parameter on DTSTART leaves the item non-floating, so
                                    ' its dates are shifted.
                                    If oUserValue.TryGetValue("TZID", sTZID) Then
                                    Else
                                        Dim sDTStart As String
                                        sDTStart = oParsedVCal.Master.GetStringValue("DTSTART", ValueMatchType.MatchName, Nothing, True)
                                        If Not sDTStart.EndsWith("Z", StringComparison.CurrentCultureIgnoreCase) Then
                                            bIsFloating = True
                                        End If
                                    End If
                                Else
                                    bIsFloating = True
                                End If
                            End If
                        End If
                    End If
                Else
                    bIsFloating = True
                End If

                If bIsFloating Then bFixAllDayAppointment = False

            End If

            If bFixAllDayAppointment Then
                ' Shifted dates are passed through ApplyTimeZoneOffsetToDate using StartDateOffset
                ' and then labelled UTC; unshifted ones keep their kinds from above.
                AppProps.AppointmentStartDate = DateTime.SpecifyKind(ApplyTimeZoneOffsetToDate(StartDate, "", AppProps.StartDateOffset), DateTimeKind.Utc)
                AppProps.AppointmentEndDate = DateTime.SpecifyKind(ApplyTimeZoneOffsetToDate(EndDate, "", AppProps.StartDateOffset), DateTimeKind.Utc)
            Else
                AppProps.AppointmentStartDate = StartDate
                AppProps.AppointmentEndDate = EndDate
            End If

        Catch ex As Exception
            bDatesAreOK = True
        End Try


        Try
            ' The subject is decoded from MIME header form as UTF-8, and this is done even when
            ' the date reading failed.
            AppProps.Subject = DecodeMIMEHeader(oStoreItem.GetProperty("", "PR_SUBJECT"), "UTF-8", False, False)
        Catch ex As Exception

        End Try
        If Not bDatesAreOK Then
            Try
                AppProps.Sensitivity = oStoreItem.GetProperty("", "PR_SENSITIVITY")
            Catch ex As Exception

            End Try

            Try
                AppProps.BusyStatus = oStoreItem.GetProperty("", "PR_BNP_BusyStatus")
            Catch ex As Exception

            End Try
            ' An empty value means not recurring. Any other text goes through CInt, and that call
            ' is outside a Try, so non-numeric text leaves the method with an exception.
            Dim IsRecurringVal As String = oStoreItem.GetProperty("", "PR_BNP_IsRecurring")
            If IsRecurringVal.Length > 0 Then
                AppProps.IsRecurring = CInt(IsRecurringVal)
            Else
                AppProps.IsRecurring = 0
            End If

            ' Any nonzero IsRecurring counts as True. Each recurrence property below has its own
            ' Try, so a missing one keeps its default without losing the others.
            If AppProps.IsRecurring Then
                Try
                    AppProps.Occurrences = oStoreItem.GetProperty("", "PR_BNP_Occurrences")
                Catch ex As Exception

                End Try
                Try
                    AppProps.RecurrenceType = oStoreItem.GetProperty("", "PR_BNP_RecurrenceType")
                Catch ex As Exception

                End Try
                Try
                    AppProps.RecurrenceState = oStoreItem.GetProperty("", "PR_BNP_RecurrenceState")
                Catch ex As Exception

                End Try
                Try
                    AppProps.RecurrenceInstance = oStoreItem.GetProperty("", "PR_BNP_RecurrenceInstance")
                Catch ex As Exception

                End Try
                Try
                    AppProps.RecurrenceInterval = oStoreItem.GetProperty("", "PR_BNP_RecurrenceInterval")
                Catch ex As Exception

                End Try
                Try
                    AppProps.NoEndDate = oStoreItem.GetProperty("", "PR_BNP_NoEndDate")
                Catch ex As Exception

                End Try

                Try
                    AppProps.PatternStartDate = oStoreItem.GetProperty("", "PR_BNP_PatternStartDate")
                    ' The pattern start is shifted by -localOffset and labelled Local. For
                    ' example, a stored 00:00 with localOffset -60 becomes 01:00.
                    ' GetAppointmentOccurrencesForRange later overwrites this value with the whole
                    ' date of the appointment start.
                    AppProps.PatternStartDate = DateTime.SpecifyKind(AppProps.PatternStartDate.AddMinutes(-1 * localOffset), DateTimeKind.Local)
                Catch ex As Exception

                End Try
                Try
                    AppProps.PatternEndDate = oStoreItem.GetProperty("", "PR_BNP_PatternEndDate")
                    AppProps.PatternEndDate = DateTime.SpecifyKind(AppProps.PatternEndDate.AddMinutes(-1 * localOffset), DateTimeKind.Local)
                    ' A pattern end beyond year 4500 is treated as having no end; -1 matches
                    ' TrueAsLong.
                    If AppProps.PatternEndDate.Year > 4500 Then
                        AppProps.NoEndDate = -1
                    End If
                Catch ex As Exception

                End Try


                ' Skipped while StartDate is still the default DateTime value.
                If StartDate <> Nothing Then
                    Dim MaskValue As Long = 0

                    Try
                        ' The stored day of month is moved across midnight by -lTargetBias.
                        ' MaskValue keeps the unadjusted day for the month adjustment below, and
                        ' it stays 0 if this read throws.
                        MaskValue = oStoreItem.GetProperty("", "PR_BNP_RecurrenceDayOfMonth")
                        AppProps.RecurrenceDayOfMonth = AdjustRecurrenceDayOfMonth(MaskValue, StartDate, -lTargetBias)
                    Catch ex As Exception

                    End Try
                    Try
                        ' The weekday mask is read and passed through AdjustDOWMask only when the
                        ' pattern start is labelled Local. Otherwise it keeps its default, and
                        ' every path reaches the label below.
                        If AppProps.PatternStartDate.Kind = DateTimeKind.Local Then
                            AppProps.RecurrenceDayOfWeekMask = AdjustDOWMask(oStoreItem.GetProperty("", "PR_BNP_RecurrenceDayOfWeekMask"), AppProps.PatternStartDate)
                            GoTo TryRecurrenceMonthOfYear
                        ElseIf AppProps.PatternStartDate.Kind = DateTimeKind.Utc Then
                            GoTo TryRecurrenceMonthOfYear
                        End If
                    Catch ex As Exception

                    End Try
TryRecurrenceMonthOfYear:
                    Try
                        ' All-day items keep the stored month. Timed items may move to the
                        ' adjacent month when the bias pushes the start day across a month
                        ' boundary.
                        If AppProps.AllDayEvent Then
                            AppProps.RecurrenceMonthOfYear = oStoreItem.GetProperty("", "PR_BNP_RecurrenceMonthOfYear")
                        Else
                            AppProps.RecurrenceMonthOfYear = AdjustRecurrenceMonthOfYear(oStoreItem.GetProperty("", "PR_BNP_RecurrenceMonthOfYear"), MaskValue, StartDate, -lTargetBias)
                        End If
                    Catch ex As Exception

                    End Try
                End If

            End If

            Try
                ' Each optional property has its own Try so that one missing value does not stop
                ' the rest.
                AppProps.ModifiedDate = oStoreItem.GetProperty("", "ME_ITEM_MODIFIEDDATE")
            Catch ex As Exception

            End Try
            Try
                AppProps.ReminderSet = oStoreItem.GetProperty("", "PR_BNP_ReminderSet")
            Catch ex As Exception

            End Try
            Try
                AppProps.Location = DecodeMIMEHeader(oStoreItem.GetProperty("", "PR_LOCATION"), "UTF-8", False, False)
            Catch ex As Exception

            End Try
            Try
                AppProps.ReminderMinutesBeforeStart = oStoreItem.GetProperty("", "PR_BNP_ReminderMinutesBeforeStart")
            Catch ex As Exception

            End Try

            ' The body prefers an X-ALT-DESC value whose attribute is exactly text/html, which is
            ' flagged HTML. Otherwise DESCRIPTION is used and flagged HTML only if it begins with
            ' "<html", ignoring case.
            If oParsedVCal IsNot Nothing AndAlso oParsedVCal.Master IsNot Nothing Then
                AppProps.Body = oParsedVCal.Master.GetStringValue("X-ALT-DESC", ValueMatchType.MatchNameAndAttributeExact, "text/html", True)
                AppProps.BodyIsHTML = False
                If Not String.IsNullOrEmpty(AppProps.Body) Then
                    AppProps.BodyIsHTML = True
                Else
                    AppProps.Body = oParsedVCal.Master.GetStringValue("DESCRIPTION", ValueMatchType.MatchName, Nothing, True)
                    If Not String.IsNullOrEmpty(AppProps.Body) Then
                        AppProps.BodyIsHTML = AppProps.Body.StartsWith("<html", StringComparison.InvariantCultureIgnoreCase)
                    End If
                End If

                ' Exceptions and deleted instances are collected only for recurring items.
                If AppProps.IsRecurring <> 0 Then
                    Dim bIsADateType As Boolean = False
                    VCalValue = oParsedVCal.Master.GetValue("DTSTART", ValueMatchType.MatchName, Nothing)
                    If VCalValue IsNot Nothing Then
                        ' Here a date-only DTSTART is detected by the attribute text containing
                        ' "DATE", not by parsing VALUE as the floating check does above.
                        bIsADateType = (VCalValue.Attributes IsNot Nothing AndAlso VCalValue.Attributes.Contains("DATE"))
                    End If

                    Dim lEpochAllDayOffset As Integer = 0
                    If Not bIsADateType Then lEpochAllDayOffset = AppProps.StartDateOffset

                    Try
                        ' Each exception section with a RECURRENCE-ID becomes one
                        ' modified-instance record; sections without one are skipped.
                        For Each VCAL As VDataSection In oParsedVCal.Exceptions
                            Dim mAppProps As New AppointmentItem.AppointmentItemInstanceProps
                            VCalValue = VCAL.GetValue("RECURRENCE-ID", ValueMatchType.MatchName, Nothing)
                            If VCalValue IsNot Nothing Then
                                Dim oVDateElements As New DateElements(VCalValue.Value)
                                mAppProps.ParentIsAllDayEvent = AppProps.AllDayEvent
                                ' OriginalStartDate is set in one of three ways. A UTC
                                ' RECURRENCE-ID is used as is, and so is a date-only one. A zoned
                                ' one is converted with the vCalendar's offset for its TZID: 10:00
                                ' with offset 60 becomes 09:00 UTC. A zero offset counts as False,
                                ' leaving OriginalStartDate at its default.
                                If oVDateElements.value.Kind = DateTimeKind.Utc Then
                                    mAppProps.OriginalStartDate = oVDateElements.value
                                Else
                                    If bIsADateType Then
                                        mAppProps.OriginalStartDate = oVDateElements.value
                                    Else
                                        If oParsedVCal.Master IsNot Nothing Then

                                            Dim RecID_TZID As String = ""
                                            Dim oVTimeZoneName As Dictionary(Of String, String) = VDataUtility.ParseAttributes(VCalValue.Attributes)
                                            If oVTimeZoneName.TryGetValue("TZID", RecID_TZID) Then
                                                Dim iOffset As Integer = VCalendar.GetTimeZoneOffsetForDate(oParsedVCal, oVDateElements.value, RecID_TZID)
                                                If iOffset Then mAppProps.OriginalStartDate = DateTime.SpecifyKind(oVDateElements.value.AddMinutes(-1 * iOffset), DateTimeKind.Utc)
                                            End If
                                        End If
                                    End If
                                End If


                                mAppProps.Subject = VCAL.GetStringValue("SUMMARY", ValueMatchType.MatchName, Nothing, True)
                                mAppProps.Body = VCAL.GetStringValue("DESCRIPTION", ValueMatchType.MatchName, Nothing, True)
                                mAppProps.Location = VCAL.GetStringValue("LOCATION", ValueMatchType.MatchName, Nothing, True)
                                mAppProps.AllDayEvent = AppProps.AllDayEvent
                                mAppProps.ParentIsAllDayEvent = AppProps.AllDayEvent

                                ' A DTSTART in the exception overrides the start. VALUE=DATE marks
                                ' the instance all-day and reads it with no offset, and other
                                ' values use the parent's StartDateOffset. Without DTSTART, the
                                ' Has flag stays False so the recurring expansion fills in the
                                ' computed start.
                                VCalValue = VCAL.GetValue("DTSTART", ValueMatchType.MatchName, Nothing)
                                If VCalValue IsNot Nothing Then
                                    mAppProps.AllDayEvent = False
                                    mAppProps.HasAppointmentStartDate = True
                                    mAppProps.AppointmentStartDate = GetDateValue(VCalValue, True, AppProps.StartDateOffset, Nothing)
                                    If VCalValue.Attributes IsNot Nothing Then
                                        Dim oVDataUtil As Dictionary(Of String, String) = VDataUtility.ParseAttributes(VCalValue.Attributes)
                                        Dim sDataUtil As String = ""
                                        If oVDataUtil.TryGetValue("VALUE", sDataUtil) Then
                                            If sDataUtil.ToLowerInvariant = "date" Then
                                                mAppProps.AllDayEvent = True
                                                mAppProps.AppointmentStartDate = GetDateValue(VCalValue, True, 0, Nothing)
                                            End If
                                        End If
                                    End If
                                Else
                                    mAppProps.HasAppointmentStartDate = False
                                End If
                                ' DTEND follows the instance's all-day flag, reading with no
                                ' offset for all-day instances and with the parent's
                                ' StartDateOffset for timed ones.
                                VCalValue = VCAL.GetValue("DTEND", ValueMatchType.MatchName, Nothing)
                                If VCalValue IsNot Nothing Then
                                    mAppProps.HasAppointmentEndDate = True
                                    If mAppProps.AllDayEvent Then
                                        mAppProps.AppointmentEndDate = GetDateValue(VCAL, "DTEND", True, 0, Nothing)
                                    Else
                                        mAppProps.AppointmentEndDate = GetDateValue(VCAL, "DTEND", True, AppProps.StartDateOffset, Nothing)
                                    End If

                                Else
                                    mAppProps.HasAppointmentEndDate = False
                                End If

                                Dim lReminderTimeOffset As Integer = 0
                                Dim oValarm As List(Of KeyValuePair(Of String, VDataSection)) = VCAL.GetSectionsMatching("VALARM")
                                Dim oFirstVALARM As VDataSection = Nothing
                                Dim sTriggerValue As String = ""

                                ' Only the first VALARM is used. The text between "PT" and "M" in
                                ' TRIGGER is taken, and a leading "-" is kept, so "-PT15M" gives
                                ' -15 and a reminder of 15 minutes. Text that does not parse as an
                                ' integer gives 0, and the reminder is still marked set.
                                If oValarm.Count > 0 Then
                                    Dim KVPAlarm As KeyValuePair(Of String, VDataSection) = oValarm(0)
                                    Dim VALARM As VDataSection = KVPAlarm.Value
                                    Dim TriggerData As String = VALARM.GetStringValue("TRIGGER", ValueMatchType.MatchName, Nothing, True)
                                    If Not String.IsNullOrEmpty(TriggerData) Then
                                        sTriggerValue = GetSubString(TriggerData, "PT", "M")
                                        If TriggerData(0) = "-" Then
                                            sTriggerValue = "-" & sTriggerValue
                                        End If
                                    End If
                                    VALARM = Nothing
                                    Try
                                        lReminderTimeOffset = Integer.Parse(sTriggerValue)
                                    Catch ex As Exception
                                        lReminderTimeOffset = 0
                                    End Try

                                    mAppProps.ReminderSet = True
                                    mAppProps.ReminderMinutesBeforeStart = Math.Abs(lReminderTimeOffset)
                                End If

                                ' The list is created on the first exception.
                                If AppProps.ModifiedOccurrences Is Nothing Then AppProps.ModifiedOccurrences = New List(Of AppointmentItem.AppointmentItemInstanceProps)()
                                AppProps.ModifiedOccurrences.Add(mAppProps)
                            End If
                        Next
                    Catch ex As Exception

                    End Try
                    ' Deleted instance dates are requested with UTC kind, and the recurring
                    ' expansion compares them with each computed occurrence.
                    AppProps.DeletedOccurences = AppointmentItems.GetDeletedInstances(oParsedVCal, DateTimeKind.Utc)
                End If
            End If
        End If
        If Not bDatesAreOK Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Moves the day of month by one when the start time of day plus lOffSet crosses midnight. For
    ''' example, 23:30 (1410 minutes) plus 60 gives 1470, which is at least 1440, so day 31 becomes
    ''' 32 and wraps to 1. 00:30 minus 60 gives -30, so day 1 wraps to 31. The bound is always 31,
    ''' whatever the month.
    ''' </summary>
    Public Shared Function AdjustRecurrenceDayOfMonth(ByVal RecurrenceDayOfMonth As Long, ByVal dtApptStartDate As DateTime, Optional ByVal lOffSet As Long = 0) As Long
        Dim lAPSTOffset As Long = dtApptStartDate.Hour * 60 + dtApptStartDate.Minute
        Dim lAPMAdjOffset As Long = lAPSTOffset + lOffSet
        If lAPMAdjOffset < 0 Then
            RecurrenceDayOfMonth = RecurrenceDayOfMonth - 1
            If RecurrenceDayOfMonth < 1 Then
                RecurrenceDayOfMonth = 31
            End If
        ElseIf lAPMAdjOffset >= 1440 Then
            RecurrenceDayOfMonth = RecurrenceDayOfMonth + 1
            If RecurrenceDayOfMonth > 31 Then
                RecurrenceDayOfMonth = 1
            End If
        End If
        AdjustRecurrenceDayOfMonth = RecurrenceDayOfMonth
    End Function

    ''' <summary>
    ''' Returns only the month, which changes only when the day wraps. A backward wrap always resets
    ''' the day to 31 and moves to the previous month, with January going to 12. A forward wrap
    ''' checks DaysInMonth for the start's year: day 30 of month 4 becomes 31, which exceeds 30, so
    ''' the month becomes 5. DaysInMonth throws for a month outside 1 to 12, and the caller's Try
    ''' absorbs that.
    ''' </summary>
    Public Shared Function AdjustRecurrenceMonthOfYear(ByVal RecurrenceMonthOfYear As Long, ByVal RecurrenceDayOfMonth As Long, ByVal dtApptStartDate As DateTime, Optional ByVal lOffSet As Long = 0) As Long
        If RecurrenceMonthOfYear = 0 Then
            Return 0
        End If
        Dim lAPSTOffset As Long = dtApptStartDate.Hour * 60 + dtApptStartDate.Minute
        Dim lAPMAdjOffset As Long = lAPSTOffset + lOffSet
        If lAPMAdjOffset < 0 Then
            RecurrenceDayOfMonth = RecurrenceDayOfMonth - 1
            If RecurrenceDayOfMonth < 1 Then
                RecurrenceDayOfMonth = 31
                RecurrenceMonthOfYear = RecurrenceMonthOfYear - 1
                If RecurrenceMonthOfYear < 1 Then
                    RecurrenceMonthOfYear = 12
                End If
            End If
        ElseIf lAPMAdjOffset >= 1440 Then
            RecurrenceDayOfMonth = RecurrenceDayOfMonth + 1
            If RecurrenceDayOfMonth > DateTime.DaysInMonth(dtApptStartDate.Year, RecurrenceMonthOfYear) Then
                RecurrenceDayOfMonth = 1
                RecurrenceMonthOfYear = RecurrenceMonthOfYear + 1
                If RecurrenceMonthOfYear > 12 Then
                    RecurrenceMonthOfYear = 1
                End If
            End If
        End If
        Return RecurrenceMonthOfYear
    End Function

    ''' <summary>
    ''' Rotates the weekday mask by one day when the start time plus lOffSet crosses midnight. A
    ''' negative total rotates left and 1440 or more rotates right. A zero mask is returned as is.
    ''' </summary>
    Public Shared Function AdjustDOWMask(ByVal srcMask As Long, ByVal dtApptStartDate As DateTime, Optional ByVal lOffSet As Long = 0) As Long
        If srcMask = 0 Then
            Return 0
        End If
        Dim lAPSTOffset As Long = dtApptStartDate.Hour * 60 + dtApptStartDate.Minute
        Dim lAPMAdjOffset As Long = lAPSTOffset + lOffSet
        If lAPMAdjOffset < 0 Then
            srcMask = RotateDOWMaskLeft(srcMask)
        ElseIf lAPMAdjOffset >= 1440 Then
            srcMask = RotateDOWMaskRight(srcMask)
        End If
        Return srcMask
    End Function

    ''' <summary>
    ''' Bit i takes the value of bit i+1 and bit 0 moves to bit 6. With bit 0 as Sunday, as
    ''' DOWIsSetInMask tests it, every day moves one earlier: Monday (2) becomes Sunday (1) and
    ''' Sunday (1) becomes Saturday (64). Bits above 6 are dropped.
    ''' </summary>
    Public Shared Function RotateDOWMaskLeft(ByVal srcMask As Long) As Long
        Dim DOW(6) As Boolean
        Dim DowBit As Long
        For DowBit = 0 To 6
            ' A nonzero And result converts to True.
            DOW(DowBit) = (srcMask And CLng(2 ^ DowBit))
        Next
        Dim bFirstDOW As Boolean = DOW(0)
        For DowBit = 0 To 5
            DOW(DowBit) = DOW(DowBit + 1)
        Next
        DOW(6) = bFirstDOW
        srcMask = 0
        For DowBit = 0 To 6
            If DOW(DowBit) Then srcMask += (2 ^ DowBit)
        Next
        RotateDOWMaskLeft = srcMask
    End Function

    ''' <summary>
    ''' Bit i takes the value of bit i-1 and bit 6 moves to bit 0, so every day moves one later:
    ''' Saturday (64) becomes Sunday (1) and Sunday (1) becomes Monday (2). Bits above 6 are
    ''' dropped.
    ''' </summary>
    Public Shared Function RotateDOWMaskRight(ByVal srcMask As Long) As Long
        Dim DOW(6) As Boolean
        Dim DowBit As Long
        For DowBit = 0 To 6
            DOW(DowBit) = (srcMask And CLng(2 ^ DowBit))
        Next
        Dim bLastDOW As Boolean = DOW(6)
        For DowBit = 6 To 1 Step -1
            DOW(DowBit) = DOW(DowBit - 1)
        Next
        DOW(0) = bLastDOW
        srcMask = 0
        For DowBit = 0 To 6
            If DOW(DowBit) Then srcMask += (2 ^ DowBit)
        Next
        RotateDOWMaskRight = srcMask
    End Function

    ''' <summary>
    ''' Repeats sChar CInt(Length) times, so a length of 0 or less gives "". Callers pass an
    ''' Integer, which is converted to and from text.
    ''' </summary>
    Function StringPack(ByVal Length As String, ByVal sChar As Char) As String
        Dim lCntr As Integer = 0
        Dim sResultStr As String = ""

        For lCntr = 1 To CInt(Length)
            sResultStr += sChar
        Next

        Return sResultStr
    End Function

    ''' <summary>
    ''' Resizes sChars to Length entries, each set to "0", and always returns 1. A length of 0 gives
    ''' an empty array.
    ''' </summary>
    Function CreateFBResultTable(ByVal Length As String, ByRef sChars() As Char) As Integer
        ReDim sChars(CDbl(Length) - 1)
        Dim lCntr As Integer
        For lCntr = 0 To CDbl(Length) - 1
            sChars(lCntr) = "0"c
        Next
        Return 1
    End Function

    ''' <summary>
    ''' Builds one output record from the parent and the instance's dates and all-day flag. The
    ''' first modified occurrence whose OriginalStartDate equals the instance date then supplies the
    ''' subject and location when they are non-empty. It also supplies the reminder fields, which it
    ''' always copies.
    ''' </summary>
    Private Sub AddAppointmentOccurrenceToList(ByRef oAppProps As AppointmentItem.AppointmentItemProps, ByVal Instance As AppointmentItem.AppointmentItemInstanceProps, ByRef Occurrences As List(Of AppointmentItem.AppointmentItemProps))
        Dim aProps As AppointmentItem.AppointmentItemProps = oAppProps
        aProps.AppointmentStartDate = Instance.AppointmentStartDate
        aProps.AppointmentEndDate = Instance.AppointmentEndDate
        aProps.InstanceDate = Instance.OriginalStartDate
        aProps.AllDayEvent = Instance.AllDayEvent
        aProps.ParentIsAllDayEvent = oAppProps.AllDayEvent
        If Not oAppProps.ModifiedOccurrences Is Nothing Then
            For Each InstProps As AppointmentItem.AppointmentItemInstanceProps In oAppProps.ModifiedOccurrences
                If InstProps.OriginalStartDate = aProps.InstanceDate Then
                    If Not String.IsNullOrEmpty(InstProps.Subject) Then aProps.Subject = InstProps.Subject
                    If Not String.IsNullOrEmpty(InstProps.Location) Then aProps.Location = InstProps.Location
                    aProps.ReminderSet = InstProps.ReminderSet
                    aProps.ReminderMinutesBeforeStart = InstProps.ReminderMinutesBeforeStart
                    Exit For
                End If
            Next
        End If
        Occurrences.Add(aProps)
    End Sub

    ''' <summary>
    ''' Uses an overlap test. An item starting before the range counts only if it ends after the
    ''' range start; otherwise it counts if it starts before the range end. For a range of 09:00 to
    ''' 17:00: 08:00–09:00 is left out, 08:00–10:00 is kept, a 16:59 start is kept and a 17:00 start
    ''' is left out.
    ''' </summary>
    Private Sub AddNonRecurringAppointmentOccurrenceToList(ByRef oAppProps As AppointmentItem.AppointmentItemProps, ByRef Occurrences As List(Of AppointmentItem.AppointmentItemProps), ByVal StartDateRange As DateTime, ByVal EndDateRange As DateTime)
        Dim bInRange As Boolean = False
        If oAppProps.AppointmentStartDate < StartDateRange Then
            If oAppProps.AppointmentEndDate > StartDateRange Then
                bInRange = True
            End If
        ElseIf oAppProps.AppointmentStartDate < EndDateRange Then
            bInRange = True
        End If

        If bInRange Then
            Dim InstProps As AppointmentItem.AppointmentItemInstanceProps
            Dim Instance As New AppointmentItem.AppointmentItemInstanceProps
            Instance.OriginalStartDate = oAppProps.AppointmentStartDate
            Instance.AppointmentStartDate = oAppProps.AppointmentStartDate
            Instance.AppointmentEndDate = oAppProps.AppointmentEndDate
            Instance.AllDayEvent = oAppProps.AllDayEvent
            InstProps = Instance

            AddAppointmentOccurrenceToList(oAppProps, InstProps, Occurrences)
        End If
    End Sub

    ''' <summary>
    ''' Returns the occurrence after OccurrenceStart, or Nothing (DateTime.MinValue) once the
    ''' pattern has ended. AdjustmentAmount is set to the daylight-saving correction already applied
    ''' to the result, and the caller subtracts it before the next step. iCurrentInstanceNumber
    ''' feeds the count-based end test.
    ''' </summary>
    Private Function GetNextAppointmentOccurrence(ByRef oAppProps As AppointmentItem.AppointmentItemProps, ByRef OccurrenceStart As DateTime, iStandardOffset As Integer, iDaylightOffset As Integer, oVCalendar As VCalendar, sTZID As String, ByRef AdjustmentAmount As Integer, ByRef iCurrentInstanceNumber As Integer) As DateTime
        If oAppProps.RecurrenceType = AppointmentItem.RecurrenceTypes.recurDaily Then
            'Days (interval for this appointment)
            GetNextAppointmentOccurrence = OccurrenceStart.AddDays(oAppProps.RecurrenceInterval)
            'check to see if this changes
            Dim ProposedOccurence As DateTime = GetNextAppointmentOccurrence
            ' The daily step compares the zone offset at the first appointment start with the
            ' offset at the proposed date. For example, a base of 60 and a proposed offset of 120
            ' move the result by -60 minutes and set AdjustmentAmount to -60. The caller then adds
            ' 60 back before stepping again, so the nominal step is restored.
            Dim iBaseOffset As Integer = VCalendar.GetTimeZoneOffsetForDate(oVCalendar, oAppProps.AppointmentStartDate, sTZID)
            Dim iProposedOccurenceOffset As Integer = VCalendar.GetTimeZoneOffsetForDate(oVCalendar, ProposedOccurence, sTZID)
            If (iBaseOffset <> iProposedOccurenceOffset) Then
                '' DST change
                ProposedOccurence = ProposedOccurence.AddMinutes(iBaseOffset - iProposedOccurenceOffset)
                AdjustmentAmount = iBaseOffset - iProposedOccurenceOffset
                '' End DST Change()
                GetNextAppointmentOccurrence = ProposedOccurence
            End If


        ElseIf oAppProps.RecurrenceType = AppointmentItem.RecurrenceTypes.recurMonthly Then
            'Month (interval for this appointment)
            GetNextAppointmentOccurrence = OccurrenceStart.AddMonths(oAppProps.RecurrenceInterval)
        ElseIf oAppProps.RecurrenceType = AppointmentItem.RecurrenceTypes.recurYearly Then
            'Year (interval for this appointment)
            GetNextAppointmentOccurrence = OccurrenceStart.AddYears(oAppProps.RecurrenceInterval)
        ElseIf oAppProps.RecurrenceType = AppointmentItem.RecurrenceTypes.recurWeekly Then
            Dim ProposedOccurence As DateTime = OccurrenceStart
            Dim DOWMask As Long
            ' An empty weekday mask is derived from the pattern start, falling back to bit 1
            ' (Sunday). Because oAppProps is ByRef, the derived mask is written back to the
            ' caller's record.
            If oAppProps.RecurrenceDayOfWeekMask = Nothing Then
                DOWMask = modRecurrence.GetVCalDOWMaskFromDate(oAppProps.PatternStartDate)
                If DOWMask = 0 Then DOWMask = &H1

                oAppProps.RecurrenceDayOfWeekMask = DOWMask
            End If
            ' Advances one day at a time until a day in the mask is found. Reaching a Sunday skips
            ' interval-1 extra weeks, so with interval 2 the step after Saturday jumps a further 7
            ' days. Time of day is kept by AddDays.
            While GetNextAppointmentOccurrence = Nothing
                ProposedOccurence = ProposedOccurence.AddDays(1)
                If ProposedOccurence.DayOfWeek = DayOfWeek.Sunday Then ProposedOccurence = ProposedOccurence.AddDays(7 * (oAppProps.RecurrenceInterval - 1))


                'test for dst change....
                Dim iBaseOffset As Integer = VCalendar.GetTimeZoneOffsetForDate(oVCalendar, oAppProps.AppointmentStartDate, sTZID)
                Dim iProposedOccurenceOffset As Integer = VCalendar.GetTimeZoneOffsetForDate(oVCalendar, ProposedOccurence, sTZID)
                ' The daylight-saving shift is applied before the weekday test, so the tested date
                ' is the shifted one.
                If iBaseOffset <> iProposedOccurenceOffset Then
                    ProposedOccurence = ProposedOccurence.AddMinutes(iBaseOffset - iProposedOccurenceOffset)
                End If
                ' When the proposed date's offset differs from the standard offset, the mask is
                ' rotated if the standard offset and the actual offset place the local start time
                ' on different UTC days. For example, start minute 30, standard 60 and base 0 give
                ' -30 and 30, so the mask rotates right.
                If iProposedOccurenceOffset <> iStandardOffset Then
                    Dim Mask As Long
                    Dim ApptStartLocalDate As DateTime = oAppProps.AppointmentStartDate.AddMinutes(iBaseOffset)
                    Dim StartDateOffset As Integer = ApptStartLocalDate.Hour * 60 + ApptStartLocalDate.Minute
                    Dim StartVCalOffset As Integer = StartDateOffset + (iStandardOffset * -1)
                    Dim StartTrueOffset As Integer = StartDateOffset + (iBaseOffset * -1)
                    Mask = oAppProps.RecurrenceDayOfWeekMask
                    If StartVCalOffset <> StartTrueOffset Then
                        If StartVCalOffset < 0 And StartTrueOffset >= 0 Then
                            Mask = RotateDOWMaskRight(Mask)
                        End If
                        If StartTrueOffset < 0 And StartVCalOffset >= 0 Then
                            Mask = RotateDOWMaskLeft(Mask)
                        End If
                        If StartVCalOffset >= 1440 And StartTrueOffset < 1440 Then
                            Mask = RotateDOWMaskLeft(Mask)
                        End If
                        If StartTrueOffset >= 1440 And StartVCalOffset < 1440 Then
                            Mask = RotateDOWMaskRight(Mask)
                        End If
                    End If
                    If DOWIsSetInMask(ProposedOccurence.DayOfWeek, Mask) Then
                        GetNextAppointmentOccurrence = ProposedOccurence
                    End If
                Else
                    If DOWIsSetInMask(ProposedOccurence.DayOfWeek, oAppProps.RecurrenceDayOfWeekMask) Then
                        GetNextAppointmentOccurrence = ProposedOccurence
                    End If
                End If
                'need to allow for dst offsets, so we may need to adjust back to utime offset...
                If iBaseOffset <> iProposedOccurenceOffset Then
                    ProposedOccurence = ProposedOccurence.AddMinutes(0 - (iBaseOffset - iProposedOccurenceOffset))
                    AdjustmentAmount = iBaseOffset - iProposedOccurenceOffset
                Else
                    AdjustmentAmount = 0
                End If

            End While
        ElseIf oAppProps.RecurrenceType = AppointmentItem.RecurrenceTypes.recurMonthlyNth Or oAppProps.RecurrenceType = AppointmentItem.RecurrenceTypes.recurYearlyNth Then
            'a specific day in a particular month

            'Second Monday of every sixth month
            'First Tuesday of October every year

            Dim ProposedOccurence As DateTime = OccurrenceStart
            ' For the Nth kinds, moves to the 1st of the current month and adds the interval in
            ' months, then counts mask matches day by day until the RecurrenceInstance-th. If the
            ' month ends first, the last match found is returned; asking for the 5th Tuesday in a
            ' month with four yields the fourth.
            ProposedOccurence = ProposedOccurence.AddDays(-(ProposedOccurence.Day - 1)) ' align to 1st of the month of the original for the interation of the next occurrence
            ProposedOccurence = ProposedOccurence.AddMonths(oAppProps.RecurrenceInterval)

            'At this time, ProposedOccurence is at the desired month of the next occurrence
            Dim TestMonth As Integer = ProposedOccurence.Month

            Dim CurInstance As Integer = 0 'Not zero based
            Dim LastRangeOccurence As DateTime
            While GetNextAppointmentOccurrence = Nothing And CurInstance < oAppProps.RecurrenceInstance 'Get the next occurrence where the day matches
                'And we haven't reached the specified number of days 

                'And we haven't jumped to another month
                If ProposedOccurence.Month = TestMonth Then
                    ' Tests the mask bit 2^DayOfWeek, so bit 1 is Sunday.
                    If (oAppProps.RecurrenceDayOfWeekMask And CLng(2 ^ CInt(ProposedOccurence.DayOfWeek))) Then
                        ' e.g. Thu and Thu
                        LastRangeOccurence = ProposedOccurence
                        CurInstance = CurInstance + 1
                        If CurInstance = oAppProps.RecurrenceInstance Then
                            GetNextAppointmentOccurrence = ProposedOccurence
                        End If
                    End If
                    ProposedOccurence = ProposedOccurence.AddDays(1)
                Else
                    Exit While ' Needed to avoid DOB error where Jan 31st and Feb 31st
                End If
            End While
            ' If no day matched, LastRangeOccurence is still the default value, so Nothing is
            ' returned and the series ends.
            If GetNextAppointmentOccurrence = Nothing Then
                GetNextAppointmentOccurrence = LastRangeOccurence ' GetNextAppointmentOccurrence with the last valid date 
            End If


        End If 'oAppProps.RecurrenceType = recurMonthlyNth Then
        ' Count-based series, marked by a positive Occurrences and a pattern end before the
        ' pattern start, stop once the instance number reaches the count: Occurrences 3 with
        ' instance number 3 gives Nothing. Other series stop after PatternEndDate unless NoEndDate
        ' equals -1.
        If (oAppProps.Occurrences > 0) And (oAppProps.PatternEndDate < oAppProps.PatternStartDate) Then
            If iCurrentInstanceNumber >= oAppProps.Occurrences Then
                GetNextAppointmentOccurrence = Nothing
            End If
        ElseIf GetNextAppointmentOccurrence <> Nothing And oAppProps.NoEndDate <> TrueAsLong Then
            If GetNextAppointmentOccurrence.CompareTo(oAppProps.PatternEndDate) > 0 Then
                GetNextAppointmentOccurrence = Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Checks at day level only, and returns False for any date outside the pattern's first and
    ''' last days.
    ''' </summary>
    Private Function OccurrenceFallsOnDate(ByVal oAppProps As AppointmentItem.AppointmentItemProps, ByVal oTestDate As DateTime) As Boolean
        ' Determine if any part of this appointment with a recurrence pattern
        ' falls on the given Day... Minutes or Hours are ignored
        OccurrenceFallsOnDate = False

        ' If the given date falls outside of the appointment PatternStartDate/EndDate dates
        ' then no need to bother running the following logic. The appointment will not have
        ' any occurrences on this date
        If oTestDate.Date < oAppProps.PatternStartDate.Date Or oTestDate.Date > oAppProps.PatternEndDate.Date Then
            Exit Function
        End If

        ' Daily example: pattern start on day 1 with interval 3 and a test on day 7 gives a span
        ' of 6, and 6 Mod 3 is 0, so the result is True.
        If oAppProps.RecurrenceType = AppointmentItem.RecurrenceTypes.recurDaily Then
            'Days (interval for this appointment)

            ' Ensure difference between recurrences equals the Interval value
            Dim ApptDaySpan As Double = (oTestDate.Date - oAppProps.PatternStartDate.Date).TotalDays
            If (ApptDaySpan Mod oAppProps.RecurrenceInterval) = 0 Then
                OccurrenceFallsOnDate = True
            End If
        Else
            If oAppProps.RecurrenceType = AppointmentItem.RecurrenceTypes.recurMonthly Then

            ElseIf oAppProps.RecurrenceType = AppointmentItem.RecurrenceTypes.recurYearly Then
                ' This code is very simple and may not work, but the
                ' idea is  to take the difference in years between the
                ' Given date and the Pattern start date. If the difference
                ' Is divisible by the interval and the day of year matches then it can be
                ' considered an occurrence
                ' NOTE: This works ok, need to factor in leap years in difference Testing
                If ((oTestDate.Year - oAppProps.PatternStartDate.Year) Mod oAppProps.RecurrenceInterval) = 0 Then
                    ' The yearly case requires the year gap to divide by the interval and the
                    ' day-of-year numbers to be equal.
                    If oTestDate.DayOfYear = oAppProps.PatternStartDate.DayOfYear Then
                        OccurrenceFallsOnDate = True
                    End If
                End If

            ElseIf oAppProps.RecurrenceType = AppointmentItem.RecurrenceTypes.recurWeekly Then

            ElseIf oAppProps.RecurrenceType = AppointmentItem.RecurrenceTypes.recurMonthlyNth Or oAppProps.RecurrenceType = AppointmentItem.RecurrenceTypes.recurYearlyNth Then

            End If
        End If
    End Function

    ''' <summary>
    ''' Tests bit 2^DayOfWeek: Sunday is 1, Wednesday is 8 and Saturday is 64. For example,
    ''' Wednesday with mask 8 gives True.
    ''' </summary>
    Private Function DOWIsSetInMask(ByVal DOW As DayOfWeek, ByVal DOWMask As Integer) As Boolean
        DOWIsSetInMask = (DOWMask And CLng(2 ^ CInt(DOW)))
    End Function

    ''' <summary>
    ''' Decides whether the first appointment start itself is an occurrence. Daily patterns always
    ''' are. Monthly ones must match the day of month, yearly ones the day and the month, and the
    ''' others the weekday mask. When this returns False, expansion begins from the next computed
    ''' occurrence instead.
    ''' </summary>
    Private Function PatternStartDateHasOccurrence(oAppProps As AppointmentItem.AppointmentItemProps) As Boolean
        PatternStartDateHasOccurrence = True

        If oAppProps.RecurrenceType = AppointmentItem.RecurrenceTypes.recurDaily Then
            'Days (interval for this appointment)
            PatternStartDateHasOccurrence = True
        Else
            If oAppProps.RecurrenceType = AppointmentItem.RecurrenceTypes.recurMonthly Then
                ' Check DOM
                If oAppProps.PatternStartDate.Day <> oAppProps.RecurrenceDayOfMonth Then
                    PatternStartDateHasOccurrence = False
                End If
            ElseIf oAppProps.RecurrenceType = AppointmentItem.RecurrenceTypes.recurYearly Then
                ' Check DOM
                If oAppProps.PatternStartDate.Day <> oAppProps.RecurrenceDayOfMonth Then
                    PatternStartDateHasOccurrence = False
                End If
                ' Check MOY
                If oAppProps.PatternStartDate.Month <> oAppProps.RecurrenceMonthOfYear Then
                    PatternStartDateHasOccurrence = False
                End If
            Else
                ' Check DOW Mask
                If DOWIsSetInMask(oAppProps.PatternStartDate.DayOfWeek, oAppProps.RecurrenceDayOfWeekMask) = 0 Then
                    PatternStartDateHasOccurrence = False
                End If
                ' Check DOM
                If oAppProps.RecurrenceType = AppointmentItem.RecurrenceTypes.recurMonthlyNth AndAlso oAppProps.RecurrenceType = AppointmentItem.RecurrenceTypes.recurYearlyNth Then
                    If oAppProps.PatternStartDate.Day <> oAppProps.RecurrenceDayOfMonth Then
                        PatternStartDateHasOccurrence = False
                    End If
                End If

            End If
        End If

    End Function


    ''' <summary>
    ''' Expands a recurring item in two loops. The first steps past occurrences that end at or
    ''' before the range start; the second emits occurrences that start before the range end. The
    ''' standard offset for the master DTSTART's TZID is read once here and passed to every step.
    ''' Both loops stop when a step returns Nothing or repeats the previous date.
    ''' </summary>
    Private Sub AddRecurringAppointmentOccurrencesToList(ByRef oAppProps As AppointmentItem.AppointmentItemProps, ByRef Occurrences As List(Of AppointmentItem.AppointmentItemProps), ByVal StartDateRange As DateTime, ByVal EndDateRange As DateTime, ByVal sVCalendar As String, Optional ByVal UserTimeZone As InteropTimeZoneInfo = Nothing)
        Dim FirstOccurenceStart As DateTime = oAppProps.AppointmentStartDate
        Dim Occurrence As DateTime = FirstOccurenceStart
        Dim oVCalendar As New VCalendar
        Dim iStandardOffset As Integer = 0
        Dim iDaylightOffset As Integer = 0

        Dim TimeZoneID As String = String.Empty

        oVCalendar.Load(sVCalendar)

        oVCalendar.ParseSections(True, False, "VEVENT")
        If oVCalendar.Master IsNot Nothing Then
            Dim oVal As VDataValue = oVCalendar.Master.GetValue("DTSTART", ValueMatchType.MatchName, Nothing)
            Dim oVTimeZoneName As Dictionary(Of String, String) = VDataUtility.ParseAttributes(oVal.Attributes)

            If oVTimeZoneName.TryGetValue("TZID", TimeZoneID) Then
                iStandardOffset = VCalendar.GetTimeZoneStandardOffset(oVCalendar, oAppProps.AppointmentStartDate, TimeZoneID)
                iDaylightOffset = VCalendar.GetTimeZoneDaylightOffset(oVCalendar, oAppProps.AppointmentStartDate, TimeZoneID)
            End If

        End If

        Dim AdjustmentAmount As Integer = 0
        Dim PrevOccurrence As DateTime
        Dim CurrentInstanceNumber As Integer = 0

        ' When the first start does not fit the pattern, expansion starts from the next computed
        ' occurrence.
        If Not PatternStartDateHasOccurrence(oAppProps) Then Occurrence = GetNextAppointmentOccurrence(oAppProps, oAppProps.AppointmentStartDate, iStandardOffset, iDaylightOffset, oVCalendar, TimeZoneID, AdjustmentAmount, CurrentInstanceNumber)

        Dim EventDuration As TimeSpan = oAppProps.AppointmentEndDate - oAppProps.AppointmentStartDate
        ' Skipped occurrences still advance CurrentInstanceNumber, so count limits apply across
        ' the whole series and not only inside the range.
        While (Occurrence <> Nothing And Occurrence + EventDuration <= StartDateRange)
            PrevOccurrence = Occurrence
            ' Removes the previous step's daylight-saving correction before stepping again, so
            ' corrections do not build up.
            If AdjustmentAmount Then
                Occurrence = Occurrence.AddMinutes(0 - AdjustmentAmount)
                AdjustmentAmount = 0
            End If
            Occurrence = GetNextAppointmentOccurrence(oAppProps, Occurrence, iStandardOffset, iDaylightOffset, oVCalendar, TimeZoneID, AdjustmentAmount, CurrentInstanceNumber)
            CurrentInstanceNumber = CurrentInstanceNumber + 1
            If (Occurrence = PrevOccurrence) Then Exit While
        End While

        ' Start adding occurrences from "starting" point (get occurrence)
        While (Occurrence <> Nothing And Occurrence < EndDateRange)
            Dim ProcessThisInstance As Boolean = True
            ' First check if this date is in the deleted
            ' Next, check if this start date is in the modified
            ' Next (last), add the instance using the modified/deleted details
            ' assumes that all modified instances remain in the range
            Dim Instance As New AppointmentItem.AppointmentItemInstanceProps
            Instance.OriginalStartDate = Occurrence
            Instance.AppointmentStartDate = Occurrence
            Instance.AppointmentEndDate = Occurrence + EventDuration
            Dim InstProps = Instance
            InstProps.AllDayEvent = oAppProps.AllDayEvent
            InstProps.ParentIsAllDayEvent = oAppProps.AllDayEvent
            ' InstanceType is set on the parent record for each occurrence and changed when a
            ' modified instance matches.
            oAppProps.InstanceType = AppointmentItem.InstanceTypes.RecurringInstance

            If Not oAppProps.ModifiedOccurrences Is Nothing Then
                ' Modified instances hold UTC original starts, so a non-UTC occurrence is
                ' converted with the user zone before comparing. For example, 10:00 in UTC+1 gives
                ' iOffset -60 and a test date of 09:00 UTC.
                Dim TestDate = Occurrence
                If Occurrence.Kind <> DateTimeKind.Utc AndAlso UserTimeZone IsNot Nothing Then
                    Dim iOffset As Integer = -UserTimeZone.GetUtcOffset(TestDate, DateTimeKind.Utc).TotalMinutes
                    TestDate = DateTime.SpecifyKind(DateAdd(DateInterval.Minute, iOffset, TestDate), DateTimeKind.Utc)
                End If

                For Each InstProps1 As AppointmentItem.AppointmentItemInstanceProps In oAppProps.ModifiedOccurrences
                    'Changed so that these times are converted to UTC tim once read in
                    If InstProps1.OriginalStartDate.Kind <> TestDate.Kind Then
                    End If
                    If Not InstProps1.HasAppointmentStartDate Then
                        InstProps1.AppointmentStartDate = InstProps.AppointmentStartDate
                    End If

                    If Not InstProps1.HasAppointmentEndDate Then
                        InstProps1.AppointmentEndDate = InstProps.AppointmentEndDate
                    End If
                    ' All-day parents compare the unconverted occurrence, while timed parents
                    ' compare the UTC test date; the first match replaces the computed instance.
                    If oAppProps.AllDayEvent Then
                        If (InstProps1.OriginalStartDate = Occurrence) Then
                            InstProps = InstProps1
                            oAppProps.InstanceType = AppointmentItem.InstanceTypes.ModifiedInstance
                            Exit For
                        End If
                    Else
                        If (InstProps1.OriginalStartDate = TestDate) Then
                            InstProps = InstProps1
                            oAppProps.InstanceType = AppointmentItem.InstanceTypes.ModifiedInstance
                            Exit For
                        End If
                    End If

                Next
            End If

            ' An occurrence equal to any deleted date is left out of the output list.
            If Not oAppProps.DeletedOccurences Is Nothing Then
                For Each Deposition As Date In oAppProps.DeletedOccurences
                    If Deposition = Occurrence Then
                        ProcessThisInstance = False
                    End If
                Next
            End If

            ' Capture values from base/master calendar item
            '====================
            If ProcessThisInstance Then
                Dim iCurTimeZoneOffset As Integer = 0
                Dim iNewTimeZoneOffset As Integer = 0
                Dim iOffsetDiff As Integer = 0
                ' Only when the master DTSTART had a TZID are two corrections applied. First, if
                ' the zone offset at this occurrence differs from the offset at the first start
                ' and no step correction is pending, both dates move by the difference. Then
                ' non-UTC timed dates are offset by the zone and labelled UTC.
                If Not String.IsNullOrEmpty(TimeZoneID) Then
                    iCurTimeZoneOffset = VCalendar.GetTimeZoneOffsetForDate(oVCalendar, oAppProps.AppointmentStartDate, TimeZoneID)

                    Dim dtNewDateInLocalTime = DateTime.SpecifyKind(ApplyTimeZoneOffsetToDate(Occurrence, "", -iCurTimeZoneOffset), DateTimeKind.Local)
                    iNewTimeZoneOffset = VCalendar.GetTimeZoneOffsetForDate(oVCalendar, dtNewDateInLocalTime, TimeZoneID)

                    If (iCurTimeZoneOffset <> iNewTimeZoneOffset) Then
                        iOffsetDiff = iCurTimeZoneOffset - iNewTimeZoneOffset
                    End If
                    If AdjustmentAmount = 0 And iOffsetDiff <> 0 Then
                        InstProps.AppointmentStartDate = ApplyTimeZoneOffsetToDate(InstProps.AppointmentStartDate, "", -iOffsetDiff)
                        InstProps.AppointmentEndDate = ApplyTimeZoneOffsetToDate(InstProps.AppointmentEndDate, "", -iOffsetDiff)
                    End If
                    iNewTimeZoneOffset = VCalendar.GetTimeZoneOffsetForDate(oVCalendar, InstProps.AppointmentStartDate, TimeZoneID)
                    If (InstProps.AppointmentStartDate.Kind <> DateTimeKind.Utc AndAlso Not InstProps.AllDayEvent) Then
                        InstProps.AppointmentStartDate = ApplyTimeZoneOffsetToDate(InstProps.AppointmentStartDate, "", iNewTimeZoneOffset)
                        InstProps.AppointmentStartDate = DateTime.SpecifyKind(InstProps.AppointmentStartDate, DateTimeKind.Utc)
                    End If
                    If (InstProps.AppointmentEndDate.Kind <> DateTimeKind.Utc AndAlso Not InstProps.AllDayEvent) Then
                        InstProps.AppointmentEndDate = ApplyTimeZoneOffsetToDate(InstProps.AppointmentEndDate, "", iNewTimeZoneOffset)
                        InstProps.AppointmentEndDate = DateTime.SpecifyKind(InstProps.AppointmentEndDate, DateTimeKind.Utc)
                    End If

                End If

                AddAppointmentOccurrenceToList(oAppProps, InstProps, Occurrences)
                ' Only emitted occurrences advance the count in this loop.
                CurrentInstanceNumber = CurrentInstanceNumber + 1
            End If

            PrevOccurrence = Occurrence
            If AdjustmentAmount Then
                Occurrence = Occurrence.AddMinutes(0 - AdjustmentAmount)
                AdjustmentAmount = 0
            End If
            Occurrence = GetNextAppointmentOccurrence(oAppProps, Occurrence, iStandardOffset, iDaylightOffset, oVCalendar, TimeZoneID, AdjustmentAmount, CurrentInstanceNumber)
            If (Occurrence = PrevOccurrence) Then Exit While
        End While

    End Sub

    ''' <summary>
    ''' Sends one-time items to the overlap test and recurring ones to expansion. A zero interval is
    ''' raised to 1 so that each step advances.
    ''' </summary>
    Private Sub AddAppointmentOccurrencesToList(ByRef oAppProps As AppointmentItem.AppointmentItemProps, ByRef Occurrences As List(Of AppointmentItem.AppointmentItemProps), ByVal StartDateRange As DateTime, ByVal EndDateRange As DateTime, ByVal sVCalendar As String, Optional ByVal UserTimeZone As InteropTimeZoneInfo = Nothing)
        If oAppProps.IsRecurring = False Then
            ' Non-Recurring one-time appointment
            AddNonRecurringAppointmentOccurrenceToList(oAppProps, Occurrences, StartDateRange, EndDateRange)
        Else
            ' Recurring appointment
            If oAppProps.RecurrenceInterval = Nothing Then oAppProps.RecurrenceInterval = 1
            AddRecurringAppointmentOccurrencesToList(oAppProps, Occurrences, StartDateRange, EndDateRange, sVCalendar, UserTimeZone)
        End If

    End Sub

    ''' <summary>
    ''' Opens the folder and scans appointment items while FindNext returns 1. An item is expanded
    ''' only when GetAppointmentItemProps returns 1, and an exception for one item skips just that
    ''' item. A folder that fails to open gives an empty list. The result is sorted by start and
    ''' then by modified date.
    ''' </summary>
    Public Function GetAppointmentOccurrencesForRange(ByVal Postoffice As String, ByVal Mailbox As String, ByVal StartDateRange As DateTime, ByVal EndDateRange As DateTime, Optional ByVal lOffset As Long = 0, Optional ByVal sFolder As String = "Calendar") As List(Of AppointmentItem.AppointmentItemProps)
        Dim StoreResponse As Long
        Dim Occurrences As New List(Of AppointmentItem.AppointmentItemProps)

        Dim UserTimeZone As InteropTimeZoneInfo = AppointmentItems.GetUserTimeZone(Postoffice, Mailbox)

        StoreResponse = StoreLibrary.StoreFolder_Open(Postoffice, Mailbox, sFolder, 2, 1)
        If StoreResponse Then
            Try
                Dim oScanItem As New StoreItem
                oScanItem.MessageClass = ListItemTypes.Appointment

                If StoreLibrary.StoreFolder_FindFirstItem() = 1 Then
                    Do
                        Try
                            Dim sVCal As String = oScanItem.GetProperty("", "PR_BNP_vCalendar")
                            Dim AppProps As New AppointmentItem.AppointmentItemProps
                            If GetAppointmentItemProps(AppProps, oScanItem, lOffset, UserTimeZone, sVCal) = 1 Then
                                ' Replaces the pattern start read from the store with the whole
                                ' date of the appointment start before expansion.
                                AppProps.PatternStartDate = WholeDate(AppProps.AppointmentStartDate)
                                AddAppointmentOccurrencesToList(AppProps, Occurrences, StartDateRange, EndDateRange, sVCal, UserTimeZone)
                            End If
                        Catch ex As Exception
                        End Try
                    Loop While StoreLibrary.StoreFolder_FindNextItem() = 1
                End If
                StoreResponse = StoreLibrary.StoreFolder_FindClose()
                StoreResponse = StoreLibrary.StoreFolder_Close()
            Catch ex As Exception
            End Try
        End If

        ' sort appts here
        Occurrences.Sort(New AppointmentStartTimeComparer)

        GetAppointmentOccurrencesForRange = Occurrences

    End Function

    ''' <summary>
    ''' Clamps inDate into the range; the argument itself is not changed, even though it is ByRef.
    ''' </summary>
    Public Function RestrictDateToRange(ByRef inDate As DateTime, ByVal StartDateRange As DateTime, ByVal EndDateRange As DateTime) As DateTime
        Dim dtTrueDate As DateTime = inDate
        If dtTrueDate < StartDateRange Then
            dtTrueDate = StartDateRange
        ElseIf dtTrueDate > EndDateRange Then
            dtTrueDate = EndDateRange
        End If
        Return dtTrueDate
    End Function

    ''' <summary>
    ''' Returns comma-separated "start/end" pairs, each formatted yyyyMMdd, a literal T, HHmmss and
    ''' then Z. Each pair is clamped to the range, and an empty string means no occurrences.
    ''' </summary>
    Public Function GetFreeBusyRanges(ByVal Postoffice As String, ByVal Mailbox As String, ByVal StartDateRange As DateTime, ByVal EndDateRange As DateTime, Optional ByVal lOffset As Long = 0) As String
        Dim Occurrences As List(Of AppointmentItem.AppointmentItemProps) = GetAppointmentOccurrencesForRange(Postoffice, Mailbox, StartDateRange, EndDateRange, lOffset)
        Dim sResultString As String = ""
        Dim UserTimeZone As InteropTimeZoneInfo = AppointmentItems.GetUserTimeZone(Postoffice, Mailbox)

        Dim SingleAppProps As AppointmentItem.AppointmentItemProps
        Dim dtStartDate As DateTime
        Dim dtEndDate As DateTime
        Dim sLogText As String

        For Each SingleAppProps In Occurrences

            ' All-day occurrences are moved by the user zone's offset at each date before
            ' clamping.
            If UserTimeZone IsNot Nothing AndAlso SingleAppProps.AllDayEvent Then
                SingleAppProps.AppointmentStartDate = SingleAppProps.AppointmentStartDate.AddMinutes(-UserTimeZone.GetUtcOffset(SingleAppProps.AppointmentStartDate, DateTimeKind.Utc).TotalMinutes)
                SingleAppProps.AppointmentEndDate = SingleAppProps.AppointmentEndDate.AddMinutes(-UserTimeZone.GetUtcOffset(SingleAppProps.AppointmentEndDate, DateTimeKind.Utc).TotalMinutes)
            End If

            dtStartDate = RestrictDateToRange((SingleAppProps.AppointmentStartDate), StartDateRange, EndDateRange)
            dtEndDate = RestrictDateToRange((SingleAppProps.AppointmentEndDate), StartDateRange, EndDateRange)

            If sResultString <> "" Then
                sResultString = sResultString & ","
            End If
            sResultString = sResultString & dtStartDate.ToString("yyyyMMddTHHmmss") & "Z"
            sResultString = sResultString & "/"
            sResultString = sResultString & dtEndDate.ToString("yyyyMMddTHHmmss") & "Z"
        Next
        ' When logging is enabled, the request and its result string are written to the error log.
        If GetLoggingState() Then
            sLogText = "Postoffice: " & Postoffice & vbCrLf
            sLogText = sLogText & "Mailbox: " & Mailbox & vbCrLf
            sLogText = sLogText & "StartDateRange: " & StartDateRange.ToLongDateString() & vbCrLf
            sLogText = sLogText & "EndDateRange: " & EndDateRange.ToLongDateString() & vbCrLf
            sLogText = sLogText & "lOffset: " & lOffset & vbCrLf
            sLogText = sLogText & "Result: " & sResultString & vbCrLf
            CylaTia.Administration.modLibrary.LogErrorString(sLogText, "CylaTia")
        End If

        Return sResultString

    End Function

    ''' <summary>
    ''' Builds one character per IntervalMins slot across the range; for example, 8 hours at 60
    ''' minutes gives 8 slots. An empty mailbox gives all "4" characters. A non-positive interval
    ''' returns 24 "4" characters without reading the store. Every other slot starts as "0".
    ''' </summary>
    Public Function GetFreeBusyMask(ByVal Postoffice As String, ByVal Mailbox As String, ByVal StartDateRange As DateTime, ByVal EndDateRange As DateTime, Optional ByVal IntervalMins As Integer = 60, Optional ByVal lOffset As Long = 0) As String
        Dim lDateDiff As Long = DateDiff(DateInterval.Minute, StartDateRange, EndDateRange) ' How many spaces do we need to represent this time range
        Dim lNumSpaces As Integer = 24 '  default to # hours in a day
        Dim CharArray() As Char
        CharArray = "".ToCharArray()


        If IntervalMins > 0 Then
            ' Assigning a Long quotient to an Integer rounds it, so a range that is not a whole
            ' number of intervals can gain or lose a slot.
            lNumSpaces = lDateDiff / IntervalMins
            If Mailbox = "" Then
                Return StringPack(lNumSpaces, "4"c)
            Else
                CreateFBResultTable(lNumSpaces, CharArray)
            End If
        Else
            Return StringPack(lNumSpaces, "4"c)
        End If

        Dim Occurrences As List(Of AppointmentItem.AppointmentItemProps) = GetAppointmentOccurrencesForRange(Postoffice, Mailbox, StartDateRange, EndDateRange, lOffset)
        Dim SingleAppProps As AppointmentItem.AppointmentItemProps
        Dim dtStartDate As DateTime
        Dim dtEndDate As DateTime
        Dim lStartOffset As Integer
        Dim lEndOffset As Integer
        Dim UserTimeZone As InteropTimeZoneInfo = AppointmentItems.GetUserTimeZone(Postoffice, Mailbox)

        For Each SingleAppProps In Occurrences

            ' Timed UTC occurrences are moved into the user zone and labelled Local. For example,
            ' 08:00 UTC in UTC+2 becomes 10:00.
            If UserTimeZone IsNot Nothing AndAlso Not SingleAppProps.AllDayEvent And SingleAppProps.AppointmentStartDate.Kind = DateTimeKind.Utc Then
                Dim appUtcOffset As Integer = UserTimeZone.GetUtcOffset(SingleAppProps.AppointmentStartDate, DateTimeKind.Utc).TotalMinutes
                SingleAppProps.AppointmentStartDate = DateTime.SpecifyKind(DateAdd(DateInterval.Minute, appUtcOffset, SingleAppProps.AppointmentStartDate), DateTimeKind.Local)
                SingleAppProps.AppointmentEndDate = DateTime.SpecifyKind(DateAdd(DateInterval.Minute, appUtcOffset, SingleAppProps.AppointmentEndDate), DateTimeKind.Local)

            End If
            dtStartDate = RestrictDateToRange(SingleAppProps.AppointmentStartDate, StartDateRange, EndDateRange)
            dtEndDate = RestrictDateToRange(SingleAppProps.AppointmentEndDate, StartDateRange, EndDateRange)

            Dim StartTime As TimeSpan = dtStartDate - StartDateRange ' get time from start of this set of appointments
            ' A slot is marked from floor(start/interval) to ceiling(end/interval) - 1. For
            ' example, with a range from 09:00, an item from 10:15 to 11:00 at 30-minute slots
            ' gives slots 2 and 3. An item clamped to zero length gives an end slot below its
            ' start slot, so no slot is marked.
            lStartOffset = Math.Floor(StartTime.TotalMinutes / IntervalMins)

            Dim EndTime As TimeSpan = dtEndDate - StartDateRange
            lEndOffset = Math.Ceiling(EndTime.TotalMinutes / IntervalMins) - 1

            ' Setup values in Chararray to reflect this
            Dim lCntr1 As Integer
            For lCntr1 = lStartOffset To lEndOffset
                ' The slot takes the first character of BusyStatus as text. Later occurrences
                ' overwrite earlier ones where they share a slot.
                CharArray(lCntr1) = CStr(SingleAppProps.BusyStatus)
            Next
        Next

        Return CharArrayToString(CharArray)
    End Function

    ''' <summary>
    ''' Returns 1 when any occurrence in the range has BusyStatus 1, 2 or 3 and its ID does not
    ''' appear as a substring of ExclusionList; otherwise it returns 0. Because the test is a
    ''' substring match, an ID contained in a longer listed ID also counts as excluded.
    ''' </summary>
    Public Function CheckFreeBusy(ByVal Postoffice As String, ByVal Mailbox As String, ByVal StartDateRange As DateTime, ByVal EndDateRange As DateTime, Optional ByVal IntervalMins As Integer = 60, Optional ByVal lOffset As Long = 0, Optional ByVal ExclusionList As String = "") As Long
        CheckFreeBusy = 0

        Dim Occurrences As List(Of AppointmentItem.AppointmentItemProps) = GetAppointmentOccurrencesForRange(Postoffice, Mailbox, StartDateRange, EndDateRange, lOffset)

        ' Find all appts in this range that have a busy free/busy status

        Dim SingleAppProps As AppointmentItem.AppointmentItemProps

        For Each SingleAppProps In Occurrences
            If SingleAppProps.BusyStatus = 1 Or SingleAppProps.BusyStatus = 3 Or SingleAppProps.BusyStatus = 2 Then
                If InStr(ExclusionList, SingleAppProps.ID) <= 0 Then
                    CheckFreeBusy = 1
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Build columns in the DataTable
    ''' </summary>
    ''' <param name="oTable"></param>
    ''' <remarks></remarks>
    Private Sub AddColumnsApptsTable(ByRef oTable As DataTable)
        oTable.Columns.Add("MessageID", GetType(String))
        oTable.Columns.Add("Subject", GetType(String))
        oTable.Columns.Add("StartDate", GetType(DateTime))
        oTable.Columns.Add("EndDate", GetType(DateTime))
        oTable.Columns.Add("ModifiedDate", GetType(Integer))
        oTable.Columns.Add("AllDayEvent", GetType(Boolean))
        oTable.Columns.Add("ReminderSet", GetType(Boolean))
        oTable.Columns.Add("ReminderMinutesBeforeStart", GetType(Integer))
        oTable.Columns.Add("Location", GetType(String))
    End Sub

    ''' <summary>
    ''' Returns a view over a new table holding one row per occurrence, added in the sorted order;
    ''' the view was created before the rows and still shows them.
    ''' </summary>
    Public Function GetAppointmentsByRange(ByVal Postoffice As String, ByVal Mailbox As String, ByVal StartDateRange As DateTime, ByVal EndDateRange As DateTime, Optional ByVal lOffset As Long = 0, Optional ByVal SortOrder As String = "") As DataView
        Dim dtAppts As New DataTable("Appointments")
        Call AddColumnsApptsTable(dtAppts)

        Dim dvAppts As New DataView(dtAppts)
        Dim Occurrences As List(Of AppointmentItem.AppointmentItemProps) = GetAppointmentOccurrencesForRange(Postoffice, Mailbox, StartDateRange, EndDateRange, lOffset)

        Dim SingleAppProps As AppointmentItem.AppointmentItemProps
        Dim drNewRow As DataRow

        For Each SingleAppProps In Occurrences
            drNewRow = dtAppts.NewRow()
            drNewRow("MessageID") = SingleAppProps.ID
            drNewRow("Subject") = SingleAppProps.Subject
            drNewRow("StartDate") = SingleAppProps.AppointmentStartDate
            drNewRow("EndDate") = SingleAppProps.AppointmentEndDate
            drNewRow("AllDayEvent") = SingleAppProps.AllDayEvent
            drNewRow("ReminderSet") = SingleAppProps.ReminderSet
            drNewRow("Location") = SingleAppProps.Location
            drNewRow("ReminderMinutesBeforeStart") = SingleAppProps.ReminderMinutesBeforeStart
            drNewRow("ModifiedDate") = SingleAppProps.ModifiedDate

            dtAppts.Rows.Add(drNewRow)
        Next

        Return dvAppts
    End Function

    ''' <summary>
    ''' Orders occurrences by start date and, for equal starts, by modified date.
    ''' </summary>
    Private Class AppointmentStartTimeComparer
        Implements IComparer(Of AppointmentItem.AppointmentItemProps)

        Function Compare(x As AppointmentItem.AppointmentItemProps, y As AppointmentItem.AppointmentItemProps) As Integer Implements System.Collections.Generic.IComparer(Of AppointmentItem.AppointmentItemProps).Compare
            Dim result = x.AppointmentStartDate.CompareTo(y.AppointmentStartDate)
            If result = 0 Then result = x.ModifiedDate.CompareTo(y.ModifiedDate)

            Return result
        End Function
    End Class
End Class
