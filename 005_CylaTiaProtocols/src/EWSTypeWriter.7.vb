' Writes Exchange Web Services (EWS) response messages as XML into an XmlWriter, and builds the
' list of properties that a folder response should return. Each response writer opens an element
' in the messages namespace. On success it writes ResponseClass and ResponseCode and hands each
' folder or item to another WriteType overload, chosen by runtime type or ItemClass; on failure it
' passes the message to WriteResponseMessageErrorDetails. Requested property paths are gathered in
' CategorizedFieldList, which keeps every path in a master list and also sorts it into unindexed,
' indexed or extended lists, grouping indexed paths by FieldURI. ShapeFolderFields fills this list
' from a request's additional properties and then adds default folder fields unless the base shape
' is IdOnly.
Imports System.Xml
Imports CylaTia.Protocols.EWS
Partial Public Class EWSTypeWriter

#Region "Type writers"

    ''' <summary>
    ''' Picks the XML element name and folder class for a folder, starting from "Folder" and
    ''' "IPF.Note". A distinguished folder id takes precedence over the runtime type, and
    ''' distinguished ids not listed below keep the defaults. The runtime type checks use exact type
    ''' identity, so subclasses of these folder types also keep the defaults. Example: a
    ''' CalendarFolderType whose distinguished id is tasks yields TasksFolder with IPF.Task.
    ''' </summary>
    Private Shared Function GetFolderMarkupElement(ByVal oType As BaseFolderType) As FolderElementType
        Dim oElementTypeInfo = New FolderElementType
        oElementTypeInfo.ElementName = "Folder"
        oElementTypeInfo.FolderClass = "IPF.Note"
        If oType.DistinguishedFolderIdSpecified Then
            Select Case oType.DistinguishedFolderId
                ' Notes changes only the class, so the element name stays "Folder".
                Case Is = DistinguishedFolderIdNameType.notes
                    oElementTypeInfo.FolderClass = "IPF.StickyNote"
                Case Is = DistinguishedFolderIdNameType.contacts
                    oElementTypeInfo.FolderClass = "IPF.Contact"
                    oElementTypeInfo.ElementName = "ContactsFolder"
                ' The directory uses the same ContactsFolder element as contacts but a different
                ' folder class.
                Case Is = DistinguishedFolderIdNameType.directory
                    oElementTypeInfo.FolderClass = "IPF.Contact.GalContacts"
                    oElementTypeInfo.ElementName = "ContactsFolder"
                Case Is = DistinguishedFolderIdNameType.calendar
                    oElementTypeInfo.FolderClass = "IPF.Appointment"
                    oElementTypeInfo.ElementName = "CalendarFolder"
                Case Is = DistinguishedFolderIdNameType.tasks
                    oElementTypeInfo.FolderClass = "IPF.Task"
                    oElementTypeInfo.ElementName = "TasksFolder"
                Case Is = DistinguishedFolderIdNameType.journal
                    oElementTypeInfo.FolderClass = "IPF.Journal"
                    oElementTypeInfo.ElementName = "Folder"
            End Select

        ElseIf oType.GetType Is GetType(CalendarFolderType) Then
            oElementTypeInfo.FolderClass = "IPF.Appointment"
            oElementTypeInfo.ElementName = "CalendarFolder"
        ElseIf oType.GetType Is GetType(TasksFolderType) Then
            oElementTypeInfo.FolderClass = "IPF.Task"
            oElementTypeInfo.ElementName = "TasksFolder"
        ElseIf oType.GetType Is GetType(ContactsFolderType) Then
            oElementTypeInfo.FolderClass = "IPF.Contact"
            oElementTypeInfo.ElementName = "ContactsFolder"
        End If

        Return oElementTypeInfo
    End Function


    ''' <summary>
    ''' Returns an empty list when the shape is Nothing. Additional properties are loaded first, and
    ''' the six default fields are added afterwards only if they are not already present, so an
    ''' explicitly requested default is not listed twice. Example: with BaseShape Default and
    ''' AdditionalProperties holding folderDisplayName, the result has that entry plus the other
    ''' five. With IdOnly, only the additional properties remain.
    ''' </summary>
    Public Shared Function ShapeFolderFields(ByVal folderShape As FolderResponseShapeType) As CategorizedFieldList
        Dim oFields = New CategorizedFieldList
        If folderShape Is Nothing Then Return oFields


        ' LoadFromBase ignores a Nothing array, so a shape with no additional properties still
        ' works.
        oFields.LoadFromBase(folderShape.AdditionalProperties)
        If Not (folderShape.BaseShape = DefaultShapeNamesType.IdOnly) Then
            Dim FolderListForD As New HashSet(Of UnindexedFieldURIType)
            FolderListForD.Add(UnindexedFieldURIType.itemSubject)
            FolderListForD.Add(UnindexedFieldURIType.folderFolderClass)
            FolderListForD.Add(UnindexedFieldURIType.folderDisplayName)
            FolderListForD.Add(UnindexedFieldURIType.folderParentFolderId)
            FolderListForD.Add(UnindexedFieldURIType.folderTotalCount)
            FolderListForD.Add(UnindexedFieldURIType.folderChildFolderCount)

            ' Removing fields that are already requested leaves only the missing defaults to add;
            ' removing a value that is not in the set has no effect.
            For Each att In oFields.UnindexedFields
                FolderListForD.Remove(att.FieldURI)
            Next

            For Each att In FolderListForD
                oFields.AddField(New PathToUnindexedFieldType With {.FieldURI = att})
            Next

        End If

        Return oFields
    End Function



    ''' <summary>
    ''' Unwraps the created or updated folder from a hierarchy sync change and writes it with the
    ''' folder shape. It returns True in every case.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As System.Xml.XmlWriter, ByVal oType As SyncFolderHierarchyCreateOrUpdateType, ByVal oShape As FolderResponseShapeType) As Boolean
        Dim bSuccess As Boolean = True
        ' The static type BaseFolderType makes the call resolve to the folder writer rather than
        ' to this overload.
        Dim oBaseFolderChangeType As BaseFolderType = oType.Item
        WriteType(xmlWriter, oBaseFolderChangeType, oShape)
        Return bSuccess
    End Function


    ''' <summary>
    ''' Same unwrapping for item sync changes: the item is typed as ItemType so that the call goes
    ''' to the item writer with the item shape. It returns True in every case.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As System.Xml.XmlWriter, ByVal oType As SyncFolderItemsCreateOrUpdateType, ByVal oShape As ItemResponseShapeType) As Boolean
        Dim bSuccess As Boolean = True

        Dim oBaseMessageChangeType As ItemType = oType.Item
        WriteType(xmlWriter, oBaseMessageChangeType, oShape)
        Return bSuccess
    End Function


    ''' <summary>
    ''' On NoError, the ResponseClass attribute is written before any child element, because an
    ''' XmlWriter cannot take attributes once element content has started. The Folders wrapper is
    ''' left out when Folders is Nothing. Both branches end with the same WriteEndElement, which
    ''' closes the element opened first.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal oType As FolderInfoResponseMessageType, ByVal folderShape As FolderResponseShapeType, ByVal sElementName As String)
        xmlWriter.WriteStartElement("m", sElementName, EWSConst.Namespaces.Messages)

        If oType.ResponseCode = ResponseCodeType.NoError Then
            xmlWriter.WriteAttributeString("ResponseClass", oType.ResponseClass.ToString)
            xmlWriter.WriteElementString("m", "ResponseCode", EWSConst.Namespaces.Messages, oType.ResponseCode.ToString)

            If Not oType.Folders Is Nothing Then
                xmlWriter.WriteStartElement("m", "Folders", EWSConst.Namespaces.Messages) 'Start Folders

                ' Each folder is written by WriteFolderResponse, which receives the same folder
                ' shape.
                For Each bFolder In oType.Folders
                    WriteFolderResponse(xmlWriter, bFolder, folderShape)
                Next

                xmlWriter.WriteEndElement() 'End Folders
            End If

        Else
            WriteResponseMessageErrorDetails(xmlWriter, oType)
        End If
        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' On success, an Items element is always written, even when it is empty, from the items of the
    ''' sync changes. Changes must therefore not be Nothing when ResponseCode is NoError.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal oType As SyncFolderItemsResponseMessageType, ByVal itemShape As ItemResponseShapeType, ByVal sElementName As String)
        xmlWriter.WriteStartElement("m", sElementName, EWSConst.Namespaces.Messages)


        If oType.ResponseCode = ResponseCodeType.NoError Then
            xmlWriter.WriteAttributeString("ResponseClass", oType.ResponseClass.ToString)
            xmlWriter.WriteElementString("m", "ResponseCode", EWSConst.Namespaces.Messages, oType.ResponseCode.ToString)

            xmlWriter.WriteStartElement("m", "Items", EWSConst.Namespaces.Messages) 'Start Items

            ' The loop converts each element to ItemType, so an element of any other type raises
            ' InvalidCastException.
            For Each bItem As ItemType In oType.Changes.Items
                WriteType(xmlWriter, bItem, itemShape)
            Next

            xmlWriter.WriteEndElement() 'End Items

        Else
            WriteResponseMessageErrorDetails(xmlWriter, oType)
        End If
        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes a response element that holds only the content produced by
    ''' WriteResponseMessageErrorDetails.
    ''' </summary>
    Public Shared Sub WriteBaseType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal oType As ResponseMessageType, ByVal sElementName As String)
        xmlWriter.WriteStartElement("m", sElementName, EWSConst.Namespaces.Messages)

        WriteResponseMessageErrorDetails(xmlWriter, oType)

        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes the standard response details first and then the MovedItemId child inside
    ''' MarkAsJunkResponseMessage.
    ''' </summary>
    Public Shared Sub WriteBaseType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal oType As MarkAsJunkResponseMessageType)
        xmlWriter.WriteStartElement("m", "MarkAsJunkResponseMessage", EWSConst.Namespaces.Messages) 'Start MarkAsJunkResponseMessage
        WriteResponseMessageErrorDetails(xmlWriter, oType)
        WriteType(xmlWriter, oType.MovedItemId, "MovedItemId")
        xmlWriter.WriteEndElement() 'End MarkAsJunkResponseMessage
    End Sub

    ''' <summary>
    ''' ResponseClass is written before the branch, so it appears in both the success and the error
    ''' output. On success, each item that is not Nothing is routed by its ItemClass, compared in
    ''' lowercase, to the writer for its concrete type. DirectCast raises InvalidCastException when
    ''' the runtime type does not match the class string.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal oType As ItemInfoResponseMessageType, ByVal itemShape As ItemResponseShapeType, ByVal sElementName As String)
        xmlWriter.WriteStartElement("m", sElementName, EWSConst.Namespaces.Messages)
        xmlWriter.WriteAttributeString("ResponseClass", oType.ResponseClass.ToString)

        If oType.ResponseCode = ResponseCodeType.NoError Then
            xmlWriter.WriteElementString("m", "ResponseCode", EWSConst.Namespaces.Messages, oType.ResponseCode.ToString)

            If Not oType.Items() Is Nothing Then
                xmlWriter.WriteStartElement("m", "Items", EWSConst.Namespaces.Messages)
                For Each bItem As ItemType In oType.Items.Items
                    If Not bItem Is Nothing Then
                        ' Exceptions raised while writing a message are rethrown with the item id
                        ' added directly after the text "Exception Processing Item". If the id
                        ' cannot be read, a "." is added instead.
                        If bItem.ItemClass.ToLowerInvariant = "ipm.note" Or bItem.ItemClass.ToLowerInvariant = "ipm.message" Or bItem.ItemClass.ToLowerInvariant = "ipm.note.mobile.sms" Then
                            Dim ptrMessageType As MessageType = DirectCast(bItem, MessageType)
                            Try
                                WriteType(xmlWriter, ptrMessageType, itemShape)
                            Catch ex As Exception
                                Dim sEx As String = "Exception Processing Item"
                                Try
                                    sEx = sEx & ptrMessageType.ItemId.Id & "." & vbCrLf
                                Catch ex2 As Exception
                                    sEx &= "." & vbCrLf
                                End Try

                                ' The original exception is kept as InnerException, so its details
                                ' are preserved.
                                Throw New Exception(sEx, ex)
                            End Try
                        ElseIf bItem.ItemClass.ToLowerInvariant = "ipm.appointment" Or bItem.ItemClass.ToLowerInvariant = "ipm.appointment.occurrence" Or bItem.ItemClass = "IPM.OLE.CLASS.{00061055-0000-0000-C000-000000000046}" Then
                            ' Appointments and occurrences are matched in lowercase, but the OLE
                            ' class string is compared exactly, including case.
                            Dim ptrCalendarItemType As CalendarItemType = DirectCast(bItem, CalendarItemType)
                            WriteType(xmlWriter, ptrCalendarItemType, itemShape)

                        ElseIf bItem.ItemClass.ToLowerInvariant = "ipm.schedule.meeting.request" Then
                            Dim ptrMeetingRequestType As MeetingRequestMessageType = DirectCast(bItem, MeetingRequestMessageType)
                            WriteType(xmlWriter, ptrMeetingRequestType, itemShape)

                        ElseIf bItem.ItemClass.ToLowerInvariant = "ipm.schedule.meeting.resp.pos" Or bItem.ItemClass.ToLowerInvariant = "ipm.schedule.meeting.resp.neg" Then
                            Dim ptrMeetingResponseType As MeetingResponseMessageType = DirectCast(bItem, MeetingResponseMessageType)

                            If Not ptrMeetingResponseType Is Nothing Then
                                WriteType(xmlWriter, ptrMeetingResponseType, itemShape)
                            End If

                        ElseIf bItem.ItemClass.ToLowerInvariant = "ipm.task" Then
                            Dim ptrTask As TaskType = DirectCast(bItem, TaskType)

                            If Not ptrTask Is Nothing Then
                                WriteType(xmlWriter, ptrTask, itemShape)
                            End If

                        ElseIf bItem.ItemClass.ToLowerInvariant = "ipm.contact" Then
                            Dim ptrContact As ContactItemType = DirectCast(bItem, ContactItemType)

                            If Not ptrContact Is Nothing Then
                                WriteType(xmlWriter, ptrContact, itemShape)
                            End If

                        ElseIf bItem.ItemClass.ToLowerInvariant = "ipm.distlist" Then
                            Dim ptrDistributionList As DistributionListType = DirectCast(bItem, DistributionListType)


                            If Not ptrDistributionList Is Nothing Then
                                ' A distribution list is upcast to ItemType, so the general item
                                ' writer handles it rather than an overload specific to
                                ' DistributionListType.
                                WriteType(xmlWriter, DirectCast(ptrDistributionList, ItemType), itemShape)
                            End If

                        Else
                            'Treat everything else as a message
                            Dim ptrMessageType As MessageType = DirectCast(bItem, MessageType)
                            ' Any class not matched above is treated as a MessageType; an item
                            ' that is not actually a message raises InvalidCastException here.
                            WriteType(xmlWriter, ptrMessageType, itemShape)
                        End If
                    End If

                Next
                xmlWriter.WriteEndElement() 'End Items
            End If

        Else

            ' In the error branch, MessageText comes first, and ResponseCode and
            ' DescriptiveLinkKey are written only when their Specified flags are set.
            xmlWriter.WriteElementString("m", "MessageText", EWSConst.Namespaces.Messages, oType.MessageText)


            If oType.ResponseCodeSpecified Then
                ' This overload has no prefix argument, so the writer uses the prefix already
                ' bound to the messages namespace on the enclosing element.
                xmlWriter.WriteElementString("ResponseCode", EWSConst.Namespaces.Messages, oType.ResponseCode.ToString)
                If oType.DescriptiveLinkKeySpecified Then xmlWriter.WriteElementString("DescriptiveLinkKey", EWSConst.Namespaces.Messages, oType.DescriptiveLinkKey.ToString)

                If Not oType.MessageXml Is Nothing Then
                    xmlWriter.WriteStartElement("m", "MessageXml", EWSConst.Namespaces.Messages)

                    xmlWriter.WriteEndElement()
                End If

            End If

            ' Items returned with an error are written through the general ItemType writer, with
            ' no ItemClass routing. If the inner Items array is Nothing, an empty Items element is
            ' written.
            If Not oType.Items Is Nothing Then
                xmlWriter.WriteStartElement("m", "Items", EWSConst.Namespaces.Messages) 'Start Items
                If Not oType.Items.Items Is Nothing Then
                    For Each bItem As ItemType In oType.Items.Items
                        WriteType(xmlWriter, bItem, itemShape)
                    Next
                End If
                xmlWriter.WriteEndElement() 'End Items
            End If

        End If
        ' Closes the response element opened at the start of the method.
        xmlWriter.WriteEndElement()
    End Sub

#End Region


#Region "Shape readers"

    Partial Public Class CategorizedFieldList
        'Maintain a categorized list of fields here 
        Public UnindexedFields As New List(Of PathToUnindexedFieldType)
        Public IndexedFields As New List(Of PathToIndexedFieldType)
        Public ExtendedFields As New List(Of PathToExtendedFieldType)

        ''' <summary>
        ''' Maps each indexed FieldURI to all of its indexed paths, for example several different
        ''' FieldIndex values under one URI.
        ''' </summary>
        Public IndexedPropertyGroups As New IndexedFieldSetDictionary
        ''' <summary>
        ''' Holds every added path in the order it was added, including paths whose type matches
        ''' none of the three categories.
        ''' </summary>
        Public Master As New List(Of BasePathToElementType)

        ''' <summary>
        ''' Uses exact type identity, so a subclass of a path type goes only into Master. Duplicates
        ''' are not filtered out; EnsureField is the way to add an unindexed field only once. The
        ''' method always returns True.
        ''' </summary>
        Public Function AddField(ByVal inField As BasePathToElementType) As Boolean
            Dim bSuccess As Boolean = True
            Master.Add(inField)

            If inField.GetType Is GetType(PathToUnindexedFieldType) Then
                'Unindexed property ADD
                UnindexedFields.Add(DirectCast(inField, PathToUnindexedFieldType))
            ElseIf inField.GetType Is GetType(PathToIndexedFieldType) Then
                'Indexed property ADD
                IndexedFields.Add(DirectCast(inField, PathToIndexedFieldType))

                'Indexed fields are also grouped by their FieldURI,
                'so each group holds a list of entries rather than a single one.
                Dim oIndex As PathToIndexedFieldType = DirectCast(inField, PathToIndexedFieldType)

                ' Example: adding two indexed paths with the same FieldURI and different
                ' FieldIndex values creates one group on the first call and appends to it on the
                ' second, leaving two entries in the group.
                Dim indexedPropGroup As IndexedFieldSet = Nothing

                'Check if we have initialized the propertygroup
                If Not IndexedPropertyGroups.TryGetValue(oIndex.FieldURI, indexedPropGroup) Then
                    'If Not, allocate 
                    indexedPropGroup = New IndexedFieldSet
                    'and initialize
                    IndexedPropertyGroups.Add(oIndex.FieldURI, indexedPropGroup)
                End If
                'Add to propgroup, regardless - so we have not one entry but list of entries
                indexedPropGroup.Add(oIndex)
            ElseIf inField.GetType Is GetType(PathToExtendedFieldType) Then
                'Extended property ADD
                ExtendedFields.Add(DirectCast(inField, PathToExtendedFieldType))
            End If
            Return bSuccess
        End Function

        ''' <summary>
        ''' Returns the live list rather than a copy, so changes made by the caller alter this
        ''' instance.
        ''' </summary>
        Public Function GetFieldURIList() As List(Of PathToUnindexedFieldType)
            Return UnindexedFields
        End Function

        ''' <summary>
        ''' ToArray takes a snapshot; later AddField calls do not change the returned array.
        ''' </summary>
        Public Function GetFieldURIArray() As PathToUnindexedFieldType()
            Dim oFieldArray() As PathToUnindexedFieldType
            oFieldArray = GetFieldURIList.ToArray
            Return oFieldArray
        End Function

        Public Sub Clear()
            UnindexedFields.Clear()
            IndexedFields.Clear()
            ExtendedFields.Clear()
            Master.Clear()
        End Sub

        ''' <summary>
        ''' Scans UnindexedFields in order and stops at the first path with a matching FieldURI.
        ''' </summary>
        Public Function FieldExists(ByVal field As UnindexedFieldURIType) As Boolean
            Dim bExists As Boolean = False
            For Each itm In UnindexedFields
                If itm.FieldURI = field Then
                    bExists = True
                    Exit For
                End If
            Next
            Return bExists
        End Function

        ''' <summary>
        ''' Adds the field only when it is missing, so repeated calls leave exactly one entry. The
        ''' method returns True whether or not it added anything.
        ''' </summary>
        Public Function EnsureField(ByVal field As UnindexedFieldURIType) As Boolean

            Dim bExists As Boolean = FieldExists(field)

            If Not bExists Then
                AddField(New PathToUnindexedFieldType With {.FieldURI = field})
            End If

            Return True
        End Function

        ''' <summary>
        ''' Sends every element through AddField, so loaded paths are sorted into categories just as
        ''' individually added ones are. A Nothing array leaves the list unchanged.
        ''' </summary>
        Public Function LoadFromBase(ByVal arrFields As BasePathToElementType()) As Boolean
            Dim bSuccess As Boolean = True
            If Not arrFields Is Nothing Then
                For Each itm In arrFields
                    AddField(itm)
                Next
            End If
            Return bSuccess
        End Function

        ''' <summary>
        ''' Compares the lowercased FieldIndex with KeyName exactly as passed, so only a lowercase
        ''' key can match. Example: FieldIndex "Business" matches "business" but not "Business". The
        ''' whole list is scanned even after a match is found.
        ''' </summary>
        Public Function IndexedFieldExists(ByVal KeyName As String) As Boolean
            Dim bExists As Boolean = False

            For Each itm In IndexedFields
                If itm.FieldIndex.ToLowerInvariant = KeyName Then
                    bExists = True
                End If
            Next

            Return bExists
        End Function

        ''' <summary>
        ''' Gives the same answer as FieldExists, but without stopping at the first match.
        ''' </summary>
        Public Function UnIndexedFieldExists(ByVal Key As UnindexedFieldURIType) As Boolean
            Dim bExists As Boolean = False

            For Each itm In UnindexedFields
                If itm.FieldURI = Key Then
                    bExists = True
                End If
            Next

            Return bExists
        End Function

        ''' <summary>
        ''' Makes sure the display name, file-as and members fields are requested, adding each one
        ''' only if it is not already present.
        ''' </summary>
        Public Sub AddAllDistListFields()
            Me.EnsureField(UnindexedFieldURIType.contactsDisplayName)
            Me.EnsureField(UnindexedFieldURIType.contactsFileAs)
            Me.EnsureField(UnindexedFieldURIType.distributionlistMembers)

        End Sub

    End Class

    ''' <summary>
    ''' Dictionary keyed by the indexed FieldURI (DictionaryURIType), whose values are the path
    ''' groups built in AddField.
    ''' </summary>
    Public Class IndexedFieldSetDictionary
        Inherits Dictionary(Of DictionaryURIType, IndexedFieldSet)
    End Class

    ''' <summary>
    ''' List of the indexed paths that share one FieldURI.
    ''' </summary>
    Public Class IndexedFieldSet
        Inherits List(Of PathToIndexedFieldType)
    End Class

#End Region


End Class
