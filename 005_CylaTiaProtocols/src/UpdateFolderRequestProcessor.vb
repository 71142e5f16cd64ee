Imports System.Xml
Imports CylaTia.Protocols.EWS

''' <summary>
''' Handles UpdateFolder: each SetFolderField of a folder change goes to
''' EWSFolder.SetUnindexedProperty (rename, permissions). One response message per folder
''' change, in request order.
''' </summary>
Public Class UpdateFolderRequestProcessor
    Inherits SOAPRequestProcessor

    Public Request As UpdateFolderType = Nothing
    Public Response As UpdateFolderResponseType = Nothing

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    Public Overrides Function ParseRequest() As Boolean
        Request = New UpdateFolderType
        Dim changes As New List(Of FolderChangeType)

        For Each Element As XmlElement In oRequest.xMethodNode.ChildNodes
            If Element.LocalName.ToLower() <> "folderchanges" Then Continue For
            For Each xChange As XmlElement In Element.ChildNodes
                Dim change As New FolderChangeType
                Dim folderIds() As BaseFolderIdType = Nothing
                TypeParser.Parse(xChange, folderIds, oRequest.nm)
                If folderIds.Length > 0 Then change.Item = folderIds(0)

                Dim updates As New List(Of FolderChangeDescriptionType)
                For Each xUpdates As XmlElement In xChange.ChildNodes
                    If xUpdates.LocalName.ToLower() <> "updates" Then Continue For
                    For Each xUpdate As XmlElement In xUpdates.ChildNodes
                        If xUpdate.LocalName.ToLower() <> "setfolderfield" Then Continue For
                        Dim setField As New SetFolderFieldType
                        For Each xPart As XmlElement In xUpdate.ChildNodes
                            If xPart.LocalName.ToLower() = "fielduri" Then
                                Dim path As New PathToUnindexedFieldType
                                TypeParser.Parse(xPart, path)
                                setField.Item = path
                            Else
                                Dim folder As BaseFolderType = Nothing
                                If TypeParser.ParseBase(xPart, folder, oRequest.nm) Then setField.Item1 = folder
                            End If
                        Next
                        updates.Add(setField)
                    Next
                Next
                change.Updates = updates.ToArray
                changes.Add(change)
            Next
        Next

        Request.FolderChanges = changes.ToArray
        Return True
    End Function

    Public Overrides Function Execute() As Boolean
        Response = New UpdateFolderResponseType
        Response.ResponseMessages = New ArrayOfResponseMessagesType
        Dim ResponseMessages As New List(Of ResponseMessageType)()
        Dim ResponseMessageState As New List(Of ItemsChoiceType4)()

        For Each change As FolderChangeType In Request.FolderChanges
            Dim ResponseMessage As New FolderInfoResponseMessageType
            Dim folderId As BaseFolderIdType = change.Item
            Dim pathDetails As ItemPathDetailsType = EWSUtility.GetItemPathDetailsFromFolderId(folderId, oRequest.User)

            Dim UserAccess As New CylaTiaUtility.ResourceUserAccess(oRequest.User)
            If pathDetails IsNot Nothing Then UserAccess.ValidateAccess(pathDetails, True)

            If pathDetails Is Nothing OrElse Not UserAccess.HasAccess("F") Then
                EWSUtility.SetErrorResponseMessage(ResponseMessage, ResponseCodeType.ErrorAccessDenied, Nothing)
            Else
                ' A distinguished id is turned into the folder's encoded id, which
                ' SetUnindexedProperty reads.
                Dim oFolderId As BaseFolderIdType = New FolderIdType With {.Id = pathDetails.GetEncodedPath(True, "")}
                Dim bOK As Boolean = True
                For Each update As FolderChangeDescriptionType In change.Updates
                    Dim setField As SetFolderFieldType = TryCast(update, SetFolderFieldType)
                    Dim path As PathToUnindexedFieldType = If(setField Is Nothing, Nothing, TryCast(setField.Item, PathToUnindexedFieldType))
                    If path Is Nothing OrElse setField.Item1 Is Nothing Then Continue For
                    bOK = bOK AndAlso EWSFolder.SetUnindexedProperty(oFolderId, path, setField.Item1)
                Next

                If bOK Then
                    EWSUtility.SetSuccessResponseMessage(ResponseMessage, Nothing)
                    Dim oFolder As New FolderType
                    Dim newDetails As New ItemPathDetailsType
                    newDetails.Parse(DirectCast(oFolderId, FolderIdType).Id, ItemPathDetailsType.PathObjectType.Unspecified)
                    oFolder.FolderId = New FolderIdType With {.Id = DirectCast(oFolderId, FolderIdType).Id, .ChangeKey = EWSUtility.GetStoreFolderChangeKey(newDetails)}
                    ResponseMessage.Folders = New BaseFolderType() {oFolder}
                Else
                    EWSUtility.SetErrorResponseMessage(ResponseMessage, ResponseCodeType.ErrorFolderSave, Nothing)
                End If
            End If

            ResponseMessages.Add(ResponseMessage)
            ResponseMessageState.Add(ItemsChoiceType4.UpdateFolderResponseMessage)
        Next

        Response.ResponseMessages.Items = ResponseMessages.ToArray
        Response.ResponseMessages.ItemsElementName = ResponseMessageState.ToArray
        Return True
    End Function

    Public Overrides Function WriteResponse(ByRef xmlWriter As XmlWriter) As Boolean
        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)

        xmlWriter.WriteStartElement("m", "UpdateFolderResponse", EWSSchema.Messages)
        xmlWriter.WriteStartElement("ResponseMessages", EWSSchema.Messages)
        For Each ResponseMessage As FolderInfoResponseMessageType In Response.ResponseMessages.Items
            EWSTypeWriter.WriteType(xmlWriter, ResponseMessage, Nothing, "UpdateFolderResponseMessage")
        Next
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()

        WriteBodyEnd(xmlWriter)
        Return True
    End Function
End Class
