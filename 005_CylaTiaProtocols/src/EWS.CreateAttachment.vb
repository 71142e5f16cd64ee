' Handles an EWS CreateAttachment SOAP call. ParseRequest fills Request from the method node's
' children, Execute adds each supplied attachment to the parent item and builds Response, and
' WriteResponse writes Response inside the SOAP envelope. The calls must run in that order,
' because each reads the field the one before it set. The parent item's store message class picks
' the branch: emails and contacts put every attachment into one shared response message, calendar
' items get one message per attachment, and groups and other classes are rejected. Failures in
' parsing the id, access, opening the folder or finding the item go through
' FailAllResponseMessages.
Imports CylaTia.Administration
Imports CylaTia.Protocols.EWS
Imports System.Xml

Public Class CreateAttachmentRequestProcessor
    Inherits SOAPRequestProcessor

    ''' <summary>
    ''' Filled by ParseRequest and read by Execute. Response is built by Execute and read by
    ''' WriteResult.
    ''' </summary>
    Public Request As CreateAttachmentType = Nothing
    Public Response As CreateAttachmentResponseType = Nothing

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.new(oSOAPRequest)
    End Sub

    Public Overrides Function ParseRequest() As Boolean
        Dim bResult As Boolean = True
        Dim Element As XmlElement

        Request = New CreateAttachmentType

        ' Only the ParentItemId and Attachments children are read, with names compared
        ' case-insensitively. Other elements are ignored without warning, and an absent element
        ' leaves its Request member as the new CreateAttachmentType left it.
        For Each Element In oRequest.xMethodNode.ChildNodes
            Select Case Element.LocalName.ToLower
                Case "parentitemid" : TypeParser.Parse(Element, Request.ParentItemId, oRequest.nm)
                Case "attachments" : TypeParser.Parse(Element, Request.Attachments, oRequest.nm)
            End Select
        Next

        Return bResult
    End Function

    ''' <summary>
    ''' Appends one error message carrying Code to ResponseMessages and one element-name tag to
    ''' ResponseMessageState. The two lists stay index-aligned because Execute copies them into
    ''' Items and ItemsElementName.
    ''' </summary>
    Sub FailAllResponseMessages(ByVal ResposneCount As Integer, ByVal ResponseMessages As List(Of ResponseMessageType), ByVal ResponseMessageState As List(Of ItemsChoiceType4), ByVal Code As ResponseCodeType)
        Dim oResponseMessage As New AttachmentInfoResponseMessageType

        EWSUtility.SetErrorResponseMessage(oResponseMessage, Code, Nothing)
        ResponseMessages.Add(oResponseMessage)
        ResponseMessageState.Add(ItemsChoiceType4.DeleteItemResponseMessage)
    End Sub

    Public Overrides Function Execute() As Boolean
        Dim bResult As Boolean = True

        Response = New CreateAttachmentResponseType
        ' Each entry in ResponseMessages is paired with the entry at the same index in
        ' ResponseMessageState, which names its XML element, so every branch below adds to both
        ' lists together.
        Dim ResponseMessages As New List(Of ResponseMessageType)()
        Dim ResponseMessageState As New List(Of ItemsChoiceType4)()

        Dim oParentItem = New ItemPathDetailsType
        ' Parse splits the ParentItemId into the postoffice, mailbox, relative folder and file
        ' name used below. If it fails, the store is never touched and a single ErrorItemNotFound
        ' message is returned.
        If oParentItem.Parse(Request.ParentItemId) Then
            Dim UserAccess = New CylaTiaUtility.ResourceUserAccess(oRequest.User)
            ' ValidateAccess works out the user's rights on the parent item. HasAccess("F") then
            ' gates every store operation, and a user without it gets ErrorAccessDenied.
            UserAccess.ValidateAccess(oParentItem, True)

            If UserAccess.HasAccess("F") Then
                ' The postoffice is replaced with this processor's own before StoreItem is pointed
                ' at it.
                oParentItem.Postoffice = GetPostoffice()

                With New StoreItem
                    .Postoffice = oParentItem.Postoffice
                    .Mailbox = oParentItem.Mailbox
                    .Folder = oParentItem.RelativePath

                    ' The class comes from the item path, defaulting to 0. A file name ending in
                    ' ".grp", in any letter case, forces 54, so "Team.GRP" reaches the Group
                    ' branch whatever the path lookup returned.
                    .MessageClass = EWSUtility.GetStoreClassFromItemPath(oParentItem, 0)
                    If Not String.IsNullOrEmpty(oParentItem.FileName) Then
                        If oParentItem.FileName.ToLowerInvariant.EndsWith(".grp") Then
                            .MessageClass = 54
                        End If
                    End If


                    ' The item is only touched when OpenFolder returns a positive value and
                    ' SelectItem returns exactly 1. CloseFolder still runs after every branch,
                    ' including when OpenFolder failed.
                    If .OpenFolder(1) > 0 Then
                        If .SelectItem(oParentItem.FileName) = 1 Then
                            Select Case .MessageClass
                                Case 0
                                    'Email
                                    Dim ResponseMessage As AttachmentInfoResponseMessageType
                                    Dim Attachments As List(Of AttachmentType)
                                    Dim FileAttachment As FileAttachmentType
                                    ' Email: one response message is shared by all attachments,
                                    ' and its status is set again for each attachment, so the
                                    ' status set last stands. Its Attachments array lists only the
                                    ' attachments that were added.
                                    ResponseMessage = New AttachmentInfoResponseMessageType
                                    Attachments = New List(Of AttachmentType)
                                    For Each FileAttachment In Request.Attachments
                                        Try
                                            If EWSItemMessage.AddAttachment(oParentItem, FileAttachment) Then
                                                ' Before the attachment is echoed back, the root ids
                                                ' are blanked and Content is dropped, so the
                                                ' response carries the attachment id but not the
                                                ' uploaded bytes.
                                                FileAttachment.IsInlineSpecified = True
                                                FileAttachment.IsInline = False
                                                FileAttachment.AttachmentId.RootItemId = String.Empty
                                                FileAttachment.AttachmentId.RootItemChangeKey = String.Empty
                                                FileAttachment.Content = Nothing
                                                Attachments.Add(FileAttachment)
                                                EWSUtility.SetSuccessResponseMessage(ResponseMessage, Nothing)
                                            Else
                                                EWSSOAPRequest.LogRequest("EWSItemMessage.AddAttachment Failed", Me.oRequest.User, Me.oRequest.RequestId, Nothing)
                                                EWSUtility.SetErrorResponseMessage(ResponseMessage, ResponseCodeType.ErrorItemNotFound, "Unable to add attachment")
                                            End If
                                        Catch ex As Exception
                                            ' An exception is logged and turned into the same
                                            ' ErrorItemNotFound as a False return, so the loop
                                            ' goes on to the next attachment.
                                            EWSSOAPRequest.LogRequest("EWSItemMessage.AddAttachment raised exception:" & ex.Message, Me.oRequest.User, Me.oRequest.RequestId, Nothing)
                                            EWSUtility.SetErrorResponseMessage(ResponseMessage, ResponseCodeType.ErrorItemNotFound, "Unable to add attachment")
                                        End Try
                                    Next
                                    ResponseMessage.Attachments = Attachments.ToArray
                                    ResponseMessages.Add(ResponseMessage)
                                    ResponseMessageState.Add(ItemsChoiceType4.CreateAttachmentResponseMessage)
                                Case 1
                                    'Contact
                                    Dim ResponseMessage As AttachmentInfoResponseMessageType
                                    Dim Attachments As List(Of AttachmentType)
                                    Dim FileAttachment As FileAttachmentType
                                    ResponseMessage = New AttachmentInfoResponseMessageType
                                    Attachments = New List(Of AttachmentType)
                                    For Each FileAttachment In Request.Attachments
                                        Try
                                            ' A contact photo is stored as a property on the
                                            ' contact item through SetProperty, not through
                                            ' EWSItemContact.AddAttachment.
                                            If FileAttachment.IsContactPhoto Then
                                                Dim strPhotoData As String

                                                ' The base64 text is broken into 76-character lines,
                                                ' and every line break is followed by a space, so
                                                ' continuation lines start with a space. A
                                                ' 100-character encoding becomes CRLF, space, 76
                                                ' chars, CRLF, space, 24 chars, CRLF.
                                                strPhotoData = vbCrLf & " " & _
                                                        Replace(System.Convert.ToBase64String(FileAttachment.Content, Base64FormattingOptions.InsertLineBreaks), vbCrLf, vbCrLf & " ") & vbCrLf

                                                ' Only a return value of 1 counts as success;
                                                ' anything else logs the failure and sets
                                                ' ErrorItemNotFound.
                                                If .SetProperty(oParentItem.FileName, "PR_ATTACHMENT_CONTACTPHOTO", strPhotoData, -1) = 1 Then
                                                    FileAttachment.AttachmentId = New AttachmentIdType
                                                    ' If the client sent no Id, the contact's encoded
                                                    ' path is filled in, so RootItemId gets a value.
                                                    If String.IsNullOrEmpty(Request.ParentItemId.Id) Then Request.ParentItemId.Id = oParentItem.GetEncodedPath(True, "")
                                                    FileAttachment.AttachmentId.RootItemId = Request.ParentItemId.Id
                                                    FileAttachment.AttachmentId.RootItemChangeKey = EWSUtility.GetStoreItemFileModifiedTimeStamp(oParentItem, Nothing)
                                                    If String.IsNullOrEmpty(FileAttachment.AttachmentId.RootItemChangeKey) Then
                                                        FileAttachment.AttachmentId.RootItemChangeKey = EWSUtility.GetCurrentChangeKey()
                                                    End If
                                                    ' The photo's id is the contact's encoded path with
                                                    ' the fixed "|photo" suffix, so it is derived from
                                                    ' the item's location rather than stored anywhere.
                                                    FileAttachment.AttachmentId.Id = oParentItem.GetEncodedPath(True, "|photo")
                                                    FileAttachment.IsInlineSpecified = True
                                                    FileAttachment.IsInline = False
                                                    FileAttachment.LastModifiedTimeSpecified = True
                                                    FileAttachment.LastModifiedTime = Now().ToUniversalTime
                                                    ' The root id and change key computed above are
                                                    ' cleared before the attachment is echoed back,
                                                    ' leaving Id as the only identifier in the response.
                                                    FileAttachment.AttachmentId.RootItemId = String.Empty '' Don't want the ID
                                                    FileAttachment.AttachmentId.RootItemChangeKey = String.Empty '' Don't want the Change Key
                                                    FileAttachment.Content = Nothing
                                                    Attachments.Add(FileAttachment)
                                                    EWSUtility.SetSuccessResponseMessage(ResponseMessage, Nothing)
                                                Else
                                                    EWSSOAPRequest.LogRequest("Unable to add attachment. SetProp (PR_ATTACHMENT_CONTACTPHOTO) Failed", Me.oRequest.User, Me.oRequest.RequestId, Nothing)
                                                    EWSUtility.SetErrorResponseMessage(ResponseMessage, ResponseCodeType.ErrorItemNotFound, "Unable to add attachment. SetProp (PR_ATTACHMENT_CONTACTPHOTO) Failed")
                                                End If
                                            Else
                                                ' The result of EWSItemContact.AddAttachment is not
                                                ' checked, so success is reported unless it throws.
                                                EWSItemContact.AddAttachment(oParentItem, FileAttachment)
                                                Attachments.Add(FileAttachment)
                                                EWSUtility.SetSuccessResponseMessage(ResponseMessage, Nothing)
                                            End If

                                        Catch ex As Exception
                                            EWSUtility.SetErrorResponseMessage(ResponseMessage, ResponseCodeType.ErrorItemNotFound, "Unable to add attachment. Exception: " & ex.Message)
                                            EWSSOAPRequest.LogRequest("Unable to add attachment. Exception: " & ex.Message & vbCrLf & ex.StackTrace, Me.oRequest.User, Me.oRequest.RequestId, Nothing)
                                        End Try
                                    Next
                                    ResponseMessage.Attachments = Attachments.ToArray
                                    ResponseMessages.Add(ResponseMessage)
                                    ResponseMessageState.Add(ItemsChoiceType4.CreateAttachmentResponseMessage)
                                Case 2
                                    'Calendar

                                    For Each FileAttachment As FileAttachmentType In Request.Attachments
                                        ' Calendar: a fresh response message is made per
                                        ' attachment, so three attachments give three messages,
                                        ' each marked success. Exceptions in this loop are not
                                        ' caught here.
                                        Dim ResponseMessage As New AttachmentInfoResponseMessageType()
                                        Dim Attachments As New List(Of AttachmentType)()
                                        Call EWSItemCalendar.AddAttachment(oParentItem, FileAttachment)

                                        ' Make sure we always get an updated ChangeKey
                                        Dim ChangeKey As String = ""
                                        ChangeKey = EWSUtility.GetStoreItemChangeKey(oParentItem, "", Nothing, False)

                                        ' The recomputed change key is written to
                                        ' ME_ITEM_MODIFIEDDATE and saved, so the item's stored
                                        ' change key moves on with each added attachment.
                                        .SetProperty(oParentItem.FileName, "ME_ITEM_MODIFIEDDATE", ChangeKey, -1)
                                        .Save(1)
                                        FileAttachment.Content = Nothing '' Don't want the base64 content
                                        Attachments.Add(FileAttachment)
                                        EWSUtility.SetSuccessResponseMessage(ResponseMessage, Nothing)
                                        ResponseMessage.Attachments = Attachments.ToArray
                                        ResponseMessages.Add(ResponseMessage)
                                        ResponseMessageState.Add(ItemsChoiceType4.CreateAttachmentResponseMessage)
                                    Next
                                ' Distribution groups are rejected with ErrorAccessDenied before
                                ' any attachment is processed.
                                Case 54
                                    'Group
                                    EWSSOAPRequest.LogRequest("No support for attachments (for distribution groups)", Me.oRequest.User, Me.oRequest.RequestId, Nothing)
                                    FailAllResponseMessages(Request.Attachments.Count, ResponseMessages, ResponseMessageState, ResponseCodeType.ErrorAccessDenied)
                                Case Else
                                    EWSSOAPRequest.LogRequest("No support for attachments (for parent object type)", Me.oRequest.User, Me.oRequest.RequestId, Nothing)
                                    FailAllResponseMessages(Request.Attachments.Count, ResponseMessages, ResponseMessageState, ResponseCodeType.ErrorAccessDenied)
                            End Select
                        Else
                            'Not found
                            EWSSOAPRequest.LogRequest("Could not find attachment in parent container. Path=" & _
                                                      oParentItem.RelativePath & _
                                                      ", FileName=" & oParentItem.FileName, Me.oRequest.User, Me.oRequest.RequestId, Nothing)
                            ' The folder opened, but SelectItem did not find the parent's file
                            ' name in it.
                            FailAllResponseMessages(Request.Attachments.Count, ResponseMessages, ResponseMessageState, ResponseCodeType.ErrorItemNotFound)
                        End If
                    Else
                        EWSSOAPRequest.LogRequest("Could not open attachment parent object container/folder. RelativePath = " & _
                                oParentItem.RelativePath, Me.oRequest.User, Me.oRequest.RequestId, Nothing)
                        FailAllResponseMessages(Request.Attachments.Count, ResponseMessages, ResponseMessageState, ResponseCodeType.ErrorItemNotFound)
                    End If
                    .CloseFolder()
                End With
            Else
                EWSSOAPRequest.LogRequest("Could not open attachment parent object container/folder. RelativePath = " & _
                oParentItem.RelativePath, Me.oRequest.User, Me.oRequest.RequestId, Nothing)

                FailAllResponseMessages(Request.Attachments.Count, ResponseMessages, ResponseMessageState, ResponseCodeType.ErrorAccessDenied)
            End If
        Else
            FailAllResponseMessages(Request.Attachments.Count, ResponseMessages, ResponseMessageState, ResponseCodeType.ErrorItemNotFound)
        End If

        ' Items and ItemsElementName are filled from the two index-aligned lists, so each message
        ' is written under its paired element name.
        Response.ResponseMessages = New ArrayOfResponseMessagesType
        Response.ResponseMessages.Items = ResponseMessages.ToArray
        Response.ResponseMessages.ItemsElementName = ResponseMessageState.ToArray

        Return bResult
    End Function

    Public Sub WriteResult(ByVal xmlWriter As XmlWriter)
        ' CreateAttachmentResponse wraps ResponseMessages, both in the EWS messages namespace. The
        ' two WriteEndElement calls close them innermost first.
        xmlWriter.WriteStartElement("m", "CreateAttachmentResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
        xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")

        ' Each item is cast to AttachmentInfoResponseMessageType, the type every branch of Execute
        ' adds.
        For Each ResponseMessage As AttachmentInfoResponseMessageType In Response.ResponseMessages.Items
            EWSTypeWriter.WriteType(xmlWriter, ResponseMessage, "CreateAttachmentResponseMessage")
        Next

        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()
    End Sub

    Public Overrides Function WriteResponse(ByRef xmlWriter As XmlWriter) As Boolean
        Dim bResult As Boolean = True

        ' WriteResult must sit between WriteBodyStart and WriteBodyEnd so the response elements
        ' land inside the SOAP body.
        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)
        WriteResult(xmlWriter)
        WriteBodyEnd(xmlWriter)

        Return bResult
    End Function
End Class
