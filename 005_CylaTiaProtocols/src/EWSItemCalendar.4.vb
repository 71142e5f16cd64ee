' Converts iCalendar data held in mail items into EWS structures and writes attendee replies back
' to the stored calendar entry. Time zones come from the VTIMEZONE transitions in a VCalendar, or
' from a time zone id that falls back to those transitions. Calendar text is taken from MIME
' content: the whole body when there are no parts, otherwise the first part whose content type
' mentions calendar. Meeting responses go through TryGetAttendee, then SetAttendeeStatus, then the
' calendar item in the mailbox's /calendar folder, which is re-saved. Mailbox SMTP addresses from
' the address map are lower-cased so that TryGetAttendee's exact comparison can match them.
Imports CylaTia.Appointments
Imports PriraTo.DAVLIB
Imports System.IO

Partial Public Class EWSItemCalendar

    ''' <summary>
    ''' Builds an EWS TimeZoneType from the VTIMEZONE transitions that apply at a reference date.
    ''' That date is 1 January of iYear when iYear is positive, otherwise the master event's
    ''' DTSTART. Returns Nothing when vCalendar is Nothing or no transitions are found. Any
    ''' exception is swallowed. Because mezYones is assigned before its fields are set, a failure
    ''' part way returns the object as far as it was filled.
    ''' </summary>
    Public Shared Function GetMeetingTimeZone(ByVal vCalendar As VCalendar, Optional iYear As Integer = 0) As EWS.TimeZoneType
        Dim mezYones As EWS.TimeZoneType = Nothing
        Try
            If vCalendar IsNot Nothing Then

                ' This default is only kept when neither branch below assigns dNow.
                Dim dNow As Date = Now

                If iYear > 0 Then
                    dNow = DateSerial(iYear, 1, 1)
                Else
                    Dim dElements As New DateElements
                    AppointmentItem.ParseDate(dElements, vCalendar.Master, "DTSTART", vCalendar, False)
                    dNow = dElements.value
                End If

                Dim listTransitions As AppointmentItem.TimeZoneData = AppointmentItem.GetTransitions(vCalendar, dNow)
                If listTransitions IsNot Nothing Then
                    mezYones = New EWS.TimeZoneType
                    With mezYones
                        .TimeZoneName = listTransitions.sTimeZone
                        Dim biasStandard As Integer = 0
                        ' The base offset comes from the standard period. When GetBiasFromOffset
                        ' cannot parse the offset string, that string is copied into BaseOffset
                        ' unchanged.
                        If GetBiasFromOffset(listTransitions.Standard.sOffset, biasStandard) Then
                            .BaseOffset = GetOffsetFromBias(biasStandard)
                        Else
                            .BaseOffset = listTransitions.Standard.sOffset
                        End If

                        ' A daylight section is added only when the daylight period has an RRULE.
                        ' Zones without daylight saving therefore get just a base offset.
                        If Not String.IsNullOrEmpty(listTransitions.Daylight.sRule) Then
                            Dim recurrenceInfoDaylight As New PriraTo.DAVLIB.VRecurrence.RecurrenceInfo
                            VRecurrence.GetRecurrenceFromRRule(listTransitions.Daylight.sRule, recurrenceInfoDaylight)

                            If recurrenceInfoDaylight IsNot Nothing Then
                                .Daylight = New EWS.TimeChangeType
                                .Daylight.TimeZoneName = "Daylight"

                                Dim ts1 As TimeSpan = TimeSpan.FromMinutes(VCalendar.ParseBiasFromOffset(listTransitions.Standard.sOffset, True))
                                Dim ts2 As TimeSpan = TimeSpan.FromMinutes(VCalendar.ParseBiasFromOffset(listTransitions.Daylight.sOffset, True))

                                ' The daylight offset is the difference between the two parsed
                                ' values, not the daylight offset itself. For example, parsed
                                ' values of 60 for standard and 120 for daylight pass -60 to
                                ' GetOffsetFromBias.
                                .Daylight.Offset = GetOffsetFromBias(ts1.TotalMinutes - ts2.TotalMinutes)

                                Dim relativeYearlyRecurrencePattern As New EWS.RelativeYearlyRecurrencePatternType
                                ' The weekday is taken from the RRULE's day-of-week mask and
                                ' stored as the System.DayOfWeek member name, for example
                                ' "Sunday".
                                relativeYearlyRecurrencePattern.DaysOfWeek = [Enum].GetName(GetType(System.DayOfWeek), GetDayOfWeekFromMask(recurrenceInfoDaylight.lDOWMask))
                                relativeYearlyRecurrencePattern.DayOfWeekIndex = GetDayOfWeekIndex(recurrenceInfoDaylight.lNth)
                                ' The RRULE month is 1-based and the enum is treated as 0-based,
                                ' so month 3 becomes 2. If the assignment throws, January is used.
                                Try
                                    relativeYearlyRecurrencePattern.Month = recurrenceInfoDaylight.lMonthOfYear - 1
                                Catch ex As Exception
                                    relativeYearlyRecurrencePattern.Month = EWS.MonthNamesType.January
                                End Try
                                .Daylight.Item = relativeYearlyRecurrencePattern
                                .Daylight.Time = listTransitions.Daylight.dDate
                            End If
                        End If

                        If Not String.IsNullOrEmpty(listTransitions.Standard.sRule) Then
                            Dim recurrenceInfoStandard As New PriraTo.DAVLIB.VRecurrence.RecurrenceInfo
                            VRecurrence.GetRecurrenceFromRRule(listTransitions.Standard.sRule, recurrenceInfoStandard)

                            If recurrenceInfoStandard IsNot Nothing Then
                                Dim relativeYearlyRecurrencePattern As New EWS.RelativeYearlyRecurrencePatternType
                                .Standard = New EWS.TimeChangeType
                                .Standard.TimeZoneName = "Standard"

                                ' The standard period is the base, so its offset relative to
                                ' BaseOffset is zero minutes.
                                .Standard.Offset = "-PT0M"

                                relativeYearlyRecurrencePattern.DaysOfWeek = [Enum].GetName(GetType(System.DayOfWeek), GetDayOfWeekFromMask(recurrenceInfoStandard.lDOWMask))
                                relativeYearlyRecurrencePattern.DayOfWeekIndex = GetDayOfWeekIndex(recurrenceInfoStandard.lNth)
                                relativeYearlyRecurrencePattern.Month = recurrenceInfoStandard.lMonthOfYear - 1 '0 based
                                .Standard.Item = relativeYearlyRecurrencePattern
                            Else
                                .Standard.Time = listTransitions.Standard.dDate
                            End If
                        End If
                    End With

                End If
            End If
        Catch ex As Exception

        End Try
        Return mezYones
    End Function

    ''' <summary>
    ''' Maps an RRULE occurrence number to the EWS week index. Only 1 to 4 map directly. Any other
    ''' value, such as 5 or -1, falls through to First.
    ''' </summary>
    Public Shared Function GetDayOfWeekIndex(lNth As Integer) As EWS.DayOfWeekIndexType
        Select Case lNth
            Case 1
                Return EWS.DayOfWeekIndexType.First
            Case 2
                Return EWS.DayOfWeekIndexType.Second
            Case 3
                Return EWS.DayOfWeekIndexType.Third
            Case 4
                Return EWS.DayOfWeekIndexType.Fourth
        End Select
        Return EWS.DayOfWeekIndexType.First
    End Function

    ''' <summary>
    ''' Looks the id up in TimeZones first. The VCalendar's own transitions are used only when that
    ''' lookup returns Nothing and a calendar was passed. An empty id returns Nothing even when a
    ''' calendar is supplied.
    ''' </summary>
    Public Shared Function GetMeetingTimeZone(ByVal sTimeZoneId As String, Optional iYear As Integer = 0, Optional vCalendar As VCalendar = Nothing) As EWS.TimeZoneType
        Dim mezYones As EWS.TimeZoneType = Nothing

        If Not String.IsNullOrEmpty(sTimeZoneId) Then
            Dim timeZoneInfo As InteropTimeZoneInfo = TimeZones.GetTimeZone(sTimeZoneId)
            If timeZoneInfo IsNot Nothing Then
                mezYones = GetMeetingTimeZone(timeZoneInfo, iYear)
            Else
                If vCalendar IsNot Nothing Then
                    mezYones = GetMeetingTimeZone(vCalendar, iYear)
                End If
            End If
        End If

        Return mezYones

    End Function

    ''' <summary>
    ''' Loads raw MIME text and parses the iCalendar it carries. Only VEVENT sections are parsed.
    ''' Returns Nothing for empty input, a failed load, or when no calendar part is found.
    ''' </summary>
    Public Shared Function GetCalendarFromMIMEContent(ByVal sMIME As String) As VCalendar
        Dim cal As VCalendar = Nothing
        If Not String.IsNullOrEmpty(sMIME) Then
            Dim sICALContent As String = ""

            Dim mimeMessage As New CylaTia.MIME.MIMEMessage()
            If (mimeMessage.Load(sMIME) = True) Then
                ' A message without parts is treated as the calendar body itself. Otherwise the
                ' first part whose lower-cased content type contains "calendar" wins.
                If (mimeMessage.BoundaryList.Count = 0) Then
                    sICALContent = mimeMessage.DecodeContentAsString
                Else
                    For Each boundaryObj As CylaTia.MIME.MIMEBoundary In mimeMessage.BoundaryList
                        If (boundaryObj.ContentType.ToLowerInvariant().Contains("calendar")) Then
                            sICALContent = boundaryObj.DecodeContentAsString
                            Exit For
                        End If
                    Next
                End If
            End If

            If Not String.IsNullOrEmpty(sICALContent) Then
                cal = New VCalendar()
                cal.Load(sICALContent)
                cal.ParseSections(True, True, "VEVENT")
            End If
        End If
        Return cal
    End Function


    ''' <summary>
    ''' EWS MIME content arrives base64 encoded. It is decoded as UTF-8 text and then parsed by the
    ''' string overload. Nothing input gives Nothing.
    ''' </summary>
    Public Shared Function GetCalendarFromMIMEContent(ByVal MIMEContent As EWS.MimeContentType) As VCalendar
        Dim cal As VCalendar = Nothing
        Dim sICALContent As String = String.Empty

        If MIMEContent IsNot Nothing Then
            sICALContent = EWSUtility.DecodeFrom64(MIMEContent.Value, "UTF-8")
            cal = GetCalendarFromMIMEContent(sICALContent)
        End If

        Return cal
    End Function

    ''' <summary>
    ''' Finds the ATTENDEE entry for one of the given addresses. With several attendees, each value
    ''' is lower-cased and normalized, then compared exactly with the array entries, so those
    ''' entries must already be lower-case and normalized. With exactly one attendee, that attendee
    ''' is returned whatever its address, and success means only that its value is non-empty. With
    ''' none, the result is False and Attendee is left untouched.
    ''' </summary>
    Public Shared Function TryGetAttendee(ByVal oVCalendar As VCalendar, ByVal arrAddresses() As String, ByRef Attendee As VDataValue) As Boolean
        Dim result As Boolean = False

        Dim valuesMatchingAttendee As List(Of System.Collections.Generic.KeyValuePair(Of String, PriraTo.DAVLIB.VDataValue)) = oVCalendar.Master.GetValuesMatching("ATTENDEE")

        If valuesMatchingAttendee.Count > 1 Then
            '
            ' If there are multiple attendees matching . . .
            '
            For Each keyValObj In valuesMatchingAttendee
                ' Lower-casing before normalizing is what lets this match the lower-cased
                ' addresses from GetMailboxEMailAddresses.
                Dim sEmailAddress As String = CylaTiaUtility.NormalizeEmailAddress(keyValObj.Value.Value.ToLowerInvariant)

                For Each sAdr In arrAddresses
                    If sEmailAddress.Equals(sAdr) Then
                        Attendee = keyValObj.Value
                        result = True
                        Exit For
                    End If
                Next

                ' The outer loop stops once Attendee is set, so callers must pass Attendee as
                ' Nothing. Otherwise the search ends after the first attendee.
                If Attendee IsNot Nothing Then
                    Exit For
                End If

            Next
        ElseIf valuesMatchingAttendee.Count = 1 Then
            Attendee = valuesMatchingAttendee.FirstOrDefault().Value
            result = Not (String.IsNullOrEmpty(Attendee.Value))
        End If

        Return result

    End Function

    ''' <summary>
    ''' Rewrites the attendee's PARTSTAT parameter in upper case, so "accepted" is stored as
    ''' "ACCEPTED". Other parameters are kept by re-serializing the whole attribute list onto the
    ''' value. The result is always True.
    ''' </summary>
    Public Shared Function SetAttendeeStatus(ByRef Attendee As VDataValue, ByVal ParticipationStatus As String) As Boolean

        Dim attendeeAttributeList As New AttributeList(Attendee)

        attendeeAttributeList.SetAttribute("PARTSTAT", ParticipationStatus.ToUpper())
        Attendee.Attributes = attendeeAttributeList.Serialize(True)

        Return True

    End Function

    ''' <summary>
    ''' Returns False when no matching attendee is found, and leaves the calendar unchanged in that
    ''' case.
    ''' </summary>
    Public Shared Function UpdateAttendeeStatus(ByVal oVCalendar As VCalendar, ByVal ParticipationStatus As String, ByVal arrAddresses() As String) As Boolean

        Dim result As Boolean = True

        Dim Attendee As VDataValue = Nothing

        If TryGetAttendee(oVCalendar, arrAddresses, Attendee) Then

            SetAttendeeStatus(Attendee, ParticipationStatus)

        Else

            result = False

        End If

        Return result

    End Function

    ''' <summary>
    ''' Collects every SMTP address that the address map routes to this mailbox. Rows are filtered
    ''' by account and by the destination "[SF:postoffice/mailbox]". From each source of the form
    ''' "[SMTP:...]", the text between the colon and the closing bracket is kept in lower case.
    ''' Other source types are skipped. If nothing matches, the array is empty.
    ''' </summary>
    Public Shared Function GetMailboxEMailAddresses(ByVal Mailbox As String, ByVal Postoffice As String) As String()
        Dim results As New List(Of String)

        Dim sAttributes As String
        Dim AddressMap As Configuration.Providers.AddressMap = New Configuration.Providers.AddressMap()
        ' The map is disposed in the Finally block even when a filter or lookup throws.
        AddressMap.UseCache = True

        Try
            AddressMap.AddFilter(Configuration.Schemas.AddressMapColumns.Account, Postoffice)
            AddressMap.AddFilter(Configuration.Schemas.AddressMapColumns.DestinationAddress, "[SF:" & Postoffice & "/" & Mailbox & "]")

            If AddressMap.FindFirst Then
                Do

                    sAttributes = AddressMap.GetProperty(Configuration.Schemas.AddressMapColumns.SourceAddress)

                    If Not String.IsNullOrEmpty(sAttributes) Then
                        If sAttributes.StartsWith("[SMTP:") Then
                            results.Add(PriraTo.modStrings.GetSubString(sAttributes, ":", "]").ToLowerInvariant)
                        End If
                    End If
                Loop While AddressMap.FindNext

            End If
        Finally
            If AddressMap IsNot Nothing Then
                AddressMap.Dispose()
            End If
        End Try

        Return results.ToArray

    End Function

    ''' <summary>
    ''' Resolves the mailbox's own addresses first, so the attendee entry that matches this mailbox
    ''' is the one updated.
    ''' </summary>
    Public Shared Function UpdateAttendeeStatus(ByVal oVCalendar As VCalendar, ByVal ParticipationStatus As String, ByVal Mailbox As String, ByVal Postoffice As String) As Boolean

        Dim result As Boolean = True

        Dim AttendeeAddresses() As String = GetMailboxEMailAddresses(Mailbox, Postoffice)

        result = UpdateAttendeeStatus(oVCalendar, ParticipationStatus, AttendeeAddresses)

        Return result

    End Function

    ''' <summary>
    ''' Fills a meeting response from its store entry. It then copies the responder's PARTSTAT onto
    ''' the matching attendee of the organizer's appointment in the same mailbox's /calendar folder.
    ''' Store errors during that update are swallowed.
    ''' </summary>
    Public Shared Function SetMeetingResponsePropertiesFromStore(ByRef item As EWS.MeetingResponseMessageType,
                                                                oStoreItem As StoreItem, pathDetails As ItemPathDetailsType,
                                                                itemShape As EWS.ItemResponseShapeType, _
                                                                Optional ByVal LoadContext As EWSUtility.MessageLoadContext = EWSUtility.MessageLoadContext.Message) As Boolean

        Dim result As Boolean = True

        Dim extendedProperties As New List(Of EWS.ExtendedPropertyType)

        ' Message properties are set first. The extended properties they add go into the shared
        ' list, which is only turned into an array after the flag properties are added as well.
        EWSItemMessage.SetMessageItemProperties(item, extendedProperties, pathDetails, itemShape, oStoreItem, LoadContext)

        item.LastModifiedTime = StoreIndexUtility.GetStoreItemModifiedDate(oStoreItem, pathDetails.FileName, Date.UtcNow)
        item.LastModifiedTimeSpecified = True
        item.References = Nothing

        '
        ' Set Categories
        '
        Dim sCategories As String = oStoreItem.GetProperty(pathDetails.FileName, "PR_CATEGORIES")

        If Not String.IsNullOrEmpty(sCategories) Then
            ' Categories are stored as one comma-separated string. When there are none, an empty
            ' array is used rather than Nothing.
            item.Categories = sCategories.Split(",")
        Else
            item.Categories = {}
        End If

        '
        ' Set Flags
        '
        Dim itemFlags As New CylaTiaUtility.Flags(oStoreItem.GetProperty(pathDetails.FileName, "PR_ME_FLAGSTATUS"), " "c)
        EWSItemMessage.SetFlagProperties(item, itemFlags, extendedProperties, itemShape, Nothing)

        ' Must come after SetFlagProperties, which appends to extendedProperties. Converting
        ' earlier would drop those entries.
        item.ExtendedProperty = extendedProperties.ToArray

        Dim item_ID As String = pathDetails.FileName

        'appointment
        Dim vCalendar As VCalendar = GetCalendarFromMIMEContent(item.MimeContent)
        If vCalendar IsNot Nothing Then

            ' This is the status written when the responder's ATTENDEE entry has no PARTSTAT
            ' parameter.
            Dim ParticipationStatus As String = "ACCEPTED"
            Dim Attendee As VDataValue = Nothing

            Dim FromAddress As String = ""
            ' From or its mailbox may be missing. The exception is ignored and the address stays
            ' empty, which skips the update.
            Try
                FromAddress = item.From.Item.EmailAddress
            Catch ex As Exception
            End Try

            If Not String.IsNullOrEmpty(FromAddress) Then

                If TryGetAttendee(vCalendar, {FromAddress}, Attendee) Then

                    Dim sItemUID As String = vCalendar.Master.GetStringValue("UID")
                    Dim attributeList As AttributeList = New AttributeList(Attendee)

                    Dim PARTSTAT As Attribute = Nothing

                    Dim AttendeeEmailAddress As String = ""
                    If attributeList.TryGetAttribute("PARTSTAT", PARTSTAT) Then
                        ParticipationStatus = PARTSTAT.Value
                        ' The address is only filled when PARTSTAT exists. Otherwise an empty
                        ' address is passed on to UpdateAttendeeStatus.
                        AttendeeEmailAddress = CylaTiaUtility.NormalizeEmailAddress(Attendee.Value)
                    End If

                    Dim itemStore As StoreItem = New StoreItem With {.Postoffice = pathDetails.Postoffice, .Mailbox = pathDetails.Mailbox, .Folder = "/calendar"}


                    Dim pathDetailsCalendar = New ItemPathDetailsType With {.Postoffice = pathDetails.Postoffice, .Mailbox = pathDetails.Mailbox, .RelativePath = "/calendar"}

                    ' The calendar folder's message class comes from a path built for the same
                    ' postoffice and mailbox, so the store opens the calendar and not the folder
                    ' holding the response.
                    itemStore.MessageClass = EWSUtility.GetStoreClassFromItemPath(pathDetailsCalendar, 0)

                    ' A fresh token ties this OpenFolder call to the CloseFolder in the Finally
                    ' block.
                    Dim sFolderToken As String = System.Guid.NewGuid.ToString()

                    If EWSConfig.GlobalStoreFolderCacheManager.OpenFolder(itemStore, sFolderToken) Then
                        Try

                            ' The calendar item is only updated when exactly one appointment has
                            ' this UID.
                            If itemStore.SelectItemByField("APPOINTMENTUID", sItemUID) = 1 Then
                                Dim sItemID As String = itemStore.GetProperty("", "ME_ITEM_ID")

                                If Not String.IsNullOrEmpty(sItemID) Then
                                    Dim sCalendar As String = itemStore.GetProperty(sItemID, "PR_BNP_vCalendar")
                                    Dim sourcevCalendar As VCalendar = Nothing

                                    If Not String.IsNullOrEmpty(sCalendar) Then
                                        sourcevCalendar = New VCalendar()
                                        sourcevCalendar.Load(sCalendar)
                                        sourcevCalendar.ParseSections(True, True, "VEVENT")
                                    End If

                                    If sourcevCalendar IsNot Nothing Then
                                        ' The responder's stored status is copied onto the
                                        ' matching attendee of the organizer's copy.
                                        UpdateAttendeeStatus(sourcevCalendar, ParticipationStatus, {AttendeeEmailAddress})
                                    End If

                                    itemStore.SetProperty(sItemID, "PR_BNP_vCalendar", sourcevCalendar.Serialise(False, True), -1)
                                    ' The modified date is updated together with the calendar
                                    ' text, and one Save commits both properties.
                                    itemStore.SetProperty(sItemID, "ME_ITEM_MODIFIEDDATE", Date.UtcNow, -1)

                                    itemStore.Save(1)

                                End If
                            End If
                        Catch ex As Exception

                        Finally
                            EWSConfig.GlobalStoreFolderCacheManager.CloseFolder(itemStore, sFolderToken)
                        End Try
                    End If

                Else

                End If
            End If
        End If

        Return result

    End Function

    ''' <summary>
    ''' Writes the calendar back into the item's MIME file. A top-level calendar body is replaced in
    ''' place. Otherwise the last part whose content type mentions calendar is replaced. Without
    ''' such a part, or when the file cannot be loaded, the message becomes a text/calendar body.
    ''' Returns False only if an exception is thrown.
    ''' </summary>
    Public Shared Function SaveVCalendar(ByVal ReferenceItem As ItemPathDetailsType, ByVal oVCalendar As VCalendar) As Boolean
        Dim result As Boolean = False

        Dim sICALContent As String = ""
        Dim mimeMessage As New CylaTia.MIME.MIMEMessage()
        Dim bReturn As Boolean = False

        Try
            Dim directory As New DirectoryInfo(ReferenceItem.GetMessageFilePath)

            If (mimeMessage.Load(directory, True, False)) Then

                If (mimeMessage.ContentType.Contains("calendar")) Then

                    mimeMessage.BoundaryContent = oVCalendar.Serialise(False, True)

                    sICALContent = mimeMessage.Serialise()

                Else

                    Dim appointmentBoundary As CylaTia.MIME.MIMEBoundary = Nothing

                    ' The loop has no Exit For, so when several parts mention calendar, the last
                    ' one is replaced.
                    For Each boundaryObj As CylaTia.MIME.MIMEBoundary In mimeMessage.BoundaryList
                        If (boundaryObj.ContentType.ToLowerInvariant().Contains("calendar")) Then
                            appointmentBoundary = boundaryObj
                        End If
                    Next
                    '
                    ' If iCalendar does not exist, then update contenttype
                    '
                    If appointmentBoundary IsNot Nothing Then
                        appointmentBoundary.BoundaryContent = oVCalendar.Serialise(False, True)
                    Else
                        mimeMessage.ContentType = "text/calendar"
                        mimeMessage.BoundaryContent = oVCalendar.Serialise(False, True)
                    End If

                End If

            Else

                mimeMessage.ContentType = "text/calendar"
                mimeMessage.BoundaryContent = oVCalendar.Serialise(False, True)

            End If

            ' The message is saved in every branch, including the one that starts from an unloaded
            ' message.
            mimeMessage.Save(directory, False, 0)
            result = True

        Catch ex As Exception

            result = False

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Fills a VCalendar the caller has already created, since Load is called on it directly.
    ''' Returns True only when the file loaded and calendar text was found. Unlike the MIME-string
    ''' overload, it checks the top-level content type before looking at the parts.
    ''' </summary>
    Public Shared Function TryGetVCalendar(ByVal ReferenceItem As ItemPathDetailsType, ByRef oVCalendar As VCalendar) As Boolean
        Dim sICALContent As String = ""
        Dim mimeMessage As New CylaTia.MIME.MIMEMessage()
        Dim bReturn As Boolean = False

        Dim bLoaded As Boolean = False

        Try
            ' A missing or unreadable file counts as not loaded instead of throwing to the caller.
            bLoaded = mimeMessage.Load(New DirectoryInfo(ReferenceItem.GetMessageFilePath), True, False)
        Catch ex As Exception
            bLoaded = False
        End Try

        If bLoaded Then
            If (mimeMessage.ContentType.Contains("calendar")) Then
                sICALContent = mimeMessage.DecodeContentAsString
            Else
                For Each boundaryObj As CylaTia.MIME.MIMEBoundary In mimeMessage.BoundaryList
                    If (boundaryObj.ContentType.ToLowerInvariant().Contains("calendar")) Then
                        sICALContent = boundaryObj.DecodeContentAsString
                        Exit For
                    End If
                Next
            End If
        End If

        If Not String.IsNullOrEmpty(sICALContent) Then
            oVCalendar.Load(sICALContent)
            oVCalendar.ParseSections(True, True, "VEVENT")
        Else
            bLoaded = False
        End If

        Return bLoaded

    End Function


    ''' <summary>
    ''' Turns the master event's RRULE into an EWS recurrence. Returns Nothing when there is no
    ''' RRULE, when the recurrence type is not handled, or on any exception. The range is always set
    ''' to no end, whatever the RRULE says about count or end date.
    ''' </summary>
    Public Shared Function SetRecurrenceFromVCALENDAR(ByVal oVCalendar As VCalendar) As EWS.RecurrenceType

        Try

            Dim sRRULE As String = oVCalendar.Master.GetStringValue("RRULE")

            If Not String.IsNullOrEmpty(sRRULE) Then
                Dim rInfo As New VRecurrence.RecurrenceInfo()
                VRecurrence.GetRecurrenceFromRRule(sRRULE, rInfo)

                Dim RecurrenceType As New EWS.RecurrenceType()

                Dim bAllDayEvent As Boolean = False

                Dim dtStart As PriraTo.DAVLIB.VDataValue = oVCalendar.Master.GetValue("DTSTART")
                ' An event is all-day when its DTSTART parameters contain "DATE", or when
                ' X-MICROSOFT-CDO-ALLDAYEVENT is "true" in any letter case.
                bAllDayEvent = dtStart.Attributes.Contains("DATE")

                If Not bAllDayEvent Then
                    Dim sAllDayEvent As String = oVCalendar.Master.GetStringValue("X-MICROSOFT-CDO-ALLDAYEVENT")
                    If Not String.IsNullOrEmpty(sAllDayEvent) Then
                        bAllDayEvent = (sAllDayEvent.ToLowerInvariant = "true")
                    End If
                End If

                Dim appointmentDetails As New AppointmentDetails()
                appointmentDetails.Parse(oVCalendar.Master, True)

                Dim dElements As New DateElements
                AppointmentItem.ParseDate(dElements, oVCalendar.Master, "DTSTART", oVCalendar, True)
                ' The time zone bias from DTSTART is used to convert the start date. Weekly
                ' patterns use that date to resolve weekdays.
                Dim iTimeZoneOffset As Integer = dElements.TimeZoneBias

                RecurrenceType.Item1 = New EWS.NoEndRecurrenceRangeType()

                Dim dDate As Date = modTime.GetDateValue(dtStart, True, iTimeZoneOffset)

                Select Case rInfo.lRecurType

                    Case VRecurrence.RecurrenceType.Daily

                        Dim dailyRecurrencePattern As New EWS.DailyRecurrencePatternType()
                        dailyRecurrencePattern.Interval = rInfo.lInterval
                        RecurrenceType.Item = dailyRecurrencePattern


                    Case VRecurrence.RecurrenceType.Weekly

                        Dim weeklyRecurrencePattern As New EWS.WeeklyRecurrencePatternType()

                        weeklyRecurrencePattern.Interval = rInfo.lInterval
                        ' All-day events get a zero offset. Their date-only start would otherwise
                        ' be shifted by the zone bias, which can move it to another day and change
                        ' the mapped weekdays.
                        Dim iRangeTimeZoneOffset As Integer = iTimeZoneOffset
                        If (bAllDayEvent) Then
                            '
                            ' All Day event?
                            '
                            iRangeTimeZoneOffset = 0
                        End If
                        EWSItemBase.GetDaysOfWeekFromDOWMask(weeklyRecurrencePattern.DaysOfWeek, CInt(rInfo.lDOWMask), dDate, iRangeTimeZoneOffset, False)

                        ' An empty weekday list falls back to Sunday, so the weekly pattern is
                        ' never sent without days.
                        If String.IsNullOrEmpty(weeklyRecurrencePattern.DaysOfWeek) Then
                            weeklyRecurrencePattern.DaysOfWeek = "Sunday"
                        End If

                        RecurrenceType.Item = weeklyRecurrencePattern

                    Case VRecurrence.RecurrenceType.Monthly_Absolute

                        Dim absoluteMonthlyRecurrencePattern As New EWS.AbsoluteMonthlyRecurrencePatternType()
                        RecurrenceType.Item = absoluteMonthlyRecurrencePattern

                    Case VRecurrence.RecurrenceType.Monthly_Relative

                        Dim relativeMonthlyRecurrencePattern As New EWS.RelativeMonthlyRecurrencePatternType()
                        RecurrenceType.Item = relativeMonthlyRecurrencePattern

                    Case VRecurrence.RecurrenceType.Weekday

                    Case VRecurrence.RecurrenceType.Yearly_Absolute

                        Dim absoluteYearlyRecurrencePattern As New EWS.AbsoluteYearlyRecurrencePatternType()
                        ' The ordinal is passed 1-based here, while the relative yearly case below
                        ' subtracts one first.
                        absoluteYearlyRecurrencePattern.Month = EWSUtility.GetMonthNameByOrdinal(rInfo.lMonthOfYear)
                        absoluteYearlyRecurrencePattern.DayOfMonth = rInfo.lDayOfMonth

                        RecurrenceType.Item = absoluteYearlyRecurrencePattern

                    Case VRecurrence.RecurrenceType.Yearly_Relative

                        Dim relativeYearlyRecurrencePattern As New EWS.RelativeYearlyRecurrencePatternType()
                        ' Enum.Parse receives the zero-based number. For example, an RRULE month
                        ' of 11 becomes 10 and is parsed as the member with that underlying value.
                        relativeYearlyRecurrencePattern.Month = [Enum].Parse(GetType(EWS.MonthNamesType), rInfo.lMonthOfYear - 1)

                        RecurrenceType.Item = relativeYearlyRecurrencePattern

                    Case Else
                        Return Nothing
                End Select

                Return RecurrenceType

            Else

                Return Nothing

            End If

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

End Class
