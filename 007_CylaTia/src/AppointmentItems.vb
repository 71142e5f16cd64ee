' Wraps appointment access for one mailbox in two ways. The native wrappers copy the public fields
' into a fixed-layout structure, pass it by reference to MEAICP.DLL routines, and copy it back, so
' callers set the fields, call a method, then read the fields. The listing methods open a store
' folder and walk its items with FindFirstItem and FindNextItem. Each item is filtered against a
' day or a range window after its dates are shifted, then appended as a row to a DataTable whose
' schema AddColumnsMessagesTable defines. The Ex loader also parses each item's vCalendar text to
' correct time-zone bias, detect floating times and all-day events, add rows for modified
' occurrences and collect excluded days. Free/busy work and recurrence-field adjustment go to a
' FreeBusy instance or its shared members.
Imports PriraTo.DAVLIB
Imports CylaTia.Administration
Imports CylaTia.Appointments
Imports System.Runtime.InteropServices

''' <summary>
''' One instance carries one appointment key in its public fields, and GetAppointment,
''' FindFirstAppointment, FindNextAppointment and AddAppointment write their results back into those
''' same fields. Two callers sharing an instance at the same time would therefore overwrite each
''' other's input and output.
''' </summary>
Public Class AppointmentItems
    ''' <summary>
    ''' Sequential layout with inline fixed-length strings of 256, 256, 64 and 64 characters around
    ''' two Integers. The native routines read this exact field order and these sizes, so reordering
    ''' a field or changing a SizeConst breaks the marshaling. VBFixedString only matters for VB
    ''' file I/O; the marshaled sizes come from SizeConst.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Structure IAPPOINTMENTTYPE
        <MarshalAsAttribute(UnmanagedType.ByValTStr, SizeConst:=256), VBFixedString(256)> Public Mailbox As String
        <MarshalAsAttribute(UnmanagedType.ByValTStr, SizeConst:=256), VBFixedString(256)> Public Postoffice As String
        Public StartTime As Integer
        Public FinishTime As Integer
        <MarshalAsAttribute(UnmanagedType.ByValTStr, SizeConst:=64), VBFixedString(64)> Public MessageID As String
        <MarshalAsAttribute(UnmanagedType.ByValTStr, SizeConst:=64), VBFixedString(64)> Public Period As String
    End Structure
    ''' <summary>
    ''' These public fields mirror the structure. Each wrapper copies them in before its native
    ''' call, and several copy them back out afterwards.
    ''' </summary>
    Public Mailbox As String
    Public Postoffice As String
    ''' <summary>
    ''' ListAppointments replaces an empty value with "Calendar" and stores that back into this
    ''' field, so later calls see "Calendar" as well.
    ''' </summary>
    Public RelativeFolderPath As String = String.Empty
    Public MessageID As String
    Public FinishTime As Integer
    Public StartTime As Integer
    Public Period As String
    ''' <summary>
    ''' Host is read only by SetHost, which passes it unchanged to SetCurrentHost.
    ''' </summary>
    Public Host As String
    ''' <summary>
    ''' Only used to build log action names in ListAppointments, where UCase turns it into
    ''' "LIST_CALENDAR-...".
    ''' </summary>
    Private Const mTableName As String = "CALENDAR"
    ''' <summary>
    ''' 60 seconds times 10,000,000 ticks per second, using .NET's 100-nanosecond tick.
    ''' </summary>
    Private Const TicksPerMinute As Long = 600000000
    ''' <summary>
    ''' Each instance owns one FreeBusy object. CheckFreeBusy, GetFreeBusyMask and
    ''' GetAppointmentsByRange forward to it together with this instance's Postoffice and Mailbox.
    ''' </summary>
    Private oFreeBusy As New FreeBusy
    ''' <summary>
    ''' These values are compared against the CalendarView argument of the loaders. DAY selects the
    ''' single-day test, and WEEK, MONTH and YEAR share one range test. Any other value, including
    ''' the default -1, runs no test, so bCanAddRow keeps its initial True and every item becomes a
    ''' row.
    ''' </summary>
    Private Const CALENDAR_MODE_DAY As Integer = 7
    Private Const CALENDAR_MODE_WEEK As Integer = 5
    Private Const CALENDAR_MODE_MONTH As Integer = 3
    Private Const CALENDAR_MODE_YEAR As Integer = 1

    ''' <summary>
    ''' Each native routine takes the structure ByRef so the callee can both read and rewrite it.
    ''' The Integer it returns is handed back to the caller uninterpreted.
    ''' </summary>
    Private Declare Function AppointmentGet Lib "MEAICP.DLL" (ByRef lpAppointment As IAPPOINTMENTTYPE) As Integer
    Private Declare Function AppointmentFindFirst Lib "MEAICP.DLL" (ByRef lpAppointment As IAPPOINTMENTTYPE) As Integer
    Private Declare Function AppointmentFindNext Lib "MEAICP.DLL" (ByRef lpAppointment As IAPPOINTMENTTYPE) As Integer
    Private Declare Function AppointmentAdd Lib "MEAICP.DLL" (ByRef lpAppointment As IAPPOINTMENTTYPE) As Integer
    Private Declare Function AppointmentEdit Lib "MEAICP.DLL" (ByRef TargetAppointment As IAPPOINTMENTTYPE, ByRef NewAppointment As IAPPOINTMENTTYPE) As Integer
    Private Declare Function AppointmentRemove Lib "MEAICP.DLL" (ByRef lpAppointment As IAPPOINTMENTTYPE) As Integer
    ''' <summary>
    ''' A Declare without a charset modifier marshals strings as Ansi, so Host is passed as an Ansi
    ''' string.
    ''' </summary>
    Private Declare Function SetCurrentHost Lib "MEAICP.DLL" (ByVal CurrentHost As String) As Integer

    ''' <summary>
    ''' Returns the native result code unchanged; the class itself does not check it.
    ''' </summary>
    Public Function SetHost() As Integer
        Dim lResult As Integer
        lResult = SetCurrentHost(Host)
        Return lResult
    End Function

    ''' <summary>
    ''' Sends all six fields and reads all six back. The copy back runs whatever lResult is, so
    ''' after a non-success code the fields hold whatever the structure contains at that point.
    ''' </summary>
    Public Function GetAppointment() As Integer
        Dim lResult As Integer
        Dim lpiAppointment As IAPPOINTMENTTYPE

        lpiAppointment.Mailbox = CString(Mailbox)
        lpiAppointment.Postoffice = CString(Postoffice)
        lpiAppointment.MessageID = CString(MessageID)
        lpiAppointment.StartTime = StartTime
        lpiAppointment.FinishTime = FinishTime
        lpiAppointment.Period = CString(Period)
        lResult = AppointmentGet(lpiAppointment)
        Mailbox = NonCString(lpiAppointment.Mailbox)
        Postoffice = NonCString(lpiAppointment.Postoffice)
        MessageID = NonCString(lpiAppointment.MessageID)
        StartTime = lpiAppointment.StartTime
        FinishTime = lpiAppointment.FinishTime
        Period = NonCString(lpiAppointment.Period)
        GetAppointment = lResult
    End Function

    ''' <summary>
    ''' The fields are the search key on input and the first match on output. FindNextAppointment
    ''' sends the fields as they stand, which after this call are the values returned here, so the
    ''' two are meant to be called in that order on the same instance.
    ''' </summary>
    Public Function FindFirstAppointment() As Integer
        Dim lResult As Integer
        Dim lpiAppointment As IAPPOINTMENTTYPE

        lpiAppointment.Postoffice = CString(Postoffice)
        lpiAppointment.Mailbox = CString(Mailbox)
        lpiAppointment.StartTime = StartTime
        lpiAppointment.FinishTime = FinishTime
        lpiAppointment.MessageID = CString(MessageID)
        lpiAppointment.Period = CString(Period)
        lResult = AppointmentFindFirst(lpiAppointment)
        Mailbox = NonCString(lpiAppointment.Mailbox)
        Period = NonCString(lpiAppointment.Period)
        FinishTime = lpiAppointment.FinishTime
        Postoffice = NonCString(lpiAppointment.Postoffice)
        MessageID = NonCString(lpiAppointment.MessageID)
        StartTime = lpiAppointment.StartTime
        Return lResult

    End Function

    ''' <summary>
    ''' Same round trip as FindFirstAppointment. The fields sent are the previous result, and the
    ''' fields returned become the input for the next call.
    ''' </summary>
    Public Function FindNextAppointment() As Integer
        Dim lResult As Integer
        Dim lpiAppointment As IAPPOINTMENTTYPE

        lpiAppointment.Mailbox = CString(Mailbox)
        lpiAppointment.Period = CString(Period)
        lpiAppointment.FinishTime = FinishTime
        lpiAppointment.Postoffice = CString(Postoffice)
        lpiAppointment.MessageID = CString(MessageID)
        lpiAppointment.StartTime = StartTime
        lResult = AppointmentFindNext(lpiAppointment)
        Mailbox = NonCString(lpiAppointment.Mailbox)
        Period = NonCString(lpiAppointment.Period)
        FinishTime = lpiAppointment.FinishTime
        Postoffice = NonCString(lpiAppointment.Postoffice)
        MessageID = NonCString(lpiAppointment.MessageID)
        StartTime = lpiAppointment.StartTime
        Return lResult
    End Function

    ''' <summary>
    ''' Copies the structure back after the add, so any value the native side writes into it during
    ''' the add becomes visible in the fields.
    ''' </summary>
    Public Function AddAppointment() As Integer
        Dim lResult As Integer
        Dim lpiAppointment As IAPPOINTMENTTYPE
        lpiAppointment.Mailbox = CString(Mailbox)
        lpiAppointment.Period = CString(Period)
        lpiAppointment.FinishTime = FinishTime
        lpiAppointment.Postoffice = CString(Postoffice)
        lpiAppointment.MessageID = CString(MessageID)
        lpiAppointment.StartTime = StartTime
        lResult = AppointmentAdd(lpiAppointment)
        Mailbox = NonCString(lpiAppointment.Mailbox)
        Period = NonCString(lpiAppointment.Period)
        FinishTime = lpiAppointment.FinishTime
        Postoffice = NonCString(lpiAppointment.Postoffice)
        MessageID = NonCString(lpiAppointment.MessageID)
        StartTime = lpiAppointment.StartTime
        Return lResult
    End Function

    ''' <summary>
    ''' Input only: the structure is not copied back, so the fields keep the values they were sent
    ''' with.
    ''' </summary>
    Public Function RemoveAppointment() As Integer
        Dim lResult As Integer
        Dim lpiAppointment As IAPPOINTMENTTYPE

        lpiAppointment.Mailbox = CString(Mailbox)
        lpiAppointment.Period = CString(Period)
        lpiAppointment.FinishTime = FinishTime
        lpiAppointment.Postoffice = CString(Postoffice)
        lpiAppointment.MessageID = CString(MessageID)
        lpiAppointment.StartTime = StartTime
        lResult = AppointmentRemove(lpiAppointment)
        Return lResult
    End Function

    ''' <summary>
    ''' The current fields identify the appointment to change, and the New* parameters form the
    ''' replacement. The instance fields are not updated afterwards; a caller that keeps working
    ''' with the edited appointment must assign the new values to the fields itself.
    ''' </summary>
    Public Function EditAppointment(ByVal NewPostoffice As String, ByVal NewMailbox As String, ByVal NewMessageID As String, ByVal NewStartTime As Integer, _
        ByVal NewFinishTime As Integer, ByVal NewPeriod As String) As Integer
        Dim lpiAppointment As IAPPOINTMENTTYPE
        Dim lpiNewAppointment As IAPPOINTMENTTYPE
        Dim lResult As Integer

        lpiAppointment.Mailbox = CString(Mailbox)
        lpiAppointment.Period = CString(Period)
        lpiAppointment.FinishTime = FinishTime
        lpiAppointment.Postoffice = CString(Postoffice)
        lpiAppointment.MessageID = CString(MessageID)
        lpiAppointment.StartTime = StartTime
        lpiNewAppointment.Mailbox = CString(NewMailbox)
        lpiNewAppointment.Period = CString(NewPeriod)
        lpiNewAppointment.FinishTime = NewFinishTime
        lpiNewAppointment.Postoffice = CString(NewPostoffice)
        lpiNewAppointment.MessageID = CString(NewMessageID)
        lpiNewAppointment.StartTime = NewStartTime
        lResult = AppointmentEdit(lpiAppointment, lpiNewAppointment)
        Return lResult

    End Function


    ''' <summary>
    ''' Defines the 28 columns every row builder in this class writes to, so a column name used in a
    ''' builder must exist here. Calling this twice on the same table throws, because
    ''' DataColumnCollection.Add rejects duplicate names.
    ''' </summary>
    Public Sub AddColumnsMessagesTable(ByRef oTable As DataTable)
        oTable.Columns.Add("MessageID", GetType(String))
        oTable.Columns.Add("Subject", GetType(String))
        oTable.Columns.Add("Location", GetType(String))
        oTable.Columns.Add("StartDate", GetType(Date))
        oTable.Columns.Add("EndDate", GetType(Date))
        oTable.Columns.Add("IsFloatingTime", GetType(Boolean))
        oTable.Columns.Add("AllDayEvent", GetType(Boolean))
        oTable.Columns.Add("Sensitivity", GetType(Integer))
        oTable.Columns.Add("Categories", GetType(String))
        oTable.Columns.Add("Body", GetType(String))
        ' ModifiedDate is typed String, so the fallbacks that assign Now or a count of seconds are
        ' stored as text.
        oTable.Columns.Add("ModifiedDate", GetType(String))
        oTable.Columns.Add("IsRecurring", GetType(Integer))
        oTable.Columns.Add("Occurrences", GetType(Integer))
        oTable.Columns.Add("RecurrenceType", GetType(Integer))
        oTable.Columns.Add("RecurrenceState", GetType(Integer))
        oTable.Columns.Add("RecurrenceInstance", GetType(Integer))
        oTable.Columns.Add("RecurrenceInterval", GetType(Integer))
        oTable.Columns.Add("NoEndDate", GetType(Integer))
        oTable.Columns.Add("PatternStartDate", GetType(Date))
        oTable.Columns.Add("PatternEndDate", GetType(Date))
        oTable.Columns.Add("RecurrenceDayOfMonth", GetType(Integer))
        oTable.Columns.Add("RecurrenceDayOfWeekMask", GetType(Integer))
        oTable.Columns.Add("RecurrenceMonthOfYear", GetType(Integer))
        oTable.Columns.Add("ReminderSet", GetType(Boolean))
        oTable.Columns.Add("ReminderMinutesBeforeStart", GetType(Integer))
        oTable.Columns.Add("ResourceID", GetType(String))
        oTable.Columns.Add("X-EPOCAGENDAENTRYTYPE", GetType(String))
        oTable.Columns.Add("Class", GetType(String))
    End Sub

    ''' <summary>
    ''' Creates a fresh StoreItem on every call, sets its MessageClass, and reads the named property
    ''' with an empty first argument. The text is passed through EncodeJSSafeString before it is
    ''' returned. An exception from GetProperty propagates to the caller.
    ''' </summary>
    Public Function GetPropertyForDataRow(ByVal sPropName As String, ByVal MessageClass As Long) As String
        Dim oSi As New StoreItem
        oSi.MessageClass = MessageClass
        Dim Result As String = oSi.GetProperty("", sPropName)
        Return PriraTo.TransferEncoding.EncodeJSSafeString(Result)
    End Function

    ''' <summary>
    ''' Same as the overload above, but with MessageClass fixed at 2, the type both loaders use when
    ''' they open non-type-5 folders.
    ''' </summary>
    Public Function GetPropertyForDataRow(ByVal sPropName As String) As String
        Dim oSi As New StoreItem
        oSi.MessageClass = 2
        Dim Result As String = oSi.GetProperty("", sPropName)
        Return PriraTo.TransferEncoding.EncodeJSSafeString(Result)
    End Function

    ''' <summary>
    ''' Public entry point for giving a caller's table the same schema the loaders fill.
    ''' </summary>
    Public Sub CalendarData_Init(ByRef odt As DataTable)
        AddColumnsMessagesTable(odt)
    End Sub
    ''' <summary>
    ''' Builds one row for the StoreType 5 paths of both loaders. The local names do not follow
    ''' their roles: ApptStartDate holds the view date, ApptEndDate the item start, and
    ''' PatternEndDate the item end, all shifted by lOffset. In range views ApptStartDate is then
    ''' reused for the range start and PatternStartDate for the range end. Any exception that
    ''' escapes leaves this method and lands in the caller's outer Try, which ends the whole walk.
    ''' </summary>
    Public Sub FillAppointmentDVRow(ByVal oStoreItem As StoreItem, ByRef dtTasks As DataTable, ByVal FetchMode As Long, ByVal CalendarView As Long, ByVal CurrentDate As Date, _
                            ByVal lOffset As Long, ByVal StartMonthDate As Date, ByVal EndMonthDate As Date)
        Dim StartDate As Date
        Dim EndDate As Date
        Dim bCanAddRow As Boolean = True
        Dim bInvalidRowAdd As Boolean = False
        Dim DR As DataRow
        Dim ApptStartDate As Date
        Dim ApptEndDate As Date
        Dim PatternStartDate As Date
        Dim PatternEndDate As Date

        ' If a read fails, the date keeps the default Date value, midnight of year 1. If only the
        ' second read fails, only EndDate stays at that default.
        Try
            StartDate = oStoreItem.GetProperty("", "PR_START_DATE")
            EndDate = oStoreItem.GetProperty("", "PR_END_DATE")
        Catch ex As Exception
        End Try

        Dim IsRecurring As String = ""

        Try
            IsRecurring = oStoreItem.GetProperty("", "PR_BNP_IsRecurring")
        Catch ex As Exception
        End Try
        ' An empty flag is treated as "0". The CLng calls below still need the text to be numeric.
        If IsRecurring.Length <= 0 Then
            IsRecurring = "0"
        End If
        ' ApptStartDate is the view date here, not an appointment date; all three values are
        ' shifted by the caller's lOffset.
        ApptStartDate = ApplyTimeZoneOffsetToDate(CurrentDate, "", lOffset)
        ApptEndDate = ApplyTimeZoneOffsetToDate(StartDate, "", lOffset)
        PatternEndDate = ApplyTimeZoneOffsetToDate(EndDate, "", lOffset)

        If CalendarView = CALENDAR_MODE_DAY Then
            ' Day view keeps the row if the item is recurring, or if DateDiff finds zero day
            ' boundaries between the item start and the view date. Because DateDiff counts day
            ' boundaries, 23:30 against 00:10 of the next day counts as 1, not 0.
            bCanAddRow = CLng(IsRecurring) <> 0 Or DateDiff(DateInterval.Day, ApptEndDate, ApptStartDate) = 0
            If Not bCanAddRow Then
                ' Also keeps the row when the view date lies strictly between the item's start and
                ' end. A three-day item viewed on its middle day passes this test.
                bCanAddRow = ApptStartDate > ApptEndDate And ApptStartDate < PatternEndDate
            End If
        End If

        If CalendarView = CALENDAR_MODE_WEEK Or CalendarView = CALENDAR_MODE_MONTH Or CalendarView = CALENDAR_MODE_YEAR Then

            ' Range views replace the view date with the shifted range start, and reuse
            ' PatternStartDate for the shifted range end.
            ApptStartDate = ApplyTimeZoneOffsetToDate(StartMonthDate, "", lOffset)
            PatternStartDate = ApplyTimeZoneOffsetToDate(EndMonthDate, "", lOffset)

            ' Keeps the row if the item is recurring, or if the item start lies strictly inside
            ' the range. A start exactly on either bound fails this test.
            bCanAddRow = CLng(IsRecurring) <> 0 Or (ApptEndDate > ApptStartDate And ApptEndDate < PatternStartDate)

            If Not bCanAddRow Then
                ' Otherwise keeps the row if the item end lies strictly inside the range.
                bCanAddRow = PatternEndDate > ApptStartDate And PatternEndDate < PatternStartDate
                If Not bCanAddRow Then
                    ' Otherwise keeps the row if the range start lies inside the item, which
                    ' covers an item that starts before the range and ends after it.
                    bCanAddRow = ApptStartDate > ApptEndDate And ApptStartDate < PatternEndDate
                End If
            End If

        End If

        bInvalidRowAdd = False

        If bCanAddRow Then

            ' NewRow only creates a detached row. Nothing reaches the table until Rows.Add, so a
            ' row abandoned midway leaves no trace.
            DR = dtTasks.NewRow
            ' MessageID and Subject are read without a local Try. A failure here leaves the method
            ' and ends the caller's walk.
            DR.Item("MessageID") = GetPropertyForDataRow("ME_ITEM_ID", oStoreItem.MessageClass)
            DR.Item("Subject") = GetPropertyForDataRow("PR_SUBJECT", oStoreItem.MessageClass)
            Try
                DR.Item("Location") = GetPropertyForDataRow("PR_LOCATION", oStoreItem.MessageClass)
            Catch ex As Exception
                DR.Item("Location") = ""
            End Try


            ' If the date assignment fails, the row is marked invalid and is never added.
            Try
                DR.Item("StartDate") = StartDate
                DR.Item("EndDate") = EndDate
            Catch ex As Exception
                bInvalidRowAdd = True
            End Try

            If bInvalidRowAdd = False Then

                Try
                    ' This path does not pre-fill the row, so a failed read leaves the column
                    ' DBNull.
                    DR.Item("Sensitivity") = CLng(oStoreItem.GetProperty("", "PR_SENSITIVITY"))
                Catch ex As Exception
                End Try

                Try
                    DR.Item("AllDayEvent") = oStoreItem.GetProperty("", "PR_BNP_AllDayEvent")
                Catch ex As Exception
                End Try

                ' Only FetchMode 0 loads the body text; any other mode leaves Body empty.
                If FetchMode = 0 Then

                    Try
                        DR.Item("Body") = oStoreItem.GetProperty("", "PR_BODY")
                    Catch ex As Exception
                    End Try

                End If

                Try
                    DR.Item("ModifiedDate") = GetPropertyForDataRow("ME_ITEM_MODIFIEDDATE", oStoreItem.MessageClass)
                Catch ex As Exception
                End Try
                Try
                    DR.Item("ReminderSet") = oStoreItem.GetProperty("", "PR_BNP_ReminderSet")
                    DR.Item("ReminderMinutesBeforeStart") = oStoreItem.GetProperty("", "PR_BNP_ReminderMinutesBeforeStart")
                Catch ex As Exception
                End Try

                Dim lRecurrenceInterval As Integer = 0
                Dim lRecurrenceType As Integer = 0
                DR.Item("IsRecurring") = CLng(IsRecurring)

                ' Recurrence columns are filled only for recurring items. Non-recurring rows keep
                ' DBNull in them.
                If DR.Item("IsRecurring") <> 0 Then

                    ' Occurrences, RecurrenceType and NoEndDate are read without their own Try, so
                    ' a failure on any of them ends the caller's walk.
                    DR.Item("Occurrences") = oStoreItem.GetProperty("", "PR_BNP_Occurrences")
                    lRecurrenceType = oStoreItem.GetProperty("", "PR_BNP_RecurrenceType")
                    DR.Item("RecurrenceType") = lRecurrenceType
                    Try
                        DR.Item("RecurrenceState") = oStoreItem.GetProperty("", "PR_BNP_RecurrenceState")
                    Catch ex As Exception
                    End Try
                    Try
                        DR.Item("RecurrenceInstance") = oStoreItem.GetProperty("", "PR_BNP_RecurrenceInstance")
                    Catch ex As Exception
                    End Try
                    Try
                        lRecurrenceInterval = oStoreItem.GetProperty("", "PR_BNP_RecurrenceInterval")
                        ' For recurrence type 0 the interval is raised to at least 1: a stored 0
                        ' becomes 1, and 3 stays 3. Other types keep the raw value, and a failed
                        ' read gives 0.
                        If lRecurrenceType = 0 Then
                            lRecurrenceInterval = Math.Max(lRecurrenceInterval, 1)
                        End If
                    Catch ex As Exception
                        lRecurrenceInterval = 0
                    End Try
                    DR.Item("RecurrenceInterval") = lRecurrenceInterval
                    DR.Item("NoEndDate") = oStoreItem.GetProperty("", "PR_BNP_NoEndDate")
                    Try
                        DR.Item("PatternStartDate") = oStoreItem.GetProperty("", "PR_BNP_PatternStartDate")
                    Catch ex As Exception
                    End Try
                    Try
                        DR.Item("PatternEndDate") = oStoreItem.GetProperty("", "PR_BNP_PatternEndDate")
                    Catch ex As Exception
                    End Try
                    Dim lRecurrenceDayOfMonth As Long = oStoreItem.GetProperty("", "PR_BNP_RecurrenceDayOfMonth")
                    ' The day of month is adjusted against the item start with the negated offset,
                    ' the opposite direction from the display shift above, through
                    ' FreeBusy.AdjustRecurrenceDayOfMonth.
                    DR.Item("RecurrenceDayOfMonth") = AdjustRecurrenceDayOfMonth(lRecurrenceDayOfMonth, StartDate, -lOffset)
                    Try
                        DR.Item("RecurrenceDayOfWeekMask") = AdjustDOWMask(oStoreItem.GetProperty("", "PR_BNP_RecurrenceDayOfWeekMask"), StartDate, -lOffset)
                    Catch ex As Exception
                    End Try

                    Try
                        ' If AllDayEvent was never set, it is DBNull here. Converting it to
                        ' Boolean throws, and the Try swallows that, leaving RecurrenceMonthOfYear
                        ' unset. All-day items keep the raw month, while timed items are adjusted
                        ' like the day of month.
                        If DR.Item("AllDayEvent") Then
                            DR.Item("RecurrenceMonthOfYear") = oStoreItem.GetProperty("", "PR_BNP_RecurrenceMonthOfYear")
                        Else
                            DR.Item("RecurrenceMonthOfYear") = AdjustRecurrenceMonthOfYear(CLng(oStoreItem.GetProperty("", "PR_BNP_RecurrenceMonthOfYear")), lRecurrenceDayOfMonth, StartDate, -lOffset)
                        End If
                    Catch ex As Exception
                    End Try

                End If

                dtTasks.Rows.Add(DR)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Pre-fills every row so that a later failed read leaves a defined value instead of DBNull.
    ''' The date columns get Now, so an item whose date reads fail shows the current time.
    ''' Categories and ResourceID are not set here and stay DBNull until the caller writes them.
    ''' </summary>
    Private Sub SetBlankAppointmentDataRow(ByRef oDR As DataRow)
        oDR.Item("MessageID") = ""
        oDR.Item("Subject") = ""
        oDR.Item("Location") = ""
        oDR.Item("StartDate") = Now
        oDR.Item("EndDate") = Now
        oDR.Item("AllDayEvent") = False
        oDR.Item("Sensitivity") = 0
        oDR.Item("Body") = ""
        oDR.Item("ModifiedDate") = 0
        oDR.Item("IsRecurring") = 0
        oDR.Item("Occurrences") = 0
        oDR.Item("RecurrenceType") = 0
        oDR.Item("RecurrenceState") = 0
        oDR.Item("RecurrenceInstance") = 0
        oDR.Item("RecurrenceInterval") = 0
        oDR.Item("NoEndDate") = 0
        oDR.Item("PatternStartDate") = Now
        oDR.Item("PatternEndDate") = Now
        oDR.Item("RecurrenceDayOfMonth") = 0
        oDR.Item("RecurrenceDayOfWeekMask") = 0
        oDR.Item("RecurrenceMonthOfYear") = 0
        oDR.Item("ReminderSet") = False
        oDR.Item("ReminderMinutesBeforeStart") = 0
        oDR.Item("X-EPOCAGENDAENTRYTYPE") = ""
        oDR.Item("Class") = ""
        ' The column lookup falls back to case-insensitive matching, so this writes to the
        ' ModifiedDate column again and leaves it holding empty text instead of 0.
        oDR.Item("MODIFIEDDATE") = ""
        oDR.Item("IsFloatingTime") = False

    End Sub

    ''' <summary>
    ''' Builds a new table named "Tasks" and returns a DataView over it. It returns Nothing when the
    ''' folder does not open or when an exception escapes the walk.
    ''' </summary>
    Private Function LoadAppointmentsDVFromProvider(ByRef oDV As DataView, ByRef oMEAOSP As StoreFolders, Optional ByVal FetchMode As Long = 0, Optional ByVal CalendarView As Long = -1, Optional ByVal CurrentDate As Date = #1/1/1970#, Optional ByVal lOffset As Long = 0, Optional ByVal StartMonthDate As Date = #1/1/1970#, Optional ByVal EndMonthDate As Date = #1/1/1970#, Optional ByVal RelativeFolderPath As String = "Calendar", Optional StoreType As Long = 1) As DataView

        Dim lRval As Long
        Dim oDT As New DataTable("Tasks")
        AddColumnsMessagesTable(oDT)
        Dim StartDate As Date
        Dim EndDate As Date
        Dim ViewStartDate As Date
        Dim ViewEndDate As Date
        Dim ApptStartDate As Date
        Dim ApptEndDate As Date
        Dim oDR As DataRow
        Dim bAddError As Boolean

        Dim oDVTasks As DataView
        Dim oSi As New StoreItem
        ' The item reader is given the caller's StoreType. ListAppointments passes 2, which
        ' matches the type the non-5 branch opens the folder with.
        oSi.MessageClass = StoreType

        ' For type 5, each item is handled by FillAppointmentDVRow.
        If StoreType = 5 Then

            ' A nonzero result from StoreFolder_Open is treated as success; 0 skips the listing
            ' and the method returns Nothing.
            lRval = StoreLibrary.StoreFolder_Open(Postoffice, Mailbox, RelativeFolderPath, StoreType, 1)

            If lRval <> 0 Then
                Try
                    ' FindFirstItem returning 1 means an item is present. Do...Loop While runs the
                    ' body for that first item before FindNextItem is tried.
                    If (StoreLibrary.StoreFolder_FindFirstItem = 1) Then
                        Do
                            FillAppointmentDVRow(oSi, oDT, FetchMode, CalendarView, CurrentDate, lOffset, StartMonthDate, EndMonthDate)
                        Loop While (StoreLibrary.StoreFolder_FindNextItem = 1)
                    End If
                    ' FindClose runs before Close, and both run only when the walk finishes
                    ' without an exception.
                    lRval = StoreLibrary.StoreFolder_FindClose
                    lRval = StoreLibrary.StoreFolder_Close
                    oDVTasks = New DataView(oDT)
                    Return oDVTasks
                Catch ex As Exception
                End Try
            End If

        Else

            ' This branch always opens the folder as type 2, whatever StoreType was passed.
            lRval = StoreLibrary.StoreFolder_Open(Postoffice, Mailbox, RelativeFolderPath, 2, 1)

            If lRval <> 0 Then

                Try

                    bAddError = False

                    If (StoreLibrary.StoreFolder_FindFirstItem = 1) Then
                        Do
                            ' Reset for every item, so a previous item's decision cannot carry
                            ' over.
                            Dim bCanAddRow As Boolean = True

                            ' StartDate and EndDate are declared outside the loop. If a read
                            ' fails, they keep the previous item's values rather than a default.
                            Try
                                StartDate = oSi.GetProperty("", "PR_START_DATE")
                                EndDate = oSi.GetProperty("", "PR_END_DATE")
                            Catch ex As Exception
                            End Try

                            Dim IsRecurring As String = ""

                            Try
                                IsRecurring = oSi.GetProperty("", "PR_BNP_IsRecurring")
                            Catch ex As Exception
                            End Try
                            If IsRecurring.Length <= 0 Then
                                IsRecurring = "0"
                            End If
                            ' In this loader the names match their roles: the view date, the item
                            ' start and the item end, each shifted by lOffset.
                            ViewStartDate = ApplyTimeZoneOffsetToDate(CurrentDate, "", lOffset)
                            ApptStartDate = ApplyTimeZoneOffsetToDate(StartDate, "", lOffset)
                            ApptEndDate = ApplyTimeZoneOffsetToDate(EndDate, "", lOffset)
                            If CalendarView = CALENDAR_MODE_DAY Then
                                ' Same day test as FillAppointmentDVRow, except the recurring
                                ' check uses the item start: keep recurring items and items
                                ' starting on the view's calendar day.
                                bCanAddRow = CLng(IsRecurring) <> 0 Or DateDiff(DateInterval.Day, ApptStartDate, ViewStartDate) = 0
                                If Not bCanAddRow Then
                                    bCanAddRow = ViewStartDate > ApptStartDate And ViewStartDate < ApptEndDate
                                End If

                                ' Additional day-view rule: also keep any item whose shifted start
                                ' lies strictly between StartMonthDate and EndMonthDate, which are
                                ' compared unshifted. With both left at their 1970 default, that
                                ' range is empty and the rule never fires.
                                If (Not bCanAddRow) And (ApptStartDate > StartMonthDate And ApptStartDate < EndMonthDate) Then
                                    bCanAddRow = True
                                End If

                            End If
                            If CalendarView = CALENDAR_MODE_MONTH Or CalendarView = CALENDAR_MODE_WEEK Or CalendarView = CALENDAR_MODE_YEAR Then

                                ' The range bounds are shifted by lOffset, the same shift the item
                                ' dates received.
                                ViewStartDate = ApplyTimeZoneOffsetToDate(StartMonthDate, "", lOffset)
                                ViewEndDate = ApplyTimeZoneOffsetToDate(EndMonthDate, "", lOffset)

                                ' The same three range tests as in FillAppointmentDVRow: the start
                                ' is inside the range, else the end is inside, else the item spans
                                ' the range start.
                                bCanAddRow = CLng(IsRecurring) <> 0 Or (ApptStartDate > ViewStartDate And ApptStartDate < ViewEndDate)

                                If Not bCanAddRow Then
                                    bCanAddRow = ApptEndDate > ViewStartDate And ApptEndDate < ViewEndDate
                                    If Not bCanAddRow Then
                                        bCanAddRow = ViewStartDate > ApptStartDate And ViewStartDate < ApptEndDate
                                    End If
                                End If

                            End If

                            bAddError = False
                            If bCanAddRow Then

                                oDR = oDT.NewRow
                                ' From here on, any failed read below leaves the default written
                                ' here.
                                SetBlankAppointmentDataRow(oDR)

                                Try
                                    ' A failed id read stores the marker "BAD" instead of dropping
                                    ' the row.
                                    oDR.Item("MessageID") = GetPropertyForDataRow("ME_ITEM_ID")
                                Catch ex As Exception
                                    oDR.Item("MessageID") = "BAD"
                                End Try
                                Try
                                    oDR.Item("Subject") = GetPropertyForDataRow("PR_SUBJECT")
                                Catch ex As Exception
                                    oDR.Item("Subject") = ""
                                End Try
                                Try
                                    oDR.Item("Location") = GetPropertyForDataRow("PR_LOCATION")
                                Catch ex As Exception
                                    oDR.Item("Location") = ""
                                End Try

                                ' If the date assignment fails, bAddError drops the row.
                                Try
                                    oDR.Item("StartDate") = StartDate
                                    oDR.Item("EndDate") = EndDate
                                Catch ex As Exception
                                    bAddError = True
                                End Try

                                If Not bAddError Then
                                    Try
                                        ' The property name is the column name with the PR_BNP_
                                        ' prefix added.
                                        oDR.Item("X-EPOCAGENDAENTRYTYPE") = oSi.GetProperty("", "PR_BNP_X-EPOCAGENDAENTRYTYPE")
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        oDR.Item("Sensitivity") = CLng(oSi.GetProperty("", "PR_SENSITIVITY"))
                                    Catch ex As Exception
                                        oDR.Item("Sensitivity") = 0
                                    End Try

                                    ' The outer Try also swallows a failure of the fallback
                                    ' assignment inside the inner Catch. That fallback stores 0,
                                    ' which the String column keeps as "0".
                                    Try
                                        Try
                                            oDR.Item("Categories") = oSi.GetProperty("", "PR_CATEGORIES")
                                        Catch ex As Exception
                                            oDR.Item("Categories") = 0
                                        End Try
                                    Catch ex As Exception
                                    End Try

                                    Try
                                        oDR.Item("AllDayEvent") = oSi.GetProperty("", "PR_BNP_AllDayEvent")
                                    Catch ex As Exception
                                        oDR.Item("AllDayEvent") = False
                                    End Try
                                    If FetchMode = 0 Then
                                        Try
                                            oDR.Item("Body") = oSi.GetProperty("", "PR_BODY")
                                        Catch ex As Exception
                                            oDR.Item("Body") = ""
                                        End Try
                                    End If

                                    Try
                                        oDR.Item("ModifiedDate") = GetPropertyForDataRow("ME_ITEM_MODIFIEDDATE")
                                    Catch ex As Exception
                                        ' If the stamp cannot be read, the current time is stored
                                        ' as text.
                                        oDR.Item("ModifiedDate") = Now
                                    End Try
                                    Try
                                        oDR.Item("ReminderSet") = oSi.GetProperty("", "PR_BNP_ReminderSet")
                                        oDR.Item("ReminderMinutesBeforeStart") = oSi.GetProperty("", "PR_BNP_ReminderMinutesBeforeStart")
                                    Catch ex As Exception
                                        oDR.Item("ReminderSet") = False
                                        oDR.Item("ReminderMinutesBeforeStart") = 0
                                    End Try
                                    oDR.Item("IsRecurring") = CLng(IsRecurring)
                                    If oDR.Item("IsRecurring") <> 0 Then
                                        ' Occurrences, RecurrenceType, NoEndDate and the day of
                                        ' month are read without a local Try. A failure jumps to
                                        ' the outer Catch, which discards every row collected so
                                        ' far and returns Nothing.
                                        oDR.Item("Occurrences") = oSi.GetProperty("", "PR_BNP_Occurrences")
                                        Dim lRecurrenceDayOfMonth As Long
                                        Dim lRecurrenceInterval As Integer
                                        Dim lRecurrenceType As Integer = 0
                                        lRecurrenceType = oSi.GetProperty("", "PR_BNP_RecurrenceType")
                                        oDR.Item("RecurrenceType") = lRecurrenceType

                                        Try
                                            oDR.Item("RecurrenceState") = oSi.GetProperty("", "PR_BNP_RecurrenceState")
                                        Catch ex As Exception
                                        End Try
                                        Try
                                            oDR.Item("RecurrenceInstance") = oSi.GetProperty("", "PR_BNP_RecurrenceInstance")
                                        Catch ex As Exception
                                        End Try
                                        lRecurrenceInterval = 0
                                        Try
                                            lRecurrenceInterval = oSi.GetProperty("", "PR_BNP_RecurrenceInterval")
                                            If lRecurrenceType = 0 Then
                                                ' Interval clamp: type 0 gets at least 1, for
                                                ' example a stored 0 becomes 1. A failed read gives
                                                ' 0.
                                                lRecurrenceInterval = Math.Max(lRecurrenceInterval, 1)
                                            End If
                                        Catch ex As Exception
                                            lRecurrenceInterval = 0
                                        End Try
                                        oDR.Item("RecurrenceInterval") = lRecurrenceInterval
                                        oDR.Item("NoEndDate") = oSi.GetProperty("", "PR_BNP_NoEndDate")
                                        Try
                                            oDR.Item("PatternStartDate") = oSi.GetProperty("", "PR_BNP_PatternStartDate")
                                        Catch ex As Exception
                                        End Try
                                        Try
                                            oDR.Item("PatternEndDate") = oSi.GetProperty("", "PR_BNP_PatternEndDate")
                                        Catch ex As Exception
                                        End Try
                                        lRecurrenceDayOfMonth = oSi.GetProperty("", "PR_BNP_RecurrenceDayOfMonth")
                                        oDR.Item("RecurrenceDayOfMonth") = AdjustRecurrenceDayOfMonth(lRecurrenceDayOfMonth, StartDate, -lOffset)
                                        Try
                                            oDR.Item("RecurrenceDayOfWeekMask") = AdjustDOWMask(oSi.GetProperty("", "PR_BNP_RecurrenceDayOfWeekMask"), StartDate, -lOffset)
                                        Catch ex As Exception
                                        End Try

                                        Try
                                            ' Unlike FillAppointmentDVRow, AllDayEvent is never
                                            ' DBNull here because of the blank row and the
                                            ' fallback False. So all-day items always keep the raw
                                            ' month and timed items are adjusted.
                                            If oDR.Item("AllDayEvent") Then
                                                oDR.Item("RecurrenceMonthOfYear") = oSi.GetProperty("", "PR_BNP_RecurrenceMonthOfYear")
                                            Else
                                                oDR.Item("RecurrenceMonthOfYear") = AdjustRecurrenceMonthOfYear(CLng(oSi.GetProperty("", "PR_BNP_RecurrenceMonthOfYear")), lRecurrenceDayOfMonth, StartDate, -lOffset)
                                            End If
                                        Catch ex As Exception
                                        End Try

                                    End If
                                    Try
                                        ' A row that the table refuses is reported on the console
                                        ' and skipped, and the walk continues with the next item.
                                        oDT.Rows.Add(oDR)
                                    Catch ex As Exception
                                        Console.WriteLine("Problem with Data Row")
                                    End Try

                                End If
                            End If


                        Loop While (StoreLibrary.StoreFolder_FindNextItem = 1)
                    End If
                    lRval = StoreLibrary.StoreFolder_FindClose
                    lRval = StoreLibrary.StoreFolder_Close
                    oDVTasks = New DataView(oDT)
                    Return oDVTasks
                Catch ex As Exception
                    ' Reaching this Catch means the Return above did not run, so execution falls
                    ' through to Return Nothing.
                    Console.WriteLine("Invalid Item In DataSet")
                End Try
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns True only when the start is exactly midnight (hours, minutes and seconds zero;
    ''' milliseconds are ignored) and the duration is exactly 86,400 or 86,399 seconds. Examples:
    ''' 00:00 to the next 00:00 gives True, 00:00 to 23:59:59 gives True, 00:00 to 23:59:00 gives
    ''' False, and any two-day span gives False.
    ''' </summary>
    Public Shared Function AppointmentDatesSuggestAllDayEvent(ByVal StartDate As Date, ByVal EndDate As Date) As Boolean
        Dim IsAllDayEvent As Boolean = False

        If StartDate.Hour = 0 And StartDate.Minute = 0 And StartDate.Second = 0 Then
            Dim TimeSpan1 As TimeSpan = EndDate - StartDate
            Dim TimeSpan2 As TimeSpan = TimeSpan.FromDays(1)

            IsAllDayEvent = (TimeSpan1.TotalSeconds = TimeSpan2.TotalSeconds) Or (TimeSpan1.TotalSeconds = (TimeSpan2.TotalSeconds - 1))

        End If

        Return IsAllDayEvent
    End Function

    ''' <summary>
    ''' Reads the mailbox's time-zone id and looks it up. Returns Nothing when the id is empty or
    ''' the lookup finds no zone. Using disposes the Mailbox object even when GetTimeZone throws.
    ''' </summary>
    <System.CLSCompliant(False)>
    Public Shared Function GetUserTimeZone(ByVal Postoffice As String, ByVal Mailbox As String) As InteropTimeZoneInfo
        Dim TimeZoneID As String
        Dim UserTimeZone As InteropTimeZoneInfo = Nothing

        Using oMailbox As New CylaTia.Administration.Mailbox
            oMailbox.Postoffice = Postoffice
            oMailbox.MailboxName = Mailbox

            TimeZoneID = oMailbox.GetTimeZone
            If Not String.IsNullOrEmpty(TimeZoneID) Then
                UserTimeZone = CylaTia.Administration.modTimeZone.GetTimeZonebyID(TimeZoneID)
            End If
        End Using

        Return UserTimeZone
    End Function

    ''' <summary>
    ''' Appends rows to the caller's AppointmentsDV.Table instead of creating a table, so that table
    ''' must already have the AddColumnsMessagesTable schema. Recurring items with vCalendar text
    ''' also write RepeatExcludeDates, so the table needs that column too. Returns the result of
    ''' StoreFolder_Close on success, and 0 when the folder does not open or an exception escapes.
    ''' </summary>
    Private Function LoadAppointmentsDVFromProviderEx(ByRef AppointmentsDV As DataView, ByVal Postoffice As String, ByVal Mailbox As String, Optional ByVal FetchMode As Long = 0, Optional ByVal CalendarView As Long = -1, Optional ByVal CurrentDate As Date = #1/1/1970#, Optional ByVal lOffset As Long = 0, Optional ByVal StartMonthDate As Date = #1/1/1970#, Optional ByVal EndMonthDate As Date = #1/1/1970#, Optional ByVal RelativeFolderPath As String = "Calendar", Optional StoreType As Long = 1) As Long

        Dim lRval As Long
        Dim lResult As Long
        Dim RowStartDate As Date
        Dim RowEndDate As Date
        Dim ViewStartDate As Date
        Dim ViewEndDate As Date
        Dim ApptStartDate As Date
        Dim ApptEndDate As Date
        Dim lRecurrenceDayOfMonth As Long
        Dim oDR As DataRow
        Dim bAddError As Boolean

        Dim oSi As New StoreItem
        oSi.MessageClass = StoreType

        Dim UserTimeZone As InteropTimeZoneInfo
        ' Type 5 reuses FillAppointmentDVRow with the caller's lOffset only; none of the vCalendar
        ' handling below applies.
        If StoreType = 5 Then

            lRval = StoreLibrary.StoreFolder_Open(Postoffice, Mailbox, RelativeFolderPath, StoreType, 1)

            If lRval <> 0 Then
                Try
                    If (StoreLibrary.StoreFolder_FindFirstItem = 1) Then
                        Do
                            FillAppointmentDVRow(oSi, AppointmentsDV.Table, FetchMode, CalendarView, CurrentDate, lOffset, StartMonthDate, EndMonthDate)
                        Loop While (StoreLibrary.StoreFolder_FindNextItem = 1)
                    End If
                    lRval = StoreLibrary.StoreFolder_FindClose
                    lRval = StoreLibrary.StoreFolder_Close
                    lResult = lRval
                    Return lResult
                Catch ex As Exception
                End Try
            End If

        Else
            Dim sTimeZone As String
            ' The mailbox time zone is read once per call and shared by every item in the loop.
            Using oMailbox As New CylaTia.Administration.Mailbox
                oMailbox.Postoffice = Postoffice
                oMailbox.MailboxName = Mailbox
                sTimeZone = oMailbox.GetTimeZone
            End Using

            UserTimeZone = Nothing
            ' When no zone is found, UserTimeZone stays Nothing and the per-item offsets below
            ' fall back to lOffset.
            UserTimeZone = CylaTia.Administration.modTimeZone.GetTimeZonebyID(sTimeZone)

            lRval = StoreLibrary.StoreFolder_Open(Postoffice, Mailbox, RelativeFolderPath, 2, 1)

            If lRval <> 0 Then
                Try

                    bAddError = False

                    If (StoreLibrary.StoreFolder_FindFirstItem = 1) Then

                        Do

                            Dim bCanAddRow As Boolean = True
                            Dim sIsRecurr As String

                            Try
                                ' RowStartDate and RowEndDate live outside the loop, so a failed
                                ' read keeps the previous item's dates.
                                RowStartDate = oSi.GetProperty("", "PR_START_DATE")
                                RowEndDate = oSi.GetProperty("", "PR_END_DATE")
                            Catch ex As Exception
                            End Try

                            sIsRecurr = ""

                            Try
                                sIsRecurr = oSi.GetProperty("", "PR_BNP_IsRecurring")
                            Catch ex As Exception
                            End Try
                            If sIsRecurr.Length <= 0 Then
                                sIsRecurr = "0"
                            End If

                            ' The day-view reference date always uses the caller's lOffset, not
                            ' the per-item offset computed next.
                            ViewStartDate = ApplyTimeZoneOffsetToDate(CurrentDate, "", lOffset)

                            ' apptUTCOffset is the negated offset of the user zone at the item
                            ' start. UTCOffset is the negated standard offset, which ignores
                            ' daylight time. For a zone at +60 minutes in winter and +120 in
                            ' summer, a summer item gives apptUTCOffset -120 and UTCOffset -60.
                            ' Without a zone, both stay at lOffset.
                            Dim apptUTCOffset As Long = lOffset
                            Dim UTCOffset As Long = lOffset
                            Try
                                If UserTimeZone IsNot Nothing Then
                                    apptUTCOffset = -UserTimeZone.GetUtcOffset(RowStartDate, DateTimeKind.Utc).TotalMinutes
                                    UTCOffset = -UserTimeZone.StandardUtcOffset.TotalMinutes
                                End If
                            Catch ex As Exception
                            End Try

                            Dim MasterTimeZoneIsFloating As Boolean = False
                            Dim MasterTimeZoneName As String = oSi.GetProperty("", "PR_START_DATE_TIMEZONE_NAME")

                            Dim MasterTimeZoneBias As Integer = 0
                            Dim UserTimeZoneBias As Integer = 0
                            Dim DeltaBias As Integer = 0
                            ' When the item has no vCalendar text, none of the bias logic below
                            ' runs: DeltaBias stays 0 and the time is not floating.
                            Dim sVCalendar As String = oSi.GetProperty("", "PR_BNP_vCalendar")
                            Dim oVCalendar As VCalendar = Nothing

                            Dim oDateElements As DateElements = New DateElements
                            Dim ISOTimeZone As String = ""
                            If Not String.IsNullOrEmpty(sVCalendar) Then
                                oVCalendar = New VCalendar
                                oVCalendar.Load(sVCalendar)
                                oVCalendar.ParseSections(True, False, "VEVENT")
                                If oVCalendar.Master IsNot Nothing Then
                                    Dim dvaluex As VDataValue = oVCalendar.Master.GetValue("DTSTART")
                                    Dim dictAttribx As Dictionary(Of String, String) = VDataUtility.ParseAttributes(dvaluex.Attributes)
                                    Dim tzid_At As String = String.Empty
                                    ' A TZID on DTSTART means the event is tied to a named zone.
                                    ' DeltaBias becomes the event zone's bias at the item start
                                    ' minus its bias at the view date. For example, if the
                                    ' calendar returns -60 at the start and -120 at the view date,
                                    ' DeltaBias is 60. Equal biases leave it at 0.
                                    If dictAttribx.TryGetValue("TZID", tzid_At) Then
                                        'get timezone bias based on event start date
                                        'master time zone offset to adhere to RFC by default preserves wall clock
                                        MasterTimeZoneBias = VCalendar.GetTimeZoneOffsetForDate(oVCalendar, RowStartDate, tzid_At)
                                        UserTimeZoneBias = VCalendar.GetTimeZoneOffsetForDate(oVCalendar, CurrentDate, tzid_At)
                                        If MasterTimeZoneBias <> UserTimeZoneBias Then
                                            DeltaBias = MasterTimeZoneBias - UserTimeZoneBias
                                        End If

                                        ' UserTimeZoneBias is reused here to mean the user zone's
                                        ' negated offset at the view date, or apptUTCOffset when
                                        ' there is no user zone.
                                        If UserTimeZone IsNot Nothing Then
                                            UserTimeZoneBias = -UserTimeZone.GetUtcOffset(CurrentDate, DateTimeKind.Utc).TotalMinutes
                                        Else
                                            UserTimeZoneBias = apptUTCOffset
                                        End If

                                        If CLng(sIsRecurr) <> 0 Then
                                            ' Example: apptUTCOffset -60 at a winter start and
                                            ' UserTimeZoneBias -120 at a summer view date add 60
                                            ' more to DeltaBias. Only recurring items get this
                                            ' correction.
                                            If Not apptUTCOffset = UserTimeZoneBias Then
                                                'give more weight to current offset as at wall clock time; weed out apparent errors in DST setup
                                                DeltaBias += apptUTCOffset - UserTimeZoneBias
                                            End If
                                        End If
                                    Else
                                        'detect floating time
                                        ISOTimeZone = oVCalendar.Master.GetStringValue("DTSTART", , , True)
                                        ' Without a TZID, a DTSTART text that does not end in Z is
                                        ' floating. A value ending in T090000 is floating, while
                                        ' one ending in T090000Z is UTC.
                                        If Not ISOTimeZone.EndsWith("Z", StringComparison.CurrentCultureIgnoreCase) Then
                                            MasterTimeZoneIsFloating = True
                                        End If
                                    End If
                                End If
                            End If

                            ' A floating time is used as stored, with no zone shift.
                            If MasterTimeZoneIsFloating Then
                                apptUTCOffset = 0
                            End If
                            ' These shifted times feed only the view filters and the all-day
                            ' detection. The row's StartDate and EndDate are derived from
                            ' DeltaBias instead.
                            ApptStartDate = ApplyTimeZoneOffsetToDate(RowStartDate, "", apptUTCOffset)
                            ApptEndDate = ApplyTimeZoneOffsetToDate(RowEndDate, "", apptUTCOffset)

                            If CalendarView = CALENDAR_MODE_DAY Then
                                ' The day-view tests match the non-Ex loader, but item dates here
                                ' carry the per-item offset.
                                bCanAddRow = CLng(sIsRecurr) <> 0 Or DateDiff(DateInterval.Day, ApptStartDate, ViewStartDate) = 0

                                If Not bCanAddRow Then
                                    bCanAddRow = ViewStartDate > ApptStartDate And ViewStartDate < ApptEndDate
                                End If

                                If (Not bCanAddRow) And (ApptStartDate > StartMonthDate And ApptStartDate < EndMonthDate) Then
                                    bCanAddRow = True
                                End If

                            End If
                            If CalendarView = CALENDAR_MODE_WEEK Or CalendarView = CALENDAR_MODE_MONTH Or CalendarView = CALENDAR_MODE_YEAR Then

                                ' The range bounds are shifted by this item's own offset rather
                                ' than lOffset, so they move with the item. A floating item
                                ' therefore compares against unshifted bounds.
                                ViewStartDate = ApplyTimeZoneOffsetToDate(StartMonthDate, "", apptUTCOffset)
                                ViewEndDate = ApplyTimeZoneOffsetToDate(EndMonthDate, "", apptUTCOffset)

                                bCanAddRow = CLng(sIsRecurr) <> 0 Or (ApptStartDate > ViewStartDate And ApptStartDate < ViewEndDate)

                                If Not bCanAddRow Then
                                    bCanAddRow = ApptEndDate > ViewStartDate And ApptEndDate < ViewEndDate
                                    If Not bCanAddRow Then
                                        bCanAddRow = ViewStartDate > ApptStartDate And ViewStartDate < ApptEndDate
                                    End If
                                End If

                            End If

                            bAddError = False
                            If bCanAddRow Then

                                oDR = AppointmentsDV.Table.NewRow
                                SetBlankAppointmentDataRow(oDR)
                                ' ResourceID combines "SF:", the post office and the mailbox with
                                ' the folder path. Modified-occurrence rows below use
                                ' Mailbox@Postoffice instead.
                                oDR.Item("ResourceID") = CylaTia.Folders.MailFolder.AppendRelativePath("SF:" & Postoffice & "/" & Mailbox, RelativeFolderPath)
                                Try
                                    oDR.Item("MessageID") = GetPropertyForDataRow("ME_ITEM_ID")
                                Catch ex As Exception
                                    oDR.Item("MessageID") = "BAD"
                                End Try
                                Try
                                    oDR.Item("Subject") = GetPropertyForDataRow("PR_SUBJECT")
                                Catch ex As Exception
                                    oDR.Item("Subject") = ""
                                End Try
                                Try
                                    oDR.Item("Location") = GetPropertyForDataRow("PR_LOCATION")
                                Catch ex As Exception
                                    oDR.Item("Location") = ""
                                End Try

                                Try
                                    ' Stored dates are the raw dates moved by -DeltaBias. With
                                    ' DeltaBias 0 they pass through unchanged; with 60 they move
                                    ' by -60.
                                    Dim tmpDate As Date = ApplyTimeZoneOffsetToDate(RowStartDate, "", -DeltaBias)
                                    oDR.Item("StartDate") = tmpDate
                                    tmpDate = ApplyTimeZoneOffsetToDate(RowEndDate, "", -DeltaBias)
                                    oDR.Item("EndDate") = tmpDate
                                    oDR.Item("IsFloatingTime") = MasterTimeZoneIsFloating
                                Catch ex As Exception
                                    bAddError = True
                                End Try

                                If Not bAddError Then

                                    Try
                                        oDR.Item("X-EPOCAGENDAENTRYTYPE") = oSi.GetProperty("", "PR_BNP_X-EPOCAGENDAENTRYTYPE")
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        oDR.Item("Sensitivity") = CLng(oSi.GetProperty("", "PR_SENSITIVITY"))
                                    Catch ex As Exception
                                        oDR.Item("Sensitivity") = 0
                                    End Try

                                    Try
                                        Try
                                            oDR.Item("Categories") = oSi.GetProperty("", "PR_CATEGORIES")
                                        Catch ex As Exception
                                            oDR.Item("Categories") = ""
                                        End Try
                                    Catch ex As Exception
                                    End Try

                                    Try
                                        oDR.Item("AllDayEvent") = oSi.GetProperty("", "PR_BNP_AllDayEvent")
                                    Catch ex As Exception
                                        oDR.Item("AllDayEvent") = False
                                    End Try
                                    ' Only rows not already flagged are checked. If either the
                                    ' shifted pair or the raw pair looks like a whole day, the row
                                    ' becomes all-day and both dates are replaced by midnight of
                                    ' the shifted start and the next midnight, overriding the
                                    ' DeltaBias result. Example: raw 22:00 to 22:00 the next day
                                    ' that shifts to 00:00 to 00:00 qualifies.
                                    If Not oDR.Item("AllDayEvent") Then

                                        Dim IsAllDayEvent As Boolean = AppointmentDatesSuggestAllDayEvent(ApptStartDate, ApptEndDate)

                                        IsAllDayEvent = IsAllDayEvent Or AppointmentDatesSuggestAllDayEvent(RowStartDate, RowEndDate)
                                        If IsAllDayEvent Then
                                            oDR.Item("AllDayEvent") = True
                                            ApptStartDate = New Date(ApptStartDate.Year, ApptStartDate.Month, ApptStartDate.Day)
                                            ApptEndDate = ApptStartDate.AddDays(1)
                                            oDR.Item("StartDate") = ApptStartDate
                                            oDR.Item("EndDate") = ApptEndDate
                                        End If
                                    End If

                                    If FetchMode = 0 Then
                                        Try
                                            oDR.Item("Body") = oSi.GetProperty("", "PR_BODY")
                                        Catch ex As Exception
                                            oDR.Item("Body") = ""
                                        End Try
                                    End If

                                    Try
                                        oDR.Item("ModifiedDate") = GetPropertyForDataRow("ME_ITEM_MODIFIEDDATE")
                                    Catch ex As Exception
                                        ' Fallback stamp: seconds from the 1970 literal to the
                                        ' local Now, stored as text in the String column.
                                        oDR.Item("ModifiedDate") = DateDiff(DateInterval.Second, #1/1/1970#, Now)
                                    End Try
                                    Try
                                        oDR.Item("ReminderSet") = oSi.GetProperty("", "PR_BNP_ReminderSet")
                                        oDR.Item("ReminderMinutesBeforeStart") = oSi.GetProperty("", "PR_BNP_ReminderMinutesBeforeStart")
                                    Catch ex As Exception
                                        oDR.Item("ReminderSet") = False
                                        oDR.Item("ReminderMinutesBeforeStart") = 0
                                    End Try

                                    Dim lRecurValue As Integer = CInt(sIsRecurr)
                                    oDR.Item("IsRecurring") = lRecurValue

                                    If lRecurValue <> 0 Then
                                        ' Restores the shifted dates, which the all-day branch may
                                        ' have overwritten with midnight values.
                                        ApptStartDate = ApplyTimeZoneOffsetToDate(RowStartDate, "", apptUTCOffset)
                                        ApptEndDate = ApplyTimeZoneOffsetToDate(RowEndDate, "", apptUTCOffset)
                                        Dim lOccurrences As Long = 0
                                        ' lOccurrences is kept so the NoEndDate rule below can
                                        ' test it; a failed read leaves 0.
                                        Try
                                            lOccurrences = oSi.GetProperty("", "PR_BNP_Occurrences")
                                            oDR.Item("Occurrences") = lOccurrences
                                        Catch ex As Exception
                                            oDR.Item("Occurrences") = 0
                                        End Try

                                        Dim lRecurrenceType As Integer = 0
                                        Try
                                            lRecurrenceType = oSi.GetProperty("", "PR_BNP_RecurrenceType")
                                            oDR.Item("RecurrenceType") = lRecurrenceType
                                        Catch ex As Exception
                                        End Try

                                        Try
                                            oDR.Item("RecurrenceState") = oSi.GetProperty("", "PR_BNP_RecurrenceState")
                                        Catch ex As Exception
                                        End Try
                                        Try
                                            oDR.Item("RecurrenceInstance") = oSi.GetProperty("", "PR_BNP_RecurrenceInstance")
                                        Catch ex As Exception
                                        End Try
                                        Dim lRecurrenceInterval As Integer = 0
                                        Try
                                            lRecurrenceInterval = oSi.GetProperty("", "PR_BNP_RecurrenceInterval")
                                            If lRecurrenceType = 0 Then
                                                lRecurrenceInterval = Math.Max(lRecurrenceInterval, 1)
                                            End If
                                        Catch ex As Exception
                                            lRecurrenceInterval = 0
                                        End Try
                                        oDR.Item("RecurrenceInterval") = lRecurrenceInterval

                                        ' Normalizes NoEndDate. A nonzero flag forces Occurrences
                                        ' to 0 and stores 1. A zero flag with a positive count
                                        ' also stores 1, for example flag 0 and 10 occurrences
                                        ' give 1 with Occurrences still 10. A zero flag with zero
                                        ' occurrences stores 0, and a failed read stores 1.
                                        Dim lNoEndDate As Long
                                        Try
                                            lNoEndDate = CLng(oSi.GetProperty("", "PR_BNP_NoEndDate"))
                                            If lNoEndDate <> 0 Then
                                                oDR.Item("Occurrences") = 0
                                                lNoEndDate = 1
                                            Else
                                                If lOccurrences > 0 Then lNoEndDate = 1
                                            End If
                                            oDR.Item("NoEndDate") = lNoEndDate
                                        Catch ex As Exception
                                            oDR.Item("NoEndDate") = 1
                                        End Try

                                        'To get a valid date go back and get the original start date.
                                        Try
                                            ' A pattern start after the 1970 literal is used;
                                            ' otherwise the raw item start stands in. Both are
                                            ' moved by -DeltaBias. If CDate fails, the blank row's
                                            ' Now remains.
                                            Dim dtPatternStartDate As Date = CDate(oSi.GetProperty("", "PR_BNP_PatternStartDate"))
                                            If dtPatternStartDate > #1/1/1970# Then
                                                oDR.Item("PatternStartDate") = ApplyTimeZoneOffsetToDate(dtPatternStartDate, "", -DeltaBias)
                                            Else
                                                oDR.Item("PatternStartDate") = ApplyTimeZoneOffsetToDate(RowStartDate, "", -DeltaBias)
                                            End If
                                        Catch ex As Exception
                                        End Try
                                        Try
                                            oDR.Item("PatternEndDate") = ApplyTimeZoneOffsetToDate(CDate(oSi.GetProperty("", "PR_BNP_PatternEndDate")), "", -DeltaBias)
                                        Catch ex As Exception
                                        End Try

                                        'Generate the day element of the reccurence object
                                        'Get the day first - RecurrenceDayOfMonth and RecurrenceDayOfWeek work together to specify info

                                        Try
                                            ' All-day items keep the raw recurrence fields. Timed
                                            ' items are adjusted against the raw start with
                                            ' -apptUTCOffset. lRecurrenceDayOfMonth is declared
                                            ' outside the loop, so when this read fails it keeps
                                            ' the previous item's value for the month adjustment
                                            ' below.
                                            If oDR.Item("AllDayEvent") Then
                                                oDR.Item("RecurrenceDayOfMonth") = oSi.GetProperty("", "PR_BNP_RecurrenceDayOfMonth")
                                            Else
                                                lRecurrenceDayOfMonth = CLng(oSi.GetProperty("", "PR_BNP_RecurrenceDayOfMonth"))

                                                oDR.Item("RecurrenceDayOfMonth") = AdjustRecurrenceDayOfMonth(lRecurrenceDayOfMonth, RowStartDate, -apptUTCOffset)
                                            End If
                                        Catch ex As Exception
                                        End Try
                                        Try
                                            If oDR.Item("AllDayEvent") Then
                                                oDR.Item("RecurrenceDayOfWeekMask") = oSi.GetProperty("", "PR_BNP_RecurrenceDayOfWeekMask")
                                            Else
                                                ' The weekday mask uses the row's PatternStartDate,
                                                ' which may be the blank row's Now, and the standard
                                                ' offset UTCOffset. The day and month adjustments
                                                ' use apptUTCOffset instead.
                                                oDR.Item("RecurrenceDayOfWeekMask") = AdjustDOWMask(oSi.GetProperty("", "PR_BNP_RecurrenceDayOfWeekMask"), CDate(oDR.Item("PatternStartDate")), -UTCOffset)
                                            End If
                                        Catch ex As Exception
                                        End Try

                                        Try
                                            If oDR.Item("AllDayEvent") Then
                                                oDR.Item("RecurrenceMonthOfYear") = oSi.GetProperty("", "PR_BNP_RecurrenceMonthOfYear")
                                            Else
                                                oDR.Item("RecurrenceMonthOfYear") = AdjustRecurrenceMonthOfYear(CLng(oSi.GetProperty("", "PR_BNP_RecurrenceMonthOfYear")), lRecurrenceDayOfMonth, RowStartDate, -apptUTCOffset)
                                            End If
                                        Catch ex As Exception
                                        End Try

                                        ' Modified and deleted occurrences are derived only from
                                        ' the vCalendar text.
                                        If Not String.IsNullOrEmpty(sVCalendar) Then

                                            Dim mi As CylaTia.Appointments.AppointmentItem.AppointmentItemProps = Nothing
                                            GetModifiedInstances(mi, sVCalendar, 0)
                                            'drop appointments from the same date
                                            Dim sDates As String = ""
                                            If mi.ModifiedOccurrences IsNot Nothing Then
                                                For Each instance In mi.ModifiedOccurrences
                                                    ' The original start is shifted by the instance's
                                                    ' own Offset, but when a user zone exists only
                                                    ' UTC-kind dates are shifted. Without a user zone
                                                    ' every date is shifted.
                                                    Dim instanceDate As Date = instance.OriginalStartDate
                                                    'slot adjusted event into right dates
                                                    If UserTimeZone IsNot Nothing Then
                                                        If instance.OriginalStartDate.Kind = DateTimeKind.Utc Then
                                                            Dim sOffset As Long = instance.Offset
                                                            instanceDate = ApplyTimeZoneOffsetToDate(instance.OriginalStartDate, "", sOffset)

                                                        End If
                                                    Else
                                                        instanceDate = ApplyTimeZoneOffsetToDate(instance.OriginalStartDate, "", instance.Offset)
                                                    End If
                                                    If Not String.IsNullOrEmpty(sDates) Then
                                                        sDates += ","
                                                    End If
                                                    ' Builds a comma-separated list of bracketed
                                                    ' MMddyyyy days, of the form
                                                    ' "[MMddyyyy],[MMddyyyy]".
                                                    sDates += "[" + instanceDate.ToString("MMddyyyy") + "]"

                                                    'add modified events
                                                    Dim ModDataRow As DataRow = AppointmentsDV.Table.NewRow
                                                    SetBlankAppointmentDataRow(ModDataRow)
                                                    ModDataRow.Item("ResourceID") = Mailbox + "@" + Postoffice
                                                    ' The id is the master id followed by "|" and the
                                                    ' occurrence's original start as yyyy-MM-ddTHH:mm.
                                                    ' The T is a literal in this format string.
                                                    ModDataRow.Item("MessageID") = oDR.Item("MessageID") & "|" & instanceDate.ToString("yyyy-MM-ddTHH:mm")
                                                    If instance.Subject IsNot Nothing Then
                                                        ' Subject and Location come from the instance when
                                                        ' present, otherwise from the master row.
                                                        ModDataRow.Item("Subject") = instance.Subject
                                                    Else
                                                        ModDataRow.Item("Subject") = oDR.Item("Subject")
                                                    End If
                                                    If instance.Location IsNot Nothing Then
                                                        ModDataRow.Item("Location") = instance.Location
                                                    Else
                                                        ModDataRow.Item("Location") = oDR.Item("Location")
                                                    End If
                                                    ' The instance's own dates and all-day flag are
                                                    ' stored without any offset. Every other column
                                                    ' keeps its blank default, including IsRecurring 0.
                                                    ModDataRow.Item("StartDate") = instance.AppointmentStartDate
                                                    ModDataRow.Item("EndDate") = instance.AppointmentEndDate
                                                    ModDataRow.Item("AllDayEvent") = instance.AllDayEvent

                                                    Try
                                                        ' Modified rows are added before the master row, so
                                                        ' they come before it in table order.
                                                        AppointmentsDV.Table.Rows.Add(ModDataRow)
                                                    Catch ex As Exception
                                                        Console.WriteLine("An unexpected error occurred while processing appointment data from the Store. Unable to add data appointment to Calendar DataSet.")
                                                    End Try

                                                Next

                                            End If

                                            If mi.DeletedOccurences IsNot Nothing Then
                                                For Each strDeleted In mi.DeletedOccurences
                                                    ' Deleted dates of UTC kind are shifted by the user
                                                    ' zone's negated offset at that date. Without a user
                                                    ' zone they are shifted by lOffset. Non-UTC dates
                                                    ' with a user zone are used unchanged.
                                                    Dim instanceDate As Date = strDeleted
                                                    If UserTimeZone IsNot Nothing Then
                                                        If strDeleted.Kind = DateTimeKind.Utc Then
                                                            Dim sOffset As Long = -UserTimeZone.GetUtcOffset(strDeleted, DateTimeKind.Utc).TotalMinutes
                                                            instanceDate = ApplyTimeZoneOffsetToDate(strDeleted, "", sOffset)

                                                        End If
                                                    Else
                                                        instanceDate = ApplyTimeZoneOffsetToDate(strDeleted, "", lOffset)
                                                    End If
                                                    If Not String.IsNullOrEmpty(sDates) Then
                                                        sDates += ","
                                                    End If
                                                    sDates += "[" + instanceDate.ToString("MMddyyyy") + "]"
                                                Next
                                            End If
                                            ' The list holds the original day of every modified
                                            ' and every deleted occurrence.
                                            oDR.Item("RepeatExcludeDates") = sDates
                                        End If
                                    End If

                                    Try
                                        ' A row the table refuses is reported on the console and
                                        ' skipped, and the walk continues.
                                        AppointmentsDV.Table.Rows.Add(oDR)
                                    Catch ex As Exception
                                        Console.WriteLine("An unexpected error occurred while processing appointment data from the Store. Unable to add data appointment to Calendar DataSet.")
                                    End Try
                                End If
                            End If

                        Loop While (StoreLibrary.StoreFolder_FindNextItem = 1)

                    End If
                    ' Returns the Close result, which is only reached when the walk finishes
                    ' without an exception.
                    lRval = StoreLibrary.StoreFolder_FindClose
                    lRval = StoreLibrary.StoreFolder_Close
                    lResult = lRval
                    Return lResult
                Catch ex As Exception
                    Console.WriteLine("Invalid Item In DataSet")
                End Try
            End If
        End If

        ' Reached when the folder fails to open or when an exception ends the walk.
        Return 0

    End Function

    ''' <summary>
    ''' Fills the ModifiedOccurrences and DeletedOccurences of the passed props from vCalendar text.
    ''' When the text is empty nothing is assigned. Always returns True.
    ''' </summary>
    Public Function GetModifiedInstances(ByRef AppointmentItem As CylaTia.Appointments.AppointmentItem.AppointmentItemProps, ByVal sVCalendar As String, ByVal SystemOffset As Integer) As Boolean
        Dim oVCalendar As VCalendar = Nothing
        Dim oDateElements As DateElements = New DateElements
        If Not String.IsNullOrEmpty(sVCalendar) Then
            oVCalendar = New VCalendar
            oVCalendar.Load(sVCalendar)
            oVCalendar.ParseSections(True, False, "VEVENT")
            CylaTia.Appointments.AppointmentItem.ParseDate(oDateElements, oVCalendar.Master, "DTSTART", oVCalendar, True)
            Dim MetaTimeZoneID As String = oDateElements.TimeZoneId
            AppointmentItem.ModifiedOccurrences = GetModifiedInstances(oVCalendar)
            AppointmentItem.DeletedOccurences = GetDeletedInstances(oVCalendar)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Scans every VEVENT section. Only sections with a RECURRENCE-ID become instances, so the
    ''' master event, which has none, is never included. Returns Nothing rather than an empty list
    ''' when no instance is found, and a section that throws is skipped.
    ''' </summary>
    Public Shared Function GetModifiedInstances(ByVal oVCalendar As VCalendar, Optional ByVal DateKind As DateTimeKind = DateTimeKind.Utc) As List(Of CylaTia.Appointments.AppointmentItem.AppointmentItemInstanceProps)
        Dim instanceTimeZoneId As String = ""
        Dim ModifiedInstances As List(Of CylaTia.Appointments.AppointmentItem.AppointmentItemInstanceProps) = Nothing
        Dim CurSection As VDataSection = Nothing
        For Each section In oVCalendar.GetSections
            If section.Value.Name = "VEVENT" Then
                Try
                    Dim moi = New CylaTia.Appointments.AppointmentItem.AppointmentItemInstanceProps
                    Dim instancedtvalueRaw As VDataValue = section.Value.GetValue("RECURRENCE-ID")
                    moi.Offset = 0
                    If instancedtvalueRaw IsNot Nothing Then
                        instanceTimeZoneId = DateElements.GetTimeZoneAttribute(instancedtvalueRaw.Attributes)
                        ' Date-only is detected case-insensitively by lowercasing the attributes
                        ' and looking for value=date.
                        Dim dateonly As Boolean = instancedtvalueRaw.Attributes.ToLowerInvariant.Contains("value=date")
                        Dim datetimetz As DateElements = New DateElements
                        datetimetz.Parse(instancedtvalueRaw.Value)
                        ' Non-UTC ids are resolved by TZID. If no zone is found, the offset comes
                        ' from the calendar via GetTimeZoneOffsetForDate and the value is marked
                        ' UTC; this needs a master section, otherwise the value and a 0 offset
                        ' stay as they are. If a zone is found, ApplyTimeZone converts the value
                        ' and Offset records how far it moved. For example, 09:00 becoming 08:00
                        ' gives -60.
                        If datetimetz.value.Kind <> DateTimeKind.Utc Then
                            Dim UserTimeZone As InteropTimeZoneInfo = Nothing
                            UserTimeZone = CylaTia.Administration.modTimeZone.GetTimeZonebyID(instanceTimeZoneId)
                            If UserTimeZone Is Nothing Then
                                If oVCalendar.Master IsNot Nothing Then
                                    moi.Offset = VCalendar.GetTimeZoneOffsetForDate(oVCalendar, datetimetz.value, instanceTimeZoneId)
                                    datetimetz.value = ApplyTimeZoneOffsetToDate(datetimetz.value, "", moi.Offset)
                                    datetimetz.value = Date.SpecifyKind(datetimetz.value, DateTimeKind.Utc)
                                End If
                            Else
                                Dim instanceDate2 As Date = datetimetz.value
                                ApplyTimeZone(datetimetz, UserTimeZone, dateonly, 0, DateKind)

                                Try
                                    moi.Offset = datetimetz.value.Subtract(instanceDate2).TotalMinutes
                                Catch ex2 As Exception
                                End Try
                            End If
                        End If
                        ' A UTC value passes through unchanged with Offset 0.
                        moi.OriginalStartDate = datetimetz.value
                        Dim inst_bias As Integer = 0
                        moi.Subject = section.Value.GetStringValue("SUMMARY", , , True)
                        Dim InstanceDateStart As VDataValue = section.Value.GetValue("DTSTART")
                        ' The instance is all-day when its DTSTART attributes contain =DATE, and
                        ' this check is case-sensitive. A missing DTSTART throws, which skips the
                        ' whole section.
                        moi.AllDayEvent = CBool(If(InstanceDateStart.Attributes IsNot Nothing AndAlso InstanceDateStart.Attributes.Contains("=DATE"), 1, 0))
                        moi.AppointmentStartDate = GetDateValue(InstanceDateStart, True, 0, Nothing)
                        moi.AppointmentEndDate = GetDateValue(section.Value, "DTEND", True, 0, Nothing)
                        moi.HasAppointmentStartDate = True
                        moi.HasAppointmentEndDate = True
                        If ModifiedInstances Is Nothing Then
                            ModifiedInstances = New List(Of CylaTia.Appointments.AppointmentItem.AppointmentItemInstanceProps)
                        End If
                        ModifiedInstances.Add(moi)
                    End If

                Catch ex As Exception
                End Try

            End If
        Next
        Return ModifiedInstances
    End Function

    ''' <summary>
    ''' First sets the Kind. An all-day value is always Local. A timed value is Utc when there is no
    ''' zone or when the zone's daylight offset has zero hours and minutes, and Local otherwise.
    ''' With DateKind Utc it then adds minutes: MasterTimeZoneBias when there is no zone, the
    ''' negated zone offset for a Local value, and 0 for a Utc value. The result is marked Utc.
    ''' Example: a timed Local 10:00 in a zone at +60 becomes 09:00 Utc. Other DateKind values only
    ''' mark the value Local. dp is changed in place and its value returned.
    ''' </summary>
    Public Shared Function ApplyTimeZone(ByRef dp As DateElements, Optional ByVal UserTimeZone As InteropTimeZoneInfo = Nothing, Optional ByVal bIsAllDayEvent As Boolean = False, Optional ByVal MasterTimeZoneBias As Integer = 0, Optional ByVal DateKind As DateTimeKind = DateTimeKind.Utc) As Date
        Dim FixedDate As Date = Date.MinValue
        If UserTimeZone IsNot Nothing Then
            If UserTimeZone.DaylightUtcOffset.Minutes = 0 And UserTimeZone.DaylightUtcOffset.Hours = 0 Then
                If bIsAllDayEvent Then
                    dp.value = Date.SpecifyKind(dp.value, DateTimeKind.Local)
                Else
                    dp.value = Date.SpecifyKind(dp.value, DateTimeKind.Utc)
                End If
            Else
                If bIsAllDayEvent Then
                    dp.value = Date.SpecifyKind(dp.value, DateTimeKind.Local)
                Else
                    dp.value = Date.SpecifyKind(dp.value, DateTimeKind.Local)
                End If
            End If
        Else
            If bIsAllDayEvent Then
                dp.value = Date.SpecifyKind(dp.value, DateTimeKind.Local)
            Else
                dp.value = Date.SpecifyKind(dp.value, DateTimeKind.Utc)
            End If
        End If
        Dim TimeZoneOffsetminutes As Integer
        Select Case DateKind
            Case DateTimeKind.Utc
                TimeZoneOffsetminutes = 0
                If UserTimeZone Is Nothing Then
                    'apply master timezone bias since agent is in charge of normalising dates for recurring events, despite any time zero in(equalities)
                    TimeZoneOffsetminutes = MasterTimeZoneBias
                Else
                    If dp.value.Kind <> DateTimeKind.Utc Then
                        If UserTimeZone IsNot Nothing Then
                            TimeZoneOffsetminutes = UserTimeZone.GetUtcOffset(dp.value, DateTimeKind.Local).TotalMinutes * -1
                        End If
                    Else
                        TimeZoneOffsetminutes = 0
                    End If
                End If
                dp.value = Date.SpecifyKind(dp.value.AddMinutes(TimeZoneOffsetminutes), DateTimeKind.Utc)
            Case DateTimeKind.Local
                dp.value = Date.SpecifyKind(dp.value, DateTimeKind.Local)
            Case Else
                dp.value = Date.SpecifyKind(dp.value, DateTimeKind.Local)
        End Select
        FixedDate = dp.value
        Return FixedDate
    End Function

    ''' <summary>
    ''' Reads the master's EXDATE value once and splits it on commas. Returns an empty list, never
    ''' Nothing, when there is no EXDATE or its text is empty.
    ''' </summary>
    Public Shared Function GetDeletedInstances(ByVal oVCalendar As VCalendar, Optional ByVal DateKind As DateTimeKind = DateTimeKind.Utc) As List(Of DateTime)
        Dim instanceTimeZoneId As String = ""
        Dim DeletedInstances As New List(Of DateTime)
        Dim instancedtvalueRaw As VDataValue = oVCalendar.Master.GetValue("EXDATE")
        If instancedtvalueRaw IsNot Nothing Then
            Dim dateonly As Boolean = instancedtvalueRaw.Attributes.ToLowerInvariant.Contains("value=date")
            instanceTimeZoneId = DateElements.GetTimeZoneAttribute(instancedtvalueRaw.Attributes)
            Dim alInstances As New List(Of String)
            Dim sInstances As String = instancedtvalueRaw.Value
            If Not String.IsNullOrEmpty(sInstances) Then
                alInstances = New List(Of String)(sInstances.Split(","c))
            End If
            For Each excDate As String In alInstances
                Dim datetimetz As DateElements = New DateElements
                datetimetz.Parse(excDate)
                ' UTC values are kept. Date-only values are only marked UTC. Timed values follow
                ' the same zone lookup and offset fallback as modified instances.
                If datetimetz.value.Kind <> DateTimeKind.Utc Then
                    If Not dateonly Then
                        Dim UserTimeZone As InteropTimeZoneInfo = Nothing
                        UserTimeZone = CylaTia.Administration.modTimeZone.GetTimeZonebyID(instanceTimeZoneId)
                        If UserTimeZone Is Nothing Then
                            If oVCalendar.Master IsNot Nothing Then
                                Dim sOffset As Integer = VCalendar.GetTimeZoneOffsetForDate(oVCalendar, datetimetz.value, instanceTimeZoneId)
                                datetimetz.value = ApplyTimeZoneOffsetToDate(datetimetz.value, "", sOffset)
                                datetimetz.value = Date.SpecifyKind(datetimetz.value, DateTimeKind.Utc)
                            End If
                        Else
                            ApplyTimeZone(datetimetz, UserTimeZone, dateonly, 0, DateKind)
                        End If
                    Else
                        datetimetz.value = Date.SpecifyKind(datetimetz.value, DateTimeKind.Utc)
                    End If
                End If
                DeletedInstances.Add(datetimetz.value)
            Next

        End If

        Return DeletedInstances
    End Function

    ''' <summary>
    ''' Lists one mailbox folder into a new DataView using store type 2. Returns Nothing when the
    ''' post office or mailbox contains "..", when the folder does not open, or when the walk fails.
    ''' </summary>
    Public Function ListAppointments(Optional ByVal FetchMode As Long = 0, Optional ByVal CalendarView As Long = -1, Optional ByVal CurrentDate As Date = #1/1/1970#, Optional ByVal lOffset As Long = 0, Optional ByVal StartMonthDate As Date = #1/1/1970#, Optional ByVal EndMonthDate As Date = #1/1/1970#) As DataView

        Dim oDV As DataView
        Dim oMEAOSP As StoreFolders

        ' InStr returns the 1-based position, so any match is nonzero and counts as True.
        If InStr(1, Postoffice, "..") Then Return Nothing
        If InStr(1, Mailbox, "..") Then Return Nothing

        If String.IsNullOrEmpty(RelativeFolderPath) Then RelativeFolderPath = "Calendar"

        oMEAOSP = New StoreFolders
        oDV = Nothing

        On Error Resume Next
        ' With On Error Resume Next active, an error inside the loader continues past this line,
        ' and Exit Function then returns whatever ListAppointments already holds.
        ListAppointments = LoadAppointmentsDVFromProvider(oDV, oMEAOSP, FetchMode, CalendarView, CurrentDate, lOffset, StartMonthDate, EndMonthDate, RelativeFolderPath, 2)
        Exit Function

        LogAction(11, "LIST_" + UCase(mTableName) + "-DOM_CREATION_ERROR", Postoffice, Mailbox, "", 0, 0)
        Err.Number = 0
        On Error Resume Next
        LogAction(11, "LIST_" + UCase(mTableName) + "-XML_LOAD_ERROR", Postoffice, Mailbox, "", 0, 0)
        Err.Number = 0
        On Error Resume Next
        LogAction(11, "LIST_" + UCase(mTableName) + "-ERROR", Postoffice, Mailbox, "", 0, 0)
        Err.Number = 0
        On Error Resume Next
        ListAppointments = Nothing
    End Function

    ''' <summary>
    ''' Concatenates the vCalendar text of every item that has one, adding CRLF after each. The
    ''' folder is opened through StoreItem.OpenFolder and closed through StoreLibrary. Returns empty
    ''' text when the open gives 0; an exception returns whatever text was gathered before it.
    ''' </summary>
    Public Shared Function GetVCalendar(ByVal Postoffice As String, ByVal Mailbox As String, Optional ByVal RelativeFolder As String = "\Calendar", Optional ByVal Flags As StoreItem.StoreFlags = StoreItem.StoreFlags.Default) As String

        Dim sRawData As New System.Text.StringBuilder
        Dim oSI As StoreItem
        Dim lRval As Integer

        oSI = New StoreItem

        lRval = oSI.OpenFolder(Postoffice, Mailbox, RelativeFolder, 2, Flags)
        If Not lRval = 0 Then
            Try
                If (oSI.FindFirstItem = 1) Then
                    Do
                        Dim oVCalendar As String = oSI.GetProperty("", "PR_BNP_vCalendar")
                        If Not String.IsNullOrEmpty(oVCalendar) Then
                            sRawData.Append(oVCalendar)
                            sRawData.Append(vbCrLf)
                        End If
                    Loop While (oSI.FindNextItem = 1)
                End If
                lRval = StoreLibrary.StoreFolder_FindClose
                lRval = StoreLibrary.StoreFolder_Close
            Catch ex As Exception
            End Try
        End If
        Return sRawData.ToString
    End Function

    Public Function ListAppointmentsEx(ByRef AppointmentsDV As DataView, ByVal Postoffice As String, ByVal Mailbox As String, Optional ByVal FetchMode As Long = 0, Optional ByVal CalendarView As Long = -1, Optional ByVal CurrentDate As Date = #1/1/1970#, Optional ByVal lOffset As Long = 0, Optional ByVal StartMonthDate As Date = #1/1/1970#, Optional ByVal EndMonthDate As Date = #1/1/1970#) As Long
        ' Fixed to the "Calendar" folder.
        Return ListFolderAppointments(AppointmentsDV, Postoffice, Mailbox, "Calendar", FetchMode, CalendarView, CurrentDate, lOffset, StartMonthDate, EndMonthDate)
    End Function
    ''' <summary>
    ''' Always uses store type 2, so the vCalendar-aware branch of the Ex loader runs. Nothing
    ''' returned from this Long function converts to 0, the same value a logged exception gives.
    ''' </summary>
    Public Function ListFolderAppointments(ByRef AppointmentsDV As DataView, ByVal Postoffice As String, ByVal Mailbox As String, Optional ByVal RelativeFolderPath As String = "Calendar", Optional ByVal FetchMode As Long = 0, Optional ByVal CalendarView As Long = -1, Optional ByVal CurrentDate As Date = #1/1/1970#, Optional ByVal lOffset As Long = 0, Optional ByVal StartMonthDate As Date = #1/1/1970#, Optional ByVal EndMonthDate As Date = #1/1/1970#) As Long

        If InStr(1, Postoffice, "..") Then Return Nothing
        If InStr(1, Mailbox, "..") Then Return Nothing

        Dim lResult As Long
        Try
            lResult = LoadAppointmentsDVFromProviderEx(AppointmentsDV, Postoffice, Mailbox, FetchMode, CalendarView, CurrentDate, lOffset, StartMonthDate, EndMonthDate, RelativeFolderPath, 2)
        Catch ex As Exception
            ' The full exception text goes to the log, and the caller only sees 0.
            LogAction(11, "LIST_CALENDAR-ERROR", Postoffice, Mailbox, ex.ToString, 0, 0)
            lResult = 0
        End Try

        Return lResult

    End Function

    Public Function CheckFreeBusy(ByVal StartDateTime As Date, ByVal EndDateTime As Date, Optional ByVal IntervalMins As Integer = 60, Optional ByVal lOffset As Long = 0, Optional ByVal ExclusionList As String = "") As Long

        ' Forwards with this instance's Postoffice and Mailbox; the interval defaults to 60
        ' minutes.
        Return oFreeBusy.CheckFreeBusy(Postoffice, Mailbox, StartDateTime, EndDateTime, IntervalMins, lOffset, ExclusionList)

    End Function

    Public Function GetFreeBusyMask(ByVal StartDateRange As Date, ByVal EndDateRange As Date, Optional ByVal IntervalMins As Integer = 60, Optional ByVal lOffset As Long = 0) As String

        ' Forwards to FreeBusy with this instance's mailbox key.
        Return oFreeBusy.GetFreeBusyMask(Postoffice, Mailbox, StartDateRange, EndDateRange, IntervalMins, lOffset)

    End Function

    ''' <summary>
    ''' Shared pass-through to FreeBusy. The loaders call it with negated display offsets.
    ''' </summary>
    Public Shared Function AdjustRecurrenceDayOfMonth(ByVal RecurrenceDayOfMonth As Long, ByVal dtApptStartDate As Date, Optional ByVal lOffSet As Long = 0) As Long
        Return FreeBusy.AdjustRecurrenceDayOfMonth(RecurrenceDayOfMonth, dtApptStartDate, lOffSet)
    End Function

    ''' <summary>
    ''' Shared pass-through. The loaders call it only for timed recurring items, with the day of
    ''' month they just read.
    ''' </summary>
    Public Shared Function AdjustRecurrenceMonthOfYear(ByVal RecurrenceMonthOfYear As Long, ByVal RecurrenceDayOfMonth As Long, ByVal dtApptStartDate As Date, Optional ByVal lOffSet As Long = 0) As Long
        Return FreeBusy.AdjustRecurrenceMonthOfYear(RecurrenceMonthOfYear, RecurrenceDayOfMonth, dtApptStartDate, lOffSet)
    End Function

    ''' <summary>
    ''' Shared pass-through for the weekday mask adjustment.
    ''' </summary>
    Public Shared Function AdjustDOWMask(ByVal srcMask As Long, ByVal dtApptStartDate As Date, Optional ByVal lOffSet As Long = 0) As Long
        Return FreeBusy.AdjustDOWMask(srcMask, dtApptStartDate, lOffSet)
    End Function

    Public Function GetAppointmentsByRange(ByVal StartDateRange As Date, ByVal EndDateRange As Date, Optional ByVal lOffset As Long = 0, Optional ByVal SortOrder As String = "") As DataView

        ' Forwards the range query, offset and sort order to FreeBusy for this instance's mailbox.
        Return oFreeBusy.GetAppointmentsByRange(Postoffice, Mailbox, StartDateRange, EndDateRange, lOffset, SortOrder)

    End Function

    Public Shared Function GetAppointmentItemProps(ByRef AppProps As CylaTia.Appointments.AppointmentItem.AppointmentItemProps, ByVal oStoreItem As StoreItem, Optional ByVal lOffset As Long = 0, Optional ByVal UserTimeZone As InteropTimeZoneInfo = Nothing) As Long
        ' Shared pass-through that adds an empty final argument.
        Return FreeBusy.GetAppointmentItemProps(AppProps, oStoreItem, lOffset, UserTimeZone, "")
    End Function

End Class
