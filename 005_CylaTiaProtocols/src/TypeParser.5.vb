' Converts XML elements from EWS requests into EWS proxy objects. The Parse overloads are chosen
' by the type of their ByRef target. The ParseBase overloads pick the concrete result type from
' the element's local name. The list-level Parse overloads walk an element's children, pass each
' to ParseBase and collect only the successes into an array. Element and attribute names are
' matched case-insensitively by local name, so namespace prefixes do not matter, and unrecognised
' names are skipped. Enum text goes through [Enum].Parse, and most callers replace a failed parse
' with a fixed default value.
Partial Public Class TypeParser


    ''' <summary>
    ''' Builds an indexed field path from the FieldURI and FieldIndex attributes of xItem and
    ''' returns whether it is usable. FieldURI starts as itemInternetMessageHeader and is changed
    ''' only by one of the listed contacts values, compared case-insensitively. For example,
    ''' FieldURI="contacts:PhoneNumber" with FieldIndex="BusinessPhone" gives contactsPhoneNumber,
    ''' index "BusinessPhone" and True. Without a FieldIndex attribute, or with an empty one, the
    ''' result is False.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As System.Xml.XmlElement, ByRef indexedProperty As CylaTia.Protocols.EWS.PathToIndexedFieldType) As Boolean
        Dim bIsOK = True

        indexedProperty = New CylaTia.Protocols.EWS.PathToIndexedFieldType
        indexedProperty.FieldURI = CylaTia.Protocols.EWS.DictionaryURIType.itemInternetMessageHeader

        For Each xAttribute As System.Xml.XmlAttribute In xItem.Attributes
            Select Case xAttribute.LocalName.ToLowerInvariant
                Case "fielduri"
                    Select Case xAttribute.Value.ToLowerInvariant
                        Case "contacts:emailaddress"
                            indexedProperty.FieldURI = CylaTia.Protocols.EWS.DictionaryURIType.contactsEmailAddress

                        Case "contacts:imaddress"
                            indexedProperty.FieldURI = CylaTia.Protocols.EWS.DictionaryURIType.contactsImAddress

                        Case "contacts:phonenumber"
                            indexedProperty.FieldURI = CylaTia.Protocols.EWS.DictionaryURIType.contactsPhoneNumber

                        Case "contacts:physicaladdress:city"
                            indexedProperty.FieldURI = CylaTia.Protocols.EWS.DictionaryURIType.contactsPhysicalAddressCity

                        Case "contacts:physicaladdress:countryorregion"
                            indexedProperty.FieldURI = CylaTia.Protocols.EWS.DictionaryURIType.contactsPhysicalAddressCountryOrRegion

                        Case "contacts:physicaladdress:postalcode"
                            indexedProperty.FieldURI = CylaTia.Protocols.EWS.DictionaryURIType.contactsPhysicalAddressPostalCode

                        Case "contacts:physicaladdress:state"
                            indexedProperty.FieldURI = CylaTia.Protocols.EWS.DictionaryURIType.contactsPhysicalAddressState

                        Case "contacts:physicaladdress:street"
                            indexedProperty.FieldURI = CylaTia.Protocols.EWS.DictionaryURIType.contactsPhysicalAddressStreet
                    End Select

                Case "fieldindex"
                    indexedProperty.FieldIndex = xAttribute.Value
            End Select
        Next

        If indexedProperty.FieldURI = CylaTia.Protocols.EWS.DictionaryURIType.distributionlistMembersMember Then
            bIsOK = False
        Else
            bIsOK = (Not String.IsNullOrEmpty(indexedProperty.FieldIndex))
        End If

        Return bIsOK
    End Function

    ''' <summary>
    ''' Fills an extended field path from xItem's attributes. An object the caller passes in is
    ''' reused, so each attribute present overwrites its property and every other property keeps its
    ''' earlier value.
    ''' </summary>
    Public Shared Function Parse(ByRef xItem As System.Xml.XmlElement, ByRef extendedField As CylaTia.Protocols.EWS.PathToExtendedFieldType)
        Dim bIsOK = True

        If extendedField Is Nothing Then
            extendedField = New CylaTia.Protocols.EWS.PathToExtendedFieldType
        End If

        For Each xAttribute As System.Xml.XmlAttribute In xItem.Attributes
            Select Case xAttribute.LocalName.ToLowerInvariant
                Case "distinguishedpropertysetid"
                    ' The Boolean result of StringToInt becomes the Specified flag. A serializer
                    ' then emits DistinguishedPropertySetId only when the text was converted.
                    extendedField.DistinguishedPropertySetIdSpecified = EWSUtility.StringToInt(xAttribute.Value, extendedField.DistinguishedPropertySetId)

                Case "propertyid"
                    extendedField.PropertyIdSpecified = EWSUtility.StringToInt(xAttribute.Value, extendedField.PropertyId)

                Case "propertyname"
                    extendedField.PropertyName = xAttribute.Value

                Case "propertysetid"
                    extendedField.PropertySetId = xAttribute.Value

                Case "propertytag"
                    extendedField.PropertyTag = xAttribute.Value

                Case "propertytype"
                    ' [Enum].Parse is case-sensitive here and sits outside any Try. A PropertyType
                    ' name that does not match a MapiPropertyTypeType member throws out of this
                    ' method.
                    extendedField.PropertyType = [Enum].Parse(GetType(CylaTia.Protocols.EWS.MapiPropertyTypeType), xAttribute.Value)
            End Select
        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns the value of the first attribute whose local name equals LocalName, ignoring case
    ''' and prefix. Returns Nothing when no attribute matches, which callers use as the "absent"
    ''' test.
    ''' </summary>
    Public Shared Function GetAttributeValueByLocalName(ByVal xItem As System.Xml.XmlElement, ByVal LocalName As String) As String
        Dim sLocalName = LocalName.ToLowerInvariant
        Dim sValue As String = Nothing

        For Each xAttribute As System.Xml.XmlAttribute In xItem.Attributes
            If xAttribute.LocalName.ToLower = sLocalName Then
                sValue = xAttribute.Value
                Exit For
            End If
        Next

        Return sValue
    End Function

    ''' <summary>
    ''' Maps a field URI string to an UnindexedFieldURIType by removing every colon and parsing the
    ''' rest case-sensitively. For example, "folder:DisplayName" becomes "folderDisplayName". Any
    ''' failure, including a Nothing argument, is swallowed and gives folderFolderId.
    ''' </summary>
    Public Shared Function GetUnindexedFieldURIType(ByVal sName As String) As CylaTia.Protocols.EWS.UnindexedFieldURIType
        Dim oType = CylaTia.Protocols.EWS.UnindexedFieldURIType.folderFolderId

        Try
            oType = [Enum].Parse(GetType(CylaTia.Protocols.EWS.UnindexedFieldURIType), sName.Replace(":", ""))
        Catch ex As Exception

        End Try
        Return oType
    End Function

    ''' <summary>
    ''' Creates a new unindexed path only when xItem has a FieldURI attribute. Otherwise
    ''' unindexedField is left as the caller passed it.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As System.Xml.XmlElement, ByRef unindexedField As CylaTia.Protocols.EWS.PathToUnindexedFieldType) As Boolean
        Dim bIsOK = True
        Dim sValue = GetAttributeValueByLocalName(xItem, "fielduri")

        If sValue IsNot Nothing Then
            Dim oType = GetUnindexedFieldURIType(sValue)

            unindexedField = New CylaTia.Protocols.EWS.PathToUnindexedFieldType
            unindexedField.FieldURI = GetUnindexedFieldURIType(sValue)
            bIsOK = True
        Else
            bIsOK = False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Chooses the path type from the element name. "FieldURI" gives an unindexed path and
    ''' "ExtendedFieldURI" gives an extended path. Every other name, including "IndexedFieldURI", is
    ''' parsed as an indexed path, so oType is set only when that parse reports success.
    ''' </summary>
    Public Shared Function ParseBase(ByVal xItem As System.Xml.XmlElement, ByRef oType As CylaTia.Protocols.EWS.BasePathToElementType, ByRef nm As System.Xml.XmlNamespaceManager) As Boolean
        Dim bIsOK = True

        Select Case xItem.LocalName.ToLower
            Case "fielduri"
                Dim unindexedField As CylaTia.Protocols.EWS.PathToUnindexedFieldType = Nothing
                If Parse(xItem, unindexedField) Then
                    oType = unindexedField
                Else
                    bIsOK = False
                End If

            Case "extendedfielduri"
                Dim extendedField As CylaTia.Protocols.EWS.PathToExtendedFieldType = Nothing
                If Parse(xItem, extendedField) Then
                    ' Widening the extended path to the base type lets a Nothing result be caught
                    ' before oType is overwritten.
                    Dim oBasePath As CylaTia.Protocols.EWS.BasePathToElementType = extendedField
                    If oBasePath IsNot Nothing Then
                        oType = oBasePath
                    Else
                        bIsOK = False
                    End If
                End If

            Case Else
                Dim indexedField As CylaTia.Protocols.EWS.PathToIndexedFieldType = Nothing
                If Parse(xItem, indexedField) Then
                    oType = indexedField
                Else
                    bIsOK = False
                End If
        End Select

        Return bIsOK
    End Function

    ''' <summary>
    ''' Turns every child element of oRootElement into a path, in document order, and keeps only
    ''' those that ParseBase accepts. A root with no children yields an empty array, not Nothing.
    ''' </summary>
    Public Shared Function Parse(ByVal oRootElement As System.Xml.XmlElement, ByRef additionalProperties As CylaTia.Protocols.EWS.BasePathToElementType(), ByRef nm As System.Xml.XmlNamespaceManager) As Boolean
        Dim bIsOk = True
        Dim oList As New List(Of CylaTia.Protocols.EWS.BasePathToElementType)
        Dim oPath As CylaTia.Protocols.EWS.BasePathToElementType

        ' The loop variable is typed XmlElement, so every child must be an element. A comment or
        ' text child would throw InvalidCastException.
        For Each xItem As System.Xml.XmlElement In oRootElement.ChildNodes
            ' Reset on each pass because ParseBase fills oPath ByRef, and a value left over from
            ' the previous child must not be added again.
            oPath = Nothing
            If ParseBase(xItem, oPath, nm) Then
                oList.Add(oPath)
            End If
        Next

        additionalProperties = oList.ToArray

        Return bIsOk
    End Function


    ''' <summary>
    ''' Maps a folder tag to a concrete folder class, accepting both singular and plural spellings.
    ''' Any other tag, such as "SearchFolder", falls back to FolderType.
    ''' </summary>
    Private Shared Function CreateFolderObjectByTag(ByVal sTagName As String) As CylaTia.Protocols.EWS.BaseFolderType
        Dim oFolder As CylaTia.Protocols.EWS.BaseFolderType

        Select Case sTagName.ToLowerInvariant
            Case "contactsfolder", "contactfolder"
                oFolder = New CylaTia.Protocols.EWS.ContactsFolderType

            Case "calendarfolder", "calendarsfolder"
                oFolder = New CylaTia.Protocols.EWS.CalendarFolderType

            Case "tasksfolder"
                oFolder = New CylaTia.Protocols.EWS.TasksFolderType

            Case Else
                oFolder = New CylaTia.Protocols.EWS.FolderType
        End Select

        Return oFolder
    End Function

    ''' <summary>
    ''' Fills a folder from the child elements of xElement. A new folder is created from the tag
    ''' name only when the caller passes Nothing, so a caller can supply an existing or pre-typed
    ''' folder.
    ''' </summary>
    Public Shared Function ParseBase(ByVal xElement As System.Xml.XmlElement, ByRef folder As CylaTia.Protocols.EWS.BaseFolderType, ByRef nm As System.Xml.XmlNamespaceManager) As Boolean
        If folder Is Nothing Then
            folder = CreateFolderObjectByTag(xElement.LocalName)
        End If

        Dim bIsOk = True
        Dim oExtendedProperty As CylaTia.Protocols.EWS.ExtendedPropertyType = Nothing
        Dim oExtendedProperties As List(Of CylaTia.Protocols.EWS.ExtendedPropertyType) = Nothing

        For Each xItem As System.Xml.XmlElement In xElement.ChildNodes
            Select Case xItem.LocalName.ToLower
                Case "displayname"
                    folder.DisplayName = xItem.InnerText

                Case "folderclass"
                    folder.FolderClass = xItem.InnerText

                Case "extendedproperty"
                    ' The list is created lazily, so a folder with no ExtendedProperty children
                    ' keeps its existing ExtendedProperty value untouched.
                    If oExtendedProperties Is Nothing Then
                        oExtendedProperties = New List(Of CylaTia.Protocols.EWS.ExtendedPropertyType)
                    End If
                    oExtendedProperty = New CylaTia.Protocols.EWS.ExtendedPropertyType
                    Parse(xItem, oExtendedProperty)
                    oExtendedProperties.Add(oExtendedProperty)

                Case "permissionset"
                    ' These are exact runtime type comparisons rather than TypeOf checks. A folder
                    ' of any other runtime type reads no permission set from this element.
                    If folder.GetType Is GetType(CylaTia.Protocols.EWS.ContactsFolderType) Then
                        Dim oContacts As CylaTia.Protocols.EWS.ContactsFolderType = folder
                        ' PermissionSet is a property passed ByRef. VB copies it in and writes it
                        ' back afterwards, so an object created inside Parse ends up on the
                        ' folder.
                        Parse(xItem, oContacts.PermissionSet, nm)

                    ElseIf folder.GetType Is GetType(CylaTia.Protocols.EWS.CalendarFolderType) Then
                        Dim oCalendar As CylaTia.Protocols.EWS.CalendarFolderType = folder
                        Parse(xItem, oCalendar.PermissionSet, nm)

                    ElseIf folder.GetType Is GetType(CylaTia.Protocols.EWS.TasksFolderType) Then
                        Dim oTasks As CylaTia.Protocols.EWS.TasksFolderType = folder
                        Parse(xItem, oTasks.PermissionSet, nm)

                    ElseIf folder.GetType Is GetType(CylaTia.Protocols.EWS.FolderType) Then
                        Dim oBaseFolder As CylaTia.Protocols.EWS.FolderType = folder
                        Parse(xItem, oBaseFolder.PermissionSet, nm)
                    End If
            End Select
        Next

        If Not oExtendedProperties Is Nothing Then
            If folder.ExtendedProperty Is Nothing Then
                folder.ExtendedProperty = oExtendedProperties.ToArray()
            Else
                ' Appends the new properties to those already on the folder. Union also drops
                ' duplicates by the type's default equality, so the same instance is never stored
                ' twice.
                folder.ExtendedProperty = folder.ExtendedProperty.Union(oExtendedProperties.ToArray()).ToArray()
            End If
        End If

        Return bIsOk
    End Function

    ''' <summary>
    ''' Same pattern as the path list: each child element becomes a folder whose type follows its
    ''' tag. Only children accepted by ParseBase reach the output array, which is empty rather than
    ''' Nothing when the root has no children.
    ''' </summary>
    Public Shared Function Parse(ByVal oRootElement As System.Xml.XmlElement, ByRef folders As CylaTia.Protocols.EWS.BaseFolderType(), ByRef nm As System.Xml.XmlNamespaceManager) As Boolean
        Dim bIsOk = True
        Dim oList As New List(Of CylaTia.Protocols.EWS.BaseFolderType)
        Dim oFolder As CylaTia.Protocols.EWS.BaseFolderType

        For Each xItem As System.Xml.XmlElement In oRootElement.ChildNodes
            ' Must be Nothing before each call so that ParseBase creates a fresh folder from the
            ' child's tag, instead of refilling the previous child's folder.
            oFolder = Nothing
            If ParseBase(xItem, oFolder, nm) Then
                oList.Add(oFolder)
            End If
        Next

        folders = oList.ToArray

        Return bIsOk
    End Function

    ''' <summary>
    ''' Collects the text of each "String" child in order. Other child elements are skipped, and an
    ''' element with no String children yields an empty array.
    ''' </summary>
    Public Shared Function ParseStringArray(ByVal xElement As System.Xml.XmlElement, ByRef item As String(), ByRef nm As System.Xml.XmlNamespaceManager) As Boolean
        Dim bIsOk = True
        Dim oList As New List(Of String)

        For Each xItem As System.Xml.XmlElement In xElement.ChildNodes
            Select Case xItem.LocalName.ToLowerInvariant
                Case "string"
                    oList.Add(xItem.InnerText)
            End Select
        Next

        item = oList.ToArray
        Return bIsOk
    End Function


    ''' <summary>
    ''' Collects the text of each "SubscriptionId" child in document order. The result is an empty
    ''' array when none is present.
    ''' </summary>
    Public Shared Function ParseSubstriptionIds(ByVal xElement As System.Xml.XmlElement, ByRef item As String(), ByRef nm As System.Xml.XmlNamespaceManager) As Boolean
        Dim bIsOk = True
        Dim oList As New List(Of String)

        For Each xItem As System.Xml.XmlElement In xElement.ChildNodes
            Select Case xItem.LocalName.ToLowerInvariant
                Case "subscriptionid"
                    oList.Add(xItem.InnerText)
            End Select
        Next

        item = oList.ToArray
        Return bIsOk
    End Function


    ''' <summary>
    ''' Returns True only when the text is non-empty and names a TaskStatusType member, or is a
    ''' numeric string, which [Enum].Parse also accepts; for example "InProgress" gives InProgress.
    ''' Empty text leaves item unchanged and returns False. Text that cannot be parsed sets
    ''' NotStarted and returns False.
    ''' </summary>
    Public Shared Function ParseTaskStatus(ByVal xItem As System.Xml.XmlElement, ByRef item As CylaTia.Protocols.EWS.TaskStatusType, ByRef nm As System.Xml.XmlNamespaceManager) As Boolean
        Dim bIsOk = False

        Dim sValue = xItem.InnerText

        Try
            If Not String.IsNullOrEmpty(sValue) Then
                item = [Enum].Parse(GetType(CylaTia.Protocols.EWS.TaskStatusType), sValue)

                bIsOk = True
            End If
        Catch ex As Exception
            item = CylaTia.Protocols.EWS.TaskStatusType.NotStarted
        End Try

        Return bIsOk
    End Function

    ''' <summary>
    ''' Reads the element text as a SensitivityChoicesType. Empty text leaves item unchanged, and
    ''' text that cannot be parsed is replaced by Personal.
    ''' </summary>
    Public Shared Function ParseSensitivity(ByVal xItem As System.Xml.XmlElement, ByRef item As CylaTia.Protocols.EWS.SensitivityChoicesType, ByRef nm As System.Xml.XmlNamespaceManager) As Boolean
        Dim bIsOk = False

        Dim sValue = xItem.InnerText

        Try
            If Not String.IsNullOrEmpty(sValue) Then
                item = [Enum].Parse(GetType(CylaTia.Protocols.EWS.SensitivityChoicesType), sValue)

                bIsOk = True
            End If
        Catch ex As Exception
            item = CylaTia.Protocols.EWS.SensitivityChoicesType.Personal
        End Try

        Return True
    End Function

    Public Shared Function ParseImportance(ByVal xItem As System.Xml.XmlElement, ByRef item As CylaTia.Protocols.EWS.SensitivityChoicesType, ByRef nm As System.Xml.XmlNamespaceManager) As Boolean
        item = CylaTia.Protocols.EWS.SensitivityChoicesType.Normal
        Return True
    End Function

    ''' <summary>
    ''' Fills MIME content from xItem, reusing an object the caller passes in. The character set
    ''' defaults to "utf-8" unless a charset attribute overrides it. The element's text becomes the
    ''' value.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As System.Xml.XmlElement, ByRef item As CylaTia.Protocols.EWS.MimeContentType, ByRef nm As System.Xml.XmlNamespaceManager) As Boolean
        If item Is Nothing Then
            item = New CylaTia.Protocols.EWS.MimeContentType
        End If
        item.CharacterSet = "utf-8"

        For Each xAttribute As System.Xml.XmlAttribute In xItem.Attributes
            ' This matches on the qualified Name, not LocalName as elsewhere, so only an
            ' unprefixed "charset" attribute replaces the utf-8 default.
            Select Case xAttribute.Name.ToLowerInvariant
                Case "charset"
                    item.CharacterSet = xAttribute.Value
            End Select
        Next
        item.Value = xItem.InnerText
        Return True
    End Function

    ''' <summary>
    ''' Fills a calendar permission from its child elements, creating the object only when the
    ''' caller passes Nothing. Each enum child that fails to parse falls back to None instead of
    ''' aborting the loop.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As System.Xml.XmlElement, ByRef item As CylaTia.Protocols.EWS.CalendarPermissionType, ByRef nm As System.Xml.XmlNamespaceManager) As Boolean
        Dim bIsOk = True
        If item Is Nothing Then
            item = New CylaTia.Protocols.EWS.CalendarPermissionType
        End If

        Try
            For Each xElement As System.Xml.XmlElement In xItem.ChildNodes
                Select Case xElement.LocalName.ToLowerInvariant
                    Case "userid"
                        Parse(xElement, item.UserId, nm)

                    Case "permissionlevel"
                        Try
                            item.CalendarPermissionLevel = [Enum].Parse(GetType(CylaTia.Protocols.EWS.CalendarPermissionLevelType), xElement.InnerText)
                        Catch ex As Exception
                            item.CalendarPermissionLevel = CylaTia.Protocols.EWS.CalendarPermissionLevelType.None
                        End Try

                    Case "cancreateitems"
                        ' The ParseBoolean result becomes the matching Specified flag, so a
                        ' serializer emits the value only when the text was read.
                        item.CanCreateItemsSpecified = ParseBoolean(xElement, item.CanCreateItems)

                    Case "cancreatesubfolders"
                        item.CanCreateSubFoldersSpecified = ParseBoolean(xElement, item.CanCreateSubFolders)

                    Case "isfoldervisible"
                        item.IsFolderVisibleSpecified = ParseBoolean(xElement, item.IsFolderVisible)

                    Case "isfoldercontact"
                        item.IsFolderContactSpecified = ParseBoolean(xElement, item.IsFolderContact)

                    Case "edititems"
                        ' The flag is set before parsing, so EditItems is emitted even when the
                        ' text fails to parse and falls back to None.
                        item.EditItemsSpecified = True
                        Try
                            item.EditItems = [Enum].Parse(GetType(CylaTia.Protocols.EWS.PermissionActionType), xElement.InnerText)
                        Catch ex As Exception
                            item.EditItems = CylaTia.Protocols.EWS.PermissionActionType.None
                        End Try

                    Case "deleteitems"
                        item.DeleteItemsSpecified = True
                        Try
                            item.DeleteItems = [Enum].Parse(GetType(CylaTia.Protocols.EWS.PermissionActionType), xElement.InnerText)
                        Catch ex As Exception
                            item.DeleteItems = CylaTia.Protocols.EWS.PermissionActionType.None
                        End Try

                    Case "readitems"
                        Try
                            item.ReadItems = [Enum].Parse(GetType(CylaTia.Protocols.EWS.CalendarPermissionReadAccessType), xElement.InnerText)
                        Catch ex As Exception
                            item.ReadItems = CylaTia.Protocols.EWS.CalendarPermissionReadAccessType.None
                        End Try
                        item.ReadItemsSpecified = True

                    Case "isfolderowner"
                        item.IsFolderOwnerSpecified = ParseBoolean(xElement, item.IsFolderOwner)
                End Select
            Next
        Catch ex As Exception
            ' Any exception not handled per field, such as a non-element child or a failing UserId
            ' parse, lands here. Fields already read keep their values, the permission level is
            ' forced to None, and False is returned.
            item.CalendarPermissionLevel = CylaTia.Protocols.EWS.CalendarPermissionLevelType.None
            bIsOk = False
        End Try

        Return bIsOk
    End Function
End Class
