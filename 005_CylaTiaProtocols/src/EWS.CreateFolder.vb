' Handles an EWS CreateFolder SOAP call. ParseRequest reads the parent folder id and the folders
' to create, Execute creates each folder under the parent in the mail store and records one
' response message per requested folder, and WriteResponse writes them inside the SOAP envelope.
' Each created folder is given an encoded id and change key, and a folder-added notification is
' sent to connected clients; a failed notification does not change the result. The calls must run
' in that order, because they share the Request and Response fields.
Imports CylaTia.Administration
Imports CylaTia.Protocols.EWS
Imports System.Xml

Public Class CreateFolderRequestProcessor
    Inherits SOAPRequestProcessor

    Public Request As CreateFolderType = Nothing
    Public Response As CreateFolderResponseType = Nothing

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.new(oSOAPRequest)
    End Sub

    Public Overrides Function ParseRequest() As Boolean
        Dim bResult As Boolean = True

        Dim Element As XmlElement

        Request = New CreateFolderType

        For Each Element In oRequest.xMethodNode.ChildNodes
            Select Case Element.LocalName.ToLower()
                Case "parentfolderid" : TypeParser.Parse(Element, Request.ParentFolderId, oRequest.nm)
                Case "folders" : TypeParser.Parse(Element, Request.Folders, oRequest.nm)
                ' An unknown child element only raises a DoAssert warning; parsing continues and
                ' still returns True.
                Case Else : DoAssert("Warning: CreateFolder Parse Element Unparsed")
            End Select
        Next

        Return bResult
    End Function

    ''' <summary>
    ''' The type is compared exactly, so a subclass of FolderType falls to the Else branch, which
    ''' also uses FolderClass. A ContactsFolderType gives "IPF.Contact", and a FolderType with an
    ''' empty FolderClass gives "IPF.Note".
    ''' </summary>
    Public Function GetFolderClass(ByVal oFolder As BaseFolderType) As String
        Dim sFolderClass As String

        If (oFolder.GetType() Is GetType(FolderType)) Then
            sFolderClass = oFolder.FolderClass
        ElseIf (oFolder.GetType() Is GetType(ContactsFolderType)) Then
            sFolderClass = "IPF.Contact"
        ElseIf (oFolder.GetType() Is GetType(CalendarFolderType)) Then
            sFolderClass = "IPF.Appointment"
        ElseIf (oFolder.GetType() Is GetType(TasksFolderType)) Then
            sFolderClass = "IPF.Task"
        Else
            sFolderClass = oFolder.FolderClass
        End If

        If String.IsNullOrEmpty(sFolderClass) Then
            sFolderClass = "IPF.Note"
        End If

        Return sFolderClass
    End Function

    Public Overrides Function Execute() As Boolean
        Dim bResult As Boolean = True

        Response = New CreateFolderResponseType
        Response.ResponseMessages = New ArrayOfResponseMessagesType
        Dim ResponseMessages As New List(Of ResponseMessageType)()
        Dim ResponseMessageState As New List(Of ItemsChoiceType4)()

        ' One response message is added per requested folder, so the reply holds as many messages
        ' as Request.Folders. A folder with an empty DisplayName fails with
        ' ErrorCreateSubfolderAccessDenied without touching the store.
        For Each oFolder As BaseFolderType In Request.Folders
            ' Init the response message
            Dim ResponseMessage As New FolderInfoResponseMessageType

            If Not String.IsNullOrEmpty(oFolder.DisplayName) Then

                ' Extract the relative folder path of the parent folderid
                Dim oParent = EWSUtility.GetItemPathDetailsFromFolderId(Request.ParentFolderId, oRequest.User)

                Dim sFolderRelativePath = String.Empty
                Dim UserAccess = New CylaTiaUtility.ResourceUserAccess(oRequest.User)
                UserAccess.ValidateAccess(oParent, True)

                If UserAccess.HasAccess("F") Then
                    If Not oParent Is Nothing Then
                        sFolderRelativePath = oParent.GetStoreRelativeFolderPath
                    Else
                        ' An empty relative path places the new folder directly under the mailbox
                        ' root.
                        sFolderRelativePath = "" '' Assume the mailbox root
                    End If

                    Dim bOK As Boolean = True
                    ' The display name is encoded by Mailbox.RFC3501_EncodeMailbox before it is
                    ' used as the folder's store name and in its path.
                    Dim sFolderRelativeName = Mailbox.RFC3501_EncodeMailbox(oFolder.DisplayName, True)
                    Dim sFolderClass As String = GetFolderClass(oFolder)

                    ' Any exception from CreateFolder sets bOK to False, which becomes
                    ' ErrorCreateSubfolderAccessDenied; the exception detail is not kept.
                    Try
                        ' Do the Create Folder
                        Folders.MailFolder.CreateFolder(GetPostoffice(), oParent.Mailbox, "", sFolderRelativePath, sFolderRelativeName, sFolderClass)
                    Catch ex As Exception
                        bOK = False
                    End Try

                    If bOK Then
                        ' Setup the folder values
                        EWSUtility.SetSuccessResponseMessage(ResponseMessage, Nothing)

                        Dim oFolders(0) As BaseFolderType
                        ' The new folder's path is built from the parent path plus the encoded
                        ' name, then turned into the id and change key returned on the client's
                        ' own folder object.
                        Dim folderName As String = ItemPathDetailsType.AppendRelativeFolderPath(sFolderRelativePath, sFolderRelativeName)
                        Dim oItemPathDetails = New ItemPathDetailsType(folderName, oParent.Mailbox, GetPostoffice())
                        Dim sEncodedPath As String = oItemPathDetails.GetEncodedPath(True, "")
                        oFolder.FolderId = New FolderIdType With {.Id = sEncodedPath, .ChangeKey = EWSUtility.GetStoreFolderChangeKey(oItemPathDetails)}
                        oFolders(0) = oFolder
                        ResponseMessage.Folders = oFolders

                        ' We now need to send a notification that the folder has been added
                        Dim iClients As Integer
                        ' The ADD/FLD header carries the folder's relative directory and the flags
                        ' derived from its class, and is sent to clients as "WEBMAIL". Exceptions
                        ' are swallowed, so the folder still reports success.
                        Try
                            Dim oNotify As New CylaTia.Connections.Notify

                            Dim strHeader As String
                            strHeader = oNotify.BuildGenericResponseHeader("ADD", "FLD", Me.GetPostoffice, oParent.Mailbox, _
                                            ItemPathDetailsBase.RelativePathToRelativeDirectory(folderName), _
                                                CylaTia.Folders.MailFolder.GetFlagsFromFolderClass(sFolderClass), "")

                            iClients = oNotify.SendToAllClients(Me.GetPostoffice, oParent.Mailbox, ItemPathDetailsBase.RelativePathToRelativeDirectory(folderName), "WEBMAIL", strHeader, strHeader.Length)
                        Catch ex As Exception
                        End Try
                    Else
                        EWSUtility.SetErrorResponseMessage(ResponseMessage, ResponseCodeType.ErrorCreateSubfolderAccessDenied, Nothing)
                    End If
                Else
                    ' Access Denied to Create the Folder
                    EWSUtility.SetErrorResponseMessage(ResponseMessage, ResponseCodeType.ErrorCreateSubfolderAccessDenied, Nothing)
                End If

            Else
                ' Could not create the item - Response Message Error
                EWSUtility.SetErrorResponseMessage(ResponseMessage, ResponseCodeType.ErrorCreateSubfolderAccessDenied, Nothing)
            End If

            ' Add response to list
            ResponseMessages.Add(ResponseMessage)
            ResponseMessageState.Add(ItemsChoiceType4.CreateFolderResponseMessage)
        Next

        ' The messages and their element-name tags were added in step, so the two arrays stay
        ' index-aligned.
        Response.ResponseMessages.Items = ResponseMessages.ToArray
        Response.ResponseMessages.ItemsElementName = ResponseMessageState.ToArray

        Return bResult
    End Function

    Public Overrides Function WriteResponse(ByRef xmlWriter As XmlWriter) As Boolean
        Dim bResult As Boolean = True

        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)

        xmlWriter.WriteStartElement("m", "CreateFolderResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
        xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")

        ' Each item is cast to FolderInfoResponseMessageType, the only message type Execute adds.
        For Each ResponseMessage As FolderInfoResponseMessageType In Response.ResponseMessages.Items
            EWSTypeWriter.WriteType(xmlWriter, ResponseMessage, Nothing, "CreateFolderResponseMessage")
        Next

        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()

        WriteBodyEnd(xmlWriter)

        Return bResult
    End Function
End Class
