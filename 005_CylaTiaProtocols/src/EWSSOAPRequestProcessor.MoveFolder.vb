' Serves a MoveFolder call. ParseRequest reads the target folder id and the list of folder ids.
' Execute resolves the target once and then, for each accessible folder, moves it under the
' target, updates the mailbox folder map, notifies connected clients and records the folder's new
' id. One FolderInfoResponseMessageType is built per requested id, and WriteResponse serializes
' them inside the SOAP envelope. ParseRequest, Execute and WriteResponse must be called in that
' order.
Imports CylaTia.Administration
Imports CylaTia.Protocols
Imports CylaTia.Protocols.EWS

Public Class MoveFolderRequestProcessor
    Inherits SOAPRequestProcessor

    Public Request As MoveFolderType = Nothing
    Public Response As MoveFolderResponseType = Nothing

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

#Region " Request Processing "

    Public Overrides Function ParseRequest() As Boolean
        Dim returnValue As Boolean = True

        Request = New MoveFolderType

        ' Child elements are matched by lower-cased local name; any others are ignored.
        For Each xmlNode As System.Xml.XmlElement In oRequest.xMethodNode.ChildNodes
            Select Case xmlNode.LocalName.ToLower
                Case "tofolderid" : TypeParser.Parse(xmlNode, Request.ToFolderId, oRequest.nm)
                Case "folderids" : TypeParser.Parse(xmlNode, Request.FolderIds, oRequest.nm)

            End Select
        Next

        Return returnValue
    End Function

    Public Overrides Function Execute() As Boolean
        Dim returnValue As Boolean = True
        Response = New MoveFolderResponseType
        Dim oMoveFolderResponseType = New MoveFolderResponseType
        Response.ResponseMessages = New ArrayOfResponseMessagesType
        'Result
        Dim oResponseMessages As New System.Collections.Generic.List(Of ResponseMessageType)
        Dim oResponseMessagesType As New System.Collections.Generic.List(Of ItemsChoiceType4)

        ' The target is resolved once and shared by every folder in the request.
        Dim folderTarget = EWSUtility.GetItemPathDetailsFromFolderId(Request.ToFolderId, oRequest.User)

        For Each oItem As FolderIdType In Request.FolderIds

            Dim ResponseMessage As New FolderInfoResponseMessageType
            Dim oFolder As New List(Of FolderType)()

            ' Only ids whose runtime type is exactly FolderIdType are processed; an id of any
            ' other type still gets a response message, with no folders.
            If oItem.GetType Is GetType(FolderIdType) Then
                Dim pathInfo = New ItemPathDetailsType()
                pathInfo.Parse(oItem.Id, ItemPathDetailsType.PathObjectType.Folder)
                'check access
                Dim oMailUserAccess = New CylaTiaUtility.ResourceUserAccess(oRequest.User)
                oMailUserAccess.ValidateAccess(pathInfo, True)

                If oMailUserAccess.HasAccess("F") Then
                    Dim pathInfoDst = New ItemPathDetailsType()
                    pathInfoDst = pathInfo.GetClone()
                    Dim name = ItemPathDetailsType.GetChildFolderPathSegment(pathInfo.RelativePath)
                    ' The destination path is the target folder path with the source folder's own
                    ' segment appended, so the folder keeps its name under the new parent.
                    pathInfoDst.RelativePath = ItemPathDetailsType.AppendRelativeFolderPath(folderTarget.RelativePath, name)

                    ' The move happens in the store first; the folder map and notifications are
                    ' updated only when it reports success.
                    Dim result As Boolean = Folders.MailFolder.MoveFolder(GetPostoffice, GetMailbox, "", pathInfo.RelativePath, pathInfoDst.RelativePath)

                    If result Then
                        Dim mailbox = EWSOrganizationCollection.GetMailbox(EWSData.Organizations, GetPostoffice(), pathInfo.Mailbox, True)
                        Dim fmap = mailbox.LoadFolderMap(False)
                        ' - update map
                        fmap.MoveFolderMap(pathInfo.RelativePath, folderTarget.RelativePath, True, False)

                        folderTarget.FileName = pathInfo.FileName

                        'prepare response
                        Dim folder2 = New FolderType()
                        folder2.FolderId = New FolderIdType()
                        ' The response carries the id and change key of the new location.
                        folder2.FolderId.Id = pathInfoDst.GetEncodedPath(True, "")
                        folder2.FolderId.ChangeKey = EWSUtility.GetStoreFolderChangeKey(pathInfoDst)
                        oFolder.Add(folder2)
                        EWSUtility.SetSuccessResponseMessage(ResponseMessage, Nothing)

                        ' A notification failure is swallowed, so it cannot turn a completed move
                        ' into an error reply.
                        Try
                            ' CHANGENOTIFICATION
                            Dim ChangeNotification As New CylaTia.Connections.Notify
                            Dim strSubscriptionChangeXML As String = ChangeNotification.BuildGenericResponseHeader("MOD", "FLD", GetPostoffice, pathInfo.Mailbox, pathInfo.GetRelativeDirectory(), pathInfoDst.GetRelativeDirectory(), "")
                            Dim actionCount As Integer = ChangeNotification.SendToAllClients(GetPostoffice, pathInfo.Mailbox, pathInfo.GetRelativeDirectory(), "WEBMAIL", strSubscriptionChangeXML, strSubscriptionChangeXML.Length)
                        Catch
                        End Try
                    Else
                        Dim folder3 = New FolderType()
                        folder3.FolderId = New FolderIdType()
                        ' On a failed move the original id is echoed back with
                        ' ErrorFolderNotFound.
                        folder3.FolderId.Id = oItem.Id
                        oFolder.Add(folder3)
                        EWSUtility.SetErrorResponseMessage(ResponseMessage, ResponseCodeType.ErrorFolderNotFound, Nothing)
                    End If

                Else
                    ' Without access the message gets an empty folder array and ErrorAccessDenied.
                    EWSUtility.SetErrorResponseMessage(ResponseMessage, ResponseCodeType.ErrorAccessDenied, Nothing)
                End If
            End If
            ResponseMessage.Folders = oFolder.ToArray
            ' The element name and the message are appended together to keep the parallel arrays
            ' aligned.
            oResponseMessagesType.Add(ItemsChoiceType4.MoveFolderResponseMessage)
            oResponseMessages.Add(ResponseMessage)
        Next

        Response.ResponseMessages.Items = oResponseMessages.ToArray()
        Response.ResponseMessages.ItemsElementName = oResponseMessagesType.ToArray()

        Return returnValue
    End Function

#End Region

#Region " Response Functions "

    ''' <summary>
    ''' Writes MoveFolderResponse wrapping ResponseMessages, each entry written with the element
    ''' name MoveFolderResponseMessage. The loop expects every Items entry to be the
    ''' FolderInfoResponseMessageType that Execute builds.
    ''' </summary>
    Public Sub WriteResult(ByVal xmlWriter As System.Xml.XmlWriter)
        xmlWriter.WriteStartElement("m", "MoveFolderResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
        xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")

        For Each oType As FolderInfoResponseMessageType In Response.ResponseMessages.Items
            EWSTypeWriter.WriteType(xmlWriter, oType, Nothing, "MoveFolderResponseMessage")
        Next

        xmlWriter.WriteEndElement()  '(ResponseMessages)

        xmlWriter.WriteEndElement() ' (MoveFolderResponse)
    End Sub

    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        Dim returnValue As Boolean = True

        ' The envelope, header and body are opened before the result and the body is closed after
        ' it, so the elements nest correctly.
        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)

        WriteResult(xmlWriter)

        WriteBodyEnd(xmlWriter)

        Return returnValue

    End Function

#End Region

End Class
