' Turns Exchange Web Services XML into contact and query objects. Each method walks an element's
' attributes and child elements and matches their local names case-insensitively, so namespace
' prefixes do not matter. Array overloads gather "entry" or "fieldorder" children, hand each one
' to the matching single-object overload, and then replace the caller's array. The ContactItemType
' and NonEmptyArrayOfAllItemsType parsers pick the overload to call from each child's name, so a
' whole item tree is built through nested calls to the shared Parse overload set. Single-object
' overloads create the target when it is Nothing. Every method returns True, and children whose
' names are not matched are ignored.
Imports System.Xml
Imports CylaTia.Protocols.EWS
Partial Public Class TypeParser
    ' PhysicalAddressDictionaryEntryType
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef item As PhysicalAddressDictionaryEntryType) As Boolean
        Dim bReturn As Boolean = True

        If item Is Nothing Then
            item = New PhysicalAddressDictionaryEntryType
        End If

        ' Only the "key" attribute is read. Any other attribute is skipped.
        For Each xAttribute As XmlAttribute In xItem.Attributes
            Select Case xAttribute.LocalName.ToLowerInvariant()
                Case "key"
                    ' If the helper's parameter is ByRef, Visual Basic copies item.Key into a
                    ' temporary and writes the temporary back to the property after the call.
                    ParsePhysicalAddressType(xAttribute, item.Key)
            End Select
        Next

        ' Elements are matched by local name only. If a name repeats, the last occurrence
        ' overwrites the earlier values.
        For Each xe As XmlElement In xItem.ChildNodes
            Select Case xe.LocalName.ToLowerInvariant()
                Case "street"
                    item.Street = xe.InnerText
                Case "city"
                    item.City = xe.InnerText
                Case "countryorregion"
                    item.CountryOrRegion = xe.InnerText
                Case "postalcode"
                    item.PostalCode = xe.InnerText
                Case "state"
                    item.State = xe.InnerText
            End Select
        Next

        Return bReturn
    End Function

    ' ImAddressDictionaryEntryType
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef item As ImAddressDictionaryEntryType()) As Boolean
        Dim bReturn As Boolean = True
        Dim oItems As New List(Of ImAddressDictionaryEntryType)


        ' Only "entry" children become elements of the result, and other children are skipped. For
        ' example, three children of which two are "entry" give an array of two, kept in document
        ' order.
        For Each xe As XmlElement In xItem.ChildNodes
            Select Case xe.LocalName.ToLowerInvariant()
                Case "entry"
                    Dim oItem As New ImAddressDictionaryEntryType
                    ' oItem is already constructed, so the single-entry overload fills this
                    ' instance rather than creating its own.
                    Parse(xe, oItem)
                    oItems.Add(oItem)
            End Select
        Next

        ' The caller's array is replaced, not appended to. An element with no "entry" children
        ' yields an empty array, never Nothing.
        item = oItems.ToArray

        Return bReturn
    End Function

    ' CompleteNameType
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef item As CompleteNameType) As Boolean
        Dim bReturn As Boolean = True

        If item Is Nothing Then
            item = New CompleteNameType()
        End If

        ' Each recognised child sets one name part as raw text. Parts that are absent keep
        ' whatever value the passed-in object already had.
        For Each xe As XmlElement In xItem.ChildNodes
            Select Case xe.LocalName.ToLowerInvariant()
                Case "title"
                    item.Title = xe.InnerText
                Case "fullname"
                    item.FullName = xe.InnerText
                Case "initials"
                    item.Initials = xe.InnerText
                Case "suffix"
                    item.Suffix = xe.InnerText
                Case "nickname"
                    item.Nickname = xe.InnerText
                Case "firstname"
                    item.FirstName = xe.InnerText
                Case "lastname"
                    item.LastName = xe.InnerText
                Case "middlename"
                    item.MiddleName = xe.InnerText
            End Select
        Next
        Return bReturn
    End Function

    ' PhysicalAddressDictionaryEntryType
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef item As PhysicalAddressDictionaryEntryType()) As Boolean
        Dim bReturn As Boolean = True
        Dim oItems As New List(Of PhysicalAddressDictionaryEntryType)


        For Each xe As XmlElement In xItem.ChildNodes
            Select Case xe.LocalName.ToLowerInvariant()
                Case "entry"
                    Dim oItem As New PhysicalAddressDictionaryEntryType
                    ' This resolves to the single-entry PhysicalAddressDictionaryEntryType
                    ' overload above, which reads the "key" attribute and the address parts.
                    Parse(xe, oItem)
                    oItems.Add(oItem)
            End Select
        Next

        item = oItems.ToArray

        Return bReturn
    End Function

    ' PhoneNumberDictionaryEntryType
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef item As PhoneNumberDictionaryEntryType) As Boolean
        Dim bReturn As Boolean = True

        If item Is Nothing Then
            item = New PhoneNumberDictionaryEntryType
        End If

        For Each xAttribute As XmlAttribute In xItem.Attributes
            Select Case xAttribute.LocalName.ToLowerInvariant()
                Case "key"
                    ParsePhoneNumberType(xAttribute, item.Key)
            End Select
        Next

        ' The value is the whole inner text of the entry. If the entry holds child elements, their
        ' text is concatenated into this string.
        item.Value = xItem.InnerText

        Return bReturn
    End Function

    ' PhoneNumberDictionaryEntryType
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef item As PhoneNumberDictionaryEntryType()) As Boolean
        Dim bReturn As Boolean = True
        Dim oItems As New List(Of PhoneNumberDictionaryEntryType)


        For Each xe As XmlElement In xItem.ChildNodes
            Select Case xe.LocalName.ToLowerInvariant()
                Case "entry"
                    Dim oItem As New PhoneNumberDictionaryEntryType
                    Parse(xe, oItem)
                    oItems.Add(oItem)
            End Select
        Next

        item = oItems.ToArray

        Return bReturn
    End Function

    ' DateTime
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef item As DateTime) As Boolean
        Dim bReturn As Boolean = True

        ' Date text conversion is left to EWSUtility.ParseDate, and this overload adds nothing
        ' beyond passing the result back.
        item = EWSUtility.ParseDate(xItem.InnerText)

        Return bReturn
    End Function


    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef item As EWSUtility.DateInfo) As Boolean
        Dim bReturn As Boolean = True

        If item Is Nothing Then
            item = New EWSUtility.DateInfo
        End If

        ' The DateInfo object parses its own text, so an existing instance passed in by the caller
        ' is reused rather than replaced.
        item.Parse(xItem.InnerText)

        Return bReturn
    End Function


    ' ContactItemType
    Public Shared Function Parse(ByVal oRootElement As XmlElement, ByRef item As ContactItemType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bReturn As Boolean = True

        If item Is Nothing Then
            item = New ContactItemType()
        End If

        For Each xe As XmlElement In oRootElement.ChildNodes
            Select Case xe.LocalName.ToLower()
                Case "nickname"
                    item.Nickname = xe.InnerText
                Case "assistantname"
                    item.AssistantName = xe.InnerText
                Case "body"
                    Parse(xe, item.Body)
                Case "givenname"
                    item.GivenName = xe.InnerText
                Case "middlename"
                    item.MiddleName = xe.InnerText

                Case "birthday"
                    ' The Specified flag takes the value returned by Parse. The DateTime and
                    ' DateInfo overloads in this class always return True, so the flag is set
                    ' whenever a birthday element is present.
                    item.BirthdaySpecified = Parse(xe, item.Birthday)
                Case "children"
                    ParseStringArray(xe, item.Children, nm)
                Case "completename"
                    ' CompleteNameType
                    Parse(xe, item.CompleteName)
                Case "companyname"
                    item.CompanyName = xe.InnerText
                Case "department"
                    item.Department = xe.InnerText
                Case "displayname"
                    item.DisplayName = xe.InnerText
                ' EmailAddressDictionaryEntryType
                Case "emailaddresses"
                    ' Email, physical address, phone number and IM address collections go through
                    ' array overloads, each of which replaces the whole property.
                    Parse(xe, item.EmailAddresses)
                Case "jobtitle"
                    item.JobTitle = xe.InnerText
                Case "manager"
                    item.Manager = xe.InnerText
                Case "officelocation"
                    item.OfficeLocation = xe.InnerText

                ' PhysicalAddressType
                Case "physicaladdresses"
                    Parse(xe, item.PhysicalAddresses)

                Case "phonenumbers"
                    Parse(xe, item.PhoneNumbers)

                Case "spousename"
                    item.SpouseName = xe.InnerText
                Case "surname"
                    item.Surname = xe.InnerText
                Case "fileas"
                    item.FileAs = xe.InnerText

                Case "categories"
                    ParseStringArray(xe, item.Categories, nm)

                Case "sensitivity"
                    ' The Specified flag takes ParseSensitivity's result, so it mirrors whether
                    ' that helper reports success.
                    item.SensitivitySpecified = ParseSensitivity(xe, item.Sensitivity, nm)

                Case "weddinganniversary"
                    item.WeddingAnniversarySpecified = Parse(xe, item.WeddingAnniversary)
                Case "businesshomepage"
                    item.BusinessHomePage = xe.InnerText


                Case "imaddresses"
                    Parse(xe, item.ImAddresses)


                ' Unlike the other collections, extended properties accumulate. Each element
                ' copies the existing array into a list, adds the new property and stores a new
                ' array. For example, two extendedproperty elements on an empty contact give
                ' arrays of length 1 and then 2, and any properties already on a passed-in item
                ' are kept in front.
                Case "extendedproperty"
                    Dim oProperty As New ExtendedPropertyType
                    Parse(xe, oProperty)

                    Dim oItems As New List(Of ExtendedPropertyType)
                    If item.ExtendedProperty IsNot Nothing Then
                        oItems.AddRange(item.ExtendedProperty)
                    End If
                    oItems.Add(oProperty)

                    item.ExtendedProperty = oItems.ToArray
            End Select
        Next

        Return bReturn
    End Function

    ' NonEmptyArrayOfAllItemsType
    Public Shared Function Parse(ByVal oRootElement As XmlElement, ByRef items As NonEmptyArrayOfAllItemsType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bReturn As Boolean = True
        Dim oItems As New List(Of ItemType)

        ' The child element name chooses the concrete ItemType subclass, and the overload matching
        ' that subclass fills it.
        For Each xe As XmlElement In oRootElement.ChildNodes
            ' Unknown names are dropped. Children named contact, foo and message give Items of
            ' length 2, holding a ContactItemType followed by a MessageType.
            Select Case xe.LocalName.ToLower()
                Case "contact"
                    Dim item As New ContactItemType
                    Parse(xe, item, nm)
                    oItems.Add(item)
                Case "message"
                    Dim item As New MessageType
                    Parse(xe, item, nm)
                    oItems.Add(item)
                Case "calendaritem"
                    Dim item As New CalendarItemType
                    Parse(xe, item, nm)
                    oItems.Add(item)
                Case "task"
                    Dim item As New TaskType
                    Parse(xe, item, nm)
                    oItems.Add(item)
                Case "distributionlist"
                    Dim item As New DistributionListType
                    Parse(xe, item, nm)
                    oItems.Add(item)
                Case "acceptitem"
                    Dim item As New AcceptItemType
                    Parse(xe, item, nm)
                    oItems.Add(item)
                Case "declineitem"
                    Dim item As New DeclineItemType
                    Parse(xe, item, nm)
                    oItems.Add(item)
                Case "cancelcalendaritem"
                    Dim item As New CancelCalendarItemType
                    Parse(xe, item, nm)
                    oItems.Add(item)
                Case "tentativelyacceptitem"
                    Dim item As New TentativelyAcceptItemType
                    Parse(xe, item, nm)
                    oItems.Add(item)

                Case "item"
                    Dim item As New ItemType
                    Parse(xe, item, nm)
                    oItems.Add(item)

            End Select
        Next

        ' The container is created only after the loop. Its Items are overwritten with the freshly
        ' parsed list, so items that were already there are discarded.
        If items Is Nothing Then

            items = New NonEmptyArrayOfAllItemsType
        End If

        items.Items = oItems.ToArray()

        Return bReturn
    End Function

    ' FieldOrderType
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType As FieldOrderType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bReturn As Boolean = True

        If oType Is Nothing Then
            oType = New FieldOrderType
        End If

        For Each xAttribute As XmlAttribute In xElement.Attributes
            Select Case xAttribute.LocalName.ToLowerInvariant()
                Case "order"
                    ' The attribute text must name a SortDirectionType member exactly. Enum.Parse
                    ' is case-sensitive by default and throws ArgumentException for unmatched
                    ' text, which propagates out of this method.
                    oType.Order = [Enum].Parse(GetType(SortDirectionType), xAttribute.Value)
            End Select
        Next

        For Each xe As XmlElement In xElement.ChildNodes
            Select Case xe.LocalName.ToLowerInvariant()
                Case "fielduri"
                    ' Only a "fielduri" child is read into Item. ParseBase decides how that
                    ' element is interpreted.
                    ParseBase(xe, oType.Item, nm)
            End Select
        Next

        Return bReturn
    End Function

    ' FieldOrderType
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType As FieldOrderType(), ByRef nm As XmlNamespaceManager) As Boolean
        Dim bReturn As Boolean = True
        Dim list As New List(Of FieldOrderType)

        ' Only "fieldorder" children are kept. Each one gets a fresh FieldOrderType, and the
        ' caller's array is replaced with the result, which is empty when there are none.
        For Each xe As XmlElement In xElement.ChildNodes
            Select Case xe.LocalName.ToLowerInvariant()
                Case "fieldorder"
                    Dim item As New FieldOrderType
                    Parse(xe, item, nm)
                    list.Add(item)
            End Select
        Next

        oType = list.ToArray

        Return bReturn
    End Function

    ' FieldURIOrConstantType
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType As FieldURIOrConstantType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bReturn As Boolean = True

        If oType Is Nothing Then
            oType = New FieldURIOrConstantType
        End If

        ' Both "constant" and "fielduri" assign the same Item property, so when both appear the
        ' later one in document order wins.
        For Each xe As XmlElement In xElement.ChildNodes
            Select Case xe.LocalName.ToLowerInvariant()
                Case "constant"
                    Dim item As New ConstantValueType
                    ' This resolves to the ConstantValueType overload below, which reads only the
                    ' "value" attribute.
                    Parse(xe, item, nm)
                    oType.Item = item
                Case "fielduri"
                    Dim item As New PathToUnindexedFieldType
                    Parse(xe, item)
                    oType.Item = item
            End Select
        Next

        Return bReturn
    End Function

    ' ConstantValueType
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType As ConstantValueType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bReturn As Boolean = True

        If oType Is Nothing Then
            oType = New ConstantValueType()
        End If

        For Each xAttribute As XmlAttribute In xElement.Attributes
            Select Case xAttribute.LocalName.ToLowerInvariant()
                Case "value"
                    ' The constant is kept as the raw attribute string with no type conversion. A
                    ' missing attribute leaves Value unchanged.
                    oType.Value = xAttribute.Value

            End Select
        Next

        Return bReturn
    End Function

    ' ContainsExpressionType
    Public Shared Function ParseContainsType(ByVal xElement As XmlElement, ByRef oType As ContainsExpressionType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bReturn As Boolean = True


        If oType Is Nothing Then
            oType = New ContainsExpressionType()

        End If

        ' Both mode attributes go through Enum.Parse. Text that is not an exact member name
        ' throws, and a missing attribute leaves the property at its existing value.
        For Each xAttribute As XmlAttribute In xElement.Attributes
            Select Case xAttribute.LocalName.ToLowerInvariant()
                Case "containmentmode"
                    oType.ContainmentMode = [Enum].Parse(GetType(ContainmentModeType), xAttribute.Value)
                Case "containmentcomparison"
                    oType.ContainmentComparison = [Enum].Parse(GetType(ContainmentComparisonType), xAttribute.Value)
            End Select
        Next

        For Each xe As XmlElement In xElement.ChildNodes
            Select Case xe.LocalName.ToLowerInvariant()
                Case "fielduri"
                    ' A new path object is produced for each "fielduri" child and assigned to
                    ' Item. With several such children, the last one is kept.
                    Dim item As PathToUnindexedFieldType = Nothing
                    Parse(xe, item)

                    oType.Item = item

                Case "constant"
                    Parse(xe, oType.Constant, nm)
            End Select
        Next

        Return bReturn
    End Function
    ' TwoOperandExpressionType
    Public Shared Function ParseTwoOperandExpression(ByVal xItem As XmlElement, ByRef oType As TwoOperandExpressionType, ByRef nm As XmlNamespaceManager) As Boolean
        ' A TwoOperandExpressionType holds a field path in Item and a second operand in
        ' FieldURIOrConstant.
        Dim bReturn As Boolean = True

        If oType Is Nothing Then
            ' When the caller passes Nothing, the default is an IsLessThanType. A caller that
            ' needs a different comparison must pass an instance of that subtype so that only its
            ' fields get filled.
            oType = New IsLessThanType()
        End If

        For Each xe As XmlElement In xItem.ChildNodes
            Select Case xe.LocalName.ToLowerInvariant()
                Case "fielduri"
                    Dim item As PathToUnindexedFieldType = Nothing
                    Parse(xe, item)

                    oType.Item = item
                Case "fielduriorconstant"
                    ' The FieldURIOrConstantType overload creates the operand if it is Nothing and
                    ' then sets its Item to either a constant or a field path.
                    Parse(xe, oType.FieldURIOrConstant, nm)
            End Select
        Next

        Return bReturn
    End Function


End Class
