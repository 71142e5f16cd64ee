' Writes EWS item, folder, extended-property and response-message objects as XML elements into a
' caller-supplied XmlWriter, mostly in the Exchange types namespace, with response elements in the
' messages namespace. Folder output is driven by a field list built from the requested response
' shape. Each folder writer opens the folder element, writes FolderId, hands the list to
' WriteBaseFolderFields for the common fields and extended properties, then adds kind-specific
' fields before closing the element. WriteFolderResponse picks the folder writer from the object's
' exact runtime type. Every method writes at the writer's current position, so the caller must
' already have the enclosing element open.
Imports CylaTia.Protocols.EWS
Imports System.Xml
Imports System.Xml.Serialization


Partial Public Class EWSTypeWriter

    ''' <summary>
    ''' Writes at most one element for the single item field named by itemShape.FieldURI. Returns
    ''' True when the field is one this method handles, even if nothing was written because the
    ''' value was absent or unspecified. Returns False for the listed fields it does not produce and
    ''' for any other URI, so a caller can tell unsupported fields apart from empty ones.
    ''' </summary>
    Public Shared Function WriteBaseProperties(ByVal xmlWriter As System.Xml.XmlWriter, _
                                                        ByVal item As EWS.ItemType, _
                                                        ByVal itemShape As EWS.PathToUnindexedFieldType) As Boolean
        Dim ret As Boolean = True

        ' The Catch rethrows, so a failure in any nested writer reaches the caller rather than
        ' being swallowed here.
        Try
            Select Case (itemShape.FieldURI)
                Case EWS.UnindexedFieldURIType.itemItemId
                    EWSTypeWriter.WriteType(xmlWriter, item.ItemId, "ItemId")

                Case EWS.UnindexedFieldURIType.itemAttachments
                    ' Attachments are passed the types namespace rather than an element name; the
                    ' attachment response writer below passes the messages namespace to the same
                    ' overload.
                    EWSTypeWriter.WriteType(xmlWriter, item.Attachments, "http://schemas.microsoft.com/exchange/services/2006/types")

                Case EWS.UnindexedFieldURIType.itemBody
                    EWSTypeWriter.WriteType(xmlWriter, item.Body)

                Case EWS.UnindexedFieldURIType.itemCategories
                    ' Categories are written only when the list has at least one entry; a Nothing
                    ' or empty list produces no element.
                    If item.Categories IsNot Nothing AndAlso item.Categories.Count > 0 Then EWSTypeWriter.WriteType(xmlWriter, item.Categories, "Categories", "String")

                Case EWS.UnindexedFieldURIType.itemDateTimeCreated
                    ' The Specified flag gates each date, because a DateTime cannot be Nothing and
                    ' the flag is the only way to tell an unset date from a set one.
                    If item.DateTimeCreatedSpecified Then EWSTypeWriter.WriteType(xmlWriter, item.DateTimeCreated, "DateTimeCreated", "", True)

                Case EWS.UnindexedFieldURIType.itemDateTimeReceived
                    If item.DateTimeReceivedSpecified Then EWSTypeWriter.WriteType(xmlWriter, item.DateTimeReceived, "DateTimeReceived", "", True)

                Case EWS.UnindexedFieldURIType.itemDateTimeSent
                    If item.DateTimeSentSpecified Then EWSTypeWriter.WriteType(xmlWriter, item.DateTimeSent, "DateTimeSent", "", True)

                ' DisplayTo is accepted, so the method returns True, but no element is written.
                Case EWS.UnindexedFieldURIType.itemDisplayTo

                Case EWS.UnindexedFieldURIType.itemEffectiveRights
                    EWSTypeWriter.WriteType(xmlWriter, item.EffectiveRights)

                Case EWS.UnindexedFieldURIType.itemHasAttachments

                    If item.HasAttachmentsSpecified Then
                        ' The boolean is turned into text by EWSUtility.BoolToString, and it is
                        ' written only when HasAttachmentsSpecified is set.
                        EWSTypeWriter.WriteType(xmlWriter, EWSUtility.BoolToString(item.HasAttachments), "HasAttachments", "http://schemas.microsoft.com/exchange/services/2006/types", True)

                    End If

                Case EWS.UnindexedFieldURIType.itemImportance
                    ' Importance is always written as the literal Normal; the item's own value is
                    ' not read here.
                    xmlWriter.WriteElementString("Importance", "http://schemas.microsoft.com/exchange/services/2006/types", "Normal")


                Case EWS.UnindexedFieldURIType.itemInReplyTo
                    ' InReplyTo is omitted for both Nothing and empty strings.
                    If (Not String.IsNullOrEmpty(item.InReplyTo)) Then
                        xmlWriter.WriteElementString("InReplyTo", "http://schemas.microsoft.com/exchange/services/2006/types", item.InReplyTo)
                    End If

                Case EWS.UnindexedFieldURIType.itemIsDraft
                    If (item.IsDraftSpecified) Then
                        EWSTypeWriter.WriteType(xmlWriter, EWSUtility.BoolToString(item.IsDraft), "IsDraft", "http://schemas.microsoft.com/exchange/services/2006/types", True)

                    End If

                Case EWS.UnindexedFieldURIType.itemItemClass
                    EWSTypeWriter.WriteType(xmlWriter, item.ItemClass, "ItemClass", "http://schemas.microsoft.com/exchange/services/2006/types", True)

                ' These two fields are accepted (result stays True) but write nothing.
                Case EWS.UnindexedFieldURIType.itemMimeContentUTF8
                    ' do nothing 
                Case EWS.UnindexedFieldURIType.itemLastModifiedName
                    ' do nothing 

                Case EWS.UnindexedFieldURIType.itemLastModifiedTime
                    If (item.LastModifiedTimeSpecified) Then
                        EWSTypeWriter.WriteType(xmlWriter, item.LastModifiedTime, "LastModifiedTime", "", True)

                    End If

                Case EWS.UnindexedFieldURIType.itemMimeContent
                    EWSTypeWriter.WriteType(xmlWriter, item.MimeContent)

                Case EWS.UnindexedFieldURIType.itemParentFolderId
                    EWSTypeWriter.WriteType(xmlWriter, item.ParentFolderId, "ParentFolderId")

                Case EWS.UnindexedFieldURIType.itemReminderDueBy
                    If (item.ReminderDueBySpecified) Then
                        EWSTypeWriter.WriteType(xmlWriter, item.ReminderDueBy, "ReminderDueBy", "", True)

                    End If

                Case EWS.UnindexedFieldURIType.itemReminderIsSet
                    If (item.ReminderIsSetSpecified) Then
                        EWSTypeWriter.WriteType(xmlWriter, EWSUtility.BoolToString(item.ReminderIsSet), "ReminderIsSet", "http://schemas.microsoft.com/exchange/services/2006/types", True)

                    End If

                Case EWS.UnindexedFieldURIType.itemReminderMinutesBeforeStart
                    ' ReminderMinutesBeforeStart has no Specified check and is written whenever it
                    ' is requested.
                    EWSTypeWriter.WriteType(xmlWriter, item.ReminderMinutesBeforeStart, "ReminderMinutesBeforeStart", "http://schemas.microsoft.com/exchange/services/2006/types", True)


                Case EWS.UnindexedFieldURIType.itemSensitivity
                    ' Enum.GetName turns the stored Sensitivity value into its member name; a
                    ' value that matches no member yields Nothing.
                    xmlWriter.WriteElementString("Sensitivity", "http://schemas.microsoft.com/exchange/services/2006/types", [Enum].GetName(GetType(SensitivityChoicesType), item.Sensitivity))

                Case EWS.UnindexedFieldURIType.itemSize
                    If (item.SizeSpecified) Then
                        EWSTypeWriter.WriteType(xmlWriter, item.Size, "Size", "http://schemas.microsoft.com/exchange/services/2006/types")

                    End If

                Case EWS.UnindexedFieldURIType.itemSubject
                    ' Subject passes through EWSUtility.EnsureValidWriterString before writing
                    ' and, unlike Preview below, is not checked for Nothing first.
                    xmlWriter.WriteElementString("Subject", "http://schemas.microsoft.com/exchange/services/2006/types", EWSUtility.EnsureValidWriterString(item.Subject))

                Case EWS.UnindexedFieldURIType.itemFlag
                    EWSTypeWriter.WriteType(xmlWriter, item.Flag)

                Case EWS.UnindexedFieldURIType.itemPreview
                    If (item.Preview IsNot Nothing) Then
                        xmlWriter.WriteElementString("Preview", "http://schemas.microsoft.com/exchange/services/2006/types", EWSUtility.EnsureValidWriterString(item.Preview))
                    End If

                Case EWS.UnindexedFieldURIType.itemCulture
                    ' Culture is always the fixed text en-US, whatever the item holds.
                    xmlWriter.WriteElementString("Culture", "http://schemas.microsoft.com/exchange/services/2006/types", "en-US")

                ' Fields from here down are recognized but not produced by this writer; each sets
                ' the result to False and writes nothing.
                Case EWS.UnindexedFieldURIType.itemIsFromMe : ret = False
                Case EWS.UnindexedFieldURIType.itemInternetMessageHeaders : ret = False
                Case EWS.UnindexedFieldURIType.itemIsAssociated : ret = False
                Case EWS.UnindexedFieldURIType.itemIsSubmitted : ret = False
                Case EWS.UnindexedFieldURIType.itemIsUnmodified : ret = False
                Case EWS.UnindexedFieldURIType.itemResponseObjects : ret = False
                Case EWS.UnindexedFieldURIType.itemReminderNextTime : ret = False
                Case EWS.UnindexedFieldURIType.itemDisplayCc : ret = False
                Case EWS.UnindexedFieldURIType.itemDisplayBcc : ret = False
                Case EWS.UnindexedFieldURIType.itemConversationId : ret = False
                Case EWS.UnindexedFieldURIType.itemUniqueBody : ret = False
                Case EWS.UnindexedFieldURIType.itemStoreEntryId : ret = False
                Case EWS.UnindexedFieldURIType.itemNormalizedBody : ret = False
                Case EWS.UnindexedFieldURIType.itemEntityExtractionResult : ret = False
                Case EWS.UnindexedFieldURIType.itemPolicyTag : ret = False
                Case EWS.UnindexedFieldURIType.itemArchiveTag : ret = False
                Case EWS.UnindexedFieldURIType.itemRetentionDate : ret = False
                Case EWS.UnindexedFieldURIType.itemPredictedActionReasons : ret = False
                Case EWS.UnindexedFieldURIType.itemRightsManagementLicenseData : ret = False
                Case EWS.UnindexedFieldURIType.itemBlockStatus : ret = False
                Case EWS.UnindexedFieldURIType.itemHasBlockedImages : ret = False
                Case EWS.UnindexedFieldURIType.itemWebClientReadFormQueryString : ret = False
                Case EWS.UnindexedFieldURIType.itemWebClientEditFormQueryString : ret = False
                Case EWS.UnindexedFieldURIType.itemTextBody : ret = False
                Case EWS.UnindexedFieldURIType.itemIconIndex : ret = False

                ' Any URI not listed above is also reported as unsupported.
                Case Else

                    ret = False
            End Select
        Catch ex As Exception

            Throw ex
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Writes one ExtendedProperty element: an ExtendedFieldURI child whose attributes identify the
    ''' property, then its value rendered according to PropertyType. The result is always True.
    ''' Failures while writing the value are caught, so the closing WriteEndElement for
    ''' ExtendedProperty still runs.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal prop As EWS.ExtendedPropertyType) As Boolean
        Dim ret As Boolean = True
        Dim sValue As String

        xmlWriter.WriteStartElement("ExtendedProperty", "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteStartElement("ExtendedFieldURI", "http://schemas.microsoft.com/exchange/services/2006/types")

        ' PropertyTag takes precedence. PropertyId is written only when there is no tag and the id
        ' is above zero, so a zero id counts as absent and the two never appear together.
        If Not String.IsNullOrEmpty(prop.ExtendedFieldURI.PropertyTag) Then
            xmlWriter.WriteAttributeString("PropertyTag", prop.ExtendedFieldURI.PropertyTag)
        ElseIf prop.ExtendedFieldURI.PropertyId > 0 Then
            xmlWriter.WriteAttributeString("PropertyId", CStr(prop.ExtendedFieldURI.PropertyId))
        End If

        ' PropertyName and PropertySetId are each added only when non-empty, independent of the
        ' tag/id choice above.
        If (Not String.IsNullOrEmpty(prop.ExtendedFieldURI.PropertyName)) Then
            xmlWriter.WriteAttributeString("PropertyName", prop.ExtendedFieldURI.PropertyName)
        End If

        If (Not String.IsNullOrEmpty(prop.ExtendedFieldURI.PropertySetId)) Then
            xmlWriter.WriteAttributeString("PropertySetId", prop.ExtendedFieldURI.PropertySetId)
        End If

        ' DistinguishedPropertySetId is written by enum member name, and only when its Specified
        ' flag is set.
        If (prop.ExtendedFieldURI.DistinguishedPropertySetIdSpecified) Then
            xmlWriter.WriteAttributeString("DistinguishedPropertySetId", [Enum].GetName(GetType(DistinguishedPropertySetType), prop.ExtendedFieldURI.DistinguishedPropertySetId))
        End If


        ' PropertyType is written unconditionally. It must come before WriteEndElement closes
        ' ExtendedFieldURI, because attributes can only follow a start tag.
        xmlWriter.WriteAttributeString("PropertyType", [Enum].GetName(GetType(MapiPropertyTypeType), prop.ExtendedFieldURI.PropertyType))
        xmlWriter.WriteEndElement()

        sValue = ""
        Try

            Select Case prop.ExtendedFieldURI.PropertyType
                Case MapiPropertyTypeType.SystemTime
                    ' SystemTime values are cast to DateTime and formatted by
                    ' EWSUtility.WriteDate; an Item that cannot be cast throws, and no Value is
                    ' written.
                    xmlWriter.WriteElementString("Value", "http://schemas.microsoft.com/exchange/services/2006/types", EWSUtility.WriteDate(CType(prop.Item, DateTime), True))

                Case MapiPropertyTypeType.Integer
                    ' Numeric text is normalized through Integer.Parse, e.g. an Item of "042"
                    ' becomes 42. Text that IsNumeric accepts but Integer.Parse rejects, such as
                    ' 3.5, throws; the outer Catch swallows it, leaving no Value element.
                    If IsNumeric(prop.Item) Then
                        sValue = CStr(Integer.Parse(CStr(prop.Item)))
                    Else
                        sValue = prop.Item.ToString()
                    End If

                    xmlWriter.WriteElementString("Value", "http://schemas.microsoft.com/exchange/services/2006/types", sValue)

                Case MapiPropertyTypeType.Boolean
                    ' Boolean.Parse ignores case, so an Item of True or "TRUE" both produce
                    ' lowercase true. Any other text throws, and no Value is written.
                    If Boolean.Parse(CStr(prop.Item)) Then
                        sValue = "true"
                    Else
                        sValue = "false"
                    End If

                    xmlWriter.WriteElementString("Value", "http://schemas.microsoft.com/exchange/services/2006/types", sValue)

                Case MapiPropertyTypeType.StringArray
                    Try
                        ' String arrays go in a Values wrapper with one Value child per entry, and
                        ' a non-array Item is written as a single Value. This branch has its own
                        ' Catch, so a failure here never reaches the outer one.
                        xmlWriter.WriteStartElement("Values", "http://schemas.microsoft.com/exchange/services/2006/types")
                        If IsArray(prop.Item) Then
                            For Each s As String In CType(prop.Item, String())

                                xmlWriter.WriteElementString("Value", "http://schemas.microsoft.com/exchange/services/2006/types", s)
                            Next
                        Else
                            xmlWriter.WriteElementString("Value", "http://schemas.microsoft.com/exchange/services/2006/types", CStr(prop.Item))
                        End If
                        xmlWriter.WriteEndElement()

                    Catch ex As Exception

                    End Try

                ' Every other property type is written as text, e.g. "a" & vbCrLf & "b" becomes
                ' "a" & vbLf & "b". A Nothing Item makes Replace throw, which the outer Catch
                ' absorbs, so no Value is written.
                Case Else
                    sValue = CType(prop.Item, String)
                    sValue = sValue.Replace(vbCrLf, vbLf)
                    xmlWriter.WriteElementString("Value", "http://schemas.microsoft.com/exchange/services/2006/types", sValue)
            End Select

        Catch ex As Exception

        End Try
        ' Sits outside the Try so that ExtendedProperty is closed even when its value could not be
        ' written.
        xmlWriter.WriteEndElement()

        Return ret
    End Function

    ''' <summary>
    ''' Writes a tasks folder: FolderId first, then the shaped common fields, then PermissionSet.
    ''' The start-tag name and the folder class passed to WriteBaseFolderFields both come from the
    ''' FolderElementType returned by GetFolderMarkupElement for this folder.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal oType As TasksFolderType, ByVal folderShape As FolderResponseShapeType)

        Dim Fields As CategorizedFieldList = ShapeFolderFields(folderShape)
        Dim fme As FolderElementType = GetFolderMarkupElement(oType)

        xmlWriter.WriteStartElement(fme.ElementName, "http://schemas.microsoft.com/exchange/services/2006/types")

        ' FolderId is written before the shaped fields whatever the shape is, so the folder
        ' element always starts with its id.
        WriteType(xmlWriter, oType.FolderId, "FolderId")

        WriteBaseFolderFields(xmlWriter, oType, Fields, fme.FolderClass)

        ' The field must be requested and the permission set must exist; a requested field with no
        ' permission set writes nothing.
        If Fields.FieldExists(UnindexedFieldURIType.folderPermissionSet) Then
            If oType.PermissionSet IsNot Nothing Then
                WriteType(xmlWriter, oType.PermissionSet)
            End If
        End If

        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Serializes the permission set with XmlSerializer, overriding the root element to
    ''' PermissionSet in the types namespace so it nests under the folder element. A new serializer
    ''' is built on each call.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal oType As PermissionSetType)
        Dim xmlSerializer As XmlSerializer
        Dim rootAttr As XmlRootAttribute

        rootAttr = New XmlRootAttribute("PermissionSet")
        rootAttr.Namespace = "http://schemas.microsoft.com/exchange/services/2006/types"

        xmlSerializer = New XmlSerializer(GetType(PermissionSetType), rootAttr)

        xmlSerializer.Serialize(xmlWriter, oType)
    End Sub

    ''' <summary>
    ''' Same as the PermissionSetType overload, for the calendar permission type under the same
    ''' PermissionSet root name.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal oType As CalendarPermissionSetType)
        Dim xmlSerializer As XmlSerializer
        Dim rootAttr As XmlRootAttribute

        rootAttr = New XmlRootAttribute("PermissionSet")
        rootAttr.Namespace = "http://schemas.microsoft.com/exchange/services/2006/types"

        xmlSerializer = New XmlSerializer(GetType(CalendarPermissionSetType), rootAttr)

        xmlSerializer.Serialize(xmlWriter, oType)
    End Sub

    ''' <summary>
    ''' Follows the same sequence as the tasks folder writer: FolderId, shaped common fields, then
    ''' PermissionSet when requested and present.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal oType As CalendarFolderType, ByVal folderShape As FolderResponseShapeType)
        Dim Fields As CategorizedFieldList = ShapeFolderFields(folderShape)
        Dim fme As FolderElementType = GetFolderMarkupElement(oType)

        xmlWriter.WriteStartElement(fme.ElementName, "http://schemas.microsoft.com/exchange/services/2006/types")

        WriteType(xmlWriter, oType.FolderId, "FolderId")

        WriteBaseFolderFields(xmlWriter, oType, Fields, fme.FolderClass)

        If Fields.FieldExists(UnindexedFieldURIType.folderPermissionSet) Then
            If oType.PermissionSet IsNot Nothing Then
                WriteType(xmlWriter, oType.PermissionSet)
            End If
        End If

        xmlWriter.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Follows the same sequence as the tasks folder writer for a contacts folder.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal oType As ContactsFolderType, ByVal folderShape As FolderResponseShapeType)
        Dim Fields As CategorizedFieldList = ShapeFolderFields(folderShape)
        Dim fme As FolderElementType = GetFolderMarkupElement(oType)
        xmlWriter.WriteStartElement(fme.ElementName, "http://schemas.microsoft.com/exchange/services/2006/types")

        WriteType(xmlWriter, oType.FolderId, "FolderId")

        WriteBaseFolderFields(xmlWriter, oType, Fields, fme.FolderClass)

        If Fields.FieldExists(UnindexedFieldURIType.folderPermissionSet) Then
            If oType.PermissionSet IsNot Nothing Then
                WriteType(xmlWriter, oType.PermissionSet)
            End If
        End If

        xmlWriter.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Writes a generic folder. Unlike the other folder writers, it adds fields to the shaped list
    ''' before writing anything, and it writes UnreadCount and PermissionSet itself after the common
    ''' fields.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As System.Xml.XmlWriter, _
                                     ByVal oType As FolderType, _
                                     ByVal folderShape As FolderResponseShapeType) As Boolean
        Dim ret As Boolean = True
        Dim Fields As CategorizedFieldList = ShapeFolderFields(folderShape)

        ' With no shape, or any base shape other than IdOnly, the three counts are ensured; only
        ' AllProperties or no shape adds EffectiveRights. Example: a base shape that is neither
        ' IdOnly nor AllProperties gets the three counts but not EffectiveRights, and IdOnly gets
        ' none of them.
        If folderShape Is Nothing OrElse folderShape.BaseShape <> DefaultShapeNamesType.IdOnly Then
            Fields.EnsureField(UnindexedFieldURIType.folderTotalCount)
            Fields.EnsureField(UnindexedFieldURIType.folderChildFolderCount)
            Fields.EnsureField(UnindexedFieldURIType.folderUnreadCount)
        End If
        If folderShape Is Nothing OrElse folderShape.BaseShape = DefaultShapeNamesType.AllProperties Then
            Fields.EnsureField(UnindexedFieldURIType.folderEffectiveRights)
        End If

        Dim fme As FolderElementType = GetFolderMarkupElement(oType)

        xmlWriter.WriteStartElement(fme.ElementName, "http://schemas.microsoft.com/exchange/services/2006/types")
        WriteType(xmlWriter, oType.FolderId, "FolderId")

        WriteBaseFolderFields(xmlWriter, oType, Fields, fme.FolderClass)

        ' WriteBaseFolderFields ignores UnreadCount and PermissionSet, so a second pass over the
        ' same list writes them here, after the common fields and extended properties.
        For Each ptuFT As PathToUnindexedFieldType In Fields.UnindexedFields
            Select Case ptuFT.FieldURI
                Case UnindexedFieldURIType.folderUnreadCount
                    If oType.UnreadCountSpecified Then
                        xmlWriter.WriteElementString("UnreadCount", "http://schemas.microsoft.com/exchange/services/2006/types", oType.UnreadCount.ToString)
                    End If
                Case UnindexedFieldURIType.folderPermissionSet
                    If oType.PermissionSet IsNot Nothing Then WriteType(xmlWriter, oType.PermissionSet)

            End Select
        Next
        xmlWriter.WriteEndElement()

        Return ret
    End Function

    ''' <summary>
    ''' Dispatches on the exact runtime type using Is. A subclass of one of these four types, or any
    ''' other BaseFolderType, falls through and writes nothing. Each branch casts so that the
    ''' matching overload is chosen.
    ''' </summary>
    Public Shared Sub WriteFolderResponse(ByVal xmlWriter As System.Xml.XmlWriter, ByVal folder As BaseFolderType, ByVal folderShape As FolderResponseShapeType)

        If folder.GetType() Is GetType(CalendarFolderType) Then
            EWSTypeWriter.WriteType(xmlWriter, CType(folder, CalendarFolderType), folderShape)

        ElseIf folder.GetType() Is GetType(ContactsFolderType) Then
            EWSTypeWriter.WriteType(xmlWriter, CType(folder, ContactsFolderType), folderShape)

        ElseIf folder.GetType() Is GetType(TasksFolderType) Then
            EWSTypeWriter.WriteType(xmlWriter, CType(folder, TasksFolderType), folderShape)

        ElseIf folder.GetType() Is GetType(FolderType) Then
            EWSTypeWriter.WriteType(xmlWriter, CType(folder, FolderType), folderShape)

        End If
    End Sub

    ''' <summary>
    ''' Returns the text unchanged, or Unknown Error when it is Nothing or empty, so MessageText is
    ''' never blank.
    ''' </summary>
    Public Shared Function GetErrorText(ByVal sIn As String) As String
        If Not String.IsNullOrEmpty(sIn) Then
            Return sIn
        Else
            Return "Unknown Error"
        End If
    End Function

    ''' <summary>
    ''' Writes the error children of a response message in the messages namespace. MessageText is
    ''' always written; ResponseCode and DescriptiveLinkKey are written only when their Specified
    ''' flags are set. No ResponseClass attribute is written.
    ''' </summary>
    Public Shared Sub WriteResponseErrorMessage(ByVal xmlWriter As System.Xml.XmlWriter, ByVal responseMessage As EWS.ResponseMessageType)

        xmlWriter.WriteElementString("MessageText", "http://schemas.microsoft.com/exchange/services/2006/messages", GetErrorText(responseMessage.MessageText))

        If responseMessage.ResponseCodeSpecified Then
            xmlWriter.WriteElementString("ResponseCode", "http://schemas.microsoft.com/exchange/services/2006/messages", responseMessage.ResponseCode.ToString())
        End If

        If responseMessage.DescriptiveLinkKeySpecified Then
            xmlWriter.WriteElementString("DescriptiveLinkKey", "http://schemas.microsoft.com/exchange/services/2006/messages", responseMessage.DescriptiveLinkKey.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Fills a response element the caller has already opened. On success it writes the
    ''' ResponseClass attribute, which must precede any child element, and then ResponseCode. On
    ''' failure it writes only the error children. The result is always True.
    ''' </summary>
    Public Shared Function WriteResponseMessageContent(ByVal xmlWriter As System.Xml.XmlWriter, ByVal oType As ResponseMessageType) As Boolean

        Dim ret As Boolean = True
        If oType.ResponseClass = EWS.ResponseClassType.Success Then
            xmlWriter.WriteAttributeString("ResponseClass", oType.ResponseClass.ToString)
            xmlWriter.WriteElementString("ResponseCode", "http://schemas.microsoft.com/exchange/services/2006/messages", oType.ResponseCode.ToString)
        Else
            EWSTypeWriter.WriteResponseErrorMessage(xmlWriter, oType)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Wraps the content in an element named by ResponseMessageElement in the messages namespace,
    ''' defaulting to ResponseMessage. The content writer's result is ignored, and True is returned.
    ''' </summary>
    Public Shared Function WriteResponseMessage(ByVal xmlWriter As System.Xml.XmlWriter, _
                                ByVal oType As ResponseMessageType, _
                                Optional ByVal ResponseMessageElement As String = "ResponseMessage") As Boolean

        Dim ret As Boolean = True
        xmlWriter.WriteStartElement(ResponseMessageElement, "http://schemas.microsoft.com/exchange/services/2006/messages")

        EWSTypeWriter.WriteResponseMessageContent(xmlWriter, oType)

        xmlWriter.WriteEndElement()

        Return ret
    End Function

    ''' <summary>
    ''' Works like WriteResponseMessage for attachment responses, with the element name defaulting
    ''' to GetAttachmentResponseMessage. Attachments are written in both outcomes, after
    ''' ResponseCode on success or after the error children otherwise, always in the messages
    ''' namespace.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal oType As AttachmentInfoResponseMessageType, Optional ByVal sElement As String = "GetAttachmentResponseMessage") As Boolean
        Dim ret As Boolean = True

        xmlWriter.WriteStartElement(sElement, "http://schemas.microsoft.com/exchange/services/2006/messages")

        If oType.ResponseClass = EWS.ResponseClassType.Success Then

            xmlWriter.WriteAttributeString("ResponseClass", oType.ResponseClass.ToString)
            xmlWriter.WriteElementString("ResponseCode", "http://schemas.microsoft.com/exchange/services/2006/messages", oType.ResponseCode.ToString)
            WriteType(xmlWriter, oType.Attachments, "http://schemas.microsoft.com/exchange/services/2006/messages")
        Else
            WriteResponseErrorMessage(xmlWriter, oType)
            WriteType(xmlWriter, oType.Attachments, "http://schemas.microsoft.com/exchange/services/2006/messages")
        End If

        xmlWriter.WriteEndElement()

        Return ret
    End Function

    ''' <summary>
    ''' Writes the seven EffectiveRights flags in a fixed order, each as text from
    ''' EWSUtility.BoolToString. A Nothing input writes nothing; the return is always True, typed as
    ''' Object.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As System.Xml.XmlWriter, ByVal oType As EffectiveRightsType) As Object
        Dim ret As Object = True
        If oType IsNot Nothing Then
            xmlWriter.WriteStartElement("EffectiveRights", "http://schemas.microsoft.com/exchange/services/2006/types")
            xmlWriter.WriteElementString("CreateAssociated", "http://schemas.microsoft.com/exchange/services/2006/types", EWSUtility.BoolToString(oType.CreateAssociated))
            xmlWriter.WriteElementString("CreateContents", "http://schemas.microsoft.com/exchange/services/2006/types", EWSUtility.BoolToString(oType.CreateContents))

            xmlWriter.WriteElementString("CreateHierarchy", "http://schemas.microsoft.com/exchange/services/2006/types", EWSUtility.BoolToString(oType.CreateHierarchy))
            xmlWriter.WriteElementString("Modify", "http://schemas.microsoft.com/exchange/services/2006/types", EWSUtility.BoolToString(oType.Modify))
            xmlWriter.WriteElementString("Delete", "http://schemas.microsoft.com/exchange/services/2006/types", EWSUtility.BoolToString(oType.Delete))
            xmlWriter.WriteElementString("Read", "http://schemas.microsoft.com/exchange/services/2006/types", EWSUtility.BoolToString(oType.Read))
            xmlWriter.WriteElementString("ViewPrivateItems", "http://schemas.microsoft.com/exchange/services/2006/types", EWSUtility.BoolToString(oType.ViewPrivateItems))

            xmlWriter.WriteEndElement()

        End If
        Return ret
    End Function

    ''' <summary>
    ''' Writes the common folder fields in the order they appear in the field list, then passes any
    ''' extended properties on with the same list. UnreadCount, PermissionSet and any other URI are
    ''' skipped here and left to the callers. Always returns True.
    ''' </summary>
    Public Shared Function WriteBaseFolderFields(ByRef xmlWriter As System.Xml.XmlWriter, _
                                        ByVal oType As BaseFolderType, _
                                        ByVal CategorizedFields As CategorizedFieldList, _
                                        ByVal sFolderClass As String) As Boolean
        Dim ret As Boolean = True
        For Each ptuFT As PathToUnindexedFieldType In CategorizedFields.UnindexedFields
            Select Case ptuFT.FieldURI
                Case UnindexedFieldURIType.folderParentFolderId
                    EWSTypeWriter.WriteType(xmlWriter, oType.ParentFolderId, "ParentFolderId")

                Case UnindexedFieldURIType.folderDisplayName
                    ' DisplayName has no Nothing or Specified check and is written whenever it is
                    ' requested.
                    xmlWriter.WriteElementString("DisplayName", "http://schemas.microsoft.com/exchange/services/2006/types", oType.DisplayName)

                Case UnindexedFieldURIType.folderFolderClass
                    ' FolderClass text comes from the caller rather than the folder object; an
                    ' empty class just omits the element.
                    If Not String.IsNullOrEmpty(sFolderClass) Then
                        xmlWriter.WriteElementString("FolderClass", "http://schemas.microsoft.com/exchange/services/2006/types", sFolderClass)
                    Else
                        'can be empty
                    End If

                Case UnindexedFieldURIType.folderTotalCount
                    If oType.TotalCountSpecified Then
                        xmlWriter.WriteElementString("TotalCount", "http://schemas.microsoft.com/exchange/services/2006/types", oType.TotalCount.ToString)
                    End If
                Case UnindexedFieldURIType.folderChildFolderCount
                    If oType.ChildFolderCountSpecified Then
                        xmlWriter.WriteElementString("ChildFolderCount", "http://schemas.microsoft.com/exchange/services/2006/types", oType.ChildFolderCount.ToString)
                    End If

                Case UnindexedFieldURIType.folderDistinguishedFolderId
                    Dim sName As String = ""

                    ' The name is written only when the Specified flag is set and Enum.GetName
                    ' finds a member. An undefined numeric value yields Nothing, so no element is
                    ' written.
                    If oType.DistinguishedFolderIdSpecified Then
                        Try
                            sName = System.Enum.GetName(GetType(DistinguishedFolderIdNameType), oType.DistinguishedFolderId)
                        Catch ex As Exception

                        End Try
                    End If
                    If Not String.IsNullOrEmpty(sName) Then
                        xmlWriter.WriteElementString("DistinguishedFolderId", "http://schemas.microsoft.com/exchange/services/2006/types", sName)
                    End If

                Case UnindexedFieldURIType.folderEffectiveRights
                    EWSTypeWriter.WriteType(xmlWriter, oType.EffectiveRights)

            End Select
        Next

        ' Extended properties are handled after the loop, so they follow all unindexed fields in
        ' the output.
        If oType.ExtendedProperty IsNot Nothing Then
            EWSTypeWriter.WriteType(xmlWriter, oType.ExtendedProperty, CategorizedFields)
        End If

        Return ret
    End Function

End Class
