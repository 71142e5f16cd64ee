' Converts EWS XML elements into the protocol's typed objects through overloaded shared Parse
' methods, with the overload chosen by the type of the ByRef target. Most overloads create their
' target when it arrives as Nothing. They then walk the child elements, match each by its
' lowercased local name, fill the matching field and skip names they do not know. Composite types
' call back into the overloads for their parts, so an item change descends through its updates
' into SetItemField and then into the full item parsers. Item parsing chains ParseBaseProperty for
' the shared fields with a type-specific handler, collecting extended properties in a list that
' becomes an array at the end.
Imports System.Xml
Imports CylaTia.Protocols.EWS

Partial Public Class TypeParser

    ''' <summary>
    ''' Fills a member from the element's attributes and children, creating the member when none is
    ''' passed in; the function always reports True.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType As MemberType, ByRef nm As XmlNamespaceManager) As Boolean
        If (oType Is Nothing) Then
            oType = New MemberType
        End If
        Parse = True
        Dim xAttib As XmlAttribute
        ' Attributes are matched by lowercased local name, so "Key", "key" or a prefixed key
        ' attribute all land in Key.
        For Each xAttib In xElement.Attributes
            Dim strName As String = xAttib.LocalName.ToLower
            Select Case strName
                Case "key" : oType.Key = xAttib.InnerText
            End Select
        Next
        Dim xChild As XmlElement
        For Each xChild In xElement.ChildNodes
            Dim strPropName As String = xChild.LocalName.ToLower
            Select Case strPropName
                ' Mailbox is passed ByRef to the overload for its type, so that overload can
                ' create the mailbox when it is still Nothing and the result is stored back.
                Case "mailbox" : Parse(xChild, oType.Mailbox, nm)
                ' The child's text is not read: any status element sets Normal and marks the
                ' status as specified.
                Case "status" : oType.Status = MemberStatusType.Normal : oType.StatusSpecified = True
            End Select
        Next
    End Function

    ''' <summary>
    ''' Builds a fresh array from the "member" children in document order and skips other children.
    ''' An element with no members yields an empty array, which replaces whatever array was passed
    ''' in.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType As MemberType(), ByRef nm As XmlNamespaceManager) As Boolean
        Parse = True
        Dim members As New List(Of MemberType)
        Dim xChild As XmlElement
        For Each xChild In xElement.ChildNodes
            Dim strPropName As String = xChild.LocalName.ToLower
            Select Case strPropName
                Case "member"
                    Dim member As New MemberType
                    Parse(xChild, member, nm)
                    members.Add(member)
            End Select
        Next
        oType = members.ToArray
    End Function

    ''' <summary>
    ''' Accept, decline and tentative-accept responses read only the ReferenceItemId child; all
    ''' other content of the element is ignored.
    ''' </summary>
    Public Shared Function Parse(ByVal xitem As XmlElement, ByRef item As AcceptItemType, ByRef nm As XmlNamespaceManager) As Boolean
        Parse = True
        If item Is Nothing Then item = New AcceptItemType
        Dim xchild As XmlElement
        For Each xchild In xitem.ChildNodes
            Dim prop As String = xchild.LocalName.ToLower
            Select Case prop
                Case "referenceitemid" : Call Parse(xchild, item.ReferenceItemId, nm)
            End Select
        Next
    End Function

    Public Shared Function Parse(ByVal xitem As XmlElement, ByRef item As CancelCalendarItemType, ByRef nm As XmlNamespaceManager) As Boolean
        Parse = True
        If item Is Nothing Then item = New CancelCalendarItemType
        Dim xchild As XmlElement
        For Each xchild In xitem.ChildNodes
            Dim prop As String = xchild.LocalName.ToLower
            Select Case prop
                Case "referenceitemid" : Call Parse(xchild, item.ReferenceItemId, nm)
                ' The body goes through the two-argument Parse overload, which takes no namespace
                ' manager.
                Case "newbodycontent" : Call Parse(xchild, item.NewBodyContent)
            End Select
        Next
    End Function

    Public Shared Function Parse(ByVal xitem As XmlElement, ByRef item As DeclineItemType, ByRef nm As XmlNamespaceManager) As Boolean
        Parse = True
        If item Is Nothing Then item = New DeclineItemType
        Dim xchild As XmlElement
        For Each xchild In xitem.ChildNodes
            Dim prop As String = xchild.LocalName.ToLower
            Select Case prop
                Case "referenceitemid" : Call Parse(xchild, item.ReferenceItemId, nm)
            End Select
        Next
    End Function

    Public Shared Function Parse(ByVal xitem As XmlElement, ByRef item As TentativelyAcceptItemType, ByRef nm As XmlNamespaceManager) As Boolean
        Parse = True
        If item Is Nothing Then item = New TentativelyAcceptItemType
        Dim xchild As XmlElement
        For Each xchild In xitem.ChildNodes
            Dim prop As String = xchild.LocalName.ToLower
            Select Case prop
                Case "referenceitemid" : Call Parse(xchild, item.ReferenceItemId, nm)
            End Select
        Next
    End Function

    ''' <summary>
    ''' Distribution list fields are read here directly rather than through ParseBaseProperty, so
    ''' only sensitivity, display name, members and body are recognised.
    ''' </summary>
    Public Shared Function Parse(ByVal xitem As XmlElement, ByRef item As DistributionListType, ByRef nm As XmlNamespaceManager) As Boolean
        Parse = True
        If item Is Nothing Then item = New DistributionListType

        Dim node As XmlElement
        For Each node In xitem.ChildNodes
            Dim prop As String = node.LocalName.ToLower
            Select Case prop
                ' SensitivitySpecified takes the return value of ParseSensitivity, so it stays
                ' False when that parser reports failure.
                Case "sensitivity" : item.SensitivitySpecified = ParseSensitivity(node, item.Sensitivity, nm)
                Case "displayname" : item.DisplayName = node.InnerText
                ' Members are read by the array overload above, which collects the nested member
                ' elements.
                Case "members" : Call Parse(node, item.Members, nm)
                Case "body" : Call Parse(node, item.Body)
            End Select
        Next

    End Function

#Region "Task"
    ''' <summary>
    ''' Handles the task-only fields of one child element and returns False when the name is not one
    ''' of them. The three dates are marked specified as soon as their element appears, without
    ''' checking the parse result.
    ''' </summary>
    Public Shared Function ParseTaskProperty(ByVal xProp As XmlElement, ByRef item As TaskType, ByRef nm As XmlNamespaceManager, ByRef lstExtendedProperties As List(Of ExtendedPropertyType)) As Boolean
        ParseTaskProperty = True
        Dim propName As String = xProp.LocalName.ToLower

        Select Case propName
            Case "startdate" : Call Parse(xProp, item.StartDate) : item.StartDateSpecified = True
            Case "duedate" : Call Parse(xProp, item.DueDate) : item.DueDateSpecified = True
            Case "completedate" : Call Parse(xProp, item.CompleteDate) : item.CompleteDateSpecified = True
            Case "status" : item.StatusSpecified = ParseTaskStatus(xProp, item.Status, nm)
            ' PercentComplete is marked specified only when StringToDbl reports success on the
            ' text.
            Case "percentcomplete" : item.PercentCompleteSpecified = EWSUtility.StringToDbl(xProp.InnerText, item.PercentComplete)
            ' Only a recurrence element sets IsRecurring, and it always sets it to True.
            Case "recurrence" : item.IsRecurringSpecified = True : Call Parse(xProp, item.Recurrence) : item.IsRecurring = True
            Case Else : ParseTaskProperty = False
        End Select

    End Function

    ''' <summary>
    ''' Handles the fields shared by all item kinds and returns False for any other name, so a
    ''' type-specific parser can try it next. Extended properties go into the caller's list rather
    ''' than the item's array, and the caller converts the list once all children are read.
    ''' </summary>
    Public Shared Function ParseBaseProperty(ByVal xProp As XmlElement, ByRef item As ItemType, ByRef nm As XmlNamespaceManager, ByRef lstExtendedProperties As List(Of ExtendedPropertyType)) As Boolean
        ParseBaseProperty = True
        Dim extProp As ExtendedPropertyType
        Dim propName As String = xProp.LocalName.ToLower

        Select Case propName
            Case "subject" : item.Subject = xProp.InnerText
            Case "sensitivity" : item.SensitivitySpecified = ParseSensitivity(xProp, item.Sensitivity, nm)
            Case "body" : Call Parse(xProp, item.Body)
            Case "reminderisset" : item.ReminderIsSetSpecified = EWSUtility.StringToBool(xProp.InnerText, item.ReminderIsSet)
            Case "categories" : Call ParseStringArray(xProp, item.Categories, nm)
            ' A new object is created for each extended property, so repeated extendedproperty
            ' elements each add their own entry.
            Case "extendedproperty" : extProp = New ExtendedPropertyType : Call Parse(xProp, extProp) : lstExtendedProperties.Add(extProp)
            Case "reminderdueby" : Call Parse(xProp, item.ReminderDueBy) : item.ReminderDueBySpecified = True
            ' Importance is marked specified whatever ParseImportance returns.
            Case "importance" : Call ParseImportance(xProp, item.Importance, nm) : item.ImportanceSpecified = True
            Case "itemclass" : item.ItemClass = xProp.InnerText
            Case Else : ParseBaseProperty = False
        End Select

    End Function

    ''' <summary>
    ''' Offers each child to ParseBaseProperty first and only then to ParseTaskProperty, so a name
    ''' known to both is always taken by the base parser. Names unknown to both are ignored, and the
    ''' function still returns True.
    ''' </summary>
    Public Shared Function Parse(ByVal xitem As XmlElement, ByRef item As TaskType, ByRef nm As XmlNamespaceManager) As Boolean
        Parse = True
        If item Is Nothing Then item = New TaskType

        Parse = True

        Dim lstExtendedProperties As New List(Of ExtendedPropertyType)
        Dim xchild As XmlElement
        For Each xchild In xitem.ChildNodes
            If Not ParseBaseProperty(xchild, item, nm, lstExtendedProperties) Then
                Call ParseTaskProperty(xchild, item, nm, lstExtendedProperties)
            End If
        Next
        ' The array is replaced only when at least one extended property was read. An element with
        ' none leaves ExtendedProperty untouched, which is Nothing for a newly created task.
        If lstExtendedProperties.Count > 0 Then item.ExtendedProperty = lstExtendedProperties.ToArray
    End Function
#End Region

    ''' <summary>
    ''' Reads a plain item using only the shared fields. It returns False when any child is
    ''' unrecognised but still parses the remaining children, and SetItemField uses this result to
    ''' decide whether to keep the item.
    ''' </summary>
    Public Shared Function Parse(ByVal oRootElement As XmlElement, ByRef item As ItemType, ByRef nm As XmlNamespaceManager) As Boolean
        Parse = True
        If item Is Nothing Then item = New ItemType

        Dim lstExtendedProperties As New List(Of ExtendedPropertyType)
        Dim xchild As XmlElement
        For Each xchild In oRootElement.ChildNodes
            If Not ParseBaseProperty(xchild, item, nm, lstExtendedProperties) Then
                Parse = False
            End If
        Next

        If lstExtendedProperties.Count > 0 Then item.ExtendedProperty = lstExtendedProperties.ToArray
    End Function

#Region "Modify"
    Public Shared Function Parse(ByVal xitem As XmlElement, ByRef appendItemField As AppendToItemFieldType, ByRef nm As XmlNamespaceManager) As Boolean
        Parse = True
        If appendItemField Is Nothing Then appendItemField = New AppendToItemFieldType

    End Function

    ''' <summary>
    ''' Reads one set-field update: the path child goes into Item and the replacement item child
    ''' goes into Item1.
    ''' </summary>
    Public Shared Function Parse(ByVal xSetItem As XmlElement, ByRef setItemField As SetItemFieldType, ByRef nm As XmlNamespaceManager) As Boolean
        Parse = True
        If setItemField Is Nothing Then setItemField = New SetItemFieldType

        Dim xChild As XmlElement
        ' Enumerating the element itself walks its child nodes. Each child is checked against both
        ' Select blocks, and its name can match at most one of them.
        For Each xChild In xSetItem
            Dim propName As String = xChild.LocalName.ToLowerInvariant
            Select Case propName
                ' If several path children appear, the last one wins, since each assignment
                ' overwrites Item.
                Case "fielduri" : Dim field As PathToUnindexedFieldType = Nothing : Call Parse(xChild, field) : setItemField.Item = field
                Case "extendedfielduri" : Dim field As PathToExtendedFieldType = Nothing : Call Parse(xChild, field) : setItemField.Item = field
                Case "indexedfielduri" : Dim field As PathToIndexedFieldType = Nothing : Call Parse(xChild, field) : setItemField.Item = field
            End Select

            Select Case xChild.LocalName.ToLowerInvariant
                ' Item1 is set only when the item parser returns True; for the "item" case, an
                ' element with any unrecognised child is dropped.
                Case "contact" : Dim item As ContactItemType = Nothing : If Parse(xChild, item, nm) Then setItemField.Item1 = item
                Case "message" : Dim item As MessageType = Nothing : If Parse(xChild, item, nm) Then setItemField.Item1 = item
                Case "calendaritem" : Dim item As CalendarItemType = Nothing : If Parse(xChild, item, nm) Then setItemField.Item1 = item
                Case "item" : Dim item As ItemType = Nothing : If Parse(xChild, item, nm) Then setItemField.Item1 = item
                Case "task" : Dim item As TaskType = Nothing : If Parse(xChild, item, nm) Then setItemField.Item1 = item
                Case "meetingrequest" : Dim item As MeetingRequestMessageType = Nothing : If Parse(xChild, item, nm) Then setItemField.Item1 = item
                Case "meetingresponse" : Dim item As MeetingResponseMessageType = Nothing : If Parse(xChild, item, nm) Then setItemField.Item1 = item
                Case "distributionlist" : Dim item As DistributionListType = Nothing : If Parse(xChild, item, nm) Then setItemField.Item1 = item
            End Select
        Next
    End Function


    ''' <summary>
    ''' Collects an item change's updates in application order and skips unknown update kinds.
    ''' </summary>
    Public Shared Function Parse(ByVal xitem As XmlElement, ByRef changes As ItemChangeDescriptionType(), ByRef nm As XmlNamespaceManager) As Boolean
        Parse = True
        Dim lstChanges As New List(Of ItemChangeDescriptionType)

        Dim xchild As XmlElement
        For Each xchild In xitem
            Dim propName As String = xchild.LocalName.ToLowerInvariant
            Select Case propName
                Case "setitemfield"
                    Dim item As SetItemFieldType = Nothing : Call Parse(xchild, item, nm)
                    ' Only unindexed paths can be promoted; extended and indexed paths fail the
                    ' TryCast and are appended in document order.
                    Dim uniindexed As PathToUnindexedFieldType = TryCast(item.Item, PathToUnindexedFieldType)
                    ' Updates to the all-day flag or either time zone go to the front. For the
                    ' children Subject, StartTimeZone, IsAllDayEvent, the list becomes [Subject],
                    ' then [StartTimeZone, Subject], then [IsAllDayEvent, StartTimeZone, Subject].
                    ' These updates therefore come out reversed among themselves and ahead of all
                    ' others.
                    If uniindexed IsNot Nothing AndAlso (uniindexed.FieldURI = UnindexedFieldURIType.calendarIsAllDayEvent Or uniindexed.FieldURI = UnindexedFieldURIType.calendarStartTimeZone Or uniindexed.FieldURI = UnindexedFieldURIType.calendarEndTimeZone) Then
                        lstChanges.Insert(0, item)
                    Else
                        lstChanges.Add(item)
                    End If
                Case "deleteitemfield" : Dim item As DeleteItemFieldType = Nothing : Call Parse(xchild, item, nm) : lstChanges.Add(item)
                Case "appendtoitemfield" : Dim item As AppendToItemFieldType = Nothing : Call Parse(xchild, item, nm) : lstChanges.Add(item)
                Case Else
            End Select
        Next
        changes = lstChanges.ToArray
    End Function

    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef itemChange As ItemChangeType, ByRef nm As XmlNamespaceManager) As Boolean
        Parse = True
        If itemChange Is Nothing Then itemChange = New ItemChangeType

        Dim xchild As XmlElement
        For Each xchild In xItem
            Dim propName As String = xchild.LocalName.ToLowerInvariant
            Select Case propName
                Case "itemid" : Call Parse(xchild, itemChange.Item, nm)
                ' A regular item id and an occurrence id both write into itemChange.Item, so if
                ' both are present the later element wins.
                Case "occurrenceitemid" : Dim occId As New OccurrenceItemIdType : Call ParseOccurence(xchild, itemChange.Item, nm)
                Case "updates" : Call Parse(xchild, itemChange.Updates, nm)
            End Select
        Next
    End Function

    ''' <summary>
    ''' Builds a fresh array from the "itemchange" children in document order, replacing any array
    ''' passed in.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef itemChange As ItemChangeType(), ByRef nm As XmlNamespaceManager) As Boolean
        Parse = True

        Dim lstChange As New List(Of ItemChangeType)

        Dim xchild As XmlElement
        For Each xchild In xItem
            Dim propName As String = xchild.LocalName.ToLowerInvariant
            Select Case propName
                Case "itemchange" : Dim change As ItemChangeType = Nothing : Call Parse(xchild, change, nm) : lstChange.Add(change)
            End Select
        Next

        itemChange = lstChange.ToArray
    End Function


#End Region

    ''' <summary>
    ''' Fills a follow-up flag. The three dates are converted by EWSUtility.ParseDate and marked
    ''' specified whenever their element is present.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType As FlagType, ByRef nm As XmlNamespaceManager) As Boolean
        Parse = True
        If (oType Is Nothing) Then
            oType = New FlagType
        End If

        Dim xchild As XmlElement
        For Each xchild In xElement
            Dim prop As String = xchild.LocalName.ToLowerInvariant
            Select Case prop
                Case "flagstatus"
                    Try
                        ' Enum.Parse matches the text case-sensitively against the FlagStatusType
                        ' names and also accepts numeric text. Any text it rejects falls back to
                        ' NotFlagged instead of failing the whole parse.
                        oType.FlagStatus = [Enum].Parse(GetType(FlagStatusType), xchild.InnerText)
                    Catch ex As Exception
                        oType.FlagStatus = FlagStatusType.NotFlagged
                    End Try
                Case "duedate" : oType.DueDate = EWSUtility.ParseDate(xchild.InnerText) : oType.DueDateSpecified = True
                Case "completedate" : oType.CompleteDate = EWSUtility.ParseDate(xchild.InnerText) : oType.CompleteDateSpecified = True
                Case "startdate" : oType.StartDate = EWSUtility.ParseDate(xchild.InnerText) : oType.StartDateSpecified = True
            End Select
        Next
    End Function

End Class
