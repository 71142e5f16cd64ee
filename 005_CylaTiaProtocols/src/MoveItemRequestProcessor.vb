' Handles a request to move mail items into a target folder: ParseRequest fills Request from the
' method node's child elements, Execute moves each listed item and builds one response message per
' id, and WriteResponse serialises the SOAP reply from Response. Calls must run in that order,
' because Execute reads Request and WriteResult reads Response. The destination folder is resolved
' once and its path details are reused across every item, with only the file name changed after
' each successful move.
Imports CylaTia.Protocols.EWSUtility
Imports System.Xml
Imports CylaTia.Protocols.EWS
Imports CylaTia.Administration

Public Class MoveItemRequestProcessor
    Inherits SOAPRequestProcessor
    Public Request As MoveItemType = Nothing
    Public Response As MoveItemResponseType = Nothing
    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub
    Public Overrides Function ParseRequest() As Boolean
        ParseRequest = True
        Request = New MoveItemType
        ' Child elements are matched by lower-cased local name, so casing is ignored; elements
        ' with any other name are skipped, leaving the matching Request fields unset.
        For Each node As XmlElement In oRequest.xMethodNode.ChildNodes
            Select Case node.LocalName.ToLower
                Case "tofolderid"
                    TypeParser.Parse(node, Request.ToFolderId, oRequest.nm)
                Case "itemids"
                    TypeParser.Parse(node, Request.ItemIds, oRequest.nm)
            End Select
        Next
    End Function
    Public Overrides Function Execute() As Boolean
        Execute = True
        Response = New MoveItemResponseType

        Dim xPathingResult As New MoveItemResponseType
        Response.ResponseMessages = New ArrayOfResponseMessagesType
        Dim allResponseMessages As New List(Of ResponseMessageType)
        Dim allChoiceTypes As New List(Of ItemsChoiceType4)

        ' This single destination object is changed in place for each moved item, so its FileName
        ' always holds the last successfully moved item's name.
        Dim oFolderPathDetails As ItemPathDetailsType = GetItemPathDetailsFromFolderId(Request.ToFolderId, oRequest.User)
        For Each oItemId As ItemIdType In Request.ItemIds
            Dim infoResponseMessage As New ItemInfoResponseMessageType
            Dim allItems As New List(Of ItemType)
            ' Only ids whose runtime type is exactly ItemIdType are moved; for any derived id type
            ' this block is skipped, and a message with an empty item list is still added below.
            If (oItemId.GetType Is GetType(ItemIdType)) Then
                'The id of the item to move was specified
                Dim oMessage As New CylaTia.Messages.MailMessage
                oMessage.Postoffice = GetPostoffice()
                Dim oItemPath As New ItemPathDetailsType
                oItemPath.Parse(oItemId.Id, ItemPathDetailsType.PathObjectType.Folder)

                oMessage.UserName = oItemPath.Mailbox
                ' When the parsed id carries no mailbox, the move runs against the mailbox that
                ' GetMailbox returns.
                If String.IsNullOrEmpty(oMessage.UserName) Then
                    oMessage.UserName = GetMailbox()
                End If

                Dim oAccess As New CylaTiaUtility.ResourceUserAccess(oRequest.User)
                oAccess.ValidateAccess(oItemPath, True)
                ' Without the "F" right no move is tried, and the message carries
                ' ErrorAccessDenied with an empty item list.
                If (oAccess.HasAccess("F")) Then
                    oMessage.RelativeFolderPath = oItemPath.RelativePath
                    oMessage.MessageID = oItemPath.FileName
                    Dim MoveResult2 As New CylaTia.Messages.MailMessage.MoveItemsResult
                    Dim MoveResult As Integer = oMessage.MoveMessages(oFolderPathDetails.RelativePath, MoveResult2)
                    ' MoveMessages reports success as a positive count; zero or a negative value
                    ' takes the failure branch.
                    If MoveResult > 0 Then
                        'Moved Successfully
                        oFolderPathDetails.FileName = oItemPath.FileName

                        ' The item's details are read through the source path, while its id and
                        ' change key are built from the destination path.
                        Dim oMoved As ItemType = GetItemObject(oItemPath, "")
                        oMoved.ItemId = New ItemIdType
                        oMoved.ItemId.Id = oFolderPathDetails.GetEncodedPath(True, "")
                        If MoveResult2.Items.Count > 0 Then
                            oMoved.ItemClass = MoveResult2.Items(0).ItemClass
                        Else
                            oMoved.ItemClass = ""
                        End If
                        oMoved.ItemId.ChangeKey = GetStoreItemChangeKey(oFolderPathDetails, MoveResult2.Items.FirstOrDefault().Flags, Nothing, False)
                        EWSSOAPRequest.LogDebug("Moved: " & oItemPath.GetFullyQualifiedPath(True, Nothing) & "->" & oFolderPathDetails.GetFullyQualifiedPath(True, Nothing) & " (" & oMoved.ItemId.ChangeKey & ")", oRequest.User, oRequest.RequestId, Nothing)

                        allItems.Add(oMoved)
                        SetSuccessResponseMessage(infoResponseMessage, Nothing)
                    Else
                        'Move Failed
                        EWSSOAPRequest.LogDebug("Move Failed: " & oItemPath.GetFullyQualifiedPath(True, Nothing), oRequest.User, oRequest.RequestId, Nothing)
                        ' On failure the item is returned with the id the client sent, so it can
                        ' match the message to its request.
                        Dim oItem As ItemType = GetItemObject(oItemPath, "")
                        oItem.ItemId = New ItemIdType()
                        oItem.ItemId.Id = oItemId.Id
                        oItem.ItemClass = ""
                        allItems.Add(oItem)
                        SetErrorResponseMessage(infoResponseMessage, ResponseCodeType.ErrorItemNotFound, Nothing)
                    End If
                Else
                    SetErrorResponseMessage(infoResponseMessage, ResponseCodeType.ErrorAccessDenied, Nothing)
                End If
            End If
            infoResponseMessage.Items = New ArrayOfRealItemsType()
            infoResponseMessage.Items.Items = allItems.ToArray()

            ' Both lists grow together, so the element name at each index describes the response
            ' message at the same index.
            allChoiceTypes.Add(ItemsChoiceType4.MoveItemResponseMessage)
            allResponseMessages.Add(infoResponseMessage)
        Next

        'Create intermediate response part
        Response.ResponseMessages.Items = allResponseMessages.ToArray()
        Response.ResponseMessages.ItemsElementName = allChoiceTypes.ToArray()
    End Function

    Public Sub WriteResult(ByVal xmlWriter As XmlWriter)
        xmlWriter.WriteStartElement("m", "MoveItemResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
        xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")
        ' Each entry is cast to ItemInfoResponseMessageType, which matches what Execute adds.
        For Each oResponseMessage As ItemInfoResponseMessageType In Response.ResponseMessages.Items
            EWSTypeWriter.WriteType(xmlWriter, oResponseMessage, "MoveItemResponseMessage")
        Next 'ResponseMessage
        xmlWriter.WriteEndElement() 'ResponseMessages
        xmlWriter.WriteEndElement() 'MoveItemResponse
    End Sub
    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        WriteResponse = True
        ' The envelope, header and body must open before the result is written, and the body
        ' closes afterwards, so this order keeps the XML nested correctly.
        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)
        WriteResult(xmlWriter)
        WriteBodyEnd(xmlWriter)
    End Function
End Class
