Imports System.Xml
Imports System.Collections.Generic
Imports CylaTia.Administration
Imports CylaTia.Protocols.EWS

Public Class GetFolderRequestProcessor
    Inherits SOAPRequestProcessor
    Public folderRequest As GetFolderType = Nothing
    Public folderResponse As GetFolderResponseType = Nothing

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    ''' <summary>
    ''' Returns True when the address names another mailbox than the caller's (case-insensitive
    ''' local part). With the same local part, it returns True only when the domain lookup does
    ''' not return 1. A null address, or one that does not split into exactly two parts on "@",
    ''' gives False.
    ''' </summary>
    Public Function IsDelegate(ByVal mailbox As EmailAddressType) As Boolean
        Dim bReturn As Boolean = False
        Dim Email() As String

        If mailbox IsNot Nothing AndAlso mailbox.EmailAddress IsNot Nothing Then
            Email = mailbox.EmailAddress.Split("@"c)
            If Email.Count = 2 Then
                If Not GetMailbox.ToLowerInvariant = Email(0).ToLowerInvariant Then
                    bReturn = True
                Else
                    Dim oDomain As New Domain

                    Try
                        oDomain.DomainName = Email(1)
                        oDomain.AccountName = ""
                        oDomain.Status = -1
                        oDomain.DomainRedirectionHosts = ""
                        oDomain.DomainRedirectionStatus = -1

                        ' The domain object is disposed in Finally even if the lookup throws.
                        bReturn = Not (oDomain.GetDomain = 1)
                    Finally
                        If oDomain IsNot Nothing Then
                            oDomain.Dispose()
                        End If
                    End Try
                End If
            End If
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Builds one response message per requested folder id, in request order. Per-folder
    ''' failures become error messages instead of failing the whole response.
    ''' </summary>
    Public Function CylaTiaGetFolder(ByVal folderRequest As GetFolderType) As GetFolderResponseType
        Dim folderResponse As GetFolderResponseType = Nothing
        folderResponse = New GetFolderResponseType
        folderResponse.ResponseMessages = New ArrayOfResponseMessagesType
        Dim responses As New List(Of ResponseMessageType)

        If folderRequest.FolderIds IsNot Nothing Then
            For Each folderid As BaseFolderIdType In folderRequest.FolderIds
                Dim temp As ItemPathDetailsType = Nothing
                ' A distinguished id names a well-known folder and optionally a mailbox. Any
                ' other id is cast to FolderIdType and decoded from its encoded path.
                Dim distinguishedid As DistinguishedFolderIdType = TryCast(folderid, DistinguishedFolderIdType)
                Dim response_msg As New FolderInfoResponseMessageType
                Dim user As CylaTiaUtility.ResourceUserAccess = Nothing
                Dim folder As BaseFolderType = Nothing
                ' Starts as the access-denied code. Denial paths append a reason, and an
                ' unparsable distinguished name reuses it unchanged.
                Dim err = "ErrorAccessDenied"
                Dim bAccessDenied As Boolean = False

                If distinguishedid IsNot Nothing Then
                    ' GetName returns Nothing for a value outside the enum, which is reported
                    ' as ErrorItemNotFound.
                    Dim sfoldername = System.Enum.GetName(GetType(DistinguishedFolderIdNameType), distinguishedid.Id)
                    If sfoldername IsNot Nothing Then
                        EWSSOAPRequest.LogDebug("Folder Type: Distinguished", oRequest.User, oRequest.RequestId, Nothing)
                        user = New CylaTiaUtility.ResourceUserAccess(oRequest.User)
                        user.sFolder = EWSUtility.GetFolderPathFromDistinguishedName(sfoldername)
                        ' A distinguished name with no store folder mapping is reported as an
                        ' internal server error.
                        If Not String.IsNullOrEmpty(user.sFolder) Then
                            Dim Impersonated = CylaTiaUtility.ResourceUserAccess.GetUserByEmailAddress(user.ResourceUser, distinguishedid.Mailbox, user.AuthUser.GetPostoffice)
                            ' If the mailbox named in the request cannot be resolved, access
                            ' falls back to the caller's own mailbox. A resolved mailbox is
                            ' treated as delegated only when it is a delegate resource.
                            If Impersonated Then
                                If user.IsDelegateResource Then
                                    user.SetDelegateAccess()
                                Else
                                    user.SetToSelf()
                                End If
                            Else
                                user.SetToSelf()
                            End If
                            temp = New ItemPathDetailsType(user.sFolder, user.ResourceUser.GetMailboxName, user.ResourceUser.GetPostoffice)
                            user.ValidateAccess(temp, False)
                            ' The "root" folder is exempt from the read-right check; every
                            ' other distinguished folder needs "R".
                            If sfoldername = "root" Or (user.HasAccess("R")) Then
                                EWSSOAPRequest.LogDebug("Access Permitted:Path=" & temp.RelativePath & ", Mailbox=" & temp.Mailbox & ", Postoffice=" & temp.Postoffice, oRequest.User, oRequest.RequestId, Nothing)
                                Dim bPathExists As Boolean = True

                                ' The caller's own folders are taken to exist. For another
                                ' mailbox, the store directory must be present on disk.
                                If user.IsSelfResource Then
                                    bPathExists = True
                                Else
                                    bPathExists = IO.Directory.Exists(temp.GetStoreFolderPath)
                                End If

                                If bPathExists Then
                                    folder = EWSUtility.CreateFolderObject(temp.GetFolderClass)
                                    folder.FolderId = New FolderIdType
                                    folder.FolderId.Id = temp.GetEncodedPath(True, "")
                                    folder.FolderId.ChangeKey = EWSUtility.GetStoreFolderChangeKey(temp)
                                    If sfoldername = "msgfolderroot" Then
                                        folder.DisplayName = "Top of Information Store"
                                    Else
                                        folder.DisplayName = temp.GetDisplayName(True)
                                    End If

                                    Dim templ2 As FolderType = TryCast(folder, FolderType)
                                    If templ2 IsNot Nothing Then
                                        templ2.UnreadCountSpecified = True

                                        Dim nFolderStatus As MailFolders.IFOLDERSTATUSTYPE = Nothing
                                        ' Only a return of 1 fills the counts on this path.
                                        ' Otherwise TotalCount stays unspecified, while
                                        ' UnreadCountSpecified is already True.
                                        If MailFolders.GetCachedStatus(temp.Postoffice, temp.Mailbox, temp.RelativePath, nFolderStatus) = 1 Then
                                            templ2.TotalCountSpecified = True
                                            templ2.TotalCount = nFolderStatus.NumMessages
                                            templ2.UnreadCountSpecified = True
                                            ' Unread is total minus seen. Counts from the cache
                                            ' can disagree, so a negative result is clamped; for
                                            ' example, 10 messages with 12 seen gives -2, which
                                            ' becomes 0.
                                            templ2.UnreadCount = nFolderStatus.NumMessages - nFolderStatus.NumSeen
                                            If templ2.UnreadCount < 0 Then
                                                templ2.UnreadCount = 0
                                            End If
                                        End If
                                    End If
                                Else
                                    EWSSOAPRequest.LogDebug("Path does not exist: Path=" & temp.RelativePath & ", Mailbox=" & temp.Mailbox & ", Postoffice=" & temp.Postoffice, oRequest.User, oRequest.RequestId, Nothing)
                                End If
                            Else
                                EWSSOAPRequest.LogDebug("Access Denied (Error=ErrorAccessDenied): returning ErrorSyncFolderNotFound :Path=" & temp.RelativePath & ", Mailbox=" & temp.Mailbox & ", Postoffice=" & temp.Postoffice, oRequest.User, oRequest.RequestId, Nothing)
                                folder = New FolderType
                                folder.FolderId = New FolderIdType
                                EWSSOAPRequest.LogDebug("Sharing Status: " & EWSConfig.Sharing.Value, oRequest.User, oRequest.RequestId, Nothing)
                                ' The reason appended to the error depends on whether sharing
                                ' is switched off (0) or the folder simply was not shared.
                                If EWSConfig.Sharing.Value = 0 Then
                                    err = err + " (Sharing is disabled)"
                                Else
                                    err = err + " (Folder not shared)"
                                End If
                                EWSUtility.SetErrorResponseMessage(response_msg, ResponseCodeType.ErrorItemNotFound, err)
                                EWSSOAPRequest.LogDebug("Warning: AssertTriggered: ErrorItemNotFound", oRequest.User, oRequest.RequestId, Nothing)
                                bAccessDenied = True
                            End If
                        Else
                            err = "An internal server error occurred. The operation failed.)"
                            EWSUtility.SetErrorResponseMessage(response_msg, ResponseCodeType.ErrorInternalServerError, err)
                            EWSSOAPRequest.LogDebug("Warning: AssertTriggered: Unable to resolve distinguished name to folder name", oRequest.User, oRequest.RequestId, Nothing)
                        End If
                    Else
                        EWSUtility.SetErrorResponseMessage(response_msg, ResponseCodeType.ErrorItemNotFound, err)
                        EWSSOAPRequest.LogDebug("Warning: AssertTriggered: Unable to parse distinguished name to enumeration", oRequest.User, oRequest.RequestId, Nothing)
                    End If
                Else
                    EWSSOAPRequest.LogDebug("Folder Type: Normal", oRequest.User, oRequest.RequestId, Nothing)
                    Dim normalid As FolderIdType = DirectCast(folderid, FolderIdType)
                    temp = New ItemPathDetailsType
                    If temp.Parse(normalid.Id, ItemPathDetailsType.PathObjectType.Folder) Then
                        folder = EWSUtility.CreateFolderObject(temp.GetFolderClass)
                        folder.FolderId = New FolderIdType
                        folder.FolderId.Id = normalid.Id
                        user = New CylaTiaUtility.ResourceUserAccess(oRequest.User)
                        user.sFolder = temp.GetStoreRelativeFolderPath()
                        ' The target mailbox comes from the decoded id, and the authenticated
                        ' mailbox is recorded as impersonator, so delegate rights are judged
                        ' against the id's owner.
                        user.ResourceUser = New EWSUser(temp.Mailbox, user.AuthUser.Account) With {.Impersonator = user.AuthUser.GetMailboxName}
                        If user.IsDelegateResource Then
                            user.SetDelegateAccess()
                        Else
                            user.SetToSelf()
                        End If
                        user.ValidateAccess(temp, True)
                        ' The caller always sees their own folders; anyone else needs read
                        ' rights.
                        If Not (user.IsSelfResource OrElse user.HasAccess("R")) Then
                            EWSSOAPRequest.LogDebug("Access Denied (Error=ErrorAccessDenied): returning ErrorItemNotFound :Path=" & temp.RelativePath & ", Mailbox=" & temp.Mailbox & ", Postoffice=" & temp.Postoffice, oRequest.User, oRequest.RequestId, Nothing)
                            If EWSConfig.Sharing.Value = 0 Then
                                err = err + " (Sharing is disabled)"
                            Else
                                err = err + " (Folder not shared)"
                            End If
                            EWSUtility.SetErrorResponseMessage(response_msg, ResponseCodeType.ErrorItemNotFound, err)
                            bAccessDenied = True
                        End If
                    Else
                        folder = New FolderType
                        folder.FolderId = New FolderIdType
                        folder.FolderId.Id = normalid.Id
                        If temp IsNot Nothing Then
                            folder.DisplayName = temp.GetDisplayName(True)
                        End If
                        ' Clearing temp makes the shared step below answer ErrorFolderNotFound
                        ' for an id that could not be parsed.
                        temp = Nothing
                    End If
                End If

                ' A denied folder must not leak details, so the placeholder folder built on
                ' the distinguished path is dropped here and only the error remains.
                If bAccessDenied Then
                    response_msg.Folders = Nothing
                ElseIf folder IsNot Nothing Then
                    If temp IsNot Nothing Then
                        folder.DisplayName = temp.GetDisplayName(True)
                        folder.FolderId.ChangeKey = EWSUtility.GetStoreFolderChangeKey(temp)
                        ' An id without a mailbox is resolved against the caller's mailbox, so
                        ' the paths and status lookups below have an owner.
                        If String.IsNullOrEmpty(temp.Mailbox) Then
                            temp.Mailbox = GetMailbox()
                        End If
                        EWSSOAPRequest.LogRequest("Resource: " & temp.Mailbox, oRequest.User, oRequest.RequestId, Nothing)
                        Dim FolderProps As New CylaTia.Folders.MailFolder.FolderProperties
                        If CylaTia.Folders.MailFolder.GetFolderDetails(FolderProps, ItemPathDetailsType.GetStoreFolderPath(temp.Postoffice, temp.Mailbox, temp.RelativePath, True), temp.RelativePath) Then
                            folder.ChildFolderCountSpecified = False
                            folder.ChildFolderCount = FolderProps.NumChildren
                        End If
                        ' The parent id is encoded from the parent path segment under the
                        ' caller's postoffice. It carries the current change key, not the
                        ' parent's store change key.
                        Dim sParentFolder = ItemPathDetailsType.GetParentFolderPathSegment(temp.RelativePath)
                        Dim tempParent As New ItemPathDetailsType(sParentFolder, temp.Mailbox, GetPostoffice)
                        folder.ParentFolderId = New FolderIdType
                        folder.ParentFolderId.Id = tempParent.GetEncodedPath(True, "")
                        folder.ParentFolderId.ChangeKey = EWSUtility.GetCurrentChangeKey
                        folder.DistinguishedFolderIdSpecified = EWSUtility.TryGetDistinguishedNameFromFolderPath(temp.RelativePath, folder.DistinguishedFolderId)
                        ' Effective rights and the permission set follow the access state that
                        ' ValidateAccess left in user.
                        EWSUtility.GetEffectiveRights(user, folder.EffectiveRights)
                        EWSPermissions.SetPermissionSet(folder, temp, GetMailbox, GetPostoffice)

                        Dim nFolderStatus As MailFolders.IFOLDERSTATUSTYPE = Nothing
                        ' On this path any nonzero result counts as a hit. Zero falls to the
                        ' branch below, which reports both counts as 0 instead of omitting
                        ' them.
                        If MailFolders.GetCachedStatus(GetPostoffice, temp.Mailbox, temp.GetStoreRelativeFolderPath, nFolderStatus) <> 0 Then
                            folder.TotalCountSpecified = True
                            folder.TotalCount = nFolderStatus.NumMessages
                            Dim templ2 As FolderType = TryCast(folder, FolderType)
                            If templ2 IsNot Nothing Then
                                templ2.UnreadCountSpecified = True
                                templ2.UnreadCount = nFolderStatus.NumMessages - nFolderStatus.NumSeen
                                If templ2.UnreadCount < 0 Then
                                    templ2.UnreadCount = 0
                                End If
                            End If
                        Else
                            folder.TotalCountSpecified = True
                            folder.TotalCount = 0
                            Dim templ2 As FolderType = TryCast(folder, FolderType)
                            If templ2 IsNot Nothing Then
                                templ2.UnreadCountSpecified = True
                                templ2.UnreadCount = 0
                            End If
                        End If

                        ' Get the extended properties
                        FindFolderRequestProcessor.GetExtendedFolderProperties(temp, folder, user)
                        response_msg.Folders = New BaseFolderType() {folder}

                    Else
                        EWSUtility.SetErrorResponseMessage(response_msg, ResponseCodeType.ErrorFolderNotFound, Nothing)
                    End If
                Else
                    err = "The specified folder could not be found in the store. (no store folder mapping)"
                    EWSUtility.SetErrorResponseMessage(response_msg, ResponseCodeType.ErrorFolderNotFound, err)
                End If

                ' Every response message carries a Folders array, even on error or denial, so
                ' the writer always has an element to emit.
                If response_msg.Folders Is Nothing Then
                    response_msg.Folders = New BaseFolderType(0) {}
                End If

                responses.Add(response_msg)
            Next
        Else
            Dim response_msg As New FolderInfoResponseMessageType
            response_msg.MessageText = "Malformed Request"
            EWSUtility.SetErrorResponseMessage(response_msg, ResponseCodeType.ErrorInvalidIdMalformed, Nothing)
            responses.Add(response_msg)
        End If

        folderResponse.ResponseMessages.Items = responses.ToArray

        Dim t3 As New List(Of ItemsChoiceType4)
        folderResponse.ResponseMessages.ItemsElementName = t3.ToArray
        Return folderResponse
    End Function

    ''' <summary>
    ''' Always returns True; problems are reported inside the per-folder response messages.
    ''' </summary>
    Public Overrides Function Execute() As Boolean
        Dim bReturn As Boolean = True
        folderResponse = CylaTiaGetFolder(folderRequest)
        Return bReturn
    End Function

    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        Dim bReturn As Boolean = True

        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)

        WriteResult(xmlWriter)

        WriteBodyEnd(xmlWriter)
        Return bReturn
    End Function

    Public Overrides Function ParseRequest() As Boolean
        Dim bReturn As Boolean = True

        folderRequest = New GetFolderType

        ' Only FolderShape and FolderIds are read. Any other child element raises an assert
        ' but does not fail the parse.
        For Each xparam As System.Xml.XmlElement In oRequest.xMethodNode.ChildNodes
            Select Case xparam.LocalName.ToLower
                Case "foldershape"
                    TypeParser.Parse(xparam, folderRequest.FolderShape, oRequest.nm)

                Case "folderids"

                    TypeParser.Parse(xparam, folderRequest.FolderIds, oRequest.nm)
                Case Else
                    DoAssert("Warning: GetFolder Parse Error")
            End Select
        Next

        Return bReturn
    End Function

    ''' <summary>
    ''' Requires Execute to have filled folderResponse. The requested FolderShape controls which
    ''' properties each folder message writes.
    ''' </summary>
    Public Sub WriteResult(ByVal xmlWriter As System.Xml.XmlWriter)
        xmlWriter.WriteStartElement("m", "GetFolderResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
        xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")
        For Each response As FolderInfoResponseMessageType In folderResponse.ResponseMessages.Items
            EWSTypeWriter.WriteType(xmlWriter, response, folderRequest.FolderShape, "GetFolderResponseMessage")
        Next
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()
    End Sub
End Class
