' Converts an EWS calendar item into the properties of a vEvent section and supplies helper types
' used around that conversion. These are a locked cache of time-zone lookups, a day-by-day cursor
' that counts occurrences of days in a weekday bit mask, a parsed list of vData parameter
' label/value pairs, and a collector that sorts ATTENDEE values into required and optional lists.
' SetVEventProperties writes DTSTART before the other properties because the parameters and bias
' it settles on are reused when deleted occurrences become EXDATE values. AppointmentDetails.Parse
' works in the other direction, reading ATTENDEE and ORGANIZER values back out of a section.
Imports System.Web.Mail
Imports CylaTia.MIME
Imports System.Text
Imports System.Runtime.InteropServices
Imports CylaTia.Administration
Imports CylaTia.Store
Imports PriraTo.DAVLIB

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports PriraTo.Core.Helper

Partial Public Class EWSItemCalendar

    ''' <summary>
    ''' Writes into vEvent and also changes item: Start and End may be shifted to local time, and
    ''' UID is filled from ItemUID when empty. Every path shown returns True, because errors from
    ''' the busy-status mapping are caught and dropped.
    ''' </summary>
    Public Shared Function SetVEventProperties(ByRef vEvent As VDataSection, ByRef item As EWS.CalendarItemType, ItemUID As String, TimeZoneId As String) As Boolean
        Dim iAttendeeResult As Integer
        Dim exDates As List(Of String)
        ' Holds the start bias found by the lookups below; after its sign is flipped it is passed
        ' to FormatVDataDate for DTSTART and reused for deleted occurrences.
        Dim iStartBias As Integer = 0
        ' Takes a copy of the DTSTART parameters so that EXDATE values are written in the same
        ' form as the start.
        Dim sExDateAttributes As String = ""

        If (item.StartSpecified) Then
            ' The caller's TimeZoneId is tried first. Only when that lookup fails and the item has
            ' its own start zone is the bias read from that zone. Start is then shifted to local
            ' time with it, and the bias is reset to 0 so it is not applied a second time when
            ' formatting.
            If (Not modTime.TimeZoneBias.GetTimeZoneBiasById(item.Start, TimeZoneId, iStartBias) AndAlso item.StartTimeZone IsNot Nothing) Then
                Dim bStartBiasFound As Boolean = EWSItemBase.CalendarItemTimeZoneInfo.GetTimeZoneBias(item.StartTimeZone, item.Start, TimeZoneId, iStartBias)
                item.Start = AppoiontmentBiasInfo.ToLocalTime(item.Start, iStartBias)
                iStartBias = 0
            End If

            ' The sign is flipped before formatting, so a bias of 60 is passed on as -60.
            iStartBias = iStartBias * -1
            Dim sStartAttributes As String = ""

            ' A UTC start with no bias is written without a time-zone parameter. An all-day event
            ' adds VALUE=DATE to mark the value as a date.
            If (iStartBias = 0 AndAlso item.Start.Kind = DateTimeKind.Utc) Then
                If (item.IsAllDayEvent) Then
                    sStartAttributes = "VALUE=DATE"
                End If
            Else
                ' In the other cases a time-zone parameter from the item is used. When one is
                ' found the bias is cleared because the value is then tied to that zone, and a UTC
                ' time with a bias and a non-empty TimeZoneId is also written with bias 0.
                sStartAttributes = CStr(GetTimeZoneAttribute(item))

                If (String.IsNullOrEmpty(sStartAttributes) = False) Then
                    iStartBias = 0
                ElseIf (iStartBias <> 0 And item.Start.Kind = DateTimeKind.Utc And TimeZoneId.Length > 0) Then
                    iStartBias = 0
                End If
            End If

            sExDateAttributes = sStartAttributes
            vEvent.SetValue("DTSTART", VDataUtility.FormatVDataDate(item.Start, item.IsAllDayEvent, iStartBias, False), sStartAttributes, True, False)
        End If

        ' Only attachments of exactly FileAttachmentType are emitted, because the type check
        ' compares types exactly and so excludes derived types. Each attachment whose content is
        ' non-null becomes its own ATTACH entry in base64, with its parameters appended to the
        ' property name.
        If (item.HasAttachmentsSpecified AndAlso item.HasAttachments AndAlso item.Attachments IsNot Nothing) Then
            For Each attachment As EWS.AttachmentType In item.Attachments
                If (attachment.GetType() Is GetType(EWS.FileAttachmentType)) Then
                    Dim fileAttachment As EWS.FileAttachmentType = CType(attachment, EWS.FileAttachmentType)
                    Dim sAttachAttributes As String = ";ENCODING=BASE64;VALUE=BINARY"

                    If (String.IsNullOrEmpty(fileAttachment.Name) = False) Then
                        ' The file name is MIME-header encoded as UTF-8 and quoted so that spaces
                        ' or semicolons in it stay inside the X-FILENAME parameter.
                        sAttachAttributes = sAttachAttributes & ";X-FILENAME=""" & PriraTo.TransferEncoding.EncodeMIMEHeader(fileAttachment.Name, "UTF-8", False, False) & """"
                    End If

                    If (fileAttachment.Content IsNot Nothing) Then
                        vEvent.AddValue("ATTACH" & sAttachAttributes, Convert.ToBase64String(fileAttachment.Content))
                    End If
                End If
            Next
        End If

        ' DTEND follows the same bias and parameter rules as DTSTART, with its own bias variable
        ' and parameter string.
        If (item.EndSpecified) Then
            Dim iEndBias As Integer = 0

            If (Not modTime.TimeZoneBias.GetTimeZoneBiasById(item.Start, TimeZoneId, iEndBias) AndAlso item.EndTimeZone IsNot Nothing) Then
                Dim bEndBiasFound As Boolean = EWSItemBase.CalendarItemTimeZoneInfo.GetTimeZoneBias(item.EndTimeZone, item.End, TimeZoneId, iEndBias)
                item.End = AppoiontmentBiasInfo.ToLocalTime(item.End, iEndBias)
                iEndBias = 0
            End If

            iEndBias = iEndBias * -1
            Dim sEndAttributes As String = ""

            If (iEndBias = 0 AndAlso item.End.Kind = DateTimeKind.Utc) Then
                If (item.IsAllDayEvent) Then
                    sEndAttributes = "VALUE=DATE"
                End If
            Else
                sEndAttributes = CStr(GetTimeZoneAttribute(item))

                If (String.IsNullOrEmpty(sEndAttributes) = False) Then
                    iEndBias = 0
                ElseIf (iEndBias <> 0 And item.End.Kind = DateTimeKind.Utc And TimeZoneId.Length > 0) Then
                    iEndBias = 0
                End If
            End If

            vEvent.SetValue("DTEND", VDataUtility.FormatVDataDate(item.End, item.IsAllDayEvent, iEndBias, False), sEndAttributes, True, False)
        End If

        If (item.IsRecurring) Then
            ' The RRULE text is built from the recurrence pattern together with the last
            ' occurrence.
            vEvent.SetValue("RRULE", GetRRule(item.Recurrence, item.LastOccurrence), "", True, True)
        End If

        If (String.IsNullOrEmpty(item.Subject) = False) Then
            ' Free-text values such as SUMMARY and LOCATION pass through EncodeVDataString with
            ' UTF-8 before being stored.
            vEvent.SetValue("SUMMARY", New VDataValue With {.Value = EncodeVDataString(item.Subject, "UTF-8")}, ValueMatchType.Exact)
        End If

        ' The body is handed to the shared helper on every call, without any Specified flag check
        ' here.
        EWSItemBase.SetVDATABodyProperty(vEvent, item.Body)

        If (String.IsNullOrEmpty(item.Location) = False) Then
            vEvent.SetValue("LOCATION", New VDataValue With {.Value = EncodeVDataString(item.Location, "UTF-8")}, ValueMatchType.Exact)
        End If

        If (item.SensitivitySpecified) Then
            ' The sensitivity enum is converted to its integer value and mapped to a CLASS value.
            vEvent.SetValue("CLASS", GetSensitityClass(CInt(item.Sensitivity)), "", True, True)
        End If

        ' STATUS is set to CONFIRMED only when a meeting request was sent; otherwise an existing
        ' STATUS is left as it is.
        If (item.MeetingRequestWasSentSpecified AndAlso item.MeetingRequestWasSent) Then
            vEvent.SetValue("STATUS", New VDataValue With {.Value = EncodeVDataString("CONFIRMED", "UTF-8")}, ValueMatchType.Exact)
        End If

        exDates = New List(Of String)()

        ' When DTSTART had no parameters, a UTC occurrence is formatted with bias 0 and any other
        ' occurrence with the start bias. When DTSTART had parameters, every value uses bias 0,
        ' and a UTC occurrence clears the shared parameters. For example, VALUE=DATE on DTSTART
        ' plus one UTC deleted occurrence gives an EXDATE line with no parameters.
        If (item.DeletedOccurrences IsNot Nothing) Then
            For Each deletedOccurrence As EWS.DeletedOccurrenceInfoType In item.DeletedOccurrences
                If (String.IsNullOrEmpty(sExDateAttributes)) Then
                    If (deletedOccurrence.Start.Kind = DateTimeKind.Utc) Then
                        exDates.Add(VDataUtility.FormatVDataDate(deletedOccurrence.Start, item.IsAllDayEvent, 0, False))
                    Else
                        exDates.Add(VDataUtility.FormatVDataDate(deletedOccurrence.Start, item.IsAllDayEvent, iStartBias, False))
                    End If
                Else
                    exDates.Add(VDataUtility.FormatVDataDate(deletedOccurrence.Start, item.IsAllDayEvent, 0, False))

                    If (deletedOccurrence.Start.Kind = DateTimeKind.Utc) Then
                        sExDateAttributes = ""
                    End If
                End If
            Next
        End If

        If (exDates.Count > 0) Then
            ' All deleted occurrences are joined with commas into a single EXDATE property.
            vEvent.SetValue("EXDATE", String.Join(",", exDates.ToArray()), sExDateAttributes, True, True)
        End If

        ' Existing ATTENDEE values are removed before SetAttendees so the section ends up listing
        ' only the item's current attendees.
        vEvent.RemoveValue("ATTENDEE", "")
        iAttendeeResult = SetAttendees(vEvent, item)

        If (item.Organizer IsNot Nothing AndAlso item.Organizer.Item IsNot Nothing AndAlso String.IsNullOrEmpty(item.Organizer.Item.EmailAddress) = False) Then
            ' The organizer address is used both as the CN parameter and as the mailto value.
            vEvent.SetValue("ORGANIZER", New VDataValue With {.Attributes = "CN=" & item.Organizer.Item.EmailAddress, .Value = "mailto:" & item.Organizer.Item.EmailAddress}, ValueMatchType.Exact)
        End If

        ' The fallback UID is written back into item, so the caller's object keeps the same UID
        ' that goes into the vEvent.
        If (String.IsNullOrEmpty(item.UID)) Then
            item.UID = ItemUID
        End If

        vEvent.SetValue("UID", New VDataValue With {.Value = item.UID}, ValueMatchType.Exact)
        ' LAST-MODIFIED is stamped with the current UTC time on every call, whether or not
        ' anything else changed.
        vEvent.SetValue("LAST-MODIFIED", VDataUtility.FormatVDataDate(DateTime.UtcNow, False, 0, False), "", True, True)

        If (item.IsAllDayEvent) Then
            vEvent.SetValue("X-MICROSOFT-CDO-ALLDAYEVENT", "TRUE", "", True, True)
        End If

        If (item.LegacyFreeBusyStatusSpecified) Then
            ' Any exception from the busy-status mapping is discarded, so the property is simply
            ' left unset and the rest of the event stays written.
            Try
                vEvent.SetValue("X-MICROSOFT-CDO-BUSYSTATUS", CylaTia.Appointments.AppointmentItem.GetCDOBusyStatus(CInt(item.LegacyFreeBusyStatus).ToString()), "", True, True)
            Catch ex As Exception
            End Try
        End If

        Return True
    End Function

    ''' <summary>
    ''' Keeps time-zone lookups by id under a lock. The first lookup for an id stores its result,
    ''' even Nothing, so later calls with that id never repeat the lookup. An empty or null id
    ''' returns Nothing without taking the lock.
    ''' </summary>
    Class TimeZoneCache
        Private mut As New Object

        Public TimeZones As New Dictionary(Of String, InteropTimeZoneInfo)
        Public Function GetTimeZone(TimeZoneId As String) As InteropTimeZoneInfo
            Dim data As InteropTimeZoneInfo = Nothing

            If String.IsNullOrEmpty(TimeZoneId) = False Then
                SyncLock mut
                    If TimeZones.TryGetValue(TimeZoneId, data) = False Then
                        data = CylaTia.Administration.modTimeZone.GetTimeZonebyID(TimeZoneId)
                        TimeZones.Add(TimeZoneId, data)
                    End If
                End SyncLock
            End If


            Return data
        End Function

    End Class

    ''' <summary>
    ''' Members take implicit values 0 to 6 in declared order. Unused occupies 4, which makes
    ''' YearlyAbsolute 5 and YearlyRelative 6.
    ''' </summary>
    Public Enum RecurrenceType
        Daily
        Weekly
        MonthlyAbsolute
        MonthlyRelative
        Unused
        YearlyAbsolute
        YearlyRelative
    End Enum
    ''' <summary>
    ''' A cursor that walks calendar days from CurrentDay. Bit n of DOWMask stands for DayOfWeek n,
    ''' where Sunday is 0, and InstanceIndex counts the mask days passed. FindIndexOfDOWInstance
    ''' finds which occurrence a date is, and FindRelativeDOWInstance finds the date of the Nth
    ''' occurrence. SetMask must be called first, because the mask starts at 0.
    ''' </summary>
    Class InstanceOccurrenceDetails
        Public InstanceDate As DateTime
        Public CurrentDay As DateTime
        Public DOWMask As Integer
        Public TargetInstance As Integer
        Public InstanceIndex As Integer
        Public bFound As Boolean = False


        ''' <summary>
        ''' Only the starting day is set here; TargetInstance, InstanceIndex and InstanceDate remain
        ''' at their defaults until a seek method sets them.
        ''' </summary>
        Public Sub New(GMTDate As DateTime)
            Me.CurrentDay = GMTDate
        End Sub

        Public Sub SetMask(sDaysOfWeek As String, originalStartLocalTime As DateTime, StartLocalBias As Integer)
            ' The mask is filled from the days-of-week text, with the original local start time
            ' and its bias passed along to the parser.
            EWSItemBase.ParseDOWMaskFromDaysOfWeek(DOWMask, sDaysOfWeek, originalStartLocalTime, StartLocalBias)
        End Sub
        ''' <summary>
        ''' Advances one day at a time up to the next Sunday, which is the week boundary, counting
        ''' mask days but not the starting day. It stops early and sets bFound once InstanceDate is
        ''' reached. The function result is always True, so callers read bFound instead.
        ''' </summary>
        Public Function SeekDayUntilEndOfWeek() As Boolean
            SeekDayUntilEndOfWeek = True

            While (Me.CurrentDay.DayOfWeek <> DayOfWeek.Sunday)
                Me.CurrentDay = Me.CurrentDay.AddDays(1)

                If (Me.DOWIsSetInMask(Me.CurrentDay.DayOfWeek, Me.DOWMask)) Then
                    Me.InstanceIndex += 1
                End If

                If (Me.CurrentDay >= Me.InstanceDate) Then
                    Me.bFound = True
                    Exit While
                End If
            End While
        End Function
        Public Function RemainingInstances() As Integer
            RemainingInstances = Me.TargetInstance - Me.InstanceIndex
        End Function
        Shared Function DOWIsSetInMask(ByVal DOW As DayOfWeek, ByVal DOWMask As Integer) As Boolean
            ' Tests bit DOW of the mask. For example, mask 34 (binary 100010) has Monday (bit 1,
            ' value 2) and Friday (bit 5, value 32) set.
            DOWIsSetInMask = (DOWMask And CLng(Math.Pow(2, DOW))) <> 0
        End Function
        ''' <summary>
        ''' Counts the set bits 0 to 6, which is the number of occurrences in one full week; mask 34
        ''' gives 2.
        ''' </summary>
        Shared Function GetWholeWeekInstanceCount(ByVal iDOWMask As Integer) As Integer
            Dim instanceCount As Integer = 0
            Dim iDay As Integer = 0

            While (iDay <= 6)
                If ((iDOWMask And CLng(Math.Pow(2, iDay))) <> 0) Then
                    instanceCount += 1
                End If

                iDay += 1
            End While

            GetWholeWeekInstanceCount = instanceCount
        End Function
        ''' <summary>
        ''' Counts CurrentDay itself, then moves forward one day at a time until InstanceIndex
        ''' reaches TargetInstance, and records that day in InstanceDate.
        ''' </summary>
        Public Function SeekInstancesByDay() As Boolean
            While (Me.InstanceIndex < Me.TargetInstance)
                If (Me.DOWIsSetInMask(Me.CurrentDay.DayOfWeek, Me.DOWMask)) Then
                    Me.InstanceIndex += 1
                End If

                If (Me.InstanceIndex = Me.TargetInstance) Then
                    Me.InstanceDate = CurrentDay
                    bFound = True
                    Exit While
                Else
                    Me.CurrentDay = Me.CurrentDay.AddDays(1)
                End If
            End While

            SeekInstancesByDay = Me.bFound
        End Function
        ''' <summary>
        ''' Counts from CurrentDay inclusive up to the day before the next Sunday. A Sunday start is
        ''' handled first because otherwise the loop, which stops at Sunday, would end at once. When
        ''' nothing is found, CurrentDay is left on the next Sunday.
        ''' </summary>
        Public Function SeekInstancesUntilFirstDayOfWeek() As Boolean
            If (Me.CurrentDay.DayOfWeek = DayOfWeek.Sunday) Then
                If (Me.DOWIsSetInMask(Me.CurrentDay.DayOfWeek, Me.DOWMask)) Then
                    Me.InstanceIndex += 1

                    If (Me.InstanceIndex = Me.TargetInstance) Then
                        ' InstanceDate is not updated in this branch; when FindRelativeDOWInstance
                        ' is the caller it already equals CurrentDay.
                        bFound = True
                    Else
                        Me.CurrentDay = Me.CurrentDay.AddDays(1)
                    End If
                Else
                    Me.CurrentDay = Me.CurrentDay.AddDays(1)
                End If
            End If

            While (Me.CurrentDay.DayOfWeek <> DayOfWeek.Sunday)
                If (Me.DOWIsSetInMask(Me.CurrentDay.DayOfWeek, Me.DOWMask)) Then
                    Me.InstanceIndex += 1
                End If

                If (Me.InstanceIndex = Me.TargetInstance) Then
                    Me.InstanceDate = CurrentDay
                    bFound = True
                    Exit While
                Else
                    Me.CurrentDay = Me.CurrentDay.AddDays(1)
                End If
            End While

            SeekInstancesUntilFirstDayOfWeek = Me.bFound
        End Function

        ''' <summary>
        ''' Moves CurrentDay forward by up to 7 days to the first mask day, which counts as instance
        ''' 1, then counts mask days up to TargetDate. For example, with a Monday and Friday mask
        ''' starting on a Monday, the Friday of the following week ends with InstanceIndex 4. The
        ''' result is False when the mask is empty.
        ''' </summary>
        Public Function FindIndexOfDOWInstance(ByVal TargetDate As Date) As Boolean
            Dim bRetry As Boolean = True

            Dim bFound As Boolean = False
            Dim iRetries As Integer = 0

            Do
                iRetries += 1
                bFound = Me.DOWIsSetInMask(Me.CurrentDay.DayOfWeek, Me.DOWMask)

                If (Not bFound) Then
                    Me.CurrentDay = Me.CurrentDay.AddDays(1)
                End If
            Loop While (Not bFound And iRetries < 7)

            If (bFound) Then
                Me.InstanceDate = TargetDate
                Me.InstanceIndex = 1
                Me.SeekDayUntilEndOfWeek()

                If (Not Me.bFound) Then
                    ' DateInterval.Weekday gives the number of whole weeks between the dates. For
                    ' a target five days after this Sunday it is 0, so no jump is made and the day
                    ' walk below covers the rest.
                    Dim iWeeksBetween As Integer = DateDiff(DateInterval.Weekday, Me.CurrentDay, TargetDate)

                    If (iWeeksBetween > 0) Then
                        'now that the current day is sunday, the days between the current
                        'day andd the target date always consist of whole weeks.
                        'so in the total instance count we may add just WholeWeekInstanceCount
                        'for every week between the day and the target date.
                        Me.InstanceIndex += iWeeksBetween * Me.GetWholeWeekInstanceCount(Me.DOWMask)
                        'now the current date may safely be set to the first week of the days
                        'between the current day and the target date
                        Me.CurrentDay = Me.CurrentDay.AddDays(iWeeksBetween * 7)
                    End If
                End If

                If (Not Me.bFound) Then
                    Me.SeekDayUntilDay()
                End If

                bRetry = Me.bFound
            Else
                bRetry = False
            End If

            FindIndexOfDOWInstance = bRetry
        End Function
        ''' <summary>
        ''' Advances from CurrentDay, exclusive, to InstanceDate, inclusive, counting mask days. If
        ''' CurrentDay is already on or past InstanceDate, nothing moves and bFound keeps its
        ''' earlier value.
        ''' </summary>
        Public Function SeekDayUntilDay() As Boolean
            While (Me.CurrentDay < Me.InstanceDate)
                Me.CurrentDay = Me.CurrentDay.AddDays(1)

                If (Me.DOWIsSetInMask(Me.CurrentDay.DayOfWeek, Me.DOWMask)) Then
                    Me.InstanceIndex += 1
                End If

                If (Me.CurrentDay >= Me.InstanceDate) Then
                    Me.bFound = True
                    Exit While
                End If
            End While

            SeekDayUntilDay = Me.bFound
        End Function
        ''' <summary>
        ''' Counts from CurrentDay inclusive, adding onto any existing InstanceIndex. It first
        ''' finishes the partial week, then jumps whole weeks, then walks day by day. For example,
        ''' with a Monday and Friday mask, a Wednesday start and OccurrenceIndex 5, the partial week
        ''' counts Friday as 1. Then 4 remain, 4 \ 2 - 1 = 1 week is skipped (index 3), and the walk
        ''' counts Monday as 4 and Friday as 5.
        ''' </summary>
        Public Function FindRelativeDOWInstance(ByVal OccurrenceIndex As Integer) As Boolean
            Me.TargetInstance = OccurrenceIndex
            Me.InstanceDate = CurrentDay
            bFound = False
            Me.SeekInstancesUntilFirstDayOfWeek()

            If (Not Me.bFound) Then
                Dim iWholeWeekInstances As Integer = Me.GetWholeWeekInstanceCount(Me.DOWMask)
                Dim iWeeksToSearch As Integer = 0

                If (iWholeWeekInstances > 0) Then
                    iWeeksToSearch = Me.RemainingInstances() \ iWholeWeekInstances
                End If

                ' One week is held back so the last occurrence is always reached by the day walk,
                ' which sets its date. Jumping all 2 weeks in the example would raise the index to
                ' 5 while sitting on a Sunday that has no matching date.
                iWeeksToSearch -= 1

                If (iWeeksToSearch > 0) Then
                    Me.InstanceIndex += iWeeksToSearch * iWholeWeekInstances
                    Me.CurrentDay = Me.CurrentDay.AddDays(iWeeksToSearch * 7)
                End If
            End If

            If (Not Me.bFound) Then
                Me.SeekInstancesByDay()
            End If

            FindRelativeDOWInstance = Me.bFound
        End Function
    End Class

    'from https://msdn.microsoft.com/en-us/library/ms868657.aspx
    'Response definition:
    'AllAttendees List of ALL meeting invitees
    'RequiredAttendees List invitees designated as ‘REQ-PERSON’
    'OptionalAttendees List of invitees designated as ‘OPT-PERSON’
    'NonParticipatingAttendees List of invitees designated as ‘NONPARTICIPANT’ – This list is often ignored unless the meeting can’t be held without their attendance.
    Public Enum AttendeeScope
        AllAttendees = 0
        RequiredAttendees = 1
        OptionalAttendees = 2
        NonParticipatingAttendees = 3
    End Enum


    Public Enum CalendarUpdateResult
        [Failed] = 0
        [Success] = 1
        [SuccessWithNotifiableChange] = 2
    End Enum

    ''' <summary>
    ''' One parameter of a vData value, stored as a label and its unquoted value.
    ''' </summary>
    Public Class Attribute
        Public Label As String
        Public Value As String
        Public Sub New()
        End Sub
        Public Sub New(sLabel As String, sValue As String)
            Me.Label = sLabel
            Me.Value = sValue
        End Sub
    End Class
    ''' <summary>
    ''' An ordered list of the parameters parsed from a VDataValue. Lookups ignore case, and the
    ''' first matching label wins.
    ''' </summary>
    Public Class AttributeList
        Inherits List(Of EWSItemCalendar.Attribute)
        Public Sub New()
        End Sub
        Public Sub New(dv As PriraTo.DAVLIB.VDataValue)
            Me.Load(dv)
        End Sub

        ''' <summary>
        ''' Appends to the list without clearing it. Each pass takes the label up to the next "="
        ''' and the value up to the next ";" or the end of the text. For example,
        ''' "CN=x;ROLE=REQ-PARTICIPANT" gives (CN, x) and (ROLE, REQ-PARTICIPANT). Parsing stops
        ''' when no further "=" is found or the label is empty.
        ''' </summary>
        Public Sub Load(dv As VDataValue)
            Dim i1 As Integer = 0
            Dim i2 As Integer = 0
            Dim bFurther As Boolean = True

            If (String.IsNullOrEmpty(dv.Attributes) = False) Then
                While (bFurther)
                    i1 = dv.Attributes.IndexOf("=", i2)

                    Dim sLabel As String = ""
                    Dim sValue As String = ""

                    ' i1 > 0 excludes both a missing "=" (-1) and an "=" at position 0; either
                    ' leaves the label empty and ends the loop.
                    If (i1 > 0) Then
                        sLabel = dv.Attributes.Substring(i2, i1 - i2)
                    End If

                    If (String.IsNullOrEmpty(sLabel) = False) Then
                        Dim iEnd As Integer = dv.Attributes.IndexOf(";", i1)
                        Dim iStart As Integer = i1 + 1

                        If (iEnd > 0) Then
                            sValue = dv.Attributes.Substring(iStart, iEnd - iStart)
                        Else
                            sValue = dv.Attributes.Substring(iStart)
                            bFurther = False
                        End If

                        ' Parsing resumes just after the ";" that ended this value.
                        i2 = iEnd + 1

                        ' Labels are trimmed of spaces, and values lose their surrounding quotes.
                        Me.Add(New EWSItemCalendar.Attribute(Trim(sLabel), Me.UnEscapeValue(sValue)))
                    Else
                        bFurther = False
                    End If
                End While
            End If

        End Sub

        ''' <summary>
        ''' Both sides are lowered with ToLowerInvariant, so "cn" finds "CN"; only the first match
        ''' is returned.
        ''' </summary>
        Public Function TryGetAttribute(sLabel As String, ByRef Result As EWSItemCalendar.Attribute) As Boolean
            Dim collResult As EWSItemCalendar.AttributeList = Me
            Result = Nothing
            Dim bFound As Boolean = False

            Dim sLabelComp As String = sLabel.ToLowerInvariant()
            For Each attrVal As Attribute In collResult
                If (attrVal.Label.ToLowerInvariant() = sLabelComp) Then
                    Result = attrVal
                    bFound = True
                    Exit For
                End If
            Next

            TryGetAttribute = bFound
        End Function

        ''' <summary>
        ''' Removes only the first matching entry. It returns True whether or not a match existed,
        ''' and False only when an exception is raised.
        ''' </summary>
        Public Function RemoveAttribute(sLabel As String) As Boolean
            Try
                Dim attrval As Attribute = Nothing

                If (Me.TryGetAttribute(sLabel, attrval)) Then
                    Me.Remove(attrval)
                End If

                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A match is updated in place, keeping its position and original label casing; otherwise a
        ''' new pair is appended. The result is True on every call.
        ''' </summary>
        Public Function SetAttribute(sLabel As String, sValue As String) As Boolean
            Dim bOK As Boolean = True
            Dim attrVal As Attribute = Nothing

            If (Me.TryGetAttribute(sLabel, attrVal)) Then
                attrVal.Value = sValue
            Else
                Me.Add(New EWSItemCalendar.Attribute(sLabel, sValue))
            End If

            SetAttribute = bOK
        End Function

        Public Function UnEscapeValue(sValue As String) As String
            If (sValue.StartsWith("""") And sValue.EndsWith("""")) Then
                ' Trim strips every leading and trailing quote character, so a value wrapped in
                ' doubled quotes loses all of them, and a lone quote becomes an empty string.
                Return sValue.Trim({""""c})
            Else
                Return sValue
            End If
        End Function

        ''' <summary>
        ''' Quotes values that contain a space, ";" or "=", leaving already-quoted values and plain
        ''' values unchanged.
        ''' </summary>
        Public Function EscapeValue(sValue As String) As String
            If (sValue.StartsWith("""") And sValue.EndsWith("""")) Then
                Return sValue ' already escaped
            ElseIf (sValue.Contains(" ") Or sValue.Contains(";") Or sValue.Contains("=")) Then
                Return """" & sValue & """"
            Else
                Return sValue ' dont need to encode it
            End If
        End Function

        ''' <summary>
        ''' Joins the pairs as label=value with ";" between them and no leading separator. For
        ''' example, (CN, "a b") and (ROLE, REQ) give CN="a b";ROLE=REQ when escaping is on.
        ''' </summary>
        Public Function Serialize(Optional bEscape As Boolean = True) As String
            Dim Result As String = ""

            For Each attrVal As EWSItemCalendar.Attribute In Me
                If (String.IsNullOrEmpty(Result) = False) Then Result &= ";"
                Result &= attrVal.Label & "="
                If (bEscape) Then
                    Result &= EscapeValue(attrVal.Value)
                Else
                    Result &= attrVal.Value
                End If
            Next

            Return Result
        End Function
    End Class

    ''' <summary>
    ''' Collects ATTENDEE values from a vEvent section into separate required and optional lists.
    ''' </summary>
    Public Class AppointmentDetails
        Public OptionalAttendees As New List(Of EWS.AttendeeType)()
        Public RequiredAttendees As New List(Of EWS.AttendeeType)()

        ''' <summary>
        ''' The response comes from the first keyword found among accepted, declined, tentative and
        ''' needs-action, in that order; otherwise the passed ResponseType is kept. Forced entries
        ''' go to the required list. Entries with no parameters or with "opt-participant" go to the
        ''' optional list, and all others go to the required list. The value is passed on
        ''' unnormalized.
        ''' </summary>
        Public Sub AdddvAttendee(ByVal dvAttendee As VDataValue, Optional ByVal bForceAsRequiredRecipient As Boolean = False, Optional ByVal ResponseType As EWS.ResponseTypeType = EWS.ResponseTypeType.Unknown)
            If (String.IsNullOrEmpty(dvAttendee.Value) = False) Then

                If (String.IsNullOrEmpty(dvAttendee.Attributes) = False) Then
                    If (dvAttendee.Attributes.ToLowerInvariant.Contains("accepted")) Then
                        ResponseType = EWS.ResponseTypeType.Accept
                    ElseIf (dvAttendee.Attributes.ToLowerInvariant.Contains("declined")) Then
                        ResponseType = EWS.ResponseTypeType.Decline
                    ElseIf (dvAttendee.Attributes.ToLowerInvariant.Contains("tentative")) Then
                        ResponseType = EWS.ResponseTypeType.Tentative
                    ElseIf (dvAttendee.Attributes.ToLowerInvariant.Contains("needs-action")) Then
                        ResponseType = EWS.ResponseTypeType.NoResponseReceived
                    End If
                End If

                If (bForceAsRequiredRecipient = True) Then
                    Dim sEmail As String = dvAttendee.Value
                    AddAttendee(Me.RequiredAttendees, sEmail, ResponseType)
                ElseIf String.IsNullOrEmpty(dvAttendee.Attributes) OrElse dvAttendee.Attributes.ToLowerInvariant().Contains("opt-participant") Then
                    Dim sEmail As String = dvAttendee.Value
                    AddAttendee(Me.OptionalAttendees, sEmail, ResponseType)
                Else
                    Dim sEmail As String = dvAttendee.Value
                    AddAttendee(Me.RequiredAttendees, sEmail, ResponseType)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Addresses are compared after normalization, and an attendee matching the organizer is
        ''' forced into the required list. With bEnsureOrganiserIsAttending set, the organizer is
        ''' added as required when no required entry has its address. A null section leaves both
        ''' lists unchanged.
        ''' </summary>
        Public Sub Parse(oVSection As VDataSection, Optional ByVal bEnsureOrganiserIsAttending As Boolean = True)
            If (oVSection IsNot Nothing) Then
                Dim sOrganizer As String = ""
                Dim dvOrganizer As VDataValue = oVSection.GetValue("ORGANIZER", ValueMatchType.Exact, Nothing)

                If (dvOrganizer IsNot Nothing) Then
                    sOrganizer = CylaTiaUtility.NormalizeEmailAddress(dvOrganizer.Value)
                End If
                For Each kv As KeyValuePair(Of String, VDataValue) In oVSection.GetValuesMatching("ATTENDEE", Nothing)
                    Dim bIsOrganiser As Boolean = (CylaTiaUtility.NormalizeEmailAddress(kv.Value.Value) = sOrganizer)

                    If (bIsOrganiser) Then
                        Me.AdddvAttendee(kv.Value, True, EWS.ResponseTypeType.Unknown)
                    Else
                        Me.AdddvAttendee(kv.Value, False, EWS.ResponseTypeType.Unknown)
                    End If
                Next

                If (bEnsureOrganiserIsAttending) Then
                    If (dvOrganizer IsNot Nothing) Then
                        Dim bFound As Boolean = False

                        If (Me.RequiredAttendees IsNot Nothing) Then
                            For Each attend As EWS.AttendeeType In Me.RequiredAttendees
                                ' The stored attendee address is compared to the normalized
                                ' organizer address, so whether they match depends on the form
                                ' AddAttendee stores.
                                If (attend.Mailbox.EmailAddress = sOrganizer) Then
                                    bFound = True
                                    Exit For
                                End If
                            Next
                        End If

                        If (bFound = False) Then
                            Me.AdddvAttendee(dvOrganizer, True, EWS.ResponseTypeType.Unknown)
                        End If
                    End If
                End If
            End If
        End Sub
    End Class
End Class
