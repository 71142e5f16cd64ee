' Builds EWS request objects from XML elements, one Parse overload per target type. Each overload
' walks the element's child nodes, picks out children by lower-cased local name, and fills the
' matching fields. Children with other names are skipped. Nested types are handled by calling the
' overload for the child's type, so a single call on an outer element such as a delegate user
' fills the whole tree beneath it. Array overloads parse each child element into a fresh object
' and collect the results. ParseType is the only method here that turns a failure into False;
' elsewhere a bad enum, boolean or integer text throws out to the caller.
Imports System.Xml
Imports System.Web
Imports CylaTia.Administration
Imports CylaTia.Protocols.EWS

Partial Public Class TypeParser

    ''' <summary>
    ''' Fills the six folder permission levels and sets each Specified flag, so that only levels
    ''' present in the XML are marked. If the root is Nothing, it returns True and leaves oType as
    ''' it was, which may still be Nothing.
    ''' </summary>
    Public Shared Function Parse(ByVal oRootElement As XmlElement, ByRef oType As DelegatePermissionsType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bSucceed As Boolean = True

        If oRootElement Is Nothing Then
            Return bSucceed
        End If

        If oType Is Nothing Then
            oType = New DelegatePermissionsType()
        End If

        ' The loop variable is typed XmlElement, so every child node must be an element; a text or
        ' comment child fails the cast during the loop.
        For Each oXmlElement As XmlElement In oRootElement.ChildNodes
            Select Case oXmlElement.LocalName.ToLower()
                Case "calendarfolderpermissionlevel"
                    ' Enum.Parse is case-sensitive here, so the text must match a member name
                    ' exactly. Unknown text raises ArgumentException, which escapes this method
                    ' instead of producing False.
                    oType.CalendarFolderPermissionLevel = [Enum].Parse(GetType(DelegateFolderPermissionLevelType), oXmlElement.InnerText)
                    oType.CalendarFolderPermissionLevelSpecified = True
                Case "tasksfolderpermissionlevel"
                    oType.TasksFolderPermissionLevel = [Enum].Parse(GetType(DelegateFolderPermissionLevelType), oXmlElement.InnerText)
                    oType.TasksFolderPermissionLevelSpecified = True
                Case "inboxfolderpermissionlevel"
                    oType.InboxFolderPermissionLevel = [Enum].Parse(GetType(DelegateFolderPermissionLevelType), oXmlElement.InnerText)
                    oType.InboxFolderPermissionLevelSpecified = True
                Case "contactsfolderpermissionlevel"
                    oType.ContactsFolderPermissionLevel = [Enum].Parse(GetType(DelegateFolderPermissionLevelType), oXmlElement.InnerText)
                    oType.ContactsFolderPermissionLevelSpecified = True
                Case "notesfolderpermissionlevel"
                    oType.NotesFolderPermissionLevel = [Enum].Parse(GetType(DelegateFolderPermissionLevelType), oXmlElement.InnerText)
                    oType.NotesFolderPermissionLevelSpecified = True
                Case "journalfolderpermissionlevel"
                    oType.JournalFolderPermissionLevel = [Enum].Parse(GetType(DelegateFolderPermissionLevelType), oXmlElement.InnerText)
                    oType.JournalFolderPermissionLevelSpecified = True
            End Select
        Next

        Return bSucceed
    End Function

    ''' <summary>
    ''' Deserializes a whole element with XmlSerializer instead of reading it field by field. The
    ''' root attribute takes the element's own local name and the given namespace, so the serializer
    ''' accepts the element whatever its tag. For example, an element named "Foo" in that namespace
    ''' is read as oTypeType.
    ''' </summary>
    Public Shared Function ParseType(ByRef oObject As Object, ByVal oTypeElement As XmlElement, ByVal oTypeType As Type, Optional ByVal RootNameSpace As String = "http://schemas.microsoft.com/exchange/services/2006/types") As Boolean
        Dim bSucceed As Boolean = True

        Try
            Dim rootAttribute As System.Xml.Serialization.XmlRootAttribute = New System.Xml.Serialization.XmlRootAttribute(oTypeElement.LocalName)
            rootAttribute.Namespace = RootNameSpace
            ' A new serializer is built on every call, because the root attribute depends on the
            ' element being parsed.
            Dim xmlSerializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(oTypeType, rootAttribute)
            Dim reader As XmlNodeReader = New System.Xml.XmlNodeReader(oTypeElement)
            oObject = xmlSerializer.Deserialize(reader)
        Catch ex As Exception
            bSucceed = False
        End Try
        Return bSucceed
    End Function

    ''' <summary>
    ''' Copies the SMTP address, display name and SID as raw text. Only DistinguishedUser goes
    ''' through Enum.Parse and gets a Specified flag.
    ''' </summary>
    Public Shared Function Parse(ByVal oRootElement As XmlElement, ByRef oType As UserIdType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bSucceed As Boolean = True

        If oRootElement Is Nothing Then
            Return bSucceed
        End If

        If oType Is Nothing Then
            oType = New UserIdType()
        End If

        For Each oXmlElement As XmlElement In oRootElement.ChildNodes
            Select Case oXmlElement.LocalName.ToLower()
                Case "primarysmtpaddress"
                    oType.PrimarySmtpAddress = oXmlElement.InnerText
                Case "displayname"
                    oType.DisplayName = oXmlElement.InnerText
                Case "sid"
                    oType.SID = oXmlElement.InnerText
                Case "distinguisheduser"
                    ' The flag is set before the parse, so it is already True if Enum.Parse
                    ' throws.
                    oType.DistinguishedUserSpecified = True
                    oType.DistinguishedUser = [Enum].Parse(GetType(DistinguishedUserType), oXmlElement.InnerText)
            End Select
        Next

        Return bSucceed
    End Function
    ''' <summary>
    ''' Each child element becomes one UserIdType, in document order. An element with no children
    ''' gives an empty array, not Nothing. oRootElement must not be Nothing, because this overload
    ''' has no guard.
    ''' </summary>
    Public Shared Function Parse(ByVal oRootElement As XmlElement, ByRef oType() As UserIdType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bSucceed As Boolean = True
        Dim oTpeList As New List(Of UserIdType)
        For Each xe As XmlElement In oRootElement.ChildNodes
            Dim otype1 As New UserIdType()
            ' otype1 is already created, so the single-item overload fills it in place instead of
            ' allocating.
            Parse(xe, otype1, nm)
            oTpeList.Add(otype1)
        Next
        oType = oTpeList.ToArray

        Return bSucceed
    End Function
    ''' <summary>
    ''' Builds a delegate user by handing the UserId and DelegatePermissions children to their own
    ''' overloads. Those overloads create the nested objects if they are absent.
    ''' </summary>
    Public Shared Function Parse(ByVal oRootElement As XmlElement, ByRef oType As DelegateUserType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bSucceed As Boolean = True

        If oRootElement Is Nothing Then
            Return bSucceed
        End If

        If oType Is Nothing Then
            oType = New DelegateUserType()
        End If

        For Each oXmlElement As XmlElement In oRootElement.ChildNodes
            Select Case oXmlElement.LocalName.ToLower()
                Case "userid"
                    ' The property is passed ByRef, so VB copies back the object that the overload
                    ' creates.
                    TypeParser.Parse(oXmlElement, oType.UserId, nm)
                Case "delegatepermissions"
                    TypeParser.Parse(oXmlElement, oType.DelegatePermissions, nm)
                Case "receivecopiesofmeetingmessages"
                    ' ParseBoolean uses Boolean.Parse, which accepts only "True" or "False" in any
                    ' case. The XML schema form "1" or "0" throws.
                    TypeParser.ParseBoolean(oXmlElement, oType.ReceiveCopiesOfMeetingMessages)
                    oType.ReceiveCopiesOfMeetingMessagesSpecified = True
                Case "viewprivateitems"
                    TypeParser.ParseBoolean(oXmlElement, oType.ViewPrivateItems)
                    oType.ViewPrivateItemsSpecified = True
            End Select
        Next

        Return bSucceed
    End Function
    ''' <summary>
    ''' Same shape as the UserIdType array overload: one DelegateUserType per child element, in
    ''' order.
    ''' </summary>
    Public Shared Function Parse(ByVal oRootElement As XmlElement, ByRef oType() As DelegateUserType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bSucceed As Boolean = True
        Dim oTpeList As New List(Of DelegateUserType)
        For Each xe As XmlElement In oRootElement.ChildNodes
            Dim otype1 As New DelegateUserType()
            Parse(xe, otype1, nm)
            oTpeList.Add(otype1)
        Next
        oType = oTpeList.ToArray

        Return bSucceed
    End Function
    ''' <summary>
    ''' Fills a mailbox address. Unlike the other enum fields in this file, MailboxType falls back
    ''' to a default when its text does not parse.
    ''' </summary>
    Public Shared Function Parse(ByVal oRootElement As XmlElement, ByRef mailbox As EmailAddressType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bSucceed As Boolean = True

        If oRootElement Is Nothing Then
            Return bSucceed
        End If

        If mailbox Is Nothing Then
            mailbox = New EmailAddressType()
        End If

        For Each oXmlElement As XmlElement In oRootElement.ChildNodes
            Select Case oXmlElement.LocalName.ToLower()
                Case "name"
                    mailbox.Name = oXmlElement.InnerText
                Case "emailaddress"
                    mailbox.EmailAddress = oXmlElement.InnerText
                Case "routingtype"
                    mailbox.RoutingType = oXmlElement.InnerText
                Case "originaldisplayname"
                    mailbox.OriginalDisplayName = oXmlElement.InnerText
                Case "mailboxtype"
                    ' A MailboxType text that does not parse is stored as Mailbox instead of
                    ' failing the whole address. In both cases the Specified flag ends up True.
                    Try
                        mailbox.MailboxType = [Enum].Parse(GetType(MailboxTypeType), oXmlElement.InnerText)
                    Catch iex As Exception
                        mailbox.MailboxType = MailboxTypeType.Mailbox
                    End Try
                    mailbox.MailboxTypeSpecified = True
                Case "itemid"
                    Parse(oXmlElement, mailbox.ItemId, nm)
            End Select
        Next

        Return bSucceed
    End Function

    ''' <summary>
    ''' Always replaces address with a new object, whatever was passed in. Its Item is filled from
    ''' the element's first child, which must be the mailbox element.
    ''' </summary>
    Public Shared Function Parse(ByVal xitem As XmlElement, ByRef address As SingleRecipientType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bSucceed As Boolean = True
        address = New SingleRecipientType()
        ' CType on the first child fails if that node is text or a comment rather than an element.
        Parse(CType(xitem.FirstChild, System.Xml.XmlElement), address.Item, nm)
        Return bSucceed
    End Function
    ''' <summary>
    ''' Reads only the first child, which names the field to delete. The three path kinds map to
    ''' three path types stored in the same Item field.
    ''' </summary>
    Public Shared Function Parse(ByVal xDeleteItem As XmlElement, ByRef deleteItemField As DeleteItemFieldType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bparsed As Boolean = True
        If deleteItemField Is Nothing Then
            deleteItemField = New DeleteItemFieldType()
        End If
        Dim selem As XmlElement = CType(xDeleteItem.FirstChild, System.Xml.XmlElement)

        ' With no children, Item stays unset but the method still returns True.
        If Not selem Is Nothing Then
            Select Case selem.LocalName.ToLowerInvariant
                Case "extendedfielduri"
                    Dim xType As PathToExtendedFieldType = Nothing
                    TypeParser.Parse(selem, xType)
                    deleteItemField.Item = xType
                Case "fielduri"
                    Dim xType As PathToUnindexedFieldType = Nothing
                    TypeParser.Parse(selem, xType)
                    deleteItemField.Item = xType
                Case "indexedfielduri"
                    Dim xType As PathToIndexedFieldType = Nothing
                    TypeParser.Parse(selem, xType)
                    deleteItemField.Item = xType
            End Select

        End If

        Return bparsed
    End Function

    ''' <summary>
    ''' Turns a list of mailbox data elements into an array, one entry per child element.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType() As MailboxData) As Boolean
        Dim bSucceed As Boolean = True
        Dim oTpeList As New List(Of MailboxData)
        For Each xe As XmlElement In xElement.ChildNodes
            Dim otype1 As New MailboxData()
            Parse(xe, otype1)
            oTpeList.Add(otype1)
        Next
        oType = oTpeList.ToArray

        Return bSucceed
    End Function

    ''' <summary>
    ''' Reads the address, name and routing type as plain text. A missing child leaves the existing
    ''' value untouched.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType As EmailAddress) As Boolean
        If oType Is Nothing Then
            oType = New EmailAddress()
        End If
        Dim bSucceed As Boolean = True
        For Each xItem As XmlElement In xElement.ChildNodes
            Select Case xItem.LocalName.ToLower
                Case "address"
                    oType.Address = xItem.InnerText
                Case "name"
                    oType.Name = xItem.InnerText
                Case "routingtype"
                    oType.RoutingType = xItem.InnerText
            End Select
        Next
        Return bSucceed
    End Function
    ''' <summary>
    ''' Start and end times are read by the overload for their field type. The order of children in
    ''' the XML does not matter.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType As Duration) As Boolean
        Dim bSucceed As Boolean = True
        If oType Is Nothing Then
            oType = New Duration()
        End If
        For Each xItem As XmlElement In xElement.ChildNodes
            Select Case xItem.LocalName.ToLower
                Case "endtime"
                    Parse(xItem, oType.EndTime)
                Case "starttime"
                    Parse(xItem, oType.StartTime)
            End Select
        Next
        Return bSucceed
    End Function
    Public Shared Function ParseMeetingAttendeeType(ByVal xItem As XmlElement, ByRef oType As AttendeeType) As Boolean
        Dim bSucceed As Boolean = True
        oType = [Enum].Parse(GetType(MeetingAttendeeType), xItem.InnerText)
        Return bSucceed
    End Function

    ''' <summary>
    ''' For Each over the element itself walks its child nodes, the same as ChildNodes in the other
    ''' overloads.
    ''' </summary>
    Public Shared Function ParseAttendeeType(ByVal xElement As XmlElement, ByRef oType As AttendeeType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bSucceed As Boolean = True
        If oType Is Nothing Then
            oType = New AttendeeType()
        End If
        For Each xItem As XmlElement In xElement
            Select Case xItem.LocalName.ToLowerInvariant
                Case "mailbox"
                    Parse(xItem, oType.Mailbox, nm)
                Case "responsetype"
                    ' The flag is set before parsing, so an unreadable response type still counts
                    ' as specified and becomes Unknown.
                    oType.ResponseTypeSpecified = True
                    Try
                        oType.ResponseType = [Enum].Parse(GetType(ResponseTypeType), xItem.InnerText)

                    Catch iex As Exception
                        oType.ResponseType = ResponseTypeType.Unknown
                    End Try
            End Select
        Next
        Return bSucceed
    End Function
    ''' <summary>
    ''' Each child goes through ParseAttendeeType, which fills a mailbox and a response type per
    ''' attendee.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType() As AttendeeType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bSucceed As Boolean = True
        Dim oTpeList As New List(Of AttendeeType)
        For Each xe As XmlElement In xElement
            Dim otype1 As New AttendeeType()
            ParseAttendeeType(xe, otype1, nm)
            oTpeList.Add(otype1)
        Next
        oType = oTpeList.ToArray
        Return bSucceed
    End Function

    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType As MailboxData) As Boolean
        Dim bSucceed As Boolean = True
        If oType Is Nothing Then
            oType = New MailboxData()
        End If
        For Each xItem As XmlElement In xElement.ChildNodes
            Select Case xItem.LocalName.ToLower
                Case "attendeetype"
                    ' Which enum the text is parsed against depends on the runtime type of the
                    ' value already held in AttendeeType.
                    If oType.AttendeeType.GetType Is GetType(MeetingAttendeeType) Then
                        oType.AttendeeType = [Enum].Parse(GetType(MeetingAttendeeType), xItem.InnerText)
                    Else
                        oType.AttendeeType = [Enum].Parse(GetType(AttendeeType), xItem.InnerText)
                    End If
                Case "email"
                    Parse(xItem, oType.Email)
                Case "excludeconflicts"
                    ' ExcludeConflicts is marked specified only after the boolean parses; a parse
                    ' failure throws before the flag is set.
                    ParseBoolean(xItem, oType.ExcludeConflicts)
                    oType.ExcludeConflictsSpecified = True
            End Select
        Next
        Return bSucceed
    End Function
    ''' <summary>
    ''' Always returns True. Bad text surfaces as an exception from Boolean.Parse, not as False.
    ''' </summary>
    Public Shared Function ParseBoolean(ByVal xElement As XmlElement, ByRef oType As Boolean) As Boolean
        Dim bSucceed As Boolean = True
        oType = Boolean.Parse(xElement.InnerText)
        Return bSucceed
    End Function
    Public Shared Function ParseInteger(ByVal xElement As XmlElement, ByRef oType As Integer) As Boolean
        Dim bSucceed As Boolean = True
        ' Integer.Parse uses the current culture and throws on empty or non-numeric text. For
        ' example, "30" gives 30.
        oType = Integer.Parse(xElement.InnerText)
        Return bSucceed
    End Function
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType As FreeBusyViewOptionsType) As Boolean
        If oType Is Nothing Then
            oType = New FreeBusyViewOptionsType
        End If
        Dim bSucceed As Boolean = True
        For Each xItem As XmlElement In xElement.ChildNodes
            Select Case xItem.LocalName.ToLower
                Case "mergedfreebusyintervalinminutes"
                    ' ParseInteger returns True on success and throws otherwise, so this flag can
                    ' only ever be set to True.
                    oType.MergedFreeBusyIntervalInMinutesSpecified = ParseInteger(xItem, oType.MergedFreeBusyIntervalInMinutes)
                Case "requestedview"
                    oType.RequestedView = [Enum].Parse(GetType(FreeBusyViewType), xItem.InnerText)
                    oType.RequestedViewSpecified = True
                Case "timewindow"
                    Parse(xItem, oType.TimeWindow)
            End Select
        Next
        Return bSucceed
    End Function
    ''' <summary>
    ''' Unlike its neighbours, this overload does not create oType when it is Nothing, so the caller
    ''' must pass an existing object.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType As SuggestionsViewOptionsType) As Boolean
        Dim bSucceed As Boolean = True
        For Each xItem As XmlElement In xElement.ChildNodes
            Select Case xItem.LocalName.ToLower
                Case "currentmeetingtime"
                    ' The Specified flag takes whatever the overload for CurrentMeetingTime
                    ' returns.
                    oType.CurrentMeetingTimeSpecified = Parse(xItem, oType.CurrentMeetingTime)
                Case "detailedsuggestionswindow"
                    Parse(xItem, oType.DetailedSuggestionsWindow)
                Case "globalobjectid"
                    oType.GlobalObjectId = xItem.InnerText
                Case "goodthreshold"
                    ParseInteger(xItem, oType.GoodThreshold)
                    oType.GoodThresholdSpecified = True
                Case "maximumnonworkhourresultsbyday"
                    ParseInteger(xItem, oType.MaximumNonWorkHourResultsByDay)
                    oType.MaximumNonWorkHourResultsByDaySpecified = True
                Case "maximumresultsbyday"
                    ParseInteger(xItem, oType.MaximumResultsByDay)
                    oType.MaximumResultsByDaySpecified = True
                Case "meetingdurationinminutes"
                    ParseInteger(xItem, oType.MeetingDurationInMinutes)
                    oType.MeetingDurationInMinutesSpecified = True
                Case "minimumsuggestionquality"
                    oType.MinimumSuggestionQualitySpecified = True
                    ' As with DistinguishedUser, the flag is set before Enum.Parse, so it is
                    ' already True if the parse throws.
                    oType.MinimumSuggestionQuality = [Enum].Parse(GetType(SuggestionQuality), xItem.InnerText)
            End Select
        Next
        Return bSucceed
    End Function
End Class
