' Writes calendar-item properties, recurrence patterns, time zones, meeting response options and
' distribution-list members as EWS types-namespace XML elements with the "t" prefix, through an
' XmlWriter the caller supplies. WriteCalendarProperties is the entry point for calendar items:
' each call writes the single property named by the shape's FieldURI, handing dates to
' WriteEventDateType, recurrences to WriteRecurrenceType and nested structures to the WriteType
' overloads. Time-zone biases come from EWSItemBase.CalendarItemTimeZoneInfo and are passed down
' to decide date suffixes and recurrence ranges. Each writer opens its element, writes its
' children and closes it before returning, and every function here returns True whatever happens.
Option Strict Off
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports CylaTia.Protocols.EWS
Imports System.Xml

Partial Public Class EWSTypeWriter


#Region "Item Writers"


#Region "Calendar Item Property Writers"

    ''' <summary>
    ''' Writes a Recurrence element for a task: first the pattern held in item.Item, then the range
    ''' held in item.Item1. Nothing is written when item is Nothing, but item.Item must be set,
    ''' because GetType is called on it outside any Try. Patterns are matched by exact runtime type
    ''' with GetType() Is, so a subclass of a pattern type matches no branch, and only the range is
    ''' written inside Recurrence.
    ''' </summary>
    Shared Function WriteRecurrenceType(ByVal xmlWriter As XmlWriter, ByVal item As TaskRecurrenceType, ByVal StartDateBias As Integer) As Boolean
        Dim bResult As Boolean = True

        If (Not (item) Is Nothing) Then

            ' This element stays open until after both the pattern and the range are written, so
            ' the pattern always comes before the range inside it.
            xmlWriter.WriteStartElement("t", "Recurrence", "http://schemas.microsoft.com/exchange/services/2006/types")

            If (item.Item.GetType() Is GetType(DailyRecurrencePatternType)) Then
                Dim RecurrenceItem As DailyRecurrencePatternType = CType(item.Item, DailyRecurrencePatternType)
                WriteType(xmlWriter, RecurrenceItem)
            ElseIf (item.GetType() Is GetType(WeeklyRecurrencePatternType)) Then
                Dim RecurrenceItem As WeeklyRecurrencePatternType = CType(item.Item, WeeklyRecurrencePatternType)
                WriteType(xmlWriter, RecurrenceItem)
            ElseIf (item.Item.GetType() Is GetType(WeeklyRecurrencePatternType)) Then
                Dim RecurrenceItem As WeeklyRecurrencePatternType = CType(item.Item, WeeklyRecurrencePatternType)
                WriteType(xmlWriter, RecurrenceItem)
            ElseIf (item.Item.GetType() Is GetType(AbsoluteMonthlyRecurrencePatternType)) Then
                Dim RecurrenceItem As AbsoluteMonthlyRecurrencePatternType = CType(item.Item, AbsoluteMonthlyRecurrencePatternType)
                WriteType(xmlWriter, RecurrenceItem)
            ElseIf (item.Item.GetType() Is GetType(RelativeMonthlyRecurrencePatternType)) Then
                Dim RecurrenceItem As RelativeMonthlyRecurrencePatternType = CType(item.Item, RelativeMonthlyRecurrencePatternType)
                WriteType(xmlWriter, RecurrenceItem)
            ElseIf (item.Item.GetType() Is GetType(AbsoluteYearlyRecurrencePatternType)) Then
                Dim RecurrenceItem As AbsoluteYearlyRecurrencePatternType = CType(item.Item, AbsoluteYearlyRecurrencePatternType)
                WriteType(xmlWriter, RecurrenceItem)
            ElseIf (item.Item.GetType() Is GetType(RelativeYearlyRecurrencePatternType)) Then
                Dim RecurrenceItem As RelativeYearlyRecurrencePatternType = CType(item.Item, RelativeYearlyRecurrencePatternType)
                WriteType(xmlWriter, RecurrenceItem)
            End If

            ' StartDateBias is passed to WriteBaseType along with the range. This is the only
            ' place the bias is used in this function.
            WriteBaseType(xmlWriter, item.Item1, StartDateBias)

            xmlWriter.WriteEndElement()

        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Calendar-item version of the task overload above, with the same branch order, range handling
    ''' and precondition on item.Item. Change both together when adding or changing pattern types.
    ''' </summary>
    Shared Function WriteRecurrenceType(ByVal xmlWriter As XmlWriter, ByVal item As RecurrenceType, ByVal StartDateBias As Integer) As Boolean
        Dim bResult As Boolean = True

        If (Not (item) Is Nothing) Then

            xmlWriter.WriteStartElement("t", "Recurrence", "http://schemas.microsoft.com/exchange/services/2006/types")

            If (item.Item.GetType() Is GetType(DailyRecurrencePatternType)) Then
                Dim RecurrenceItem As DailyRecurrencePatternType = CType(item.Item, DailyRecurrencePatternType)
                WriteType(xmlWriter, RecurrenceItem)
            ElseIf (item.GetType() Is GetType(WeeklyRecurrencePatternType)) Then
                Dim RecurrenceItem As WeeklyRecurrencePatternType = CType(item.Item, WeeklyRecurrencePatternType)
                WriteType(xmlWriter, RecurrenceItem)
            ElseIf (item.Item.GetType() Is GetType(WeeklyRecurrencePatternType)) Then
                Dim RecurrenceItem As WeeklyRecurrencePatternType = CType(item.Item, WeeklyRecurrencePatternType)
                WriteType(xmlWriter, RecurrenceItem)
            ElseIf (item.Item.GetType() Is GetType(AbsoluteMonthlyRecurrencePatternType)) Then
                Dim RecurrenceItem As AbsoluteMonthlyRecurrencePatternType = CType(item.Item, AbsoluteMonthlyRecurrencePatternType)
                WriteType(xmlWriter, RecurrenceItem)
            ElseIf (item.Item.GetType() Is GetType(RelativeMonthlyRecurrencePatternType)) Then
                Dim RecurrenceItem As RelativeMonthlyRecurrencePatternType = CType(item.Item, RelativeMonthlyRecurrencePatternType)
                WriteType(xmlWriter, RecurrenceItem)
            ElseIf (item.Item.GetType() Is GetType(AbsoluteYearlyRecurrencePatternType)) Then
                Dim RecurrenceItem As AbsoluteYearlyRecurrencePatternType = CType(item.Item, AbsoluteYearlyRecurrencePatternType)
                WriteType(xmlWriter, RecurrenceItem)
            ElseIf (item.Item.GetType() Is GetType(RelativeYearlyRecurrencePatternType)) Then
                Dim RecurrenceItem As RelativeYearlyRecurrencePatternType = CType(item.Item, RelativeYearlyRecurrencePatternType)
                WriteType(xmlWriter, RecurrenceItem)
            End If

            ' The range follows the pattern. WriteCalendarProperties supplies the bias here,
            ' computed at item.Start.
            WriteBaseType(xmlWriter, item.Item1, StartDateBias)

            xmlWriter.WriteEndElement()

        End If

        Return bResult

    End Function


    ''Start or end
    Shared Function WriteEventDateType(ByVal xmlWriter As XmlWriter, ByVal itemDate As DateTime, ByVal Label As String, ByVal IsAllDayEvent As Boolean, ByVal IsRecurring As Boolean, ByVal iTimeZoneBias As Integer) As Boolean
        ' Picks the zone suffix for a date element from two flags. All-day recurring dates get
        ' "Z". All-day single dates get an offset built from iTimeZoneBias. Timed dates get an
        ' empty suffix whether or not they recur. All four cases pass True as the last argument to
        ' WriteType.
        Dim bResult As Boolean = True

        If (IsAllDayEvent) Then
            If (IsRecurring) Then
                WriteType(xmlWriter, itemDate, Label, "Z", True)
            Else
                ' Only all-day, non-recurring dates use the bias. The ":" argument is passed to
                ' FormatBiasAsOffset as the separator.
                Dim sZBias As String = EWSItemCalendar.FormatBiasAsOffset(iTimeZoneBias, ":")
                ' An empty or Nothing result from FormatBiasAsOffset falls back to "Z", so an
                ' all-day single date never goes out with no suffix.
                If String.IsNullOrEmpty(sZBias) Then sZBias = "Z"
                WriteType(xmlWriter, itemDate, Label, sZBias, True)
            End If
        Else
            ' Both branches write the same call, so the recurring flag changes nothing for timed
            ' dates.
            If (IsRecurring) Then
                WriteType(xmlWriter, itemDate, Label, "", True)
            Else
                WriteType(xmlWriter, itemDate, Label, "", True)
            End If
        End If


        Return bResult

    End Function


    ''' <summary>
    ''' Writes one time-zone transition under the name sLabel, which the TimeZoneType writer sets to
    ''' "Standard" or "Daylight". A Nothing transition writes nothing, so a zone without daylight
    ''' saving gets only a Standard child.
    ''' </summary>
    Shared Function WriteType(ByVal xmlWriter As XmlWriter, ByVal item As TimeChangeType, ByVal sLabel As String) As Boolean
        Dim bResult As Boolean = True

        If (Not (item) Is Nothing) Then

            ' The open tag is outside the Try, and the matching end tag after it, so the element
            ' is balanced even if a child write throws.
            xmlWriter.WriteStartElement("t", sLabel, "http://schemas.microsoft.com/exchange/services/2006/types")

            Try
                ' XmlWriter only accepts an attribute before any child content is written, so this
                ' must stay the first write after the start element.
                xmlWriter.WriteAttributeString("TimeZoneName", item.TimeZoneName)
                ' No prefix is passed here, so XmlWriter takes whatever prefix is in scope for the
                ' types namespace. That is the "t" declared by the parent element.
                xmlWriter.WriteElementString("Offset", "http://schemas.microsoft.com/exchange/services/2006/types", item.Offset)
                ' Only a relative-yearly pattern is written for the transition date. Any other
                ' kind of item.Item is skipped without error.
                If (TypeOf (item.Item) Is RelativeYearlyRecurrencePatternType) Then
                    Dim oRecurrence As RelativeYearlyRecurrencePatternType = CType(item.Item, RelativeYearlyRecurrencePatternType)
                    WriteType(xmlWriter, oRecurrence)
                End If
                ' "HH" is the 24-hour clock, so a transition at 2 PM is written as "14:00:00",
                ' with no date or offset.
                xmlWriter.WriteElementString("Time", "http://schemas.microsoft.com/exchange/services/2006/types", item.Time.ToString("HH:mm:ss"))
            Catch ex As Exception

            End Try

            xmlWriter.WriteEndElement()

        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Writes a ResponseObjects element with one empty child per entry, named after the entry's
    ''' exact type. Entries of any other type add nothing, and an empty array gives an empty
    ''' ResponseObjects element.
    ''' </summary>
    Shared Function WriteType(ByVal xmlWriter As XmlWriter, ByVal items() As ResponseObjectType, ByVal sLabel As String) As Boolean
        Dim bResult As Boolean = True

        If (Not (items) Is Nothing) Then

            xmlWriter.WriteStartElement("t", "ResponseObjects", "http://schemas.microsoft.com/exchange/services/2006/types")
            ''<t:ResponseObjects>
            Try
                Dim item As ResponseObjectType
                ' A Nothing entry throws at GetType. The Catch below then ends the loop early, so
                ' later entries are dropped, but the outer element is still closed.
                For Each item In items
                    If (item.GetType() Is GetType(AcceptItemType)) Then
                        xmlWriter.WriteStartElement("t", "AcceptItem", "http://schemas.microsoft.com/exchange/services/2006/types")
                        xmlWriter.WriteEndElement()
                    ElseIf (item.GetType() Is GetType(TentativelyAcceptItemType)) Then
                        xmlWriter.WriteStartElement("t", "TentativelyAcceptItem", "http://schemas.microsoft.com/exchange/services/2006/types")
                        xmlWriter.WriteEndElement()
                    ElseIf (item.GetType() Is GetType(DeclineItemType)) Then
                        xmlWriter.WriteStartElement("t", "DeclineItem", "http://schemas.microsoft.com/exchange/services/2006/types")
                        xmlWriter.WriteEndElement()
                    ElseIf (item.GetType() Is GetType(ReplyToItemType)) Then
                        xmlWriter.WriteStartElement("t", "ReplyToItem", "http://schemas.microsoft.com/exchange/services/2006/types")
                        xmlWriter.WriteEndElement()
                    ElseIf (item.GetType() Is GetType(ReplyAllToItemType)) Then
                        xmlWriter.WriteStartElement("t", "ReplyAllToItem", "http://schemas.microsoft.com/exchange/services/2006/types")
                        xmlWriter.WriteEndElement()
                    ElseIf (item.GetType() Is GetType(ForwardItemType)) Then
                        xmlWriter.WriteStartElement("t", "ForwardItem", "http://schemas.microsoft.com/exchange/services/2006/types")
                        xmlWriter.WriteEndElement()
                    End If
                Next
            Catch ex As Exception

            End Try

            xmlWriter.WriteEndElement()

        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Writes the zone as a MeetingTimeZone element with its name attribute, BaseOffset, and
    ''' Standard and Daylight transitions. There is no Nothing check here: a Nothing item throws at
    ''' the attribute write inside the Try, which leaves an empty MeetingTimeZone element. The
    ''' calendar writer checks for Nothing before calling.
    ''' </summary>
    Shared Function WriteType(ByVal xmlWriter As XmlWriter, ByVal item As TimeZoneType, ByVal sLabel As String) As Boolean
        Dim bResult As Boolean = True

        ''<t:MeetingTimeZone TimeZoneName="Pacific Standard Time">
        ''<t:BaseOffset>-PT8H</t:BaseOffset>
        xmlWriter.WriteStartElement("t", "MeetingTimeZone", "http://schemas.microsoft.com/exchange/services/2006/types")

        Try
            xmlWriter.WriteAttributeString("TimeZoneName", item.TimeZoneName)
            ' BaseOffset is copied as given, with no reformatting. The expected form is the
            ' duration string shown in the comment above.
            xmlWriter.WriteElementString("BaseOffset", "http://schemas.microsoft.com/exchange/services/2006/types", item.BaseOffset)
            ' Standard must come before Daylight, and both after BaseOffset. Each transition
            ' writer skips a Nothing transition on its own.
            WriteType(xmlWriter, item.Standard, "Standard")
            WriteType(xmlWriter, item.Daylight, "Daylight")
        Catch ex As Exception

        End Try

        xmlWriter.WriteEndElement()
        ''</t:MeetingTimeZone>

        Return bResult

    End Function

    ''' <summary>
    ''' Writes exactly one calendar property, chosen by itemShape.FieldURI. A FieldURI not listed
    ''' here writes nothing. Optional values guarded by a Specified flag, a Nothing check or an
    ''' empty-string check are left out entirely, rather than written as empty elements. An
    ''' exception anywhere in the Select is caught and ignored, and True is still returned.
    ''' </summary>
    Shared Function WriteCalendarProperties(ByVal xmlWriter As XmlWriter, ByVal item As CalendarItemType, ByVal itemShape As PathToUnindexedFieldType) As Boolean
        Dim bResult As Boolean = True

        Try
            Select Case itemShape.FieldURI

                Case UnindexedFieldURIType.calendarStart
                    If (item.StartSpecified) Then
                        ' For all-day events the bias stays 0. In that case WriteEventDateType
                        ' builds the offset for a non-recurring all-day date from 0.
                        Dim StartBias As Integer = 0
                        If (Not item.IsAllDayEvent) Then
                            ' For timed events, the bias is looked up for the item at its own
                            ' Start date.
                            StartBias = EWSItemBase.CalendarItemTimeZoneInfo.GetCalendarItemBias(item, item.Start)
                        End If
                        WriteEventDateType(xmlWriter, item.Start, "Start", item.IsAllDayEvent, EWSItemCalendar.IsRecurring(item), StartBias)
                    End If

                Case UnindexedFieldURIType.calendarEnd
                    If (item.EndSpecified) Then
                        Dim EndBias As Integer = 0
                        If (Not item.IsAllDayEvent) Then
                            ' This bias is evaluated at item.End rather than item.Start, so the
                            ' end date is looked up on its own.
                            EndBias = EWSItemBase.CalendarItemTimeZoneInfo.GetCalendarItemBias(item, item.End)
                        End If
                        WriteEventDateType(xmlWriter, item.End, "End", item.IsAllDayEvent, EWSItemCalendar.IsRecurring(item), EndBias)
                    End If

                Case UnindexedFieldURIType.calendarStartTimeZone
                    WriteType(xmlWriter, item.StartTimeZone, "StartTimeZone")

                Case UnindexedFieldURIType.calendarEndTimeZone
                    WriteType(xmlWriter, item.EndTimeZone, "EndTimeZone")

                Case UnindexedFieldURIType.calendarLocation
                    If (Not String.IsNullOrEmpty(item.Location)) Then
                        ' A Location that is Nothing or empty produces no element.
                        WriteType(xmlWriter, item.Location, "Location", "http://schemas.microsoft.com/exchange/services/2006/types", True)
                    End If

                Case UnindexedFieldURIType.calendarUID
                    WriteType(xmlWriter, item.UID, "UID", "http://schemas.microsoft.com/exchange/services/2006/types", True)

                Case UnindexedFieldURIType.calendarCalendarItemType
                    If (item.CalendarItemType1Specified) Then
                        ' An enum's ToString gives the member name, so the element carries the
                        ' name and not the number.
                        xmlWriter.WriteElementString("CalendarItemType", "http://schemas.microsoft.com/exchange/services/2006/types", item.CalendarItemType1.ToString())
                    End If

                Case UnindexedFieldURIType.calendarLegacyFreeBusyStatus
                    ''<t:LegacyFreeBusyStatus>Busy</t:LegacyFreeBusyStatus>
                    xmlWriter.WriteElementString("LegacyFreeBusyStatus", "http://schemas.microsoft.com/exchange/services/2006/types", "Busy")

                Case UnindexedFieldURIType.calendarIsRecurring
                    ' Booleans go through EWSUtility.BoolToString before being written. The same
                    ' is done for IsCancelled, IsMeeting, IsAllDayEvent, MeetingRequestWasSent and
                    ' IsResponseRequested.
                    WriteType(xmlWriter, EWSUtility.BoolToString(item.IsRecurring), "IsRecurring", "http://schemas.microsoft.com/exchange/services/2006/types", True)

                Case UnindexedFieldURIType.calendarIsCancelled
                    WriteType(xmlWriter, EWSUtility.BoolToString(item.IsCancelled), "IsCancelled", "http://schemas.microsoft.com/exchange/services/2006/types", True)

                Case UnindexedFieldURIType.calendarIsMeeting
                    WriteType(xmlWriter, EWSUtility.BoolToString(item.IsMeeting), "IsMeeting", "http://schemas.microsoft.com/exchange/services/2006/types", True)

                Case UnindexedFieldURIType.calendarDateTimeStamp
                    ' An empty suffix is passed, the same as for timed event dates.
                    WriteType(xmlWriter, item.DateTimeStamp, "DateTimeStamp", "", True)

                Case UnindexedFieldURIType.calendarMyResponseType
                    Dim sMyResponseType As String = ""
                    If (item.MyResponseTypeSpecified) Then
                        ' Enum.GetName gives the member's name. For a value that is not defined in
                        ' ResponseTypeType it returns Nothing.
                        sMyResponseType = [Enum].GetName(GetType(ResponseTypeType), item.MyResponseType)
                        xmlWriter.WriteElementString("MyResponseType", "http://schemas.microsoft.com/exchange/services/2006/types", sMyResponseType)
                    End If

                Case UnindexedFieldURIType.calendarIsAllDayEvent
                    If (item.IsAllDayEventSpecified) Then
                        WriteType(xmlWriter, EWSUtility.BoolToString(item.IsAllDayEvent), "IsAllDayEvent", "http://schemas.microsoft.com/exchange/services/2006/types", True)
                    End If

                Case UnindexedFieldURIType.calendarDeletedOccurrences
                    If (Not item.DeletedOccurrences Is Nothing) Then
                        ' A non-Nothing list is written even when it is empty. This is unlike the
                        ' attendee lists below.
                        WriteType(xmlWriter, item.DeletedOccurrences)
                    End If

                Case UnindexedFieldURIType.calendarModifiedOccurrences
                    If (Not item.ModifiedOccurrences Is Nothing) Then
                        WriteType(xmlWriter, item.ModifiedOccurrences)
                    End If

                Case UnindexedFieldURIType.calendarRecurrenceId
                    If (item.RecurrenceIdSpecified) Then
                        ' The bias is taken at item.Start, not at the RecurrenceId date, and it is
                        ' computed even for all-day items. Whether it is used is still decided by
                        ' WriteEventDateType from the all-day and recurring flags.
                        WriteEventDateType(xmlWriter, item.RecurrenceId, "RecurrenceId", item.IsAllDayEvent, EWSItemCalendar.IsRecurring(item), EWSItemBase.CalendarItemTimeZoneInfo.GetCalendarItemBias(item, item.Start))
                    End If

                Case UnindexedFieldURIType.calendarRecurrence
                    ' Both conditions must hold: IsRecurringSpecified must be True and
                    ' EWSItemCalendar.IsRecurring must agree. Then the Start-date bias is handed
                    ' on for the recurrence range.
                    If (item.IsRecurringSpecified) Then
                        If (EWSItemCalendar.IsRecurring(item)) Then
                            Dim RecurranceStartBias As Integer = EWSItemBase.CalendarItemTimeZoneInfo.GetCalendarItemBias(item, item.Start)
                            WriteRecurrenceType(xmlWriter, item.Recurrence, RecurranceStartBias)
                        End If
                    End If

                Case UnindexedFieldURIType.calendarOrganizer
                    ' No Nothing check is made here before handing Organizer to its WriteType
                    ' overload.
                    WriteType(xmlWriter, item.Organizer, "Organizer")

                Case UnindexedFieldURIType.calendarAppointmentState
                    ' Written on every request, with no Specified check, using the value's
                    ' ToString.
                    xmlWriter.WriteElementString("AppointmentState", "http://schemas.microsoft.com/exchange/services/2006/types", item.AppointmentState.ToString())

                Case UnindexedFieldURIType.calendarAppointmentSequenceNumber
                    ' Written on every request, with no Specified check, in its ToString form.
                    xmlWriter.WriteElementString("AppointmentSequenceNumber", "http://schemas.microsoft.com/exchange/services/2006/types", item.AppointmentSequenceNumber.ToString())

                Case UnindexedFieldURIType.calendarOptionalAttendees
                    If (Not item.OptionalAttendees Is Nothing) Then
                        ' Both a Nothing list and an empty list are skipped, so no empty
                        ' OptionalAttendees container is written. RequiredAttendees below works
                        ' the same way.
                        If (item.OptionalAttendees.Count() > 0) Then
                            WriteType(xmlWriter, item.OptionalAttendees, "OptionalAttendees")
                        End If
                    End If

                Case UnindexedFieldURIType.calendarRequiredAttendees
                    If (Not item.RequiredAttendees Is Nothing) Then
                        If (item.RequiredAttendees.Count() > 0) Then
                            WriteType(xmlWriter, item.RequiredAttendees, "RequiredAttendees")
                        End If
                    End If

                Case UnindexedFieldURIType.calendarTimeZone
                    If (Not String.IsNullOrEmpty(item.TimeZone)) Then
                        ' TimeZone is written as its raw string, and only when it is not Nothing
                        ' or empty.
                        xmlWriter.WriteElementString("TimeZone", "http://schemas.microsoft.com/exchange/services/2006/types", item.TimeZone.ToString())
                    End If

                Case UnindexedFieldURIType.calendarMeetingTimeZone
                    If (Not item.MeetingTimeZone Is Nothing) Then
                        ' The Nothing check matters here, because the TimeZoneType writer does not
                        ' check for Nothing itself.
                        WriteType(xmlWriter, item.MeetingTimeZone, "MeetingTimeZone")
                    End If

                Case UnindexedFieldURIType.calendarMeetingRequestWasSent
                    If (item.MeetingRequestWasSentSpecified) Then
                        WriteType(xmlWriter, EWSUtility.BoolToString(item.MeetingRequestWasSent), "MeetingRequestWasSent", "http://schemas.microsoft.com/exchange/services/2006/types", True)
                    End If

                Case UnindexedFieldURIType.calendarIsResponseRequested
                    If (item.IsResponseRequestedSpecified) Then
                        WriteType(xmlWriter, EWSUtility.BoolToString(item.IsResponseRequested), "IsResponseRequested", "http://schemas.microsoft.com/exchange/services/2006/types", True)
                    End If

                Case UnindexedFieldURIType.calendarOriginalStart
                    If item.OriginalStartSpecified Then
                        If (item.OriginalStart.Kind <> DateTimeKind.Utc) Then
                        End If

                        ' OriginalStart is written with an empty suffix whatever its DateTimeKind.
                        WriteType(xmlWriter, item.OriginalStart, "OriginalStart", "", True)
                    End If

            End Select
        Catch ex As Exception

        End Try

        Return bResult

    End Function
#End Region

    ''' <summary>
    ''' Writes one member as an element named sLabel, "Member" by default, containing only the
    ''' member's Mailbox. A Nothing member writes nothing.
    ''' </summary>
    Shared Function WriteType(ByRef xmlWriter As XmlWriter, ByVal oType As MemberType, Optional ByVal sLabel As String = "Member") As Boolean
        Dim bResult As Boolean = True

        If (Not (oType) Is Nothing) Then

            xmlWriter.WriteStartElement("t", sLabel, "http://schemas.microsoft.com/exchange/services/2006/types")

            WriteType(xmlWriter, oType.Mailbox)

            xmlWriter.WriteEndElement()

        End If

        Return bResult

    End Function


    ''' <summary>
    ''' Writes a Members element with one Member child per entry. Nothing entries are skipped, and
    ''' an empty array gives an empty Members element.
    ''' </summary>
    Shared Function WriteType(ByRef xmlWriter As XmlWriter, ByVal oType() As MemberType, Optional ByVal sLabel As String = "Members") As Boolean
        Dim bResult As Boolean = True

        If (Not (oType) Is Nothing) Then
            xmlWriter.WriteStartElement("t", "Members", "http://schemas.microsoft.com/exchange/services/2006/types")

            Dim oMember As MemberType
            For Each oMember In oType
                If (Not (oMember) Is Nothing) Then
                    ' Each entry uses the default "Member" label of the single-member overload.
                    WriteType(xmlWriter, oMember)
                End If
            Next

            xmlWriter.WriteEndElement()
        End If

        Return True

    End Function

#Region "Distribution List Writers"

    ''' <summary>
    ''' Writes one distribution-list property chosen by itemShape.FieldURI. It handles the list's
    ''' members and two contacts field URIs, and writes nothing for any other FieldURI. Unlike the
    ''' calendar writer, there is no Try here, so exceptions go to the caller.
    ''' </summary>
    Shared Function WriteDistributionListProperties(ByVal xmlWriter As XmlWriter, ByVal item As DistributionListType, ByVal itemShape As PathToUnindexedFieldType) As Boolean
        Dim bResult As Boolean = True
        Select Case (itemShape.FieldURI)
            Case UnindexedFieldURIType.distributionlistMembers
                WriteType(xmlWriter, item.Members, "Members")
            Case UnindexedFieldURIType.contactsDisplayName
                WriteType(xmlWriter, item.DisplayName, "DisplayName", "http://schemas.microsoft.com/exchange/services/2006/types", True)
            Case UnindexedFieldURIType.contactsFileAs
                WriteType(xmlWriter, item.DisplayName, "FileAs", "http://schemas.microsoft.com/exchange/services/2006/types", True)
        End Select

        Return bResult
    End Function

#End Region

#End Region

End Class
