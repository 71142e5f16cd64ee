' Copies mail folders on disk for a folder copy SOAP request. ParseRequest reads the destination
' and source folder ids into Request. Execute resolves the destination once and then, for each
' source folder, checks access and calls CopyFolder. CopyFolder maps relative store paths to
' absolute directories and mirrors them with CopyDirectory. Execute then records a response
' message with the new or original folder id, and WriteResponse serialises those messages from
' Response, so the three calls must run in that order.
Imports CylaTia.Administration
Imports CylaTia.Protocols.EWS
Imports System.IO
Imports System.Xml

Public Class CopyFolderRequestProcessor
    Inherits SOAPRequestProcessor

    ''' <summary>
    ''' ParseRequest sets Request and Execute sets Response. Execute needs Request, and WriteResult
    ''' needs Response.
    ''' </summary>
    Public Request As CopyFolderType = Nothing
    Public Response As CopyFolderResponseType = Nothing

    Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    Public Overrides Function ParseRequest() As Boolean
        Dim bExternalSuccess As Boolean = True

        Request = New CopyFolderType()

        For Each oNode As XmlElement In oRequest.xMethodNode.ChildNodes
            Select Case oNode.LocalName.ToLower
                Case "tofolderid"
                    TypeParser.Parse(oNode, Request.ToFolderId, oRequest.nm)
                Case "folderids"
                    TypeParser.Parse(oNode, Request.FolderIds, oRequest.nm)
            End Select
        Next oNode

        Return bExternalSuccess
    End Function

    ''' <summary>
    ''' Matches the store root and a fixed set of top-level folder paths case-insensitively. Nested
    ''' paths such as "\Inbox\Sub" return False and can be copied.
    ''' </summary>
    Private Function RelativePathIsSpecialFolder(ByVal SourceRelativePath As String) As Boolean
        Select Case SourceRelativePath.ToLowerInvariant
            Case "\"
                RelativePathIsSpecialFolder = True
            Case "\inbox"
                RelativePathIsSpecialFolder = True
            Case "\sent items"
                RelativePathIsSpecialFolder = True
            Case "\drafts"
                RelativePathIsSpecialFolder = True
            Case "\notes"
                RelativePathIsSpecialFolder = True
            Case "\deleted items"
                RelativePathIsSpecialFolder = True
            Case "\sent items"
                RelativePathIsSpecialFolder = True
            Case "\junk"
                RelativePathIsSpecialFolder = True
            Case Else
                RelativePathIsSpecialFolder = False
        End Select
    End Function

    ''' <summary>
    ''' Mirrors the source tree under the destination by replacing the source path text inside each
    ''' enumerated path. For example, with source "R\A" and destination "D\A", "R\A\x\m.eml" becomes
    ''' "D\A\x\m.eml". Directories are created before files so that each copy target's parent
    ''' exists.
    ''' </summary>
    Private Function CopyDirectory(SourcePath As String, DestinationPath As String) As Boolean
        Try

            '
            '   Create our target subfolders
            '
            For Each newPath As String In System.IO.Directory.GetDirectories(SourcePath, "*", SearchOption.AllDirectories)
                ' Failures on single directories or files are swallowed, so a partial copy still
                ' returns True. Only an error while enumerating the source, such as a missing
                ' source directory, returns False.
                Try
                    System.IO.Directory.CreateDirectory(newPath.Replace(SourcePath, DestinationPath))
                Catch ex As Exception

                End Try
            Next newPath

            '
            '   Copy all the files & Replaces any files with the same name
            '
            For Each newPath As String In System.IO.Directory.GetFiles(SourcePath, "*.*", SearchOption.AllDirectories)
                Try
                    ' The True argument overwrites files that already exist at the destination.
                    File.Copy(newPath, newPath.Replace(SourcePath, DestinationPath), True)
                Catch ex As Exception

                End Try
            Next newPath
            Return True

        Catch ex As Exception
            Return False
        End Try


    End Function

    Private Function CopyFolder(ByVal Postoffice As String, ByVal Mailbox As String, ByVal SourceRelativePath As String, ByVal TargetRelativePath As String) As Boolean
        Dim bExternalSuccess As Boolean = True
        Dim sStoreRootPath As String
        Dim sSourceAbsolutePath As String
        Dim sTargetAbsolutePath As String
        Dim sNewFolderName As String

        ' Special folders are skipped without touching the disk and still return True, so Execute
        ' reports them as copied.
        If RelativePathIsSpecialFolder(SourceRelativePath) = False Then

            sStoreRootPath = ItemPathDetailsType.GetStoreUserRootPath(Mailbox, Postoffice)
            sSourceAbsolutePath = ItemPathDetailsType.AppendFolderPath(sStoreRootPath, SourceRelativePath)
            sTargetAbsolutePath = ItemPathDetailsType.AppendFolderPath(sStoreRootPath, TargetRelativePath)
            ' The new folder is named by the segment GetChildFolderPathSegment takes from the
            ' source path, and it is placed inside the target path.
            sNewFolderName = ItemPathDetailsType.GetChildFolderPathSegment(SourceRelativePath)
            sTargetAbsolutePath = ItemPathDetailsType.AppendFolderPath(sTargetAbsolutePath, sNewFolderName)
            bExternalSuccess = CopyDirectory(sSourceAbsolutePath, sTargetAbsolutePath)

            ' Mark cache dirty
            modStore.MakeMailboxFoldersDirty(Postoffice, Mailbox, "")
            ' object hierarchy modified
        End If
        Return bExternalSuccess
    End Function

    Public Overrides Function Execute() As Boolean
        Dim bExternalSuccess As Boolean = True
        Response = New CopyFolderResponseType
        Dim folderTypeList As List(Of FolderType)

        Dim oMoveItemResponse As New CopyFolderResponseType

        Response.ResponseMessages = New Protocols.EWS.ArrayOfResponseMessagesType
        Dim responseMessages As New List(Of EWS.ResponseMessageType)
        Dim responseClasses As New List(Of EWS.ItemsChoiceType4)
        ' The destination is resolved once for all source folders, and its RelativePath is the
        ' base for every copied folder's new path.
        Dim ResolvedToFolderDetails As ItemPathDetailsType = EWSUtility.GetItemPathDetailsFromFolderId(Request.ToFolderId, oRequest.User)

        For Each oFolderId As FolderIdType In Request.FolderIds

            Dim moveItemResult As New FolderInfoResponseMessageType
            folderTypeList = New List(Of EWS.FolderType)
            Dim itemList As New List(Of EWS.ItemType)

            ' Only ids whose runtime type is exactly FolderIdType are copied. Other ids, and ids
            ' the user lacks the "F" right on, get no success or error call and return a message
            ' with an empty Folders array.
            If oFolderId.GetType Is GetType(EWS.FolderIdType) Then
                Dim oFolderIdHelper As New ItemPathDetailsType
                Dim updatedFolderDetails As ItemPathDetailsType

                oFolderIdHelper.Parse(oFolderId.Id, ItemPathDetailsType.PathObjectType.Folder)

                updatedFolderDetails = New ItemPathDetailsType
                ' The clone keeps the source folder's other details, and only RelativePath
                ' changes: it becomes the source path appended under the destination path.
                updatedFolderDetails = oFolderIdHelper.GetClone
                updatedFolderDetails.RelativePath = ItemPathDetailsType.AppendRelativeFolderPath(ResolvedToFolderDetails.RelativePath, oFolderIdHelper.RelativePath)

                Dim ua As New CylaTiaUtility.ResourceUserAccess(oRequest.User)
                ua.ValidateAccess(oFolderIdHelper, True)

                If ua.HasAccess("F") = True Then

                    ' The copy uses the request's postoffice and mailbox, not those parsed from
                    ' the folder id.
                    Dim bSuccess As Boolean = CopyFolder(GetPostoffice(), GetMailbox(), oFolderIdHelper.RelativePath, updatedFolderDetails.RelativePath)

                    If bSuccess = True Then

                        ResolvedToFolderDetails.FileName = oFolderIdHelper.FileName

                        Dim newFolder As New EWS.FolderType
                        newFolder.FolderId = New EWS.FolderIdType
                        ' The returned id is encoded from the new path, with a change key read
                        ' from the store for that path.
                        newFolder.FolderId.Id = updatedFolderDetails.GetEncodedPath(True, "")
                        newFolder.FolderId.ChangeKey = EWSUtility.GetStoreFolderChangeKey(updatedFolderDetails)
                        folderTypeList.Add(newFolder)

                        EWSUtility.SetSuccessResponseMessage(moveItemResult, Nothing)
                    Else
                        ' When the copy fails, the original id is echoed back with
                        ' ErrorItemNotFound.
                        Dim oldFolder As New EWS.FolderType
                        oldFolder.FolderId = New EWS.FolderIdType
                        oldFolder.FolderId.Id = oFolderId.Id

                        folderTypeList.Add(oldFolder)

                        EWSUtility.SetErrorResponseMessage(moveItemResult, ResponseCodeType.ErrorItemNotFound, Nothing)
                    End If
                End If
            End If


            moveItemResult.Folders = folderTypeList.ToArray()
            ' Every message is tagged MoveFolderResponseMessage here, while WriteResult writes
            ' each one under the CopyFolderResponseMessage element name.
            responseClasses.Add(EWS.ItemsChoiceType4.MoveFolderResponseMessage)
            responseMessages.Add(moveItemResult)
        Next oFolderId

        Response.ResponseMessages.Items = responseMessages.ToArray
        Response.ResponseMessages.ItemsElementName = responseClasses.ToArray

        Return bExternalSuccess
    End Function

    Sub WriteResult(ByVal xmlWriter As XmlWriter)
        xmlWriter.WriteStartElement("m", "CopyFolderResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
        xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")

        ' Each item is cast to FolderInfoResponseMessageType, which is the only type Execute adds.
        For Each responseMessageOjb As FolderInfoResponseMessageType In Response.ResponseMessages.Items
            EWSTypeWriter.WriteType(xmlWriter, responseMessageOjb, Nothing, "CopyFolderResponseMessage")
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
