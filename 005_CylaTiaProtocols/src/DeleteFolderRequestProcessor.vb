' Handles a delete-folder web service request. ParseRequest reads the folder ids and the disposal
' mode into Request, Execute deletes or moves each folder and records one response message per id,
' and WriteResponse serialises Response inside a SOAP envelope. A hard delete removes the folder
' directory from disk, drops the folder from the mailbox folder map and notifies connected
' clients. A soft delete moves the folder under Deleted Items, moves its map entry and sends a
' modification notice. Distinguished folders, ids of an unknown type and folders the user cannot
' access are refused with error messages.
Imports System.Xml
Imports CylaTia.Protocols.EWS
Imports CylaTia.Administration

Public Class DeleteFolderRequestProcessor
    Inherits SOAPRequestProcessor

    Public Request As EWS.DeleteFolderType = Nothing
    Public Response As EWS.DeleteFolderResponseType = Nothing

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    Public Overrides Function ParseRequest() As Boolean
        Dim result As Boolean = True
        Request = New EWS.DeleteFolderType
        ' Hard delete is the default when the method node has no deletetype attribute.
        Request.DeleteType = EWS.DisposalType.HardDelete
        Dim oMethod As XmlElement
        For Each oMethod In oRequest.xMethodNode.ChildNodes

            Select Case oMethod.LocalName.ToLower()
                Case "folderids" : TypeParser.Parse(oMethod, Request.FolderIds, oRequest.nm)
                Case Else
                    ' A child element other than folderids only raises a warning, and parsing
                    ' continues with the next child.
                    DoAssert("Warning: DeleteFolder Parse Error")
            End Select
        Next

        Dim oAttribute As XmlAttribute
        For Each oAttribute In oRequest.xMethodNode.Attributes

            Select Case oAttribute.LocalName.ToLower()
                Case "deletetype"
                    ' Enum.Parse is case-sensitive here and throws on a value that names no
                    ' DisposalType member. The attribute must therefore match a member name
                    ' exactly, for example HardDelete.
                    Request.DeleteType = System.Enum.Parse(GetType(EWS.DisposalType), oAttribute.Value)
            End Select
        Next

        Return result
    End Function

    ''' <summary>
    ''' Always returns True. Each folder id produces exactly one response message, success or error,
    ''' in request order, and a failure on one id does not stop the others.
    ''' </summary>
    Public Overrides Function Execute() As Boolean
        Dim result As Boolean = True
        Response = New EWS.DeleteFolderResponseType

        Dim respMessages As New List(Of ResponseMessageType)
        Dim itemsElementName As New List(Of ItemsChoiceType4)

        'Create and add the response message
        Dim oDeleteFolderResponseMessageType As Ews.FolderInfoResponseMessageType

        'Loop through each folder and remove it
        For Each oFolderId As BaseFolderIdType In Request.FolderIds
            oDeleteFolderResponseMessageType = New Ews.FolderInfoResponseMessageType
            ' This compares the exact runtime type, so only an id that is itself a
            ' DistinguishedFolderIdType takes this branch.
            If oFolderId.[GetType]() Is GetType(DistinguishedFolderIdType) Then
                'Cannot delete a distinguished ID such as a default folder - not allowed!
                EWSUtility.SetErrorResponseMessage(oDeleteFolderResponseMessageType, ResponseCodeType.ErrorDeleteDistinguishedFolder, "Access denied. Special folders cannot be deleted.")

                'Add the response to the collection
                respMessages.Add(oDeleteFolderResponseMessageType)
                itemsElementName.Add(ItemsChoiceType4.DeleteFolderResponseMessage)

                ' Continue skips the shared add at the bottom of the loop, because this branch has
                ' already added its own message.
                Continue For
            End If
            Dim folderId As EWS.FolderIdType = TryCast(oFolderId, FolderIdType)
            If Not folderId Is Nothing Then
                Dim pathDetails As ItemPathDetailsType = New ItemPathDetailsType()
                ' Decodes the encoded id into the mailbox, relative path and file name that every
                ' step below relies on.
                pathDetails.Parse(folderId.Id, ItemPathDetailsType.PathObjectType.Folder)
                EWSSOAPRequest.LogRequest("Resource: " & pathDetails.Mailbox, oRequest.User, oRequest.RequestId, Nothing)

                Dim oResourceUser As New CylaTiaUtility.ResourceUserAccess(oRequest.User)
                oResourceUser.ValidateAccess(pathDetails, True)

                If oResourceUser.HasAccess("F") Then
                    ' A plain FolderIdType can still point at a distinguished folder by its path,
                    ' so the path is checked here as well as the id type above.
                    If Not EWSUtility.IsDistinguishedFolder(pathDetails.RelativePath, True) Then
                        Dim store As EWSMailbox = EWSOrganizationCollection.GetMailbox(EWSData.Organizations, GetPostoffice(), pathDetails.Mailbox, True)
                        ' The folder map is loaded before either branch runs so that both can
                        ' update it after the store has changed.
                        Dim folderMap As EWSFolderMap = store.LoadFolderMap(False)

                        Dim actualDeleteType As Ews.DisposalType = Request.DeleteType

                        ' A folder already under Deleted Items is always hard-deleted. For
                        ' example, /Deleted Items/Old lowercases to /deleted items/old and
                        ' matches, even when the request asked for a different disposal type.
                        If pathDetails.RelativePath.ToLowerInvariant.StartsWith("/deleted items") Then
                            actualDeleteType = DisposalType.HardDelete
                            EWSSOAPRequest.LogDebug("Delete Folder (Delete from Deleted): " & pathDetails.RelativePath & ", Forcing Hard Delete", oRequest.User, oRequest.RequestId, CType(Nothing, System.Net.IPAddress))

                        End If
                        If actualDeleteType = Ews.DisposalType.HardDelete Then
                            'Hard Delete
                            Try
                                Dim physicalPath As String = pathDetails.GetStoreFolderPath

                                EWSSOAPRequest.LogDebug("Delete: " & physicalPath, oRequest.User, oRequest.RequestId, CType(Nothing, System.Net.IPAddress))

                                Try
                                    ' The recursive delete removes the folder together with its
                                    ' contents. A failure here is swallowed, so the map entry is
                                    ' still removed and success is still reported.
                                    System.IO.Directory.Delete(physicalPath, True)

                                    Try
                                        ' May not have folder XML if it was never synchronized using CalDav or CardDav, just delete it
                                        System.IO.File.Delete(physicalPath & "\..\" & "_folder.xml")
                                    Catch ex As Exception
                                    End Try

                                Catch ex As Exception
                                    'Do not report error if we are unable to delete the physical folder
                                End Try

                                EWSSOAPRequest.LogDebug("RemoveFolderMap: " & pathDetails.RelativePath, oRequest.User, oRequest.RequestId, CType(Nothing, System.Net.IPAddress))

                                'If we are successful, remove the folder from the map
                                folderMap.RemoveFolderMap(pathDetails.RelativePath, True, True)
                                EWSUtility.SetSuccessResponseMessage(oDeleteFolderResponseMessageType, Nothing)

                                Try
                                    ' Notification errors are ignored, and the response stays
                                    ' successful.
                                    Dim notify As Connections.Notify = New Connections.Notify()
                                    Dim requestText As String = notify.BuildGenericResponseHeader("DEL", "FLD", GetPostoffice(), GetMailbox(), pathDetails.RelativePath, "", "")
                                    Dim nResponse As Int32 = notify.SendToAllClients(GetPostoffice(), GetMailbox(), pathDetails.RelativePath, "WEBMAIL", requestText, requestText.Length)
                                Catch ex As Exception

                                End Try

                            Catch ex As Exception
                                'The folder is not found to delete (may have already been deleted) - indicate that this is the case
                                EWSUtility.SetErrorResponseMessage(oDeleteFolderResponseMessageType, ResponseCodeType.ErrorItemNotFound, Nothing)
                            End Try
                        Else
                            'Soft Delete - Move to Deleted Items
                            Dim targetPathDetails As ItemPathDetailsType = pathDetails.GetClone()
                            ' The target path is /Deleted Items/ followed by the segment that
                            ' GetChildFolderPathSegment takes from the source path.
                            targetPathDetails.RelativePath = "/Deleted Items/" & ItemPathDetailsType.GetChildFolderPathSegment(targetPathDetails.RelativePath)
                            EWSSOAPRequest.LogDebug("MoveFolder: " & pathDetails.RelativePath & " -> " & targetPathDetails.RelativePath, oRequest.User, oRequest.RequestId, CType(Nothing, System.Net.IPAddress))
                            ' A False result is treated as the source folder not being found, and
                            ' the map is left unchanged.
                            Dim bResult As Boolean = CylaTia.Folders.MailFolder.MoveFolder(GetPostoffice(), GetMailbox(), "", pathDetails.RelativePath, targetPathDetails.RelativePath)

                            If bResult Then
                                EWSSOAPRequest.LogDebug("MoveFolderMap: " & pathDetails.RelativePath & " --> " & targetPathDetails.RelativePath, oRequest.User, oRequest.RequestId, CType(Nothing, System.Net.IPAddress))
                                ' The map is moved only after the store move has succeeded, which
                                ' keeps the map in step with the store.
                                folderMap.MoveFolderMap(pathDetails.RelativePath, targetPathDetails.RelativePath, True, False)

                                targetPathDetails.FileName = pathDetails.FileName

                                Dim mefolder As New EWS.FolderType
                                mefolder.FolderId = New FolderIdType
                                mefolder.FolderId.Id = targetPathDetails.GetEncodedPath(True, "")
                                mefolder.FolderId.ChangeKey = EWSUtility.GetStoreFolderChangeKey(targetPathDetails)

                                EWSUtility.SetSuccessResponseMessage(oDeleteFolderResponseMessageType, Nothing)

                                Try
                                    Dim notify As Connections.Notify = New Connections.Notify()
                                    ' The MOD notice carries both the old and the new relative
                                    ' directory so that clients can relocate the folder.
                                    Dim requestText As String = notify.BuildGenericResponseHeader("MOD", "FLD", GetPostoffice, pathDetails.Mailbox, pathDetails.GetRelativeDirectory, targetPathDetails.GetRelativeDirectory, "")
                                    Dim nResponse As Int32 = notify.SendToAllClients(GetPostoffice, pathDetails.Mailbox, pathDetails.GetRelativeDirectory, "WEBMAIL", requestText, requestText.Length)
                                Catch ex As Exception

                                End Try

                            Else
                                EWSSOAPRequest.LogDebug("MoveFolder: " & pathDetails.RelativePath & ", Item not found in store", oRequest.User, oRequest.RequestId, CType(Nothing, System.Net.IPAddress))
                                'The folder is not found to delete (may have already been deleted) - indicate that this is the case
                                EWSUtility.SetErrorResponseMessage(oDeleteFolderResponseMessageType, ResponseCodeType.ErrorItemNotFound, Nothing)
                            End If
                        End If

                    Else
                        'Cannot delete a distinguished folder - not allowed!
                        EWSUtility.SetErrorResponseMessage(oDeleteFolderResponseMessageType, ResponseCodeType.ErrorDeleteDistinguishedFolder, "Access denied. Special folders cannot be deleted (especially from shared resources).")
                    End If
                Else
                    EWSUtility.SetErrorResponseMessage(oDeleteFolderResponseMessageType, ResponseCodeType.ErrorAccessDenied, Nothing)
                End If
            Else
                ' Any id that is neither distinguished nor a FolderIdType is refused with access
                ' denied.
                EWSSOAPRequest.LogDebug("Folder Type: Unknown Cast", oRequest.User, oRequest.RequestId, CType(Nothing, System.Net.IPAddress))
                EWSUtility.SetErrorResponseMessage(oDeleteFolderResponseMessageType, ResponseCodeType.ErrorAccessDenied, Nothing)
            End If

            'Add the response to the collection
            respMessages.Add(oDeleteFolderResponseMessageType)
            itemsElementName.Add(ItemsChoiceType4.DeleteFolderResponseMessage)
        Next

        'Set the array of responses
        Response.ResponseMessages = New EWS.ArrayOfResponseMessagesType
        ' Both arrays have the same length and order because every message add is paired with an
        ' element-name add.
        Response.ResponseMessages.Items = respMessages.ToArray
        Response.ResponseMessages.ItemsElementName = itemsElementName.ToArray

        Return result
    End Function

    ''' <summary>
    ''' Opens DeleteFolderResponse with the m prefix and then ResponseMessages in the same
    ''' namespace, where the inner element picks up the declared prefix. Execute must have run
    ''' first.
    ''' </summary>
    Public Sub WriteResult(ByVal xmlWriter As XmlWriter)
        xmlWriter.WriteStartElement("m", "DeleteFolderResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
        xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")

        'Loop through and write each message in the response array
        Dim oResponseMessage As FolderInfoResponseMessageType
        For Each nResponseMessageTypeItem As ResponseMessageType In Response.ResponseMessages.Items
            oResponseMessage = nResponseMessageTypeItem
            ' Each item is written as a FolderInfoResponseMessageType with a Nothing response
            ' shape. The narrowing conversion holds because Execute adds only that type.
            EWSTypeWriter.WriteType(xmlWriter, oResponseMessage, CType(Nothing, EWS.FolderResponseShapeType), "DeleteFolderResponseMessage")
        Next

        ' Closes ResponseMessages and then DeleteFolderResponse, in reverse order of opening.
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' The envelope, header and body are opened first, then the result is written inside the body
    ''' and the body is closed. Always returns True.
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
