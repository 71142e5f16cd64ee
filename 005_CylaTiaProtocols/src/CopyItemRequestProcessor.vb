' Copies mail messages into another folder for an item copy SOAP request. ParseRequest reads the
' destination folder id and the item ids into Request. Execute resolves the destination once and
' then, for each item, checks access, copies it through MailMessage.CopyMessages and records one
' response message with the new or original item id. WriteResponse serialises Response, so the
' three calls must run in that order.
Imports CylaTia.Administration
Imports CylaTia.Protocols.EWS
Imports CylaTia.Messages
Imports System.Xml

Public Class CopyItemRequestProcessor
    Inherits SOAPRequestProcessor

    Public Request As CopyItemType = Nothing
    Public Response As CopyItemResponseType = Nothing

    Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    Public Overrides Function ParseRequest() As Boolean
        Dim bExternalSuccess As Boolean = True

        Request = New CopyItemType()

        For Each oNode As XmlElement In oRequest.xMethodNode.ChildNodes
            Select Case oNode.LocalName.ToLower
                Case "tofolderid"
                    TypeParser.Parse(oNode, Request.ToFolderId, oRequest.nm)
                Case "itemids"
                    TypeParser.Parse(oNode, Request.ItemIds, oRequest.nm)
                Case Else
                    ' Unknown child elements are reported through DoAssert and then skipped.
                    DoAssert("Warning: Unmapped CopyItem Parse Element")
            End Select
        Next oNode

        Return bExternalSuccess
    End Function

    Public Overrides Function Execute() As Boolean
        Dim bExternalSuccess As Boolean = True
        Response = New CopyItemResponseType

        Dim oMoveItemResponse As New MoveItemResponseType
        Response.ResponseMessages = New Protocols.EWS.ArrayOfResponseMessagesType
        Dim responseMessages As New List(Of EWS.ResponseMessageType)
        Dim responseClasses As New List(Of EWS.ItemsChoiceType4)
        ' The destination is resolved once and reused for every item. Its FileName is overwritten
        ' for each copied item to build that item's new id.
        Dim ResolvedToFolderDetails As ItemPathDetailsType = EWSUtility.GetItemPathDetailsFromFolderId(Request.ToFolderId, oRequest.User)

        For Each oItemId As ItemIdType In Request.ItemIds

            Dim moveItemResult As New ItemInfoResponseMessageType
            Dim itemList As New List(Of EWS.ItemType)

            ' Only ids whose runtime type is exactly ItemIdType are copied. Any other id gets
            ' ErrorItemNotFound and an empty item list.
            If oItemId.GetType Is GetType(EWS.ItemIdType) Then
                Dim oMessage As New MailMessage
                oMessage.Postoffice = GetPostoffice()

                If String.IsNullOrEmpty(oMessage.UserName) Then oMessage.UserName = GetMailbox()

                Dim oItemIdHelper As New ItemPathDetailsType
                ' The id is parsed without a fixed object type. Its relative path gives the source
                ' folder, and its file name is the message id to copy.
                oItemIdHelper.Parse(oItemId.Id, ItemPathDetailsType.PathObjectType.Unspecified)

                oMessage.RelativeFolderPath = oItemIdHelper.RelativePath
                oMessage.MessageID = oItemIdHelper.FileName

                Dim ua As New CylaTiaUtility.ResourceUserAccess(oRequest.User)
                ua.ValidateAccess(oItemIdHelper, True)

                ' Without the "F" right, the message gets ErrorAccessDenied and no items.
                If ua.HasAccess("F") = True Then

                    Dim sMessages() As String = {oMessage.MessageID}
                    Dim oCopyResult As New MailMessage.CopyItemsResult
                    ' A one-element array copies just this message, and the returned count decides
                    ' success.
                    Dim iMessageCount As Integer = oMessage.CopyMessages(oItemIdHelper.RelativePath, ResolvedToFolderDetails.RelativePath, sMessages, oCopyResult)

                    If iMessageCount > 0 Then
                        ResolvedToFolderDetails.FileName = oItemIdHelper.FileName
                        Dim newItem As EWS.MessageType
                        newItem = New EWS.MessageType

                        newItem.ItemId = New ItemIdType
                        ' The new id combines the destination folder path with the source file
                        ' name set just above, so the copy is addressed by the same file name in
                        ' its new folder.
                        newItem.ItemId.Id = ResolvedToFolderDetails.GetEncodedPath(True, "")
                        ' ItemClass comes from the first copied item the result reports, or is
                        ' empty when the result lists none.
                        If oCopyResult.Items.Count > 0 Then
                            newItem.ItemClass = oCopyResult.Items(0).ItemClass
                        Else
                            newItem.ItemClass = ""
                        End If

                        newItem.ItemId.ChangeKey = EWSUtility.GetStoreItemChangeKey(ResolvedToFolderDetails, oCopyResult.Items.FirstOrDefault().Flags, Nothing, False)

                        itemList.Add(newItem)

                        EWSUtility.SetSuccessResponseMessage(moveItemResult, Nothing)
                    Else
                        DoAssert("Unable to copy item")
                        Dim newItem As EWS.MessageType
                        newItem = New EWS.MessageType

                        newItem.ItemId = New ItemIdType
                        newItem.ItemClass = ""
                        ' When the copy fails, the original id is echoed back with
                        ' ErrorItemNotFound.
                        newItem.ItemId.Id = oItemId.Id

                        itemList.Add(newItem)

                        EWSUtility.SetErrorResponseMessage(moveItemResult, ResponseCodeType.ErrorItemNotFound, Nothing)
                    End If
                Else
                    EWSUtility.SetErrorResponseMessage(moveItemResult, ResponseCodeType.ErrorAccessDenied, Nothing)
                End If
            Else
                EWSUtility.SetErrorResponseMessage(moveItemResult, ResponseCodeType.ErrorItemNotFound, Nothing)
            End If

            ' Every message gets an items wrapper, even an empty one on errors. Each is tagged
            ' MoveItemResponseMessage here, while WriteResult writes it under the
            ' CopyItemResponseMessage element name.
            moveItemResult.Items = New EWS.ArrayOfRealItemsType
            moveItemResult.Items.Items = itemList.ToArray
            responseClasses.Add(EWS.ItemsChoiceType4.MoveItemResponseMessage)
            responseMessages.Add(moveItemResult)
        Next oItemId

        Response.ResponseMessages.Items = responseMessages.ToArray
        Response.ResponseMessages.ItemsElementName = responseClasses.ToArray

        Return bExternalSuccess
    End Function

    Sub WriteResult(ByVal xmlWriter As XmlWriter)
        xmlWriter.WriteStartElement("m", "CopyItemResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
        xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")

        ' Each item is cast to ItemInfoResponseMessageType, which is the only type Execute adds.
        For Each responseMessageOjb As ItemInfoResponseMessageType In Response.ResponseMessages.Items
            EWSTypeWriter.WriteType(xmlWriter, responseMessageOjb, "CopyItemResponseMessage")
        Next
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()
    End Sub

    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        Dim bExternalSuccess As Boolean = True

        ' The envelope, header and body start come first and WriteBodyEnd comes last. The result
        ' is always True.
        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)

        WriteResult(xmlWriter)

        WriteBodyEnd(xmlWriter)

        Return bExternalSuccess
    End Function
End Class
