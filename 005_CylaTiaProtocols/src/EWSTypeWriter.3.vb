' Writes Exchange Web Services items and response messages as XML through an XmlWriter, using the
' EWS types and messages namespaces. Each item writer builds a CategorizedFieldList from the
' response shape (IdOnly, Default or AllProperties, plus any additional properties), opens an
' element named from the item class, writes one child per selected field through the per-field
' WriteType overloads, and then writes extended properties. Contact writers also emit the indexed
' dictionaries (email, physical, phone, IM), filtering their entries against the same field list.
' Response-message writers set ResponseClass and ResponseCode on success; otherwise they hand the
' open element to WriteResponseMessageErrorDetails before closing it.
Imports System.Web.Services
Imports System.Xml.Serialization
Imports CylaTia.Protocols.EWS

Partial Public Class EWSTypeWriter

    ''' <summary>
    ''' Writes one requested field of a meeting message by forwarding it to the field overload for
    ''' the item's runtime type, and returns that overload's result.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As Xml.XmlWriter, ByVal item As MeetingMessageType, ByVal itemShape As PathToUnindexedFieldType) As Boolean
        Dim retVal As Boolean

        ' Select Case True takes the first Case whose test is True, so the two meeting subtypes
        ' are checked before the fallback. Any other meeting message is written through the plain
        ' MessageType field overload.
        Select Case True

            Case TypeOf item Is MeetingRequestMessageType
                retVal = WriteType(xmlWriter, DirectCast(item, MeetingRequestMessageType), itemShape)

            Case TypeOf item Is MeetingResponseMessageType
                retVal = WriteType(xmlWriter, DirectCast(item, MeetingResponseMessageType), itemShape)

            Case Else
                retVal = WriteType(xmlWriter, DirectCast(item, MessageType), itemShape)

        End Select

        Return retVal
    End Function

    Public Shared Function WriteType(ByVal xmlWriter As Xml.XmlWriter, ByVal item As MeetingRequestMessageType, ByVal itemShape As ItemResponseShapeType) As Boolean
        Dim retVal As Boolean = True

        ' Meeting requests are written as their base meeting message type. The result of
        ' WriteBaseType is discarded, so this overload always returns True.
        WriteBaseType(xmlWriter, DirectCast(item, MeetingMessageType), itemShape)

        Return retVal
    End Function
    Public Shared Function WriteType(ByVal xmlWriter As Xml.XmlWriter, ByVal item As MeetingResponseMessageType, ByVal itemShape As ItemResponseShapeType) As Boolean
        Dim retVal As Boolean = True

        ' Same handling as for meeting requests: it writes the base meeting message and returns
        ' True whatever WriteBaseType does.
        WriteBaseType(xmlWriter, DirectCast(item, MeetingMessageType), itemShape)

        Return retVal
    End Function
    Public Shared Function WriteType(ByVal xmlWriter As Xml.XmlWriter, ByVal item As MessageType, ByVal itemShape As ItemResponseShapeType) As Boolean
        Dim retVal As Boolean = True
        Dim sMessageElement As String
        ' The element name comes from the item's class, with "Message" passed as the second
        ' argument. The task and calendar writers below pass the same value.
        sMessageElement = GetElementNameFromItemClass(item.ItemClass, "Message")
        xmlWriter.WriteStartElement(sMessageElement, "http://schemas.microsoft.com/exchange/services/2006/types")

        ' ItemId is seeded before anything else, so even an IdOnly shape writes the id. itemShape
        ' and its AdditionalProperties are read here without a Nothing check, unlike in the
        ' contact writer.
        Dim allFieldURIs As New CategorizedFieldList
        allFieldURIs.EnsureField(UnindexedFieldURIType.itemItemId)
        allFieldURIs.LoadFromBase(itemShape.AdditionalProperties)
        ' AllProperties pulls in every field category, including meeting, calendar, task and
        ' contact fields. Any other shape except IdOnly gets Subject, and Default also gets the
        ' standard message set. For example, Default gives ItemId, Subject, Body, DateTimeCreated,
        ' DateTimeSent, From, HasAttachments, IsDeliveryReceiptRequested, Sensitivity and Size,
        ' plus any additional properties.
        If (itemShape.BaseShape = DefaultShapeNamesType.AllProperties) Then
            allFieldURIs.AddAllItemFields()
            allFieldURIs.AddAllMessageFields()
            allFieldURIs.AddAllMeetingFields()
            allFieldURIs.AddAllCalendarFields()
            allFieldURIs.AddAllTaskFields()
            allFieldURIs.AddAllContactFields()

        ElseIf (itemShape.BaseShape <> DefaultShapeNamesType.IdOnly) Then
            allFieldURIs.EnsureField(UnindexedFieldURIType.itemSubject)
            If (itemShape.BaseShape = DefaultShapeNamesType.Default) Then
                EnsureDefaultMessageFields(allFieldURIs)
            End If
        End If
        ' Child elements appear in the order GetFieldURIList returns them. Each field is written
        ' by the MessageType overload that takes a single field path.
        For Each fieldURI As PathToUnindexedFieldType In allFieldURIs.GetFieldURIList()
            WriteType(xmlWriter, item, fieldURI)
        Next
        ' MIME content is not part of the field list here; it is written after all fields, and
        ' only when the shape asks for it.
        If itemShape.IncludeMimeContent Then
            WriteType(xmlWriter, item.MimeContent)
        End If
        ' Extended properties are written only when the request named at least one extended field.
        ' The field list is passed on so that only those properties are selected.
        If allFieldURIs.ExtendedFields IsNot Nothing AndAlso allFieldURIs.ExtendedFields.Count > 0 Then
            WriteType(xmlWriter, item.ExtendedProperty, allFieldURIs)
        End If

        xmlWriter.WriteEndElement() 'Element

        Return retVal
    End Function

    Public Shared Function WriteType(ByVal xmlWriter As Xml.XmlWriter, ByVal item As TaskType, ByVal itemShape As ItemResponseShapeType) As Boolean
        Dim retVal As Boolean = True
        Dim sTaskElement As String
        Dim allFieldURIs As New CategorizedFieldList

        ' The task field list starts the same way as the message list, with ItemId and the
        ' caller's additional properties.
        allFieldURIs.EnsureField(UnindexedFieldURIType.itemItemId)
        allFieldURIs.LoadFromBase(itemShape.AdditionalProperties)
        If (itemShape.BaseShape <> DefaultShapeNamesType.IdOnly) Then
            For Each fieldURI As PathToUnindexedFieldType In allFieldURIs.UnindexedFields
                If fieldURI.FieldURI = UnindexedFieldURIType.itemSubject Then
                    allFieldURIs.AddField(New PathToUnindexedFieldType() With {.FieldURI = UnindexedFieldURIType.itemSubject})
                End If
            Next
            ' For the Default shape this adds the message defaults, not the set from
            ' EnsureDefaultTaskFields.
            If (itemShape.BaseShape = DefaultShapeNamesType.Default) Then
                EnsureDefaultMessageFields(allFieldURIs)
            End If
        End If

        ' DueDate and PercentComplete are added after the shape logic, so they are written for
        ' every shape, including IdOnly.
        allFieldURIs.EnsureField(UnindexedFieldURIType.taskDueDate)
        allFieldURIs.EnsureField(UnindexedFieldURIType.taskPercentComplete)

        ' As for messages, the element name comes from the item class with "Message" as the second
        ' argument.
        sTaskElement = GetElementNameFromItemClass(item.ItemClass, "Message")

        xmlWriter.WriteStartElement(sTaskElement, "http://schemas.microsoft.com/exchange/services/2006/types")
        For Each fieldURI As PathToUnindexedFieldType In allFieldURIs.GetFieldURIList()
            WriteType(xmlWriter, item, fieldURI)
        Next

        ' Unlike the message writer, extended properties are always written here, and Nothing is
        ' passed in place of the field list.
        WriteType(xmlWriter, item.ExtendedProperty, Nothing)

        xmlWriter.WriteEndElement() 'Element

        Return retVal
    End Function

    ''' <summary>
    ''' Writes one phone number as an Entry element with its Key attribute and the number as text.
    ''' The field list argument is not consulted.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As Xml.XmlWriter, ByVal entry As PhoneNumberDictionaryEntryType, ByVal CategorizedFields As CategorizedFieldList) As Boolean
        Dim retVal As Boolean = True

        xmlWriter.WriteStartElement("t", "Entry", "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteAttributeString("Key", entry.Key.ToString)
        xmlWriter.WriteString(entry.Value)
        xmlWriter.WriteEndElement()

        Return retVal
    End Function
    ''' <summary>
    ''' Same shape as the phone entry: a Key attribute plus the address as text. The field list is
    ''' not consulted.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As Xml.XmlWriter, ByVal entry As ImAddressDictionaryEntryType, ByVal CategorizedFields As CategorizedFieldList) As Boolean
        Dim retVal As Boolean = True

        xmlWriter.WriteStartElement("t", "Entry", "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteAttributeString("Key", entry.Key.ToString)
        xmlWriter.WriteString(entry.Value)
        xmlWriter.WriteEndElement()

        Return retVal
    End Function
    Public Shared Function WriteType(ByVal xmlWriter As Xml.XmlWriter, ByVal entry As EmailAddressDictionaryEntryType) As Boolean
        Dim retVal As Boolean = True

        ' An entry with a null or empty value produces no output at all, not even an empty Entry
        ' element.
        If Not String.IsNullOrEmpty(entry.Value) Then
            xmlWriter.WriteStartElement("t", "Entry", "http://schemas.microsoft.com/exchange/services/2006/types")
            xmlWriter.WriteAttributeString("Key", entry.Key.ToString)
            If (Not String.IsNullOrEmpty(entry.Name)) Then
                xmlWriter.WriteAttributeString("Name", entry.Name)
            End If
            ' RoutingType is always written. Name is written only when non-empty, and MailboxType
            ' only when its Specified flag is set; the enum name is used as the attribute value.
            xmlWriter.WriteAttributeString("RoutingType", entry.RoutingType)
            If entry.MailboxTypeSpecified Then
                xmlWriter.WriteAttributeString("MailboxType", [Enum].GetName(GetType(MailboxTypeType), entry.MailboxType))
            End If
            xmlWriter.WriteString(entry.Value)
            xmlWriter.WriteEndElement()
        End If

        Return retVal
    End Function
    Public Shared Function WriteType(ByVal xmlWriter As Xml.XmlWriter, ByVal items As EmailAddressDictionaryEntryType(), ByVal CategorizedFields As CategorizedFieldList) As Boolean
        Dim retVal As Boolean = True
        Dim bWriteAll As Boolean
        ' A Nothing field list means "write every entry". WriteIndexedFields relies on this when
        ' the whole EmailAddresses property was requested.
        bWriteAll = (CategorizedFields Is Nothing)
        If items IsNot Nothing AndAlso items.Count > 0 Then
            ' The EmailAddresses wrapper is opened whenever the array is non-empty. If the filter
            ' rejects every entry, an empty wrapper element is still written.
            xmlWriter.WriteStartElement("t", "EmailAddresses", "http://schemas.microsoft.com/exchange/services/2006/types")
            Dim bWriteField As Boolean
            For Each entry As EmailAddressDictionaryEntryType In items
                bWriteField = bWriteAll
                If Not bWriteField Then
                    Dim sFieldName As String
                    sFieldName = entry.Key.ToString
                    ' An entry passes the filter when its key's string form, lower-cased, is one
                    ' of the requested indexed fields. For example, a key whose string form is
                    ' EmailAddress2 is looked up as emailaddress2.
                    If Not String.IsNullOrEmpty(sFieldName) AndAlso CategorizedFields.IndexedFieldExists(sFieldName.ToLowerInvariant) Then
                        bWriteField = True
                    End If
                End If
                If bWriteField Then
                    WriteType(xmlWriter, entry)
                End If
            Next
            xmlWriter.WriteEndElement()
        End If

        Return retVal
    End Function

    Public Shared Function WriteType(ByVal xmlWriter As Xml.XmlWriter, ByVal entry As PhysicalAddressDictionaryEntryType, ByVal CategorizedFields As CategorizedFieldList) As Boolean
        Dim retVal As Boolean = True

        xmlWriter.WriteStartElement("t", "Entry", "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteAttributeString("Key", entry.Key.ToString)

        ' All five child elements are always written in this fixed order. A null part still yields
        ' an empty element, because XmlWriter.WriteElementString writes no text for a null or
        ' empty value.
        xmlWriter.WriteElementString("PostalCode", "http://schemas.microsoft.com/exchange/services/2006/types", entry.PostalCode)
        xmlWriter.WriteElementString("State", "http://schemas.microsoft.com/exchange/services/2006/types", entry.State)
        xmlWriter.WriteElementString("Street", "http://schemas.microsoft.com/exchange/services/2006/types", entry.Street)
        xmlWriter.WriteElementString("City", "http://schemas.microsoft.com/exchange/services/2006/types", entry.City)
        xmlWriter.WriteElementString("CountryOrRegion", "http://schemas.microsoft.com/exchange/services/2006/types", entry.CountryOrRegion)

        xmlWriter.WriteEndElement()

        Return retVal
    End Function
    Public Shared Function WriteType(ByVal xmlWriter As Xml.XmlWriter, ByVal items As PhysicalAddressDictionaryEntryType(), ByVal CategorizedFields As CategorizedFieldList) As Boolean
        Dim retVal As Boolean = True
        Dim bWriteAll As Boolean
        bWriteAll = (CategorizedFields Is Nothing)
        ' Every physical address entry is written; unlike the email writer, this array writer
        ' applies no per-entry filter.
        If items IsNot Nothing AndAlso items.Count <> 0 Then
            xmlWriter.WriteStartElement("t", "PhysicalAddresses", "http://schemas.microsoft.com/exchange/services/2006/types")
            For Each entry As PhysicalAddressDictionaryEntryType In items
                WriteType(xmlWriter, entry, CategorizedFields)
            Next
            xmlWriter.WriteEndElement()
        End If

        Return retVal
    End Function

    Public Shared Function WriteIndexedFields(ByRef xmlWriter As Xml.XmlWriter, ByVal item As ContactItemType, ByVal CategorizedFields As CategorizedFieldList) As Boolean
        Dim retVal As Boolean = True

        ' If the whole EmailAddresses property was requested, Nothing is passed so that all
        ' entries are written. Otherwise only the individually requested email keys are written.
        ' The other dictionaries always receive the field list.
        If CategorizedFields.UnIndexedFieldExists(UnindexedFieldURIType.contactsEmailAddresses) Then
            WriteType(xmlWriter, item.EmailAddresses, Nothing)
        Else
            WriteType(xmlWriter, item.EmailAddresses, CategorizedFields)
        End If
        WriteType(xmlWriter, item.PhysicalAddresses, CategorizedFields)
        WriteType(xmlWriter, item.PhoneNumbers, CategorizedFields)
        WriteType(xmlWriter, item.ImAddresses, CategorizedFields)

        Return retVal
    End Function

    Public Shared Sub EnsureDefaultTaskFields(ByVal CategorizedFields As CategorizedFieldList)
        ' Adds the default task fields to the given list, including HasAttachments.
        CategorizedFields.EnsureField(UnindexedFieldURIType.taskDueDate)
        CategorizedFields.EnsureField(UnindexedFieldURIType.taskStartDate)
        CategorizedFields.EnsureField(UnindexedFieldURIType.taskStatus)
        CategorizedFields.EnsureField(UnindexedFieldURIType.taskPercentComplete)
        CategorizedFields.EnsureField(UnindexedFieldURIType.itemHasAttachments)
    End Sub
    Public Shared Sub EnsureDefaultMessageFields(ByVal CategorizedFields As CategorizedFieldList)
        ' Adds the message default fields, Subject among them. The message and task writers call
        ' this for the Default shape.
        CategorizedFields.EnsureField(UnindexedFieldURIType.itemBody)
        CategorizedFields.EnsureField(UnindexedFieldURIType.itemDateTimeCreated)
        CategorizedFields.EnsureField(UnindexedFieldURIType.itemDateTimeSent)
        CategorizedFields.EnsureField(UnindexedFieldURIType.messageFrom)
        CategorizedFields.EnsureField(UnindexedFieldURIType.itemHasAttachments)
        CategorizedFields.EnsureField(UnindexedFieldURIType.messageIsDeliveryReceiptRequested)
        CategorizedFields.EnsureField(UnindexedFieldURIType.itemSensitivity)
        CategorizedFields.EnsureField(UnindexedFieldURIType.itemSize)
        CategorizedFields.EnsureField(UnindexedFieldURIType.itemSubject)
    End Sub
    Public Shared Sub EnsureDefaultCalendarFields(ByVal CategorizedFields As CategorizedFieldList)
        ' Adds calendar defaults on top of the fields the calendar writer already ensures for
        ' non-IdOnly shapes. These include ItemClass, attachments, free/busy status, calendar item
        ' type, response objects and original start.
        CategorizedFields.EnsureField(UnindexedFieldURIType.calendarStart)
        CategorizedFields.EnsureField(UnindexedFieldURIType.calendarEnd)
        CategorizedFields.EnsureField(UnindexedFieldURIType.calendarLocation)
        CategorizedFields.EnsureField(UnindexedFieldURIType.itemItemClass)
        CategorizedFields.EnsureField(UnindexedFieldURIType.calendarOrganizer)
        CategorizedFields.EnsureField(UnindexedFieldURIType.itemHasAttachments)
        CategorizedFields.EnsureField(UnindexedFieldURIType.itemAttachments)
        CategorizedFields.EnsureField(UnindexedFieldURIType.calendarLegacyFreeBusyStatus)
        CategorizedFields.EnsureField(UnindexedFieldURIType.calendarCalendarItemType)
        CategorizedFields.EnsureField(UnindexedFieldURIType.calendarOrganizer)
        CategorizedFields.EnsureField(UnindexedFieldURIType.itemResponseObjects)
        CategorizedFields.EnsureField(UnindexedFieldURIType.calendarOriginalStart)
    End Sub

    Public Shared Function WriteType(ByVal xmlWriter As Xml.XmlWriter, ByVal item As CalendarItemType, ByVal itemShape As ItemResponseShapeType) As Boolean
        Dim retVal As Boolean = True
        Dim allFieldURIs As New CategorizedFieldList
        ' As with messages, ItemId is always present and the additional properties are merged in.
        ' itemShape must not be Nothing here.
        allFieldURIs.EnsureField(UnindexedFieldURIType.itemItemId)
        allFieldURIs.LoadFromBase(itemShape.AdditionalProperties)
        ' Every shape except IdOnly gets subject, start, end, item class, organizer and both
        ' attendee lists; Default then adds the calendar defaults. AllProperties is not given
        ' special handling in this writer.
        If (itemShape.BaseShape <> DefaultShapeNamesType.IdOnly) Then
            allFieldURIs.EnsureField(UnindexedFieldURIType.itemSubject)
            allFieldURIs.EnsureField(UnindexedFieldURIType.calendarStart)
            allFieldURIs.EnsureField(UnindexedFieldURIType.calendarEnd)
            allFieldURIs.EnsureField(UnindexedFieldURIType.itemItemClass)
            allFieldURIs.EnsureField(UnindexedFieldURIType.calendarOrganizer)
            allFieldURIs.EnsureField(UnindexedFieldURIType.calendarRequiredAttendees)
            allFieldURIs.EnsureField(UnindexedFieldURIType.calendarOptionalAttendees)
            If (itemShape.BaseShape = DefaultShapeNamesType.Default) Then
                EnsureDefaultCalendarFields(allFieldURIs)
            End If
        End If

        ' MIME content is requested as an ordinary field here, so it is written inside the field
        ' loop rather than as a separate step.
        If itemShape.IncludeMimeContent Then
            allFieldURIs.EnsureField(UnindexedFieldURIType.itemMimeContent)
        End If

        Dim sElement As String
        sElement = GetElementNameFromItemClass(item.ItemClass, "Message")
        xmlWriter.WriteStartElement(sElement, "http://schemas.microsoft.com/exchange/services/2006/types")

        ' This loop iterates UnindexedFields directly rather than GetFieldURIList. Extended
        ' properties are then written with Nothing in place of the field list.
        For Each oURI As PathToUnindexedFieldType In allFieldURIs.UnindexedFields
            WriteType(xmlWriter, item, oURI)
        Next
        WriteType(xmlWriter, item.ExtendedProperty, Nothing)
        xmlWriter.WriteEndElement() 'Element

        Return retVal
    End Function
    Public Shared Function WriteType(ByVal xmlWriter As Xml.XmlWriter, ByVal item As ContactItemType, ByVal itemShape As ItemResponseShapeType) As Boolean
        Dim retVal As Boolean = True
        Dim allFieldURIs As New CategorizedFieldList
        allFieldURIs.EnsureField(UnindexedFieldURIType.itemItemId)

        ' Unlike the other item writers, this one accepts a Nothing shape or Nothing additional
        ' properties.
        If itemShape IsNot Nothing AndAlso itemShape.AdditionalProperties IsNot Nothing Then
            allFieldURIs.LoadFromBase(itemShape.AdditionalProperties)
        End If
        ' AllProperties adds item, message and contact fields. If the shape is Nothing, or is
        ' anything other than IdOnly, the contact default set is used, so a missing shape behaves
        ' like Default.
        If itemShape IsNot Nothing AndAlso itemShape.BaseShape = DefaultShapeNamesType.AllProperties Then
            allFieldURIs.AddAllItemFields()
            allFieldURIs.AddAllMessageFields()
            allFieldURIs.AddAllContactFields()

        ElseIf itemShape Is Nothing OrElse itemShape.BaseShape <> DefaultShapeNamesType.IdOnly Then
            allFieldURIs.EnsureField(UnindexedFieldURIType.contactsDisplayName)
            allFieldURIs.EnsureField(UnindexedFieldURIType.contactsFileAs)
            allFieldURIs.EnsureField(UnindexedFieldURIType.contactsPhoneNumbers)
            allFieldURIs.EnsureField(UnindexedFieldURIType.contactsCompleteName)
            allFieldURIs.EnsureField(UnindexedFieldURIType.contactsSurname)
            allFieldURIs.EnsureField(UnindexedFieldURIType.contactsMiddleName)
            allFieldURIs.EnsureField(UnindexedFieldURIType.contactsGivenName)
            allFieldURIs.EnsureField(UnindexedFieldURIType.contactsEmailAddresses)
            allFieldURIs.EnsureField(UnindexedFieldURIType.contactsPhysicalAddresses)
            allFieldURIs.EnsureField(UnindexedFieldURIType.contactsContactSource)
            allFieldURIs.EnsureField(UnindexedFieldURIType.contactsCulture)
            allFieldURIs.EnsureField(UnindexedFieldURIType.contactsPhoto)
        End If
        ' Requesting Attachments implies HasAttachments, so a client that asks for attachments can
        ' also see whether any exist.
        If allFieldURIs.UnIndexedFieldExists(UnindexedFieldURIType.itemAttachments) Then
            allFieldURIs.EnsureField(UnindexedFieldURIType.itemHasAttachments)
        End If

        Dim sElement As String = ""
        ' An item with no class falls back to the element name Contact.
        If Not String.IsNullOrEmpty(item.ItemClass) Then
            sElement = GetElementNameFromItemClass(item.ItemClass, "Message")
        Else
            sElement = "Contact"
        End If
        xmlWriter.WriteStartElement(sElement, "http://schemas.microsoft.com/exchange/services/2006/types")

        ' Output order is: unindexed fields, then the indexed dictionaries, then extended
        ' properties. The same field list drives all three.
        For Each oURI As PathToUnindexedFieldType In allFieldURIs.UnindexedFields
            WriteType(xmlWriter, item, oURI)
        Next
        WriteIndexedFields(xmlWriter, item, allFieldURIs)
        WriteType(xmlWriter, item.ExtendedProperty, allFieldURIs)

        xmlWriter.WriteEndElement() 'Element

        Return retVal
    End Function

    Public Shared Sub WriteType(ByVal xmlWriter As Xml.XmlWriter, ByVal oType As UpdateItemResponseMessageType)
        Dim sResponseElement As String
        sResponseElement = "UpdateItemResponseMessage"
        ' The response element is opened before the branch, and the WriteEndElement at the end
        ' closes it in both the success and error paths.
        xmlWriter.WriteStartElement("m", sResponseElement, "http://schemas.microsoft.com/exchange/services/2006/messages")

        If oType.ResponseCode = ResponseCodeType.NoError Then
            ' ResponseClass must be written straight after the start tag. XmlWriter throws
            ' InvalidOperationException if an attribute is written after child content.
            xmlWriter.WriteAttributeString("ResponseClass", oType.ResponseClass.ToString)

            xmlWriter.WriteElementString("m", "ResponseCode", "http://schemas.microsoft.com/exchange/services/2006/messages", oType.ResponseCode.ToString)

            xmlWriter.WriteStartElement("m", "Items", "http://schemas.microsoft.com/exchange/services/2006/messages")
            WriteType(xmlWriter, oType.Items)
            xmlWriter.WriteEndElement()

            ' ConflictResults is always written on success, with Count fixed at 0. No prefix is
            ' given, so the writer picks or declares one for the messages namespace.
            xmlWriter.WriteStartElement("ConflictResults", "http://schemas.microsoft.com/exchange/services/2006/messages")
            Dim nCountValue As Integer = 0
            xmlWriter.WriteElementString("t", "Count", "http://schemas.microsoft.com/exchange/services/2006/types", nCountValue.ToString)

            xmlWriter.WriteEndElement()
        Else
            ' On any response code other than NoError, the error writer fills in the still-open
            ' response element.
            WriteResponseMessageErrorDetails(xmlWriter, oType)
        End If

        xmlWriter.WriteEndElement()

    End Sub

    Public Shared Sub WriteType(ByVal xmlWriter As Xml.XmlWriter, ByVal oType As FindFolderResponseMessageType, ByVal oShape As FolderResponseShapeType)
        Dim sResponseElement As String
        sResponseElement = "FindFolderResponseMessage"
        xmlWriter.WriteStartElement("m", sResponseElement, "http://schemas.microsoft.com/exchange/services/2006/messages")

        If oType.ResponseCode = ResponseCodeType.NoError Then
            xmlWriter.WriteAttributeString("ResponseClass", oType.ResponseClass.ToString)

            xmlWriter.WriteElementString("m", "ResponseCode", "http://schemas.microsoft.com/exchange/services/2006/messages", oType.ResponseCode.ToString)

            ' RootFolder is optional; when it is missing, a successful response carries only
            ' ResponseClass and ResponseCode.
            If oType.RootFolder IsNot Nothing Then
                xmlWriter.WriteStartElement("m", "RootFolder", "http://schemas.microsoft.com/exchange/services/2006/messages")

                ' All paging attributes are written before the Folders child, as XmlWriter
                ' requires. Each attribute appears only when its Specified flag is set.
                If oType.RootFolder.IndexedPagingOffsetSpecified Then
                    xmlWriter.WriteAttributeString("IndexedPagingOffset", oType.RootFolder.IndexedPagingOffset.ToString)
                End If

                If (oType.RootFolder.TotalItemsInViewSpecified) Then
                    xmlWriter.WriteAttributeString("TotalItemsInView", oType.RootFolder.TotalItemsInView.ToString)
                End If

                If (oType.RootFolder.IncludesLastItemInRangeSpecified) Then
                    xmlWriter.WriteAttributeString("IncludesLastItemInRange", EWSUtility.BoolToString(oType.RootFolder.IncludesLastItemInRange))
                End If

                If oType.RootFolder.Folders IsNot Nothing Then
                    xmlWriter.WriteStartElement("t", "Folders", "http://schemas.microsoft.com/exchange/services/2006/types")

                    ' Every folder is written with the same folder shape the caller passed in.
                    For Each oFolder As BaseFolderType In oType.RootFolder.Folders
                        WriteType(xmlWriter, oFolder, oShape)
                    Next

                    xmlWriter.WriteEndElement()
                End If

                xmlWriter.WriteEndElement()
            End If
        Else
            WriteResponseMessageErrorDetails(xmlWriter, oType)
        End If

        xmlWriter.WriteEndElement()
    End Sub

    Public Shared Sub WriteType(ByVal xmlWriter As Xml.XmlWriter, ByVal oType As GetStreamingEventsResponseMessageType)
        Dim sResponseElement As String
        sResponseElement = "GetStreamingEventsResponseMessage"
        xmlWriter.WriteStartElement("m", sResponseElement, "http://schemas.microsoft.com/exchange/services/2006/messages")

        If oType.ResponseCode = ResponseCodeType.NoError Then
            xmlWriter.WriteAttributeString("ResponseClass", oType.ResponseClass.ToString)

            xmlWriter.WriteElementString("m", "ResponseCode", "http://schemas.microsoft.com/exchange/services/2006/messages", oType.ResponseCode.ToString)
            ' ConnectionStatus is optional and is emitted only when its Specified flag is set.
            ' Notifications are written after it.
            If (oType.ConnectionStatusSpecified) Then
                xmlWriter.WriteElementString("m", "ConnectionStatus", "http://schemas.microsoft.com/exchange/services/2006/messages", oType.ConnectionStatus.ToString)
            End If
            WriteType(xmlWriter, oType.Notifications)
        Else
            WriteResponseMessageErrorDetails(xmlWriter, oType)
            ' On error, the failing subscription ids follow the error details. The wrapper is
            ' omitted when the list is Nothing but written, empty, when the list is empty.
            If oType.ErrorSubscriptionIds IsNot Nothing Then
                xmlWriter.WriteStartElement("m", "ErrorSubscriptionIds", "http://schemas.microsoft.com/exchange/services/2006/messages")
                For Each sErrorSubscriptionId As String In oType.ErrorSubscriptionIds
                    xmlWriter.WriteElementString("m", "SubscriptionId", "http://schemas.microsoft.com/exchange/services/2006/messages", sErrorSubscriptionId)
                Next
                xmlWriter.WriteEndElement()
            End If
        End If

        xmlWriter.WriteEndElement()
    End Sub

    Public Shared Sub WriteType(ByVal xmlWriter As Xml.XmlWriter, ByVal oType As UserIdType, ByVal sElementName As String)
        ' A Nothing user id writes nothing, so callers can pass optional users without checking
        ' first.
        If oType Is Nothing Then Exit Sub
        xmlWriter.WriteStartElement("t", sElementName, "http://schemas.microsoft.com/exchange/services/2006/types")
        ' A distinguished user is written by its enum name alone. Otherwise SID,
        ' PrimarySmtpAddress and DisplayName are all written, and ToString is called on each, so
        ' none of them may be Nothing.
        If (oType.DistinguishedUserSpecified) Then
            xmlWriter.WriteElementString("t", "DistinguishedUser", "http://schemas.microsoft.com/exchange/services/2006/types", [Enum].GetName(GetType(DistinguishedUserType), oType.DistinguishedUser))
        Else
            xmlWriter.WriteElementString("t", "SID", "http://schemas.microsoft.com/exchange/services/2006/types", oType.SID.ToString)
            xmlWriter.WriteElementString("t", "PrimarySmtpAddress", "http://schemas.microsoft.com/exchange/services/2006/types", oType.PrimarySmtpAddress.ToString)
            xmlWriter.WriteElementString("t", "DisplayName", "http://schemas.microsoft.com/exchange/services/2006/types", oType.DisplayName.ToString)
        End If
        xmlWriter.WriteEndElement()
    End Sub

End Class
