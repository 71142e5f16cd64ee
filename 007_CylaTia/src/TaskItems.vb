' Maps task items between a store item's named properties and an iCalendar VTODO section.
' GetTaskItemProps reads the store properties into a TaskItemProps value, with the three Shared
' typed readers supplying defaults for missing or unconvertible values. It then fills the body and
' reminder from the item's stored vCalendar text when that text is present. GenerateVTODO goes the
' other way: it loads that stored text, or a bare VCALENDAR/VTODO skeleton, lets
' SetVTODOProperties write TaskItemProps fields into the VTODO section, and saves the serialized
' result back to the same property. Dates read in are shifted by a caller-supplied offset, while
' dates written out get a bias looked up per date for a time zone id.
Imports PriraTo
Imports PriraTo.DAVLIB
Imports System.Globalization
Imports CylaTia.Appointments.AppointmentItem

Public Class TaskItems
    ''' <summary>
    ''' Flat carrier passed ByRef between the read and write paths. GetTaskItemProps assigns only
    ''' some fields. Status, Priority, PercentComplete, Categories and RRULE are read by
    ''' SetVTODOProperties but are not set here, so the caller must supply them.
    ''' </summary>
    Public Structure TaskItemProps
        Public ID As String
        Public Subject As String
        Public ModifiedDate As Integer
        Public StartDate, DueDate As Date
        Public Sensitivity As Integer
        Public AllDayEvent As Boolean
        Public NoEndDate As Integer
        Public Occurrences As Integer
        Public PatternStartDate As Date
        Public PatternEndDate As Date
        Public RecurrenceDayOfMonth As Integer
        Public RecurrenceDayOfWeekMask As Integer
        Public RecurrenceMonthOfYear As Integer
        Public RecurrenceType As Integer
        Public RecurrenceState As Integer
        Public RecurrenceInstance As Integer
        Public RecurrenceInterval As Integer
        Public BusyStatus As Integer
        ''' <summary>
        ''' On read, any nonzero stored value marks the task as recurring. On write, only the exact
        ''' value 1 emits an RRULE.
        ''' </summary>
        Public IsRecurring As Integer
        Public ReminderSet As Boolean
        Public Location As String
        Public ReminderMinutesBeforeStart As Integer
        Public PercentCompleteSpecified As Boolean
        Public PercentComplete As Double
        ''' <summary>
        ''' SetVTODOProperties maps 1 to 4 onto status words, and any other value, including 0,
        ''' becomes "NOT STARTED".
        ''' </summary>
        Public Status As Integer
        Public Body As String
        Public Categories As String
        Public Mileage As String
        Public Companies As String
        Public BillingInformation As String
        Public Complete As String
        Public TotalWork As String
        Public ActualWork As String
        Public sSenderDisplayName As String
        Public sSenderEMail As String
        Public RRULE As String
        Public Priority As Integer
    End Structure

    ''' <summary>
    ''' A null value makes GetType throw, which is caught, so missing properties and unconvertible
    ''' text such as "abc" both yield bDefault. An empty string also yields bDefault, and "True" or
    ''' "1" convert to True.
    ''' </summary>
    Public Shared Function GetBooleanProperty(ByVal oStoreItem As StoreItem, ByVal PropertyName As String,
                                              Optional ByVal bDefault As Boolean = False) As Boolean
        Try

            Dim oPropertyValue As Object = oStoreItem.GetProperty("", PropertyName)
            If oPropertyValue.GetType Is GetType(String) Then
                If Not String.IsNullOrEmpty(CStr(oPropertyValue)) Then
                    Return CBool(oPropertyValue)
                Else
                    Return bDefault
                End If
            Else
                Return CBool(oPropertyValue)
            End If

        Catch ex As Exception
            Return bDefault
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetBooleanProperty: "7" gives 7, while an empty, null or
    ''' non-numeric value gives bDefault.
    ''' </summary>
    Public Shared Function GetIntegerProperty(ByVal oStoreItem As StoreItem, ByVal PropertyName As String,
                                              Optional ByVal bDefault As Integer = 0) As Integer
        Try

            Dim oPropertyValue As Object = oStoreItem.GetProperty("", PropertyName)
            If oPropertyValue.GetType Is GetType(String) Then
                If Not String.IsNullOrEmpty(CStr(oPropertyValue)) Then
                    Return CInt(oPropertyValue)
                Else
                    Return bDefault
                End If
            Else
                Return CInt(oPropertyValue)
            End If

        Catch ex As Exception
            Return bDefault
        End Try
    End Function

    ''' <summary>
    ''' Accepts only values whose runtime type is already Date, so date text is not parsed and
    ''' returns Date.MinValue. On an exception the function falls through and returns the default
    ''' Date, which is also Date.MinValue, so callers treat MinValue as "absent".
    ''' </summary>
    Public Shared Function GetDateProperty(ByVal oStoreItem As StoreItem, ByVal PropName As String) As Date
        Dim oPropertyValue As Object
        Dim dDate As Date
        Try
            oPropertyValue = oStoreItem.GetProperty("", PropName)
            If oPropertyValue.GetType Is GetType(Date) Then
                dDate = CDate(oPropertyValue)
                Return dDate
            Else
                Return Date.MinValue
            End If
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Returns 1 when start and due dates were read and converted, and 0 otherwise. On 0, only ID,
    ''' Subject and the preset AllDayEvent/BusyStatus defaults are filled. Because AppProps is
    ''' ByRef, fields the caller set beforehand, such as Body, persist unless overwritten.
    ''' </summary>
    Public Function GetTaskItemProps(ByRef AppProps As TaskItemProps, ByVal oStoreItem As StoreItem,
                                     Optional ByVal lAppointmentStandardOffset As Long = 0) As Long

        Dim bError As Boolean = False
        ' These three parsed dates act as sentinels. A start or due date equal to any of them is
        ' stored as the last one unshifted, rather than being offset.
        Dim dInvalidCDateDate As Date = Date.ParseExact("2038-01-18-17-14-07", "yyyy-MM-dd-HH-mm-ss",
                                                        CultureInfo.InvariantCulture)

        Dim dInvalidDate As Date = Date.ParseExact("1970-01-01-00-00-00", "yyyy-MM-dd-HH-mm-ss",
                                                   CultureInfo.InvariantCulture)


        Dim dOffByOneDate As Date = Date.ParseExact("4501-01-01-00-00-00", "yyyy-MM-dd-HH-mm-ss",
                                                    CultureInfo.InvariantCulture)
        ' Preset so the struct has defined values even when the date block fails and the later
        ' property reads are skipped.
        AppProps.AllDayEvent = False
        AppProps.BusyStatus = 1

        '******************************************************************************

        AppProps.ID = CStr(oStoreItem.GetProperty("", "ME_ITEM_ID"))

        ' Used only to choose iShift, which nothing later reads.
        Dim bIsAllDay As Boolean = False

        Dim dStartDate As Date = Nothing
        Dim iShift As Integer = 0

        '******************************************************************************

        Try
            ' Any failure to convert either date sets bError and skips the whole property block
            ' below.
            dStartDate = CDate(oStoreItem.GetProperty("", "PR_BNP_StartDate"))

            AppProps.DueDate = CDate(oStoreItem.GetProperty("", "PR_BNP_DueDate"))

            bIsAllDay = CBool(dStartDate.Hour = 0) And CBool(dStartDate.Minute = 0)

            If Not bIsAllDay Then iShift = CInt(lAppointmentStandardOffset)

            ' Example: a stored start equal to the 1970 sentinel becomes the 4501 value, so all
            ' three sentinels collapse to a single marker.
            If Date.Compare(dStartDate, dInvalidCDateDate) = 0 Or
               Date.Compare(dStartDate, dInvalidDate) = 0 Or
               Date.Compare(dStartDate, dOffByOneDate) = 0 Then

                AppProps.StartDate = dOffByOneDate
            Else
                ' Ordinary dates are shifted by the caller's offset. An offset of 0 is the
                ' default.
                AppProps.StartDate =
                    modTime.ApplyTimeZoneOffsetToDate(dStartDate, "", CInt(lAppointmentStandardOffset))
            End If

            If Date.Compare(AppProps.DueDate, dInvalidCDateDate) = 0 Or
               Date.Compare(AppProps.DueDate, dInvalidDate) = 0 Or
               Date.Compare(AppProps.DueDate, dOffByOneDate) = 0 Then

                AppProps.DueDate = dOffByOneDate
            Else
                AppProps.DueDate = modTime.ApplyTimeZoneOffsetToDate(AppProps.DueDate, "", CInt(lAppointmentStandardOffset))

            End If

        Catch ex As Exception
            bError = True
        End Try

        '*******

        Try
            ' Read independently of bError, so a task with bad dates still gets its subject.
            AppProps.Subject = CStr(oStoreItem.GetProperty("", "PR_SUBJECT"))
        Catch ex As Exception
        End Try

        '******************************************************************************

        If Not bError Then

            AppProps.Sensitivity = GetIntegerProperty(oStoreItem, "PR_SENSITIVITY")
            AppProps.AllDayEvent = GetBooleanProperty(oStoreItem, "PR_BNP_AllDayEvent")
            AppProps.BusyStatus = GetIntegerProperty(oStoreItem, "PR_BNP_BusyStatus")


            ' An empty string gives 0. Otherwise the text goes through CLng first and then CInt,
            ' so "1" gives 1.
            Dim p_sIsRecur As String = CStr(oStoreItem.GetProperty("", "PR_BNP_IsRecurring"))

            If p_sIsRecur.Length > 0 Then
                AppProps.IsRecurring = CInt(CLng(p_sIsRecur))
            Else
                AppProps.IsRecurring = 0
            End If

            If AppProps.IsRecurring <> 0 Then

                ' Occurrences, RecurrenceType and RecurrenceInterval are converted directly, not
                ' through GetIntegerProperty. A value CInt cannot convert therefore raises to the
                ' caller instead of defaulting.
                AppProps.Occurrences = CInt(oStoreItem.GetProperty("", "PR_BNP_Occurrences"))
                AppProps.RecurrenceType = CInt(oStoreItem.GetProperty("", "PR_BNP_RecurrenceType"))

                AppProps.RecurrenceState = GetIntegerProperty(oStoreItem, "PR_BNP_RecurrenceState")

                AppProps.RecurrenceInstance = GetIntegerProperty(oStoreItem, "PR_BNP_RecurrenceInstance")

                AppProps.RecurrenceInterval = CInt(oStoreItem.GetProperty("", "PR_BNP_RecurrenceInterval"))

                AppProps.NoEndDate = GetIntegerProperty(oStoreItem, "PR_BNP_NoEndDate")

                ' GetDateProperty reports MinValue for absent or non-Date values, and only a real
                ' date is then offset.
                AppProps.PatternStartDate = GetDateProperty(oStoreItem, "PR_BNP_PatternStartDate")

                If Date.Compare(AppProps.PatternStartDate, Date.MinValue) <> 0 Then
                    AppProps.PatternStartDate =
                        modTime.ApplyTimeZoneOffsetToDate(AppProps.PatternStartDate, "", CInt(lAppointmentStandardOffset))
                End If
                AppProps.PatternEndDate = GetDateProperty(oStoreItem, "PR_BNP_PatternEndDate")

                If Date.Compare(AppProps.PatternEndDate, Date.MinValue) <> 0 Then
                    AppProps.PatternEndDate =
                        modTime.ApplyTimeZoneOffsetToDate(AppProps.PatternEndDate, "", CInt(lAppointmentStandardOffset))
                End If

                Dim iShift1 As Integer = 0

                ' The raw dStartDate, before any offset, and a zero shift are passed to both
                ' adjusters below.
                Dim p_lDOM As Long = GetIntegerProperty(oStoreItem, "PR_BNP_RecurrenceDayOfMonth")

                AppProps.RecurrenceDayOfMonth =
                    CInt(AppointmentItems.AdjustRecurrenceDayOfMonth(p_lDOM, dStartDate,
                                                                iShift1))

                AppProps.RecurrenceDayOfWeekMask =
                    CInt(AppointmentItems.AdjustDOWMask(
                        GetIntegerProperty(oStoreItem, "PR_BNP_RecurrenceDayOfWeekMask"), dStartDate,
                        iShift1))

                AppProps.RecurrenceMonthOfYear = GetIntegerProperty(oStoreItem, "PR_BNP_RecurrenceMonthOfYear")

                ' Kept separate so an unconvertible modified date does not abort the remaining
                ' recurrence reads.
                Try
                    AppProps.ModifiedDate = CInt(oStoreItem.GetProperty("", "ME_ITEM_MODIFIEDDATE"))
                Catch ex As Exception
                End Try

                AppProps.ReminderSet = GetBooleanProperty(oStoreItem, "PR_BNP_ReminderSet")

                Try
                    AppProps.Location = CStr(oStoreItem.GetProperty("", "PR_LOCATION"))
                Catch ex As Exception
                End Try

                AppProps.ReminderMinutesBeforeStart = GetIntegerProperty(oStoreItem, "PR_BNP_ReminderMinutesBeforeStart")

            End If

            Try
                ' PR_BODY is used only if the caller left Body empty. The vCalendar DESCRIPTION
                ' below is consulted only if Body is still empty afterwards.
                If String.IsNullOrEmpty(AppProps.Body) Then
                    AppProps.Body = CStr(oStoreItem.GetProperty("", "PR_BODY"))
                End If
            Catch ex As Exception
            End Try

            Try

                ' Unlike the other reads, this one passes the item ID as the first argument.
                Dim p_sPRBNPvCalendar As String = CStr(oStoreItem.GetProperty(AppProps.ID, "PR_BNP_vCalendar"))

                If Not String.IsNullOrEmpty(p_sPRBNPvCalendar) Then

                    Dim p_ivCalendar As VCalendar = Nothing
                    Dim p_DateElements As New DateElements

                    p_ivCalendar = New VCalendar
                    p_ivCalendar.Load(p_sPRBNPvCalendar)

                    p_ivCalendar.ParseSections(True, False, "VTODO")


                    If p_ivCalendar.Master IsNot Nothing Then


                        ' Prefers DESCRIPTION. When it is empty, the method falls back to an
                        ' X-ALT-DESC value starting with "text/html" and strips its tags. If
                        ' neither exists, Body ends up empty.
                        If String.IsNullOrEmpty(AppProps.Body) Then

                            Dim p_sBODY As String = p_ivCalendar.Master.GetStringValue("DESCRIPTION")

                            If Not String.IsNullOrEmpty(p_sBODY) Then
                                ' Example: "<HTML><p>Call</p>" starts with "<html" after
                                ' lowercasing, so its tags are stripped. A description of five
                                ' characters or fewer is kept as is.
                                If p_sBODY.Length > 5 Then
                                    If p_sBODY.Substring(0, 5).ToLowerInvariant = "<html" Then p_sBODY = modStrings.StripTags(p_sBODY, True)
                                End If
                            Else
                                Dim p_sHT As String = p_ivCalendar.Master.GetStringValue("X-ALT-DESC", ValueMatchType.StartsWith,
                                                                                         "text/html")
                                If String.IsNullOrEmpty(p_sHT) Then
                                    p_sHT = ""
                                Else
                                    p_sBODY = modStrings.StripTags(p_sHT, True)
                                End If
                            End If

                            AppProps.Body = p_sBODY
                        End If

                        Try

                            Dim p_ValarmSects As List(Of KeyValuePair(Of String, VDataSection))

                            ' Only the first VALARM's TRIGGER is used. A successful parse
                            ' overrides the ReminderSet and minutes read from the store
                            ' properties.
                            p_ValarmSects = p_ivCalendar.Master.GetSectionsMatching("VALARM")
                            If p_ValarmSects.Count > 0 Then

                                Dim p_alarmTrigger As VDataValue = p_ValarmSects(0).Value.GetValue("TRIGGER")

                                If p_alarmTrigger IsNot Nothing Then
                                    Dim alarmTriggerDuration As New Trigger

                                    If alarmTriggerDuration.Parse(p_alarmTrigger.Value) Then
                                        AppProps.ReminderMinutesBeforeStart = alarmTriggerDuration.GetTotalMinutes()
                                        ' A trigger giving 0 minutes or fewer leaves the reminder
                                        ' off.
                                        AppProps.ReminderSet = CBool(AppProps.ReminderMinutesBeforeStart > 0)
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            ' Any failure while reading the alarm turns the reminder off, rather
                            ' than keeping the earlier store values.
                            AppProps.ReminderSet = False
                            AppProps.ReminderMinutesBeforeStart = 0
                        End Try

                    End If
                End If


            Catch ex As Exception
            End Try

        End If

        If Not bError Then
            Return 1
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Writes TaskItemProps into an existing VTODO section in place. Some keys are removed when
    ''' their source is empty (DTSTART, DUE, CATEGORIES, RRULE, alarm), while empty Subject or Body
    ''' leave any existing SUMMARY or DESCRIPTION untouched.
    ''' </summary>
    Public Shared Function SetVTODOProperties(ByRef vEvent As VDataSection, ByRef item As TaskItemProps,
                                              ByVal TimeZoneId As String) As Boolean

        Dim sDescription As String
        Dim moffsetEndDateTime As Integer
        Dim sStatus As String

        Dim moffsetstartDateTime As Integer = 0
        ' The bias is looked up for the start date itself and negated before formatting. For
        ' example, a bias of 60 is passed as -60. The due date gets its own lookup below.
        modTime.TimeZoneBias.GetTimeZoneBiasById(item.StartDate, TimeZoneId, moffsetstartDateTime)
        moffsetstartDateTime *= -1
        Dim sTEST As String = ""


        moffsetEndDateTime = 0

        ' Only Date.MinValue counts as no date here. The 4501 marker from GetTaskItemProps is
        ' written like any other date.
        If Date.Compare(item.StartDate, Date.MinValue) <> 0 Then
            vEvent.SetValue("DTSTART", VDataUtility.FormatVDataDate(item.StartDate, False, moffsetstartDateTime),
                            sTEST, True, False)
        Else
            vEvent.RemoveValue("DTSTART")
        End If

        modTime.TimeZoneBias.GetTimeZoneBiasById(item.DueDate, TimeZoneId, moffsetEndDateTime)
        moffsetEndDateTime *= -1

        If Date.Compare(item.DueDate, Date.MinValue) <> 0 Then

            vEvent.SetValue("DUE", VDataUtility.FormatVDataDate(item.DueDate, False, moffsetEndDateTime), sTEST, True,
                            False)
        Else
            vEvent.RemoveValue("DUE")
        End If

        vEvent.SetValue("PERCENT-COMPLETE", CStr(item.PercentComplete), "", True, True)

        ' converts int to STRING
        sStatus = "NOT STARTED" ' default
        ' Example: Status 2 writes "COMPLETED", and Status 7 keeps the default.
        Select Case item.Status
            Case 1
                sStatus = "IN-PROGRESS"
            Case 2
                sStatus = "COMPLETED"
            Case 3
                sStatus = "NEEDS-ACTION"
            Case 4
                sStatus = "CANCELLED"
        End Select

        vEvent.SetValue("STATUS", sStatus, "", True, True)
        vEvent.SetValue("PRIORITY", CStr(item.Priority), "", True, True)

        ' Text is passed through EncodeVDataString before it is stored as a VDataValue.
        ' CATEGORIES, by contrast, is set as plain text.
        If Not String.IsNullOrEmpty(item.Subject) Then
            vEvent.SetValue("SUMMARY", New VDataValue() With {.Value = StoreUtilities.EncodeVDataString(item.Subject)})
        End If

        sDescription = item.Body
        If Not String.IsNullOrEmpty(sDescription) Then
            vEvent.SetValue("DESCRIPTION",
                            New VDataValue() With {.Value = StoreUtilities.EncodeVDataString(sDescription)})
        End If

        If Not String.IsNullOrEmpty(item.Categories) Then
            vEvent.SetValue("CATEGORIES", item.Categories, "", True, True)
        Else
            vEvent.RemoveValue("CATEGORIES")
        End If

        ' handle recurrence
        If item.IsRecurring = 1 Then
            ' Writes item.RRULE verbatim, so the caller must have built the rule text.
            vEvent.SetValue("RRULE", item.RRULE, "", True, True)
        Else
            vEvent.RemoveValue("RRULE")
        End If

        ' handle alarm

        Dim alarmTrigger As Trigger

        ' Both conditions are required. A reminder flagged on with 0 minutes clears the alarm.
        If item.ReminderSet And item.ReminderMinutesBeforeStart > 0 Then

            alarmTrigger = New Trigger
            ' The negative sign places the trigger before the start. For example, 15 minutes gives
            ' a trigger 15 minutes earlier.
            alarmTrigger.iSign = -1
            alarmTrigger.SetMinutes(item.ReminderMinutesBeforeStart)
            SetEventAlarm(vEvent, alarmTrigger.GetValue)
        Else
            ClearEventAlarm(vEvent)
        End If

        ' TRANS must be last thing before write back to StoreItem
        vEvent.SetValue("LAST-MODIFIED", VDataUtility.FormatVDataDate(Date.UtcNow, False), "", True, True)

        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the item's stored vCalendar from AppProps, starting from the existing text so
    ''' unrelated VTODO content is kept.
    ''' </summary>
    Public Shared Function GenerateVTODO(ByVal oStoreItem As StoreItem, ByRef AppProps As TaskItemProps) As Boolean

        Try
            Dim p_sPRBNPvCalendar As String = CStr(oStoreItem.GetProperty(AppProps.ID, "PR_BNP_vCalendar"))
            ' A missing vCalendar is replaced by a minimal skeleton so that ParseSections still
            ' yields a VTODO master to write into.
            If String.IsNullOrEmpty(p_sPRBNPvCalendar) Then p_sPRBNPvCalendar = "BEGIN:VCALENDAR" & vbCrLf & "BEGIN:VTODO" & vbCrLf & "END:VTODO" & vbCrLf & "END:VCALENDAR"

            Dim p_ivCalendar As VCalendar = Nothing

            p_ivCalendar = New VCalendar
            p_ivCalendar.Load(p_sPRBNPvCalendar)

            p_ivCalendar.ParseSections(True, False, "VTODO")

            ' If no VTODO master is found, nothing is written back.
            If p_ivCalendar.Master IsNot Nothing Then
                SetVTODOProperties(p_ivCalendar.Master, AppProps, "")
                ' Overwrites the same PR_BNP_vCalendar property that was read, keyed by
                ' AppProps.ID. Any exception above is swallowed and leaves the stored text
                ' unchanged.
                oStoreItem.SetProperty(AppProps.ID, "PR_BNP_vCalendar", p_ivCalendar.Serialise, -1)
            End If
        Catch ex As Exception
        End Try

    End Function

End Class
