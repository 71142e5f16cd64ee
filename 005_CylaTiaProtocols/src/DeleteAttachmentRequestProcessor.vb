' Handles a delete-attachment web service request in three overridden steps. ParseRequest reads
' the attachment ids into Request. Execute groups those ids by their containing item and folder,
' removes them, and builds Response. WriteResponse serialises Response inside a SOAP envelope.
' Request and Response are the only state the steps share, so ParseRequest must run before
' Execute, and Execute before WriteResponse. For contact folders the contact photo property is
' cleared, for appointment folders a loaded vCalendar is edited and saved once per item, and other
' folder classes are only logged.
Imports System.Xml
Imports CylaTia.Protocols.EWS
Imports CylaTia.Administration

Public Class DeleteAttachmentRequestProcessor
    Inherits SOAPRequestProcessor

    ''' <summary>
    ''' Filled by ParseRequest, which sets only its AttachmentIds member.
    ''' </summary>
    Public Request As EWS.DeleteAttachmentType = Nothing
    ''' <summary>
    ''' Built by Execute and read by WriteResult; it stays Nothing until Execute has run.
    ''' </summary>
    Public Response As EWS.DeleteAttachmentResponseType = Nothing

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    ''' <summary>
    ''' Walks the direct children of the method node and matches local names case-insensitively.
    ''' Only attachmentids is read, and any other element is skipped without a warning. Always
    ''' returns True.
    ''' </summary>
    Public Overrides Function ParseRequest() As Boolean
        Dim result As Boolean = True
        Request = New EWS.DeleteAttachmentType
        Dim oMethod As XmlElement
        For Each oMethod In oRequest.xMethodNode.ChildNodes
            Select Case oMethod.LocalName.ToLower()
                Case "attachmentids" : TypeParser.Parse(oMethod, Request.AttachmentIds, oRequest.nm)
            End Select
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns True in every case, because a failure on one attachment becomes an error response
    ''' message rather than a False result. Each message add is paired with an element-name add, so
    ''' entry n of one list names the element for entry n of the other.
    ''' </summary>
    Public Overrides Function Execute() As Boolean
        Dim result As Boolean = True
        Response = New EWS.DeleteAttachmentResponseType

        Dim respMessages As New List(Of ResponseMessageType)
        Dim itemsElementName As New List(Of ItemsChoiceType4)

        'Parse the paths of the attachments, grouping items in containers together
        Dim arrangedList As New CylaTiaUtility.FolderCollatedAttachmentIdList
        ' When Parse returns False, no group is processed and the response carries an empty
        ' message array.
        If arrangedList.Parse(Request.AttachmentIds) Then

            'Process the deletes one container at a time
            For Each resourceFolder As KeyValuePair(Of String, CylaTiaUtility.FolderCollatedAttachmentIdList.ItemList) In arrangedList.ItemsFolders
                Dim bCanUpdate As Boolean = True
                Dim sFilePath As String = resourceFolder.Value.PathDetails.GetMessageFilePath()
                Dim oResourceUser As New CylaTiaUtility.ResourceUserAccess(oRequest.User)
                ' The access check runs once per container, so every attachment on one item shares
                ' the same decision.
                oResourceUser.ValidateAccess(resourceFolder.Value.PathDetails, True)

                ' A group that fails this check, or whose folder class is neither contact nor
                ' appointment, is only logged and adds no response messages. The response can
                ' therefore hold fewer messages than there were requested ids.
                If oResourceUser.HasAccess("F") Then
                    Dim sItemClass As String = resourceFolder.Value.PathDetails.GetFolderClass()

                    If sItemClass = "IPF.Contact" Then
                        'Delete each of the attachments
                        For Each attachmentId As RequestAttachmentIdType In resourceFolder.Value
                            EWSSOAPRequest.LogActivity("Processing attachment: " & attachmentId.Id & ". Path = " & resourceFolder.Value.PathDetails.RelativePath & "/" & resourceFolder.Value.PathDetails.FileName, Me.oRequest.User, "", Nothing, 5)

                            'Create and add the response message
                            Dim oDeleteAttachmentResponseMessageType As Ews.DeleteAttachmentResponseMessageType = New Ews.DeleteAttachmentResponseMessageType()

                            ' A new store handle is opened for each attachment id. Each handle
                            ' selects the same container item by FileName, since every id in the
                            ' group belongs to that item.
                            Dim oStore As StoreItem = New StoreItem()
                            oStore.Postoffice = resourceFolder.Value.PathDetails.Postoffice
                            oStore.Mailbox = resourceFolder.Value.PathDetails.Mailbox
                            oStore.Folder = resourceFolder.Value.PathDetails.GetStoreRelativeFolderPath()
                            With oStore
                                ' The message class is taken from the item path, so OpenFolder and
                                ' SelectItem work against the item type that the path names.
                                .MessageClass = EWSUtility.GetStoreClassFromItemPath(resourceFolder.Value.PathDetails, 0)
                                If .OpenFolder(1) > 0 Then
                                    If .SelectItem(resourceFolder.Value.PathDetails.FileName) > 0 Then
                                        ' A contact attachment is treated as the contact photo,
                                        ' and setting that property to an empty value clears it. A
                                        ' return of 0 is only logged, and the success message
                                        ' below is still set.
                                        Dim nRet As Long = .SetProperty(resourceFolder.Value.PathDetails.FileName, "PR_ATTACHMENT_CONTACTPHOTO", "", -1)
                                        If (nRet = 0) Then
                                            EWSSOAPRequest.LogActivity("failed to delete contact photo (PR_ATTACHMENT_CONTACTPHOTO): " & resourceFolder.Value.PathDetails.FileName, Me.oRequest.User, "", Nothing, 5)
                                        End If

                                        EWSUtility.SetSuccessResponseMessage(oDeleteAttachmentResponseMessageType, Nothing)
                                        oDeleteAttachmentResponseMessageType.RootItemId = New RootItemIdType
                                        ' The root item id is the encoded path of the containing
                                        ' item, which gives the client the parent it should
                                        ' refresh.
                                        oDeleteAttachmentResponseMessageType.RootItemId.RootItemId = resourceFolder.Value.PathDetails.GetEncodedPath(False, "")

                                        'Set the change key
                                        oDeleteAttachmentResponseMessageType.RootItemId.RootItemChangeKey = EWSUtility.GetCurrentChangeKey()
                                    Else
                                        EWSSOAPRequest.LogActivity("Unable to find attachment container", Me.oRequest.User, "", Nothing, 5)
                                        EWSUtility.SetErrorResponseMessage(oDeleteAttachmentResponseMessageType, EWS.ResponseCodeType.ErrorItemNotFound, "Unable to find attachment container")
                                    End If
                                    ' Runs only when OpenFolder succeeded, so each open is paired
                                    ' with exactly one close.
                                    .CloseFolder()
                                Else
                                    EWSSOAPRequest.LogActivity("Unable to open store", Me.oRequest.User, "", Nothing, 5)
                                    EWSUtility.SetErrorResponseMessage(oDeleteAttachmentResponseMessageType, EWS.ResponseCodeType.ErrorItemNotFound, "Unable to open store")
                                End If
                            End With

                            'Add the response to the collection
                            respMessages.Add(oDeleteAttachmentResponseMessageType)
                            itemsElementName.Add(ItemsChoiceType4.DeleteAttachmentResponseMessage)
                        Next

                    ElseIf sItemClass = "IPF.Appointment" Then
                        'SINGLE VCALENDAR DESERIALIZE
                        'EACH ITEM DELETED
                        'SINGLE VCALENDAR SERIALIZE/SAVE - NO MATTER WHAT

                        Dim oVCalendar As PriraTo.DAVLIB.VCalendar = New PriraTo.DAVLIB.VCalendar
                        ' The vCalendar is read once for the whole group. If reading fails, none
                        ' of the group's attachments are processed and none get a response
                        ' message.
                        If EWSItemCalendar.TryGetVCalendar(resourceFolder.Value.PathDetails, oVCalendar) Then
                            For Each attachmentId As RequestAttachmentIdType In resourceFolder.Value
                                'Create and add the response message
                                Dim oDeleteAttachmentResponseMessageType As Ews.DeleteAttachmentResponseMessageType = _
                                        New Ews.DeleteAttachmentResponseMessageType()

                                ' The last argument is True whenever the group holds more than one
                                ' id; for example, two ids on the same appointment both pass True.
                                If EWSItemCalendar.DeleteStoreAttachment(attachmentId, oVCalendar, resourceFolder.Value.Count > 1) Then
                                    EWSUtility.SetSuccessResponseMessage(oDeleteAttachmentResponseMessageType, Nothing)

                                    oDeleteAttachmentResponseMessageType.RootItemId = New Ews.RootItemIdType
                                    oDeleteAttachmentResponseMessageType.RootItemId.RootItemId = resourceFolder.Value.PathDetails.GetEncodedPath(False, "")
                                    ' The change key is first taken from the item file's
                                    ' modification timestamp, and a fresh key is used when that
                                    ' comes back empty.
                                    oDeleteAttachmentResponseMessageType.RootItemId.RootItemChangeKey = EWSUtility.GetStoreItemFileModifiedTimeStamp(resourceFolder.Value.PathDetails, Nothing)
                                    If String.IsNullOrEmpty(oDeleteAttachmentResponseMessageType.RootItemId.RootItemChangeKey) Then oDeleteAttachmentResponseMessageType.RootItemId.RootItemChangeKey = EWSUtility.GetCurrentChangeKey()

                                    oDeleteAttachmentResponseMessageType.RootItemId.RootItemChangeKey = EWSUtility.GetCurrentChangeKey()
                                Else
                                    EWSSOAPRequest.LogActivity("Unable to delete attachment", Me.oRequest.User, "", Nothing, 5)
                                    EWSUtility.SetErrorResponseMessage(oDeleteAttachmentResponseMessageType, EWS.ResponseCodeType.ErrorItemNotFound, "Unable to delete attachment")
                                End If

                                'Add the response to the collection
                                respMessages.Add(oDeleteAttachmentResponseMessageType)
                                itemsElementName.Add(ItemsChoiceType4.DeleteAttachmentResponseMessage)
                            Next

                            ' Saved once, after every deletion in the group has been tried and
                            ' whether or not each one succeeded, so all edits to the vCalendar are
                            ' written in a single pass.
                            EWSItemCalendar.SaveVCalendar(resourceFolder.Value.PathDetails, oVCalendar)
                        End If

                    Else
                        EWSSOAPRequest.LogActivity("Not Implemented", Me.oRequest.User, "", Nothing, 5)
                    End If
                Else
                    EWSSOAPRequest.LogActivity("Access Denied", Me.oRequest.User, "", Nothing, 5)
                End If
            Next
        End If

        'Set the array of responses
        Response.ResponseMessages = New EWS.ArrayOfResponseMessagesType
        ' Both arrays have the same length and order because every message add above is paired
        ' with an element-name add.
        Response.ResponseMessages.Items = respMessages.ToArray
        Response.ResponseMessages.ItemsElementName = itemsElementName.ToArray

        Return result
    End Function

    ''' <summary>
    ''' Opens DeleteAttachmentResponse with the m prefix and then ResponseMessages in the same
    ''' namespace. The inner element is given no prefix, so the writer resolves it to the one
    ''' already declared on the outer element. Response must already be set by Execute.
    ''' </summary>
    Public Sub WriteResult(ByVal xmlWriter As XmlWriter)
        xmlWriter.WriteStartElement("m", "DeleteAttachmentResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
        xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")

        'Loop through and write each message in the response array
        Dim oResponseMessage As DeleteAttachmentResponseMessageType
        For Each nResponseMessageTypeItem As ResponseMessageType In Response.ResponseMessages.Items
            ' This narrowing conversion holds because Execute adds only
            ' DeleteAttachmentResponseMessageType instances to the array.
            oResponseMessage = nResponseMessageTypeItem
            EWSTypeWriter.WriteType(xmlWriter, oResponseMessage, "DeleteAttachmentResponseMessage")
        Next

        ' Closes ResponseMessages and then DeleteAttachmentResponse, in reverse order of opening.
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' WriteResult sits between body start and body end so that its elements land inside the SOAP
    ''' body. Always returns True.
    ''' </summary>
    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        Dim result As Boolean = True

        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)
        WriteResult(xmlWriter)
        WriteBodyEnd(xmlWriter)

        Return result
    End Function
End Class
