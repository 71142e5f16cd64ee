' Converts EWS XML elements into typed calendar objects: time zones, lists of modified and deleted
' occurrences, meeting requests and responses, and calendar items. Each Parse overload walks an
' element's attributes or child elements and matches their local names case-insensitively. It
' fills the matching property and hands nested elements to the Parse overload chosen by the ByRef
' target type. When the caller passes Nothing, the overload creates the target object, so callers
' can pass an item's property directly. Start and end dates are collected as DateInfo during the
' child loop and converted only afterwards, so time zone elements that come later in the XML are
' already parsed when ProcessDate adjusts calendar item dates.
Imports System.Xml
Imports PriraTo
Imports CylaTia.Protocols.EWS

Partial Public Class TypeParser

    ''' <summary>
    ''' Reads only the TimeZoneName attribute. Matching on the lowered local name makes both the
    ''' attribute's letter case and any namespace prefix irrelevant.
    ''' </summary>
    Public Shared Function Parse(ByVal XElement As XmlElement, ByRef oType As TimeZoneType) As Boolean
        Dim bParsed As Boolean = True
        ' A new instance is created only when none is passed in, so an existing object keeps any
        ' values that are absent from the XML.
        If oType Is Nothing Then oType = New TimeZoneType
        For Each oAttribute As XmlAttribute In XElement.Attributes
            Dim sName As String = oAttribute.LocalName.ToLower
            Select Case sName
                Case "timezonename" : oType.TimeZoneName = oAttribute.InnerText
            End Select
        Next
        For Each oXElement As XmlElement In XElement
            Dim sName As String = oXElement.LocalName.ToLowerInvariant
        Next
        Return bParsed
    End Function

    ''' <summary>
    ''' Fills an occurrence's Start, End and ItemId from children of those names, in any order.
    ''' Unknown children are ignored, and a repeated child overwrites the earlier value.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType As OccurrenceInfoType) As Boolean
        Dim bParsed As Boolean = True
        If oType Is Nothing Then oType = New OccurrenceInfoType

        For Each oXElement As XmlElement In xElement
            Dim sName As String = oXElement.LocalName.ToLowerInvariant
            Select Case sName
                ' oType.End is a property passed ByRef, and Visual Basic copies the result back
                ' into the property after the call. That is how an overload that creates a new
                ' object when given Nothing ends up filling the property.
                Case "end" : TypeParser.Parse(oXElement, oType.End)
                Case "start" : TypeParser.Parse(oXElement, oType.Start)
                Case "itemid" : TypeParser.Parse(oXElement, oType.ItemId, Nothing)
            End Select
        Next

        Return bParsed
    End Function

    ''' <summary>
    ''' Every child element becomes one OccurrenceInfoType, whatever its name, in document order. An
    ''' element with no children gives an empty array rather than Nothing, and any array already in
    ''' items is replaced.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef items() As OccurrenceInfoType) As Boolean
        Dim bParsed As Boolean = True
        Dim oList As New Generic.List(Of OccurrenceInfoType)

        For Each oXElement As XmlElement In xElement
            ' A fresh instance for each child keeps the array entries from sharing one object.
            Dim oItem As OccurrenceInfoType = New OccurrenceInfoType
            TypeParser.Parse(oXElement, oItem)
            oList.Add(oItem)
        Next

        items = oList.ToArray
        Return bParsed
    End Function

    ''' <summary>
    ''' Only Start is taken for a deleted occurrence; all other children are ignored.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType As DeletedOccurrenceInfoType) As Boolean
        Dim bParsed As Boolean = True
        If oType Is Nothing Then oType = New DeletedOccurrenceInfoType

        For Each oXElement As XmlElement In xElement
            Dim sName As String = oXElement.LocalName.ToLowerInvariant
            Select Case sName
                Case "start"
                    TypeParser.Parse(oXElement, oType.Start)
            End Select
        Next

        Return bParsed
    End Function

    ''' <summary>
    ''' Same pattern as the OccurrenceInfoType list: one entry per child element, in order, and an
    ''' empty array when there are no children.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef items() As DeletedOccurrenceInfoType) As Boolean
        Dim bParsed As Boolean = True
        Dim oList As New Generic.List(Of DeletedOccurrenceInfoType)

        For Each oXElement As XmlElement In xElement
            Dim oItem As DeletedOccurrenceInfoType = New DeletedOccurrenceInfoType
            TypeParser.Parse(oXElement, oItem)
            oList.Add(oItem)
        Next

        items = oList.ToArray
        Return bParsed
    End Function

    ''' <summary>
    ''' Reads just Flag and IsRead. The typed For Each converts each child node to XmlElement, so
    ''' the children must all be elements; a text or comment node cannot be converted.
    ''' </summary>
    Public Shared Function Parse(ByVal xitem As XmlElement, ByRef item As MeetingResponseMessageType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bParsed As Boolean = True
        If item Is Nothing Then item = New MeetingResponseMessageType
        For Each oFieldXElement As XmlElement In xitem.ChildNodes
            Dim sName As String = oFieldXElement.LocalName.ToLower
            Select Case sName
                Case "flag" : TypeParser.Parse(oFieldXElement, item.Flag, nm)
                ' StringToBool writes the value into IsRead through its ByRef argument. Its
                ' Boolean result becomes IsReadSpecified, so the field counts as specified only
                ' when that call returns True.
                Case "isread" : item.IsReadSpecified = EWSUtility.StringToBool(oFieldXElement.InnerText, item.IsRead)
            End Select
        Next

        Return bParsed
    End Function


    ''' <summary>
    ''' Meeting request fields follow the calendar item parser, but the dates skip ProcessDate. Only
    ''' the first part of each DateInfo is parsed, and no zone suffix or time zone element is
    ''' applied to it.
    ''' </summary>
    Public Shared Function Parse(ByVal xitem As XmlElement, ByRef item As MeetingRequestMessageType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bParsed As Boolean = True

        If item Is Nothing Then item = New MeetingRequestMessageType

        ' These stay Nothing unless a start or end element is seen, which keeps StartSpecified and
        ' EndSpecified False when the element is absent.
        Dim oStart As EWSUtility.DateInfo = Nothing
        Dim oEndDate As EWSUtility.DateInfo = Nothing

        For Each oFieldXElement As XmlElement In xitem.ChildNodes

            Dim sName As String = oFieldXElement.LocalName.ToLower
            Select Case sName
                Case "subject" : item.Subject = oFieldXElement.InnerText
                Case "sensitivity" : item.SensitivitySpecified = ParseSensitivity(oFieldXElement, item.Sensitivity, nm)
                Case "body" : TypeParser.Parse(oFieldXElement, item.Body)
                Case "reminderisset" : item.ReminderIsSetSpecified = EWSUtility.StringToBool(oFieldXElement.InnerText, item.ReminderIsSet)
                Case "categories" : ParseStringArray(oFieldXElement, item.Categories, nm)
                Case "uid" : item.UID = oFieldXElement.InnerText
                ' The raw date parts are only captured here; turning them into a Date waits until
                ' every child has been read.
                Case "start" : TypeParser.Parse(oFieldXElement, oStart)
                Case "end" : TypeParser.Parse(oFieldXElement, oEndDate)
                Case "isalldayevent" : item.IsAllDayEventSpecified = EWSUtility.StringToBool(oFieldXElement.InnerText, item.IsAllDayEvent)
                Case "legacyfreebusystatus" : item.LegacyFreeBusyStatus = LegacyFreeBusyType.Busy
                Case "starttimezone" : TypeParser.Parse(oFieldXElement, item.StartTimeZone)
                Case "endtimezone" : TypeParser.Parse(oFieldXElement, item.EndTimeZone)
                Case "location" : item.Location = oFieldXElement.InnerText
                ' IsRecurring and its Specified flag are set whenever a recurrence element is
                ' present, whatever its content.
                Case "recurrence"
                    item.IsRecurringSpecified = True
                    TypeParser.Parse(oFieldXElement, item.Recurrence)
                    item.IsRecurring = True
                Case "requiredattendees" : TypeParser.Parse(oFieldXElement, item.RequiredAttendees, nm)
                Case "optionalattendees" : TypeParser.Parse(oFieldXElement, item.OptionalAttendees, nm)
                Case "organizer" : TypeParser.Parse(oFieldXElement, item.Organizer, nm)
                Case "modifiedoccurrences" : TypeParser.Parse(oFieldXElement, item.ModifiedOccurrences)
                Case "deletedoccurrences" : TypeParser.Parse(oFieldXElement, item.DeletedOccurrences)
                Case "reminderminutesbeforestart" : item.ReminderMinutesBeforeStart = oFieldXElement.InnerText
                Case "isread" : item.IsReadSpecified = EWSUtility.StringToBool(oFieldXElement.InnerText, item.IsRead)
                Case "mimecontent" : TypeParser.Parse(oFieldXElement, item.MimeContent, nm)
                Case "extendedproperty"
                    Dim oExtendedProperty As New ExtendedPropertyType
                    TypeParser.Parse(oFieldXElement, oExtendedProperty)
                    Dim oList As New Generic.List(Of ExtendedPropertyType)
                    oList.Add(oExtendedProperty)
                    item.ExtendedProperty = oList.ToArray
                Case "flag" : TypeParser.Parse(oFieldXElement, item.Flag, nm)
            End Select
        Next
        If Not oStart Is Nothing Then
            ' Parts(0) holds the date text. A second part, such as a "Z" or "+02:00" suffix, is
            ' not used here.
            item.Start = EWSUtility.ParseISO8601Date(oStart.Parts(0))
            item.StartSpecified = True
        End If
        If Not oEndDate Is Nothing Then
            item.End = EWSUtility.ParseISO8601Date(oEndDate.Parts(0))
            item.EndSpecified = True
        End If


        Return bParsed
    End Function

    ''' <summary>
    ''' Parses a calendar item. Unlike the meeting request parser, it gathers extended properties
    ''' into a list and routes dates through ProcessDate with the item's time zones.
    ''' </summary>
    Public Shared Function Parse(ByVal xitem As XmlElement, ByRef item As CalendarItemType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bParsed As Boolean = True

        If item Is Nothing Then item = New CalendarItemType

        ' Every extendedproperty child is added to this list, so several entries all survive
        ' instead of each replacing the last.
        Dim oList As New Generic.List(Of ExtendedPropertyType)

        Dim oStart As EWSUtility.DateInfo = Nothing
        Dim oEndDate As EWSUtility.DateInfo = Nothing

        For Each oFieldXElement As XmlElement In xitem.ChildNodes

            Dim sName As String = oFieldXElement.LocalName.ToLower
            Select Case sName
                Case "subject" : item.Subject = oFieldXElement.InnerText
                ' ParseSensitivity's result decides SensitivitySpecified, while the value goes
                ' into Sensitivity through the ByRef argument.
                Case "sensitivity" : item.SensitivitySpecified = ParseSensitivity(oFieldXElement, item.Sensitivity, nm)
                Case "body" : TypeParser.Parse(oFieldXElement, item.Body)
                Case "reminderisset" : item.ReminderIsSetSpecified = EWSUtility.StringToBool(oFieldXElement.InnerText, item.ReminderIsSet)
                Case "categories" : ParseStringArray(oFieldXElement, item.Categories, nm)
                Case "itemclass" : item.ItemClass = oFieldXElement.InnerText
                Case "uid" : item.UID = oFieldXElement.InnerText
                Case "start" : TypeParser.Parse(oFieldXElement, oStart)
                Case "end" : TypeParser.Parse(oFieldXElement, oEndDate)
                Case "isalldayevent" : item.IsAllDayEventSpecified = EWSUtility.StringToBool(oFieldXElement.InnerText, item.IsAllDayEvent)
                Case "legacyfreebusystatus" : item.LegacyFreeBusyStatus = LegacyFreeBusyType.Busy
                Case "starttimezone" : TypeParser.Parse(oFieldXElement, item.StartTimeZone)
                Case "endtimezone" : TypeParser.Parse(oFieldXElement, item.EndTimeZone)
                Case "location" : item.Location = oFieldXElement.InnerText
                Case "recurrence"
                    item.IsRecurringSpecified = True
                    TypeParser.Parse(oFieldXElement, item.Recurrence)
                    item.IsRecurring = True
                Case "requiredattendees" : TypeParser.Parse(oFieldXElement, item.RequiredAttendees, nm)
                Case "optionalattendees" : TypeParser.Parse(oFieldXElement, item.OptionalAttendees, nm)
                Case "organizer" : TypeParser.Parse(oFieldXElement, item.Organizer, nm)
                Case "modifiedoccurrences" : TypeParser.Parse(oFieldXElement, item.ModifiedOccurrences)
                Case "deletedoccurrences" : TypeParser.Parse(oFieldXElement, item.DeletedOccurrences)
                Case "reminderminutesbeforestart" : item.ReminderMinutesBeforeStart = oFieldXElement.InnerText
                ' MeetingTimeZone is read here and later consulted by ProcessDate for both the
                ' start and the end date.
                Case "meetingtimezone" : TypeParser.Parse(oFieldXElement, item.MeetingTimeZone)
                Case "allownewtimeproposal" : item.AllowNewTimeProposalSpecified = EWSUtility.StringToBool(oFieldXElement.InnerText, item.AllowNewTimeProposal)
                Case "meetingrequestwassent" : item.MeetingRequestWasSentSpecified = EWSUtility.StringToBool(oFieldXElement.InnerText, item.MeetingRequestWasSent)
                Case "extendedproperty"
                    Dim oExtendedProperty As New ExtendedPropertyType
                    TypeParser.Parse(oFieldXElement, oExtendedProperty)
                    oList.Add(oExtendedProperty)
                Case "importance"
                    ParseImportance(xitem, item.Importance, nm)
                    item.ImportanceSpecified = True
                Case "isresponserequested" : item.IsResponseRequestedSpecified = EWSUtility.StringToBool(oFieldXElement.InnerText, item.IsResponseRequested)
                Case "appointmentsequencenumber"
                Case "myresponsetype"
                Case "iscancelled"
                Case "calendaritemtype"
            End Select
        Next
        ' An item with no extendedproperty children keeps its existing array instead of receiving
        ' an empty one.
        If oList.Count > 0 Then
            item.ExtendedProperty = oList.ToArray
        End If

        If Not oStart Is Nothing Then
            ' This runs after the loop so StartTimeZone and MeetingTimeZone are set even if they
            ' appear after Start in the XML. The result reaches item.Start through the ByRef
            ' parameter.
            ProcessDate(oStart, item.Start, item.StartTimeZone, item)
            item.StartSpecified = True
        End If
        If Not oEndDate Is Nothing Then
            ' The end date is adjusted with EndTimeZone, not StartTimeZone, and also with
            ' MeetingTimeZone inside ProcessDate.
            ProcessDate(oEndDate, item.End, item.EndTimeZone, item)
            item.EndSpecified = True
        End If

        Return bParsed
    End Function

    ''' <summary>
    ''' Turns a DateInfo into a Date: Parts(0) is the date text, and an optional Parts(1) is a zone
    ''' suffix. The suffix decides the DateTimeKind, and the kind in turn decides whether time zone
    ''' biases are looked up. The sub serves both start and end dates despite its parameter name.
    ''' When the DateInfo is Nothing it does nothing and dtDate keeps its value.
    ''' </summary>
    Public Shared Sub ProcessDate(ByVal EndDateParts As EWSUtility.DateInfo, ByRef dtDate As Date, ByVal PropertyTimeZone As TimeZoneDefinitionType, ByRef item As CalendarItemType)


        Dim biasToUse As Integer = 0

        If Not EndDateParts Is Nothing Then
            Dim RequiresTimeConversion As Boolean
            Dim dtKind As DateTimeKind = DateTimeKind.Unspecified
            dtDate = EWSUtility.ParseISO8601Date(EndDateParts.Parts(0))
            ' Suffix mapping: "Z" gives Utc, a suffix containing "+" or "-" gives Local with no
            ' bias, and no suffix at all gives Local. A second part containing none of these
            ' characters leaves the kind Unspecified.
            If EndDateParts.Parts.Length > 1 Then
                ' Contains only checks whether a character is present, so a "Z" anywhere in the
                ' suffix is tested before any sign.
                If EndDateParts.Parts(1).Contains("Z") Then
                    dtKind = DateTimeKind.Utc
                ElseIf EndDateParts.Parts(1).Contains("+") Or EndDateParts.Parts(1).Contains("-") Then
                    Dim bIsUTC As Boolean = False
                    ' appears all dates need to be converted to UTC
                    ' this is because the conversion from string to UTC will not handle UTC inputs correctly
                    If bIsUTC Then 'This can never be true
                        biasToUse = DAVLIB.VCalendar.ParseBiasFromOffset(EndDateParts.Parts(1), False)
                        dtKind = DateTimeKind.Utc
                    Else
                        dtKind = DateTimeKind.Local
                        biasToUse = 0
                    End If
                End If
            Else
                dtKind = DateTimeKind.Local
                biasToUse = 0
            End If
            ' SpecifyKind relabels the value without shifting its clock time.
            dtDate = DateTime.SpecifyKind(dtDate, dtKind)
            RequiresTimeConversion = False

            ' convert from specified timezone (in this case retrieved from the calendar properties) into the UTC
            If Not PropertyTimeZone Is Nothing Then
                Dim PropertyBias As Integer = 0

                ' A Local date keeps a bias of 0, so ToLocalTime gets zero. Only Utc or
                ' Unspecified dates have the property zone's bias looked up for that date.
                If dtKind <> DateTimeKind.Local Then
                    EWSItemBase.CalendarItemTimeZoneInfo.GetTimeZoneBias(PropertyTimeZone, dtDate, PropertyTimeZone.Id, PropertyBias)
                End If

                ' Example: a date with suffix "Z" and StartTimeZone set is shifted here by that
                ' zone's bias. A date with suffix "+02:00" is Local and is passed with bias 0.
                dtDate = DAVLIB.AppoiontmentBiasInfo.ToLocalTime(dtDate, PropertyBias)
                RequiresTimeConversion = True
            End If

            ' convert from the meeting timezone into the UTC
            If Not item.MeetingTimeZone Is Nothing Then
                Dim PropertyBias As Integer = 0
                If dtKind <> DateTimeKind.Local Then
                    ' The meeting zone is looked up by its TimeZoneName string rather than by a
                    ' full time zone definition.
                    TimeZoneBias.GetTimeZoneBiasById(dtDate, item.MeetingTimeZone.TimeZoneName, PropertyBias)

                    ' Unlike the property zone branch, RequiresTimeConversion is set here only for
                    ' dates that are not Local.
                    RequiresTimeConversion = True
                End If
                dtDate = DAVLIB.AppoiontmentBiasInfo.ToLocalTime(dtDate, PropertyBias)
            End If

            If RequiresTimeConversion = False AndAlso biasToUse <> 0 Then
                ' date was GMT, but no time zone information was available, cannot convert currently, 
                ' use time information as is ( for meetings in the same location )
                dtDate = dtDate.AddMinutes(biasToUse)
            End If

        End If

    End Sub


End Class
