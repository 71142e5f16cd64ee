Imports CylaTia.Protocols.EWS
Imports System.Xml.Serialization
Imports PriraTo.DataArchive.XML
Imports PriraTo.DAVLIB
Imports System.Reflection
Imports PriraTo.WebResourceProcessors

Partial Public Class EWSItemCalendar


    ''' <summary>
    ''' With no zone Id and not all-day the result is an empty string, which ParseAttributes
    ''' receives as is.
    ''' </summary>
    Public Shared Function GetTimeZoneAttribute(ByVal tzDef As CylaTia.Protocols.EWS.TimeZoneDefinitionType, ByVal bIsAllDayEvent As Boolean)
        Dim txt As Object = ""

        If (tzDef IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(tzDef.Id)) Then
            txt = "TZID=" & tzDef.Id
        End If

        If (bIsAllDayEvent) Then
            If Not String.IsNullOrEmpty(txt) Then
                txt += ";"
            End If

            txt = "VALUE=DATE"
        End If

        Return txt
    End Function

    Public Shared Function GetTimeZoneAttribute(ByVal item As CylaTia.Protocols.EWS.CalendarItemType)
        Dim txt As Object = GetTimeZoneAttribute(item.StartTimeZone, item.IsAllDayEvent)

        Return txt
    End Function

    Public Shared Function DeleteCylaTiaItemInstance(ByVal oStoreItem As StoreItem, ByVal pathDetails As ItemPathDetailsType) As Boolean
        Dim bReturn As Boolean = True

        ' We are deleting a specific instance of a recurring meeting.
        ' Add the instance to the EXDATE list and save the updated item back to the store

        If oStoreItem.SelectItem(pathDetails.FileName) = False Then
            ' Nothing is written when the item cannot be selected.
            Return False
        End If

        Dim sVCalendarData As String = oStoreItem.GetProperty(pathDetails.FileName, "PR_BNP_vCalendar")

        Dim vCal As VCalendar = Nothing

        Dim oDate As New DateElements

        If Not String.IsNullOrEmpty(sVCalendarData) Then
            vCal = New VCalendar

            vCal.Load(sVCalendarData)

            vCal.ParseSections(True, False, "VEVENT")

            CylaTia.Appointments.AppointmentItem.ParseDate(oDate, vCal.Master, "DTSTART", Nothing, True)

            Dim mergeEventItem As New CalendarItemType

            Dim proxyException As OccurrenceInfoType = Nothing

            SetCalendarItemPropertiesFromStore(mergeEventItem, proxyException, oStoreItem, pathDetails, Nothing, False, Nothing)

            Dim eventAttributes As Dictionary(Of String, String) = VDataUtility.ParseAttributes(GetTimeZoneAttribute(mergeEventItem.StartTimeZone, oDate.IsAllDay))

            Dim eventTimeZoneInfo As String = String.Empty

            ' An empty zone identifier means the times are taken as local and no TZID is written.
            If eventAttributes IsNot Nothing Then
                ' Retrieve the appointment timezone identifier if one exists, assume local time if not specified
                If Not eventAttributes.TryGetValue("TZID", eventTimeZoneInfo) Then
                    ' Assume that the time is in our time zone (hence the setting of default string.empty) if not specified
                    eventTimeZoneInfo = String.Empty
                End If
            End If

            Dim iInstanceBias As Integer = oDate.TimeZoneBias

            Dim EXDATE As New List(Of String)

            Dim exDateProp As VDataValue = vCal.Master.GetValue("EXDATE", ValueMatchType.Exact, Nothing)

            If exDateProp Is Nothing Then
                exDateProp = New VDataValue
            End If

            ' Existing EXDATE entries are compared as plain text, so a date only dedupes if it is
            ' formatted exactly as FormatVDataDate writes it.
            If Not String.IsNullOrEmpty(exDateProp.Value) Then
                EXDATE = New List(Of String)(exDateProp.Value.Split(","c))
            End If

            ' Built from the existing EXDATE attributes, so a TZID or VALUE already present is
            ' kept unless changed below.
            Dim attributeList As New AttributeList(exDateProp)

            Dim tzInfo As New EWSItemBase.CalendarItemTimeZoneInfo(mergeEventItem, True)

            ' Get the original bias for this calendar instance (the bias at the time this instance of the meeting occurred (because of DST))
            iInstanceBias = oDate.TimeZoneBias

            ' If the bias lookup fails or throws, the DTSTART bias is used, which can be off by
            ' the daylight saving difference for this occurrence.
            Try
                If Not tzInfo.GetBiasForInstance(proxyException.OriginalStart, iInstanceBias) Then
                    iInstanceBias = oDate.TimeZoneBias
                End If
            Catch ex As Exception
                iInstanceBias = oDate.TimeZoneBias
            End Try

            Dim exceptionDate As Date = proxyException.OriginalStart

            If oDate.IsAllDay Then
                attributeList.SetAttribute("VALUE", "DATE")

                ' An all-day UTC start is moved to the instance's local time first, so the written
                ' date is the local day of the occurrence; the Kind stays Utc.
                If exceptionDate.Kind = DateTimeKind.Utc Then
                    exceptionDate = PriraTo.DAVLIB.AppoiontmentBiasInfo.ToLocalTime(exceptionDate, iInstanceBias)
                    exceptionDate = DateTime.SpecifyKind(exceptionDate, DateTimeKind.Utc)
                End If
            Else
                ' We are dealing with an event that is not an "all day event" event
                attributeList.RemoveAttribute("VALUE")   ' Just in case...
                If Not String.IsNullOrEmpty(eventTimeZoneInfo) Then
                    If proxyException.OriginalStart.Kind <> DateTimeKind.Local Then
                        ' The stored start is shifted by minus the instance bias and marked Local,
                        ' e.g. bias 60 turns 14:00 into 13:00, so the EXDATE entry carries the
                        ' event's own zone time.
                        exceptionDate = DateTime.SpecifyKind(DateAdd(DateInterval.Minute, -1 * iInstanceBias, proxyException.OriginalStart), DateTimeKind.Local)
                    End If

                    ' TZID is set only when the list starts empty; later entries reuse whatever
                    ' attributes the first one was written with.
                    If EXDATE.Count = 0 Then
                        attributeList.SetAttribute("TZID", eventTimeZoneInfo)
                    End If
                End If
            End If

            Dim sException As String = VDataUtility.FormatVDataDate(exceptionDate, oDate.IsAllDay, 0, False)

            ' Deleting the same occurrence twice leaves a single entry.
            If Not EXDATE.Contains(sException) Then
                EXDATE.Add(sException)
            End If

            vCal.Master.SetValue("EXDATE", String.Join(",", EXDATE.ToArray), attributeList.Serialize(False), True, True)

            ' A modified copy of this occurrence is dropped only when its RECURRENCE-ID text
            ' equals the new EXDATE text exactly, and only the first match is removed.
            For Each vDataItem As VDataSection In vCal.Exceptions
                Dim recurId As VDataValue = vDataItem.GetValue("RECURRENCE-ID", ValueMatchType.Exact, Nothing)

                If (recurId IsNot Nothing) Then
                    If (recurId.Value = sException) Then
                        Try
                            vCal.RemoveSection(New KeyValuePair(Of String, VDataSection)("VEVENT", vDataItem))
                            Exit For
                        Catch ex As Exception
                            ' We do not want this failure to prevent us from creating the exception, only have the problems such as later not having attendees
                            ' an issue, we do not necessarily care if the exception does not delete.
                        End Try
                    End If
                End If
            Next

            oStoreItem.SetProperty(pathDetails.FileName, "PR_BNP_vCalendar", vCal.Serialise(False, True), -1)
            ' The modified value is refreshed after the calendar data so clients see the item as
            ' changed.
            oStoreItem.SetProperty(pathDetails.FileName, "ME_ITEM_MODIFIEDDATE", EWSUtility.GetStoreItemChangeKey(pathDetails, "", Nothing, False), -1)

        Else
            ' An empty vCalendar property still reports success, with no change to the store.
            bReturn = True

            ' If we were returned an empty vCalendar property (i.e. str is empty) then the message is likely corrupt in the store
        End If

        Return bReturn
    End Function

    Public Shared Function IsRecurring(ByVal CalendarItem As CylaTia.Protocols.EWS.CalendarItemType)
        ' Or evaluates both sides; either a recurring flag or a recurring master counts.
        Return CalendarItem.IsRecurring Or CalendarItem.CalendarItemType1 = CalendarItemTypeType.RecurringMaster
    End Function

    ''' <summary>
    ''' This method returns true if both ids are null or if both strings match
    ''' </summary>
    ''' <param name="s1"></param>
    ''' <param name="s2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CaseInsensitiveStringsMatch(ByVal s1 As String, ByVal s2 As String) As Boolean
        Dim bMatch As Boolean = False

        Try
            ' In Visual Basic, Nothing equals an empty string here, so null and empty already
            ' match at this point.
            If s1 = s2 Then
                bMatch = True
            Else
                If String.IsNullOrEmpty(s1) And String.IsNullOrEmpty(s2) Then
                    bMatch = True
                ElseIf String.IsNullOrEmpty(s1) Or String.IsNullOrEmpty(s2) Then
                    bMatch = False
                Else
                    ' ToLower uses the current culture.
                    bMatch = s1.ToLower = s2.ToLower
                End If
            End If
        Catch ex As Exception
            bMatch = False
        End Try

        Return bMatch
    End Function

    Public Shared Function GetEventInstance(ByRef vException As VDataSection, ByRef iInstanceBias As Integer, ByRef occurenceInstance As OccurrenceInfoType, ByVal oVCalendar As VCalendar, ByVal pathDetails As ItemPathDetailsType, ByVal proxyMaster As CalendarItemType, ByVal tzInfo As EWSItemBase.CalendarItemTimeZoneInfo, ByVal lMasterBias As Integer, Optional ByVal bCreate As Boolean = False) As Boolean
        Dim bReturn As Boolean = False

        Try

            ' Only make changes if the item pertains to a specific instance
            If Not String.IsNullOrEmpty(pathDetails.Instance) Then

                ' We need to modify the child element

                GetOccurenceInfoByIndex(occurenceInstance, proxyMaster.Recurrence, proxyMaster, pathDetails.Instance, Nothing)

                ' Get the bias offset for the instance
                tzInfo.CalculateBiases(proxyMaster, occurenceInstance.OriginalStart, proxyMaster.End)

                ' Falls back to the master bias when no bias is known for this occurrence.
                If Not tzInfo.GetBiasForInstance(occurenceInstance.OriginalStart, iInstanceBias) Then
                    iInstanceBias = lMasterBias
                End If

                Dim eventInstance As VDataSection

                Dim eventDate As DateTime

                For Each eventInstance In oVCalendar.Exceptions
                    ' RECURRENCE-ID is read with the instance bias so it can be compared directly
                    ' with OriginalStart.
                    eventDate = modTime.GetDateValue(eventInstance, "RECURRENCE-ID", True, iInstanceBias, Nothing)

                    ' When retrieving events that are based on a timezone, both dates are set to utc so no bias needs be applied
                    If eventDate = occurenceInstance.OriginalStart Then
                        vException = eventInstance

                        bReturn = True

                        Exit For
                    End If
                Next

                If Not bReturn Then

                    ' If this is a request to get the instance and not to do a search, 
                    ' we have to create this event stub for this instance
                    If (bCreate) Then
                        ' Only with bCreate is a new exception section added; otherwise a missing
                        ' one returns False.
                        bReturn = CreateEventStub(vException, oVCalendar, iInstanceBias, occurenceInstance, proxyMaster)
                    Else
                        bReturn = False
                    End If

                End If

            End If

        Catch ex As Exception
            bReturn = False
        End Try

        Return bReturn
    End Function

    Private Shared Function CreateEventStub(ByRef vEvent As VDataSection, ByVal oVCalendar As VCalendar, ByRef iInstanceBias As Integer, ByRef occurenceInstance As CylaTia.Protocols.EWS.OccurrenceInfoType, ByVal proxyMaster As EWS.CalendarItemType) As Boolean
        Dim bReturn As Boolean = True

        Try

            ' Comparing with Nothing means later than DateTime.MinValue; an unset start adds no
            ' section and returns False.
            If occurenceInstance.OriginalStart > Nothing Then

                Dim recurrGuid As String = oVCalendar.Master.GetStringValue("UID", ValueMatchType.Exact, Nothing, True)

                Dim timeZoneAttribute As String = GetTimeZoneAttribute(proxyMaster)

                Dim timeElementType As System.DateTimeKind = DateTimeKind.Unspecified

                If String.IsNullOrEmpty(timeZoneAttribute) Then
                    timeElementType = DateTimeKind.Utc
                Else
                    timeElementType = DateTimeKind.Local
                End If

                ' The original start is shifted by minus the bias, e.g. bias 60 turns 10:00 into
                ' 09:00, and tagged Utc when there is no zone attribute, otherwise Local.
                Dim instanceOriginalDate As DateTime = DateTime.SpecifyKind( _
                    DateAdd(DateInterval.Minute, -1 * iInstanceBias, occurenceInstance.OriginalStart), _
                    timeElementType)

                Dim vDate As String

                vEvent = oVCalendar.AddSection("VEVENT", -1)

                ' A UTC date passes the bias to the formatter; a local date is already shifted, so
                ' it passes 0.
                If timeElementType = DateTimeKind.Utc Then
                    vDate = VDataUtility.FormatVDataDate(instanceOriginalDate, proxyMaster.IsAllDayEvent, iInstanceBias, False)
                Else
                    vDate = VDataUtility.FormatVDataDate(instanceOriginalDate, proxyMaster.IsAllDayEvent, 0, False)
                End If

                ' Events need to have Recurrence ID and the start and end data
                vEvent.AddValue("RECURRENCE-ID", vDate, timeZoneAttribute)
                vEvent.AddValue("UID", recurrGuid, "")

                Dim lDuration As Integer

                ' The length is taken from the current Start and End before Start is reset, e.g.
                ' 09:00-10:30 keeps 90 minutes, so an OriginalStart of 14:00 ends at 15:30.
                lDuration = DateDiff(DateInterval.Minute, occurenceInstance.Start, occurenceInstance.End)

                ' Set the dates on the occurence to the original start dates
                ' Set the event start dates
                occurenceInstance.Start = occurenceInstance.OriginalStart

                occurenceInstance.End = occurenceInstance.Start.AddMinutes(lDuration)

                vEvent.SetValue("DTSTART", VDataUtility.FormatVDataDate(occurenceInstance.Start, proxyMaster.IsAllDayEvent, -1 * iInstanceBias, False), timeZoneAttribute, True, True)
                vEvent.SetValue("DTEND", VDataUtility.FormatVDataDate(occurenceInstance.End, proxyMaster.IsAllDayEvent, -1 * iInstanceBias, False), timeZoneAttribute, True, True)

            Else
                bReturn = False
            End If

        Catch ex As Exception
        End Try

        Return bReturn
    End Function

End Class
