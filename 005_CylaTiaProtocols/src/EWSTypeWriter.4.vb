' Turns Exchange Web Services objects into SOAP XML by writing them straight to a caller-supplied
' XmlWriter, with overloads picked by the argument's declared type. Each writer opens an element
' in the types or messages namespace, writes its attributes first, then its child elements, then
' closes it. Nested objects are handed to other overloads. Response-message writers branch on
' ResponseCode: NoError writes the payload, and any other code goes through
' WriteResponseMessageErrorDetails. Item output is driven by a CategorizedFieldList built from the
' requested response shape, and time zones are written as nested Periods, TransitionsGroups and
' Transitions.
Imports System.Web.Services
Imports System.Xml
Imports System.Xml.Serialization

Partial Public Class EWSTypeWriter

    ''' <summary>
    ''' Writes a delegate's per-folder permission levels as child elements of an element named by
    ''' the caller, in the types namespace.
    ''' </summary>
    Public Shared Sub WriteType(xmlWriter As XmlWriter, oType As EWS.DelegatePermissionsType, sElementName As String)

        ' A missing permissions object writes nothing at all, not even an empty element, so
        ' callers can pass the property through without checking it.
        If oType Is Nothing Then
            Return
        End If

        xmlWriter.WriteStartElement("t", sElementName,
            "http://schemas.microsoft.com/exchange/services/2006/types")

        ' Each of the six folder levels is written only when its Specified flag is set, so a level
        ' left at its enum default is not emitted by accident. The value is the enum member name
        ' from Enum.GetName, not its number. The six blocks run in a fixed order, so reordering
        ' them changes the order of elements in the output.
        If oType.CalendarFolderPermissionLevelSpecified Then
            xmlWriter.WriteElementString("t", "CalendarFolderPermissionLevel",
                "http://schemas.microsoft.com/exchange/services/2006/types",
                [Enum].GetName(GetType(EWS.DelegateFolderPermissionLevelType),
                    oType.CalendarFolderPermissionLevel)
                )
        End If

        If oType.TasksFolderPermissionLevelSpecified Then
            xmlWriter.WriteElementString("t", "TasksFolderPermissionLevel",
                "http://schemas.microsoft.com/exchange/services/2006/types",
                [Enum].GetName(GetType(EWS.DelegateFolderPermissionLevelType),
                    oType.TasksFolderPermissionLevel)
                )
        End If

        If oType.ContactsFolderPermissionLevelSpecified Then
            xmlWriter.WriteElementString("t", "ContactsFolderPermissionLevel",
                "http://schemas.microsoft.com/exchange/services/2006/types",
                [Enum].GetName(GetType(EWS.DelegateFolderPermissionLevelType),
                    oType.ContactsFolderPermissionLevel)
                )
        End If

        If oType.NotesFolderPermissionLevelSpecified Then
            xmlWriter.WriteElementString("t", "NotesFolderPermissionLevel",
                "http://schemas.microsoft.com/exchange/services/2006/types",
                [Enum].GetName(GetType(EWS.DelegateFolderPermissionLevelType),
                    oType.NotesFolderPermissionLevel)
                )
        End If

        If oType.JournalFolderPermissionLevelSpecified Then
            xmlWriter.WriteElementString("t", "JournalFolderPermissionLevel",
                "http://schemas.microsoft.com/exchange/services/2006/types",
                [Enum].GetName(GetType(EWS.DelegateFolderPermissionLevelType),
                    oType.JournalFolderPermissionLevel)
                )
        End If

        If oType.InboxFolderPermissionLevelSpecified Then
            xmlWriter.WriteElementString("t", "InboxFolderPermissionLevel",
                "http://schemas.microsoft.com/exchange/services/2006/types",
                [Enum].GetName(GetType(EWS.DelegateFolderPermissionLevelType),
                    oType.InboxFolderPermissionLevel)
                )
        End If

        xmlWriter.WriteEndElement()
        Return
    End Sub

    ''' <summary>
    ''' Writes one delegate user in the messages namespace as UserId,
    ''' ReceiveCopiesOfMeetingMessages, DelegatePermissions and ViewPrivateItems, in that order.
    ''' </summary>
    Public Shared Sub WriteType(xmlWriter As XmlWriter, oType As EWS.DelegateUserType, sElementName As String)
        ' A Nothing user produces no element, which lets the response writer below pass
        ' DelegateUser through unchecked.
        If oType Is Nothing Then Exit Sub

        xmlWriter.WriteStartElement("m", sElementName, "http://schemas.microsoft.com/exchange/services/2006/messages")
        ' UserId is always passed on; its own overload decides what to write.
        WriteType(xmlWriter, oType.UserId, "UserId")

        If oType.ReceiveCopiesOfMeetingMessagesSpecified Then
            ' The boolean is turned into text by EWSUtility.BoolToString and written through the
            ' overload that takes a value, element name, namespace and flag. It is written only
            ' when the Specified flag is set.
            WriteType(xmlWriter, EWSUtility.BoolToString(oType.ReceiveCopiesOfMeetingMessages),
                "ReceiveCopiesOfMeetingMessages",
                 "http://schemas.microsoft.com/exchange/services/2006/types", True)
        End If

        ' Passing Nothing here is harmless, because the permissions overload returns before
        ' writing.
        WriteType(xmlWriter, oType.DelegatePermissions, "DelegatePermissions")

        If oType.ViewPrivateItemsSpecified Then
            WriteType(xmlWriter, EWSUtility.BoolToString(oType.ViewPrivateItems),
                "ViewPrivateItems",
                "http://schemas.microsoft.com/exchange/services/2006/types", True)
        End If

        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes a delegate-user response message. A success code writes the payload, and any other
    ''' code writes error details instead.
    ''' </summary>
    Public Shared Sub WriteType(xmlWriter As XmlWriter, oType As EWS.DelegateUserResponseMessageType,
        sElementName As String)
        xmlWriter.WriteStartElement("m", sElementName, "http://schemas.microsoft.com/exchange/services/2006/messages")

        ' The ResponseClass attribute has to be written right after WriteStartElement, before any
        ' child element, so both branches write it first. The error branch does this inside
        ' WriteResponseMessageErrorDetails.
        If oType.ResponseCode = EWS.ResponseCodeType.NoError Then
            xmlWriter.WriteAttributeString("ResponseClass", oType.ResponseClass.ToString)
            xmlWriter.WriteElementString("m", "ResponseCode",
                "http://schemas.microsoft.com/exchange/services/2006/messages", oType.ResponseCode.ToString)

            ' No DelegateUser element is written when the user is Nothing, because the user
            ' overload exits early.
            WriteType(xmlWriter, oType.DelegateUser, "DelegateUser")
        Else
            WriteResponseMessageErrorDetails(xmlWriter, oType)
        End If

        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes a delete-attachment response. On success the root item's id and change key go on an
    ''' RootItemId child element.
    ''' </summary>
    Public Shared Sub WriteType(xmlWriter As XmlWriter, oType As EWS.DeleteAttachmentResponseMessageType,
        sElementName As String)
        xmlWriter.WriteStartElement("m", sElementName, "http://schemas.microsoft.com/exchange/services/2006/messages")

        If oType.ResponseCode = EWS.ResponseCodeType.NoError Then
            xmlWriter.WriteAttributeString("ResponseClass", oType.ResponseClass.ToString)
            xmlWriter.WriteElementString("m", "ResponseCode",
                "http://schemas.microsoft.com/exchange/services/2006/messages", oType.ResponseCode.ToString)

            ' RootItemId is read without a check, so a success response must carry it. Both values
            ' become attributes, and one attribute shares the element's name.
            xmlWriter.WriteStartElement("m", "RootItemId", "http://schemas.microsoft.com/exchange/services/2006/messages")
            xmlWriter.WriteAttributeString("RootItemId", oType.RootItemId.RootItemId)
            xmlWriter.WriteAttributeString("RootItemChangeKey", oType.RootItemId.RootItemChangeKey)
            xmlWriter.WriteEndElement()

        Else
            WriteResponseMessageErrorDetails(xmlWriter, oType)
        End If

        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' This response type is not written by hand. It goes to CachedSerialiser together with its
    ''' runtime type and the types namespace.
    ''' </summary>
    Public Shared Sub WriteType(xmlWriter As XmlWriter, oObject As EWS.ExpandDLResponseMessageType,
        sElementName As String)
        CachedSerialiser.WriteType(xmlWriter, oObject, GetType(EWS.ExpandDLResponseMessageType), sElementName,
            "http://schemas.microsoft.com/exchange/services/2006/types")
    End Sub

    ''' <summary>
    ''' Writes an item-info response. On success it writes ResponseClass and ResponseCode, then the
    ''' items under an Items wrapper.
    ''' </summary>
    Public Shared Sub WriteType(xmlWriter As XmlWriter, oType As EWS.ItemInfoResponseMessageType, sElementName As String)
        xmlWriter.WriteStartElement("m", sElementName, "http://schemas.microsoft.com/exchange/services/2006/messages")

        If oType.ResponseCode = EWS.ResponseCodeType.NoError Then
            xmlWriter.WriteAttributeString("ResponseClass", oType.ResponseClass.ToString)
            xmlWriter.WriteElementString("m", "ResponseCode",
                "http://schemas.microsoft.com/exchange/services/2006/messages", oType.ResponseCode.ToString)

            ' The Items wrapper is opened only when an item array exists. The array itself is
            ' written by the collection overload on the next line.
            If Not oType.Items Is Nothing Then
                xmlWriter.WriteStartElement("m", "Items", "http://schemas.microsoft.com/exchange/services/2006/messages")
            End If

            WriteType(xmlWriter, oType.Items)

            ' Closes the Items wrapper opened above.
            xmlWriter.WriteEndElement()
        Else
            WriteResponseMessageErrorDetails(xmlWriter, oType)
        End If
        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Maps an item's exact runtime type to an element name, or returns sDefault. The item must not
    ''' be Nothing, since GetType is called on it.
    ''' </summary>
    Public Shared Function GetElementNameByObjectType(item As EWS.ItemType, Optional sDefault As String = "Message") As String
        Dim sReturn As String

        ' The Is comparison matches only the exact type. A subclass of a listed type that is not
        ' itself listed falls through to sDefault ("Message" unless the caller passes another
        ' value).
        If item.GetType() Is GetType(EWS.CalendarItemType) Then
            sReturn = "CalendarItem"
        ElseIf item.GetType() Is GetType(EWS.ContactItemType) Then
            sReturn = "ConctactItem"
        ElseIf item.GetType() Is GetType(EWS.TaskType) Then
            sReturn = "Task"
        ElseIf item.GetType() Is GetType(EWS.MessageType) Then
            sReturn = "Message"
        ElseIf item.GetType() Is GetType(EWS.DeclineItemType) Then
            sReturn = "DeclineItem"
        ElseIf item.GetType() Is GetType(EWS.AcceptItemType) Then
            sReturn = "AcceptItem"
        ElseIf item.GetType() Is GetType(EWS.ForwardItemType) Then
            sReturn = "ForwardItem"
        ElseIf item.GetType() Is GetType(EWS.RemoveItemType) Then
            sReturn = "RemoveItem"
        ElseIf item.GetType() Is GetType(EWS.MeetingCancellationMessageType) Then
            sReturn = "MeetingCancellationMessage"
        ElseIf item.GetType() Is GetType(EWS.MeetingRequestMessageType) Then
            sReturn = "MeetingRequestMessage"
        ElseIf item.GetType() Is GetType(EWS.MeetingResponseMessageType) Then
            sReturn = "MeetingResponseMessage"
        ElseIf item.GetType() Is GetType(EWS.DistributionListType) Then
            sReturn = "DistributionList"
        Else
            sReturn = sDefault
        End If

        Return sReturn
    End Function

    ''' <summary>
    ''' Maps an item's ItemClass string to an element name, or returns sDefault. The return type is
    ''' Object, but every branch yields a String.
    ''' </summary>
    Public Shared Function GetElementNameFromItemClass(ItemClass As String, Optional sDefault As String = "Message") As Object
        Dim oReturn As Object

        If Not String.IsNullOrEmpty(ItemClass) Then
            ' Matching is case-insensitive through ToLowerInvariant, but otherwise exact:
            ' "IPM.Schedule.Meeting.Resp.Tent" gives "MeetingResponse", while a class not listed
            ' verbatim, such as "IPM.Note.Custom", gets sDefault.
            Select Case ItemClass.ToLowerInvariant()
                Case "ipm.contact"
                    oReturn = "Contact"
                Case "ipm.appointment", "ipm.appointment.occurrence", "ipm.ole.class.{00061055-0000-0000-c000-000000000046}"
                    oReturn = "CalendarItem"
                Case "ipm.schedule.meeting.request"
                    oReturn = "MeetingRequest"
                Case "ipm.schedule.meeting.resp.pos", "ipm.schedule.meeting.resp.neg", "ipm.schedule.meeting.resp.tent"
                    oReturn = "MeetingResponse"
                Case "ipm.schedule.meeting.resp"
                    oReturn = "MeetingResponse"
                Case "ipm.task"
                    oReturn = "Task"
                Case "ipm.message", "ipm.note"
                    oReturn = "Message"
                Case "ipm.note.mobile.sms"
                    oReturn = "Message"
                Case "ipm.distlist"
                    oReturn = "DistributionList"
                Case Else
                    oReturn = sDefault
            End Select
        Else
            ' A Nothing or empty ItemClass also yields sDefault.
            oReturn = sDefault
        End If

        Return oReturn
    End Function

    ''' <summary>
    ''' Requests ItemId, Subject, FileAs and DisplayName. The item writer calls this for a Default
    ''' shape when the class maps to DistributionList.
    ''' </summary>
    Public Shared Sub EnsureDefaultDistributionListFields(CategorizedFields As CategorizedFieldList)
        CategorizedFields.EnsureField(EWS.UnindexedFieldURIType.itemItemId)
        CategorizedFields.EnsureField(EWS.UnindexedFieldURIType.itemSubject)
        CategorizedFields.EnsureField(EWS.UnindexedFieldURIType.contactsFileAs)
        CategorizedFields.EnsureField(EWS.UnindexedFieldURIType.contactsDisplayName)
    End Sub

    ''' <summary>
    ''' Requests the fields written for a Default-shape item whose class maps to Contact. The calls
    ''' run in this order, though the output order comes from the field list.
    ''' </summary>
    Public Shared Sub EnsureDefaultContactFields(CategorizedFields As CategorizedFieldList)
        CategorizedFields.EnsureField(EWS.UnindexedFieldURIType.calendarCalendarItemType)
        CategorizedFields.EnsureField(EWS.UnindexedFieldURIType.contactsCompanyName)
        CategorizedFields.EnsureField(EWS.UnindexedFieldURIType.contactsCompleteName)
        CategorizedFields.EnsureField(EWS.UnindexedFieldURIType.contactsEmailAddresses)
        CategorizedFields.EnsureField(EWS.UnindexedFieldURIType.contactsFileAs)
        CategorizedFields.EnsureField(EWS.UnindexedFieldURIType.itemHasAttachments)
        CategorizedFields.EnsureField(EWS.UnindexedFieldURIType.contactsImAddresses)
        CategorizedFields.EnsureField(EWS.UnindexedFieldURIType.itemItemId)
        CategorizedFields.EnsureField(EWS.UnindexedFieldURIType.contactsPhoneNumbers)
        CategorizedFields.EnsureField(EWS.UnindexedFieldURIType.contactsPhysicalAddresses)
    End Sub

    ''' <summary>
    ''' Writes one item with the fields chosen by the response shape. It returns True on every path
    ''' that completes.
    ''' </summary>
    Public Shared Function WriteType(xmlWriter As XmlWriter, item As EWS.ItemType, itemShape As EWS.ItemResponseShapeType) As Boolean
        Dim bReturn As Boolean = True

        Dim CategorizedFields As New CategorizedFieldList()

        ' ItemId is requested before the shape is examined, so an IdOnly shape still writes the
        ' item's id.
        CategorizedFields.EnsureField(EWS.UnindexedFieldURIType.itemItemId)
        ' Any AdditionalProperties the caller asked for are added on top of whatever the base
        ' shape adds below.
        CategorizedFields.LoadFromBase(itemShape.AdditionalProperties)

        Dim sElementName As String
        ' The element name comes from ItemClass, not from the object's type. An item with class
        ' "IPM.Appointment" is written as CalendarItem, and an empty class gives "Message".
        sElementName = GetElementNameFromItemClass(item.ItemClass)

        ' AllProperties adds five field groups: item, message, meeting, calendar and distribution
        ' list. Default picks a group by element name. IdOnly adds nothing more, and any other
        ' shape adds only Subject.
        If itemShape.BaseShape = EWS.DefaultShapeNamesType.AllProperties Then
            CategorizedFields.AddAllItemFields()
            CategorizedFields.AddAllMessageFields()
            CategorizedFields.AddAllMeetingFields()
            CategorizedFields.AddAllCalendarFields()
            CategorizedFields.AddAllDistListFields()
        ElseIf itemShape.BaseShape = EWS.DefaultShapeNamesType.Default Then
            ' Names without their own defaults here, such as "meetingrequest" and
            ' "meetingresponse", fall to Case Else and get Subject only.
            Select Case sElementName.ToLowerInvariant()
                Case "calendaritem"
                    EnsureDefaultCalendarFields(CategorizedFields)
                Case "contact"
                    EnsureDefaultContactFields(CategorizedFields)
                Case "message"
                    EnsureDefaultMessageFields(CategorizedFields)
                Case "task"
                    EnsureDefaultTaskFields(CategorizedFields)
                Case "distributionlist"
                    EnsureDefaultDistributionListFields(CategorizedFields)
                Case Else
                    CategorizedFields.EnsureField(EWS.UnindexedFieldURIType.itemSubject)
            End Select
        ElseIf itemShape.BaseShape <> EWS.DefaultShapeNamesType.IdOnly Then
            CategorizedFields.EnsureField(EWS.UnindexedFieldURIType.itemSubject)
        End If


        ' No prefix is passed, so the writer uses whichever prefix is already bound to the types
        ' namespace, or declares the namespace itself.
        xmlWriter.WriteStartElement(sElementName, "http://schemas.microsoft.com/exchange/services/2006/types")

        Dim oUnindexedField As EWS.PathToUnindexedFieldType


        ' Each non-Nothing field path is written by the overload taking the item and the path. The
        ' output follows the order GetFieldURIList returns.
        For Each oUnindexedField In CategorizedFields.GetFieldURIList()
            If Not oUnindexedField Is Nothing Then
                'Write Unindexed Type
                WriteType(xmlWriter, item, oUnindexedField)
            End If
        Next

        'Extended Fields
        If Not CategorizedFields.ExtendedFields Is Nothing AndAlso CategorizedFields.ExtendedFields.Count > 0 Then
            ' When any extended field was requested, the item's whole ExtendedProperty collection
            ' is handed to its writer, not only the requested entries.
            WriteType(xmlWriter, item.ExtendedProperty)
        End If

        xmlWriter.WriteEndElement()
        Return bReturn
    End Function

    ''' <summary>
    ''' Writes a folder id by its exact runtime type, as DistinguishedFolderId or FolderId. Any
    ''' other subclass writes nothing, and the result is still True. The id must not be Nothing.
    ''' </summary>
    Public Shared Function WriteBaseType(ByRef xmlWriter As XmlWriter, oType As EWS.BaseFolderIdType) As Boolean
        Dim bReturn As Boolean = True

        If oType.GetType() Is GetType(EWS.DistinguishedFolderIdType) Then
            Dim oFolderId As EWS.DistinguishedFolderIdType = CType(oType, EWS.DistinguishedFolderIdType)
            WriteType(xmlWriter, oFolderId, "DistinguishedFolderId")
        ElseIf oType.GetType() Is GetType(EWS.FolderIdType) Then
            Dim oFolderId As EWS.FolderIdType = CType(oType, EWS.FolderIdType)
            WriteType(xmlWriter, oFolderId, "FolderId")
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Writes a distinguished folder id. The Id attribute is the enum member name, and ChangeKey is
    ''' added only when non-empty. The Mailbox child follows both attributes, because attributes
    ''' cannot be added after a child element.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As XmlWriter, oType As EWS.DistinguishedFolderIdType,
        Optional sElementName As String = "DistinguishedFolderId") As Boolean
        Dim bReturn As Boolean = True

        xmlWriter.WriteStartElement("t", sElementName, "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteAttributeString("Id", [Enum].GetName(GetType(EWS.DistinguishedFolderIdNameType), oType.Id))

        If Not String.IsNullOrEmpty(oType.ChangeKey) Then
            xmlWriter.WriteAttributeString("ChangeKey", oType.ChangeKey)
        End If

        WriteType(xmlWriter, oType.Mailbox)

        xmlWriter.WriteEndElement()

        Return bReturn
    End Function

    ''' <summary>
    ''' Writes a folder id with Id and an optional ChangeKey. This is the one overload here that
    ''' reports False, and it does so when given Nothing, writing nothing.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As XmlWriter, oType As EWS.FolderIdType, Optional sElementName As String = "FolderId") As Boolean
        Dim bReturn As Boolean = True

        If Not oType Is Nothing Then
            xmlWriter.WriteStartElement("t", sElementName, "http://schemas.microsoft.com/exchange/services/2006/types")
            xmlWriter.WriteAttributeString("Id", oType.Id)
            If Not String.IsNullOrEmpty(oType.ChangeKey) Then
                xmlWriter.WriteAttributeString("ChangeKey", oType.ChangeKey)
            End If

            xmlWriter.WriteEndElement()
        Else
            bReturn = False
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Writes the error part of a response message. It must be called right after the response
    ''' element is opened, because its first write is an attribute.
    ''' </summary>
    Public Shared Sub WriteResponseMessageErrorDetails(xmlWriter As XmlWriter, oType As EWS.ResponseMessageType)
        xmlWriter.WriteAttributeString("ResponseClass", oType.ResponseClass.ToString)
        ' This changes the caller's object: a NoError message with no text gets "No Error" stored
        ' in MessageText before being written.
        If oType.ResponseCode = EWS.ResponseCodeType.NoError AndAlso
            String.IsNullOrEmpty(oType.MessageText) Then oType.MessageText = "No Error"

        ' MessageText is always written, after passing through GetErrorText. ResponseCode is
        ' written only when its Specified flag is set, while the success paths above always write
        ' it.
        xmlWriter.WriteElementString("m", "MessageText",
            "http://schemas.microsoft.com/exchange/services/2006/messages", GetErrorText(oType.MessageText))

        If oType.ResponseCodeSpecified Then
            xmlWriter.WriteElementString("m", "ResponseCode",
                "http://schemas.microsoft.com/exchange/services/2006/messages", oType.ResponseCode.ToString)
        End If
        If oType.DescriptiveLinkKeySpecified Then
            xmlWriter.WriteElementString("m", "DescriptiveLinkKey",
                "http://schemas.microsoft.com/exchange/services/2006/messages", oType.DescriptiveLinkKey.ToString)
        End If

        'Add in SyncState empty node for invalid sync state error response
        If oType.ResponseCode = EWS.ResponseCodeType.ErrorInvalidSyncStateData Then
            ' An empty string value writes the SyncState element with no content.
            xmlWriter.WriteElementString("m", "SyncState", "http://schemas.microsoft.com/exchange/services/2006/messages",
                "")
        End If
    End Sub

    ''' <summary>
    ''' Writes only the deleted folder's FolderId, with no wrapper element of its own, so the caller
    ''' must already have opened the enclosing element. It returns True even when the FolderId
    ''' writer returns False.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As XmlWriter, oType As EWS.SyncFolderHierarchyDeleteType) As Boolean
        Dim bReturn As Boolean = True

        WriteType(xmlWriter, oType.FolderId, "FolderId")

        Return bReturn
    End Function

    ''' <summary>
    ''' Writes the Body element. It always returns True, and it writes an element even when no body
    ''' is given.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As XmlWriter, oType As EWS.BodyType) As Boolean
        Dim bReturn As Boolean = True

        If Not oType Is Nothing Then
            xmlWriter.WriteStartElement("t", "Body", "http://schemas.microsoft.com/exchange/services/2006/types")

            ' Only HTML and Text produce a BodyType attribute. Any other enum value leaves the
            ' attribute off.
            Select Case oType.bodyType1
                Case EWS.BodyTypeType.HTML
                    xmlWriter.WriteAttributeString("BodyType", "HTML")
                Case EWS.BodyTypeType.Text
                    xmlWriter.WriteAttributeString("BodyType", "Text")
            End Select
            If oType.IsTruncatedSpecified Then
                ' IIf gives the lowercase "true" or "false" that XML booleans use, rather than
                ' Boolean.ToString's "True" or "False".
                xmlWriter.WriteAttributeString("IsTruncated", IIf(oType.IsTruncated, "true", "false"))
            End If

            ' WriteString escapes markup, so an HTML body goes out as text, with "<p>" written as
            ' "&lt;p&gt;".
            xmlWriter.WriteString(oType.Value)
            xmlWriter.WriteEndElement()
        Else
            ' A missing body still produces an empty Body element marked as Text, so the element
            ' is never left out of the output.
            xmlWriter.WriteStartElement("t", "Body", "http://schemas.microsoft.com/exchange/services/2006/types")
            xmlWriter.WriteAttributeString("BodyType", "Text")
            xmlWriter.WriteEndElement()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes one Period with Bias, Name and Id attributes. There is no Nothing check, so callers
    ''' must skip empty entries, as the array overload does.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As XmlWriter, oType As EWS.PeriodType) As Boolean
        Dim bReturn As Boolean = True

        xmlWriter.WriteStartElement("t", "Period", "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteAttributeString("Bias", oType.Bias)
        xmlWriter.WriteAttributeString("Name", oType.Name)
        xmlWriter.WriteAttributeString("Id", oType.Id)
        xmlWriter.WriteEndElement()
        Return True
    End Function

    ''' <summary>
    ''' Writes a Periods wrapper around each non-Nothing period. A Nothing array writes nothing,
    ''' while an empty array writes an empty Periods element.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As XmlWriter, oType As EWS.PeriodType()) As Boolean
        Dim bReturn As Boolean = True

        If Not oType Is Nothing Then
            xmlWriter.WriteStartElement("t", "Periods", "http://schemas.microsoft.com/exchange/services/2006/types")

            Dim oPeriodType As EWS.PeriodType
            For Each oPeriodType In oType
                If Not oPeriodType Is Nothing Then
                    WriteType(xmlWriter, oPeriodType)
                End If
            Next
            xmlWriter.WriteEndElement()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes an absolute transition: a To element with the Kind member name as an attribute and
    ''' the target as text, then the DateTime written by WriteFloatingDate.
    ''' </summary>
    Public Shared Function WriteAbsoluteDateTransitionType(ByRef xmlWriter As XmlWriter, oType As EWS.AbsoluteDateTransitionType) As Boolean
        Dim bReturn As Boolean = True
        xmlWriter.WriteStartElement("t", "AbsoluteDateTransition", "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteStartElement("t", "To", "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteAttributeString("Kind", oType.[To].Kind.ToString())
        xmlWriter.WriteString(oType.[To].Value)
        xmlWriter.WriteEndElement()
        WriteFloatingDate(xmlWriter, oType.DateTime, "DateTime")
        xmlWriter.WriteEndElement()
        Return bReturn
    End Function

    ''' <summary>
    ''' Writes a plain Transition, which carries only its To element.
    ''' </summary>
    Public Shared Function WriteBaseType(ByRef xmlWriter As XmlWriter, oType As EWS.TransitionType) As Boolean
        Dim bReturn As Boolean = True
        xmlWriter.WriteStartElement("t", "Transition", "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteStartElement("t", "To", "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteAttributeString("Kind", oType.[To].Kind.ToString())
        xmlWriter.WriteString(oType.[To].Value)
        xmlWriter.WriteEndElement()

        xmlWriter.WriteEndElement()
        Return bReturn
    End Function

    ''' <summary>
    ''' Writes a recurring-day transition: To, then TimeOffset, Month, DayOfWeek (as the enum name)
    ''' and Occurrence. These children are written without a prefix, so the writer resolves one from
    ''' the types namespace binding.
    ''' </summary>
    Public Shared Function WriteRecurringDayTransitionType(ByRef xmlWriter As XmlWriter, oType As EWS.RecurringDayTransitionType) As Boolean
        Dim bReturn As Boolean = True
        xmlWriter.WriteStartElement("t", "RecurringDayTransition", "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteStartElement("t", "To", "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteAttributeString("Kind", oType.[To].Kind.ToString())
        xmlWriter.WriteString(oType.[To].Value)
        xmlWriter.WriteEndElement()

        xmlWriter.WriteElementString("TimeOffset", "http://schemas.microsoft.com/exchange/services/2006/types", oType.TimeOffset)
        xmlWriter.WriteElementString("Month", "http://schemas.microsoft.com/exchange/services/2006/types", oType.Month)
        xmlWriter.WriteElementString("DayOfWeek", "http://schemas.microsoft.com/exchange/services/2006/types", oType.DayOfWeek.ToString())
        xmlWriter.WriteElementString("Occurrence", "http://schemas.microsoft.com/exchange/services/2006/types", oType.Occurrence)

        xmlWriter.WriteEndElement()
        Return bReturn
    End Function

    ''' <summary>
    ''' Writes a recurring-date transition under the element name RecurringDateTransitionType. Its
    ''' Kind attribute is the integer from CInt, while the day and absolute writers use the member
    ''' name.
    ''' </summary>
    Public Shared Function WriteRecurringDateTransitionType(ByRef xmlWriter As XmlWriter, oType As EWS.RecurringDateTransitionType) As Boolean
        Dim bReturn As Boolean = True
        xmlWriter.WriteStartElement("t", "RecurringDateTransitionType", "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteStartElement("t", "To", "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteAttributeString("Kind", CInt(oType.[To].Kind))
        xmlWriter.WriteString(oType.[To].Value)
        xmlWriter.WriteEndElement()
        xmlWriter.WriteElementString("TimeOffset", "http://schemas.microsoft.com/exchange/services/2006/types", oType.TimeOffset)
        xmlWriter.WriteElementString("Month", "http://schemas.microsoft.com/exchange/services/2006/types", oType.Month)
        xmlWriter.WriteElementString("Day", "http://schemas.microsoft.com/exchange/services/2006/types", oType.Day)

        xmlWriter.WriteEndElement()
        Return bReturn
    End Function

    ''' <summary>
    ''' Writes one transition list under the caller's element name. The Id attribute is added only
    ''' when it is non-empty.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As XmlWriter, oType As EWS.ArrayOfTransitionsType,
        sElementName As String) As Boolean
        Dim bReturn As Boolean = True

        If Not oType Is Nothing Then
            xmlWriter.WriteStartElement("t", sElementName, "http://schemas.microsoft.com/exchange/services/2006/types")
            If Not String.IsNullOrEmpty(oType.Id) Then
                xmlWriter.WriteAttributeString("Id", oType.Id)
            End If

            'Write Type
            '<t:Transitions><t:RecurringDayTransition>
            '                   <t:To Kind="Period">ARE-TimeZone-11-A</t:To>
            '                   <t:TimeOffset>PT0H0M0.0S</t:TimeOffset>
            '                   <t:Month>10</t:Month>
            '                   <t:DayOfWeek>Sunday</t:DayOfWeek>
            '                   <t:Occurrence>5</t:Occurrence>
            '               </t:RecurringDayTransition>
            '               <t:AbsoluteDateTransition>
            '                   <t:To Kind="Group">AGQ</t:To>
            '                   <t:DateTime>1960-04-30T22:45:00</t:DateTime>
            '               </t:AbsoluteDateTransition>
            '</t:Transitions>

            Dim oTransitionType As EWS.TransitionType
            ' Each entry is sent by its exact runtime type to the matching writer, and list order
            ' is kept. An entry whose type matches none of the four branches is skipped.
            For Each oTransitionType In oType.Items
                If oTransitionType.GetType() Is GetType(EWS.RecurringDayTransitionType) Then
                    WriteRecurringDayTransitionType(xmlWriter, CType(oTransitionType, EWS.RecurringDayTransitionType))
                ElseIf oTransitionType.GetType() Is GetType(EWS.RecurringDateTransitionType) Then
                    WriteRecurringDateTransitionType(xmlWriter, CType(oTransitionType, EWS.RecurringDateTransitionType))
                ElseIf oTransitionType.GetType() Is GetType(EWS.AbsoluteDateTransitionType) Then
                    WriteAbsoluteDateTransitionType(xmlWriter, CType(oTransitionType, EWS.AbsoluteDateTransitionType))
                ElseIf oTransitionType.GetType() Is GetType(EWS.TransitionType) Then
                    WriteBaseType(xmlWriter, oTransitionType)
                End If
            Next


            xmlWriter.WriteEndElement()
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Writes a TransitionsGroups wrapper holding one TransitionsGroup per entry. A Nothing entry
    ''' writes nothing, because the single-list overload checks for Nothing.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As XmlWriter, oType As EWS.ArrayOfTransitionsType()) As Boolean
        Dim bReturn As Boolean = True

        If Not oType Is Nothing Then
            xmlWriter.WriteStartElement("t", "TransitionsGroups", "http://schemas.microsoft.com/exchange/services/2006/types")

            Dim oAOTT As EWS.ArrayOfTransitionsType
            For Each oAOTT In oType
                WriteType(xmlWriter, oAOTT, "TransitionsGroup")
            Next

            xmlWriter.WriteEndElement()
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Writes a time zone definition under the element name sLabel, with Name and Id attributes,
    ''' followed by Periods, TransitionsGroups and Transitions in that order. Each part that is
    ''' Nothing is left out, and the result is always True.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As XmlWriter, oType As EWS.TimeZoneDefinitionType, sLabel As String) As Boolean
        Dim bReturn As Boolean = True

        If Not oType Is Nothing Then
            xmlWriter.WriteStartElement("t", sLabel, "http://schemas.microsoft.com/exchange/services/2006/types")
            xmlWriter.WriteAttributeString("Name", oType.Name)
            xmlWriter.WriteAttributeString("Id", oType.Id)

            WriteType(xmlWriter, oType.Periods)

            WriteType(xmlWriter, oType.TransitionsGroups)

            WriteType(xmlWriter, oType.Transitions, "Transitions")

            xmlWriter.WriteEndElement()
        End If
        Return True
    End Function

End Class
