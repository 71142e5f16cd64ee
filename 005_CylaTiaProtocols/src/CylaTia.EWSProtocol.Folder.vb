''' <summary>
''' Keeps per-mailbox EWS state and applies folder property changes to the mail store. An
''' EWSOrganization owns an EWSMailboxCollection, which hands out EWSMailbox objects keyed by
''' lowercased mailbox name. Each mailbox lazily loads a persistent Guid and a folder map that
''' translates between folder paths and ids, falling back to the shared distinguished-folder map
''' first. The EWSFolder helpers turn EWS rename and permission-set updates into store renames,
''' folder-map renames, client notifications and per-user access grants, and write the resulting id
''' and change key back to the caller's folder id.
''' </summary>
Public Class EWSMailbox
    Dim mut As New Object

    Public AccountName As String
    Public MailboxName As String

    ''' <summary>
    ''' Stays Nothing until LoadFolderMap runs; both TryGet methods call it before touching the map,
    ''' so other code should go through LoadFolderMap rather than read this field directly.
    ''' </summary>
    Public FolderMap As EWSFolderMap = Nothing
    Public Subscriptions As New List(Of String)

    ''' <summary>
    ''' Cached copy of the mailbox Guid option, so storage is read at most once per instance once a
    ''' value exists.
    ''' </summary>
    Private sObjectGuid As String

    ''' <summary>
    ''' On first use, reads the stored "Guid" mailbox option; if none is stored, it generates a new
    ''' Guid and saves it, so later instances for the same account and mailbox get the same value.
    ''' Any exception yields an empty string instead of a Guid.
    ''' </summary>
    Public Function GetObjectGuid() As String
        Try
            If String.IsNullOrEmpty(sObjectGuid) Then
                sObjectGuid = Configuration.Providers.Options.GetMailboxOption(AccountName, MailboxName, "Guid", "")

                If String.IsNullOrEmpty(sObjectGuid) Then
                    sObjectGuid = Guid.NewGuid.ToString
                    Configuration.Providers.Options.SetMailboxOption(AccountName, MailboxName, "Guid", sObjectGuid)
                End If
            End If

            Return sObjectGuid
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Tries the distinguished (standard) folder map first, then this mailbox's own map, and
    ''' creates and saves a new entry when the path is unknown. Every branch sets success to True,
    ''' so the result is True whenever the method returns normally.
    ''' </summary>
    Public Function TryGetFolderMappingByPath(ByVal sPath As String, ByRef Entry As Protocols.EWSFolderMapEntry) As Boolean
        Dim bSuccess As Boolean = False

        'See if we have a standard name first
        Entry = EWSFolderMap.GetDistinguishedFolderMapByPath(sPath)

        If Entry Is Nothing Then
            'Next try path for this mailbox
            'Load map if needed
            LoadFolderMap()
            Entry = FolderMap.FolderMapExists(sPath)

            If Entry Is Nothing Then
                'Create if does not exists
                Entry = FolderMap.AddFolderMap(sPath, False)
                bSuccess = True
                FolderMap.Save(True)
            Else
                bSuccess = True
            End If
        Else
            bSuccess = True
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Unlike the path lookup, this never creates an entry; an id found in neither the
    ''' distinguished map nor this mailbox's map returns False and leaves Entry as Nothing.
    ''' </summary>
    Public Function TryGetFolderMappingByUID(ByVal sUIDPath As String, ByRef Entry As Protocols.EWSFolderMapEntry) As Boolean
        Dim bSuccess As Boolean = False

        Entry = EWSFolderMap.GetDistinguishedFolderMapByUID(sUIDPath)

        If Entry Is Nothing Then
            'Next try path for this mailbox
            'Load map if needed
            LoadFolderMap()
            'Remove leading slashes
            Dim sID As String = ItemPathDetailsType.RemoveLeadingSlash(sUIDPath)
            ' The lookup uses the id with its leading slash removed, so "/abc" and "abc" both find
            ' the same entry.
            If FolderMap.TryGetValueById(sID, Entry) Then
                bSuccess = True
            End If
        Else
            bSuccess = True
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Returns the same map instance on every call. The first call creates it and forces a load;
    ''' later calls reload from storage only when bReload is True, clearing it first so entries from
    ''' the earlier load do not remain.
    ''' </summary>
    Public Function LoadFolderMap(Optional ByVal bReload As Boolean = False) As EWSFolderMap
        If FolderMap Is Nothing Then
            FolderMap = New EWSFolderMap
            bReload = True
        End If

        If bReload Then
            FolderMap.Clear()
            FolderMap.Load(AccountName, MailboxName, True)
        End If

        Return FolderMap
    End Function

    ''' <summary>
    ''' Takes the mailbox name before the account name, the reverse of the field order; GetByName
    ''' passes them in this order.
    ''' </summary>
    Sub New(ByVal MailboxName As String, ByVal AccountName As String)
        Me.MailboxName = MailboxName
        Me.AccountName = AccountName
    End Sub

End Class

''' <summary>
''' Dictionary of mailboxes for one account, keyed by the lowercased mailbox name.
''' </summary>
Public Class EWSMailboxCollection
    Inherits Generic.Dictionary(Of String, Protocols.EWSMailbox)
    ''' <summary>
    ''' Lock object shared by GetByName and GetOrganization for this collection.
    ''' </summary>
    Dim mut As New Object

    Public AccountName As String

    ''' <summary>
    ''' The lookup and insert happen under the collection's lock, so two callers asking for the same
    ''' new mailbox cannot both add it. Keys are lowercased, so "Sales" and "SALES" resolve to one
    ''' EWSMailbox. With Create False, a missing mailbox returns Nothing and nothing is added.
    ''' </summary>
    Public Shared Function GetByName(ByVal Mailboxes As EWSMailboxCollection, ByVal MailboxName As String, Optional ByVal Create As Boolean = True) As Protocols.EWSMailbox
        Dim Mailbox As EWSMailbox = Nothing

        SyncLock Mailboxes.mut

            If Not Mailboxes.TryGetValue(MailboxName.ToLower, Mailbox) Then
                If Create Then
                    Mailbox = New EWSMailbox(MailboxName, Mailboxes.AccountName)
                    Mailboxes.Add(MailboxName.ToLowerInvariant, Mailbox)
                Else
                    Mailbox = Nothing
                End If
            End If

        End SyncLock

        Return Mailbox
    End Function

    ''' <summary>
    ''' Looks up the organization in the shared EWSData.Organizations by lowercased account name.
    ''' When it is absent, a new EWSOrganization is built and returned. Exceptions are swallowed,
    ''' leaving the result as whatever had been assigned before the failure.
    ''' </summary>
    Public Function GetOrganization(ByVal AccountName As String) As EWSOrganization
        Dim Organizations As EWSOrganization = Nothing

        SyncLock mut
            Try
                If Not Protocols.EWSData.Organizations.TryGetValue(AccountName.ToLower, Organizations) Then
                    Organizations = New EWSOrganization(AccountName)
                End If

            Catch ex As Exception

            End Try
        End SyncLock

        Return Organizations
    End Function
End Class

Public Class EWSOrganization
    Inherits ConfigurationManager.Organization

    '!!Storage for mailboxes in store
    Public Mailboxes As EWSMailboxCollection

    ''' <summary>
    ''' Copies the account name into the mailbox collection so every mailbox that GetByName creates
    ''' carries this account.
    ''' </summary>
    Sub New(ByVal AccountName As String)
        MyBase.New(AccountName)
        Me.Mailboxes = New EWSMailboxCollection
        Mailboxes.AccountName = AccountName
    End Sub


End Class

Public Class EWSFolder

    ''' <summary>
    ''' Matches the exact runtime type with GetType Is, so a subclass of one of these folder types
    ''' falls through to the final branch and returns False. Calendar folders also return False
    ''' because their permission set is a different type, which SetUnindexedProperty reads directly.
    ''' A True result can still come with a Nothing set if the folder has none.
    ''' </summary>
    Public Shared Function GetPermissionSet(ByVal EWSFolder As CylaTia.Protocols.EWS.BaseFolderType, ByRef PermissionSet As CylaTia.Protocols.EWS.PermissionSetType) As Boolean
        Dim bSuccess As Boolean = True

        If EWSFolder.GetType Is GetType(CylaTia.Protocols.EWS.ContactsFolderType) Then
            PermissionSet = CType(EWSFolder, CylaTia.Protocols.EWS.ContactsFolderType).PermissionSet
        ElseIf EWSFolder.GetType Is GetType(CylaTia.Protocols.EWS.TasksFolderType) Then
            PermissionSet = CType(EWSFolder, CylaTia.Protocols.EWS.TasksFolderType).PermissionSet
        ElseIf EWSFolder.GetType Is GetType(CylaTia.Protocols.EWS.FolderType) Then
            PermissionSet = CType(EWSFolder, CylaTia.Protocols.EWS.FolderType).PermissionSet
        ElseIf EWSFolder.GetType Is GetType(CylaTia.Protocols.EWS.CalendarFolderType) Then
            bSuccess = False
            PermissionSet = Nothing
        Else
            PermissionSet = Nothing
            bSuccess = False

        End If

        Return bSuccess

    End Function

    ''' <summary>
    ''' Only fields flagged as Specified are considered. Each one can only set a flag to True by
    ''' OR-ing into the caller's values, never clear it. For example, EditItems specified with a
    ''' value other than None grants full access, and IsFolderVisible alone grants only read. The
    ''' result is True in every case, and callers ignore it.
    ''' </summary>
    Public Shared Function GetAccessFromPermissions(ByVal CalendarPermission As CylaTia.Protocols.EWS.BasePermissionType, ByRef bHasFullAccess As Boolean, ByRef bHasReadAccess As Boolean) As Boolean
        Dim bSuccess As Boolean = True

        'If calendar permissions exists
        '1. Editor (full)
        '2. None & Reviewer (read)

        If CalendarPermission.CanCreateItemsSpecified Then
            bHasFullAccess = bHasFullAccess OrElse CalendarPermission.CanCreateItems
        End If

        If CalendarPermission.CanCreateSubFoldersSpecified Then
            bHasFullAccess = bHasFullAccess OrElse CalendarPermission.CanCreateSubFolders
        End If

        If CalendarPermission.DeleteItemsSpecified Then
            bHasFullAccess = bHasFullAccess OrElse CalendarPermission.DeleteItems <> EWS.PermissionActionType.None
        End If

        If CalendarPermission.EditItemsSpecified Then
            bHasFullAccess = bHasFullAccess OrElse CalendarPermission.EditItems <> EWS.PermissionActionType.None
        End If

        If CalendarPermission.IsFolderContactSpecified Then
            bHasReadAccess = bHasReadAccess OrElse CalendarPermission.IsFolderContact
        End If

        If CalendarPermission.IsFolderOwnerSpecified Then
            bHasFullAccess = bHasFullAccess OrElse CalendarPermission.IsFolderOwner
        End If

        If CalendarPermission.IsFolderVisibleSpecified Then
            bHasReadAccess = bHasReadAccess OrElse CalendarPermission.IsFolderVisible
        End If

        Return True
    End Function

    ''' <summary>
    ''' Handles two folder fields: display-name changes, which rename the store folder, and
    ''' permission-set changes, which rebuild user access. The caller's folder id is updated in
    ''' place with the new encoded Id and change key. Any other field changes nothing and returns
    ''' True.
    ''' </summary>
    Public Shared Function SetUnindexedProperty(ByRef oExistingFolderId As EWS.BaseFolderIdType, _
                                                ByVal PropertyItem As EWS.PathToUnindexedFieldType, _
                                                ByVal PropertyValue As EWS.BaseFolderType) As Boolean

        Dim bSuccess As Boolean = True

        Try

            Dim oFolderId As EWS.FolderIdType = oExistingFolderId
            Dim Details As New ItemPathDetailsType

            ' Details decodes the folder id into postoffice, mailbox, relative path and context;
            ' all later steps work from it.
            Details.Parse(oFolderId.Id, ItemPathDetailsType.PathObjectType.Unspecified)

            Select Case PropertyItem.FieldURI
                Case EWS.UnindexedFieldURIType.folderDisplayName
                    '' Rename -> Use same code as from MovecopyFolder request
                    Dim sNewName As String = CylaTia.Mailbox.RFC3501_EncodeMailbox(PropertyValue.DisplayName, True)
                    Dim sParent As String = ItemPathDetailsType.GetParentRelativePath(Details.RelativePath)
                    Dim sNewPath As String = ItemPathDetailsType.AppendFolderPath(sParent, sNewName)

                    ' The old store path and old relative path are captured before RelativePath is
                    ' overwritten; the store rename, the map rename and the notification all need
                    ' the old values.
                    Dim sPrevPath As String = Details.GetStoreFolderPath
                    Dim sPrevFolderPath As String = Details.RelativePath
                    Details.RelativePath = sNewPath

                    Try
                        Dim sNewPostOfficePath As String = Details.GetStoreFolderPath

                        ' Orphaned folders skip the store rename; they are only recorded for the
                        ' sync-hierarchy processor.
                        If Details.Context <> ItemPathDetailsType.RelativePathContext.Orphaned Then

                            ' The comparison ignores case. Renaming "Projects" to "projects" gives
                            ' equal lowercased paths, so no store rename runs and only the change
                            ' key is refreshed.
                            If sPrevPath.ToLowerInvariant <> sNewPostOfficePath.ToLowerInvariant Then
                                Dim Success As Boolean = CylaTia.Folders.MailFolder.RenameFolder(Details.Postoffice, Details.Mailbox, "", sPrevFolderPath, sNewName)

                                If Success Then
                                    ' After a successful store rename, the mailbox's folder map is
                                    ' renamed as well, so id lookups made through
                                    ' TryGetFolderMappingByUID keep resolving to the folder.
                                    Dim oMailbox As EWSMailbox = EWSOrganizationCollection.GetMailbox(Protocols.EWSData.Organizations, Details.Postoffice, Details.Mailbox, True)

                                    Dim oMap As EWSFolderMap = oMailbox.LoadFolderMap
                                    Dim bMapRenSuccess As Boolean = oMap.RenameFolderName(sPrevFolderPath, sNewName, True)

                                    '' Added code to inform sync folder clients
                                    Dim oNotify As New Connections.Notify
                                    ' Builds a folder-modified ("MOD", "FLD") message with the old
                                    ' and new directories and sends it to the connected clients of
                                    ' this mailbox.
                                    Dim sContent As String = oNotify.BuildGenericResponseHeader("MOD", "FLD", Details.Postoffice, Details.Mailbox, ItemPathDetailsBase.RelativePathToRelativeDirectory(sPrevFolderPath), ItemPathDetailsBase.RelativePathToRelativeDirectory(sNewPath), "")
                                    Dim iRecips As Integer = oNotify.SendToAllClients(Details.Postoffice, Details.Mailbox, ItemPathDetailsBase.RelativePathToRelativeDirectory(sPrevFolderPath), "WEBMAIL", sContent, sContent.Length)

                                    ' The change key is recomputed from Details, which now holds
                                    ' the new relative path.
                                    oFolderId.ChangeKey = EWSUtility.GetStoreFolderChangeKey(Details)
                                Else
                                    bSuccess = False
                                    ' A failed store rename leaves an empty change key and reports
                                    ' failure.
                                    oFolderId.ChangeKey = ""
                                End If
                            Else
                                oFolderId.ChangeKey = EWSUtility.GetStoreFolderChangeKey(Details)
                            End If
                        Else
                            SyncFolderHierarchyRequestProcessor.RecordOrphanedCollection(Details, oFolderId)
                        End If

                        ' The returned Id is re-encoded from Details, so the caller's id reflects
                        ' the new relative path.
                        oFolderId.Id = Details.GetEncodedPath(False, "")

                    Catch ex As Exception
                        bSuccess = False
                    End Try

                Case EWS.UnindexedFieldURIType.folderPermissionSet
                    ' Permission updates apply only when the Sharing setting is nonzero; otherwise
                    ' the call reports failure and changes nothing.
                    If EWSConfig.Sharing.Value <> 0 Then

                        Try
                            ''Process Calendar permissions based on the type of given property value
                            If PropertyValue.GetType Is GetType(CylaTia.Protocols.EWS.CalendarFolderType) Then
                                Dim EWSCalendarPermissionSet As CylaTia.Protocols.EWS.CalendarPermissionSetType = CType(PropertyValue, CylaTia.Protocols.EWS.CalendarFolderType).PermissionSet
                                '' Clear all existing access
                                If EWSCalendarPermissionSet Is Nothing Then GoTo skip ''Permission set is empty
                                Dim User As EWSUser = New EWSUser
                                User.Account = Details.Postoffice
                                User.UserName = Details.Mailbox

                                ' Existing access on the folder is cleared first, so the incoming
                                ' set replaces the old grants; users missing from the set lose
                                ' access.
                                CylaTiaUtility.ResourceUserAccess.ClearAccess(User, Details.RelativePath)

                                For Each EWSCalendarPermission As EWS.CalendarPermissionType In EWSCalendarPermissionSet.CalendarPermissions

                                    ' Each UserId is resolved within the same postoffice; entries
                                    ' that do not resolve are skipped and get no grant.
                                    Dim UserPermission As EWSUser = CylaTiaUtility.ResourceUserAccess.GetUser(EWSCalendarPermission.UserId, Details.Postoffice)

                                    If (UserPermission IsNot Nothing) Then

                                        Dim bHasFullAccess As Boolean = False, bHasReadAccess As Boolean = False
                                        GetAccessFromPermissions(EWSCalendarPermission, bHasFullAccess, bHasReadAccess)

                                        If EWSCalendarPermission.ReadItemsSpecified Then
                                            bHasReadAccess = bHasReadAccess OrElse _
                                                EWSCalendarPermission.ReadItems <> EWS.CalendarPermissionReadAccessType.None
                                        End If

                                        ' The permission level overrides the fine-grained flags.
                                        ' Author-class levels and above force full access, and
                                        ' Reviewer forces read-only even when EditItems was set.
                                        ' None leaves the flags worked out above unchanged.
                                        Select Case EWSCalendarPermission.CalendarPermissionLevel
                                            Case EWS.CalendarPermissionLevelType.Owner, _
                                                    EWS.CalendarPermissionLevelType.PublishingEditor, _
                                                    EWS.CalendarPermissionLevelType.Editor, _
                                                    EWS.CalendarPermissionLevelType.PublishingAuthor, _
                                                    EWS.CalendarPermissionLevelType.Author, _
                                                    EWS.CalendarPermissionLevelType.NoneditingAuthor, _
                                                    EWS.CalendarPermissionLevelType.Contributor

                                                bHasReadAccess = True
                                                bHasFullAccess = True
                                            Case EWS.CalendarPermissionLevelType.Reviewer
                                                bHasFullAccess = False
                                                bHasReadAccess = True
                                            Case EWS.CalendarPermissionLevelType.None
                                        End Select

                                        ' Access is applied in three tiers: full becomes delegate
                                        ' Author, read becomes Reviewer, and anything else becomes
                                        ' None.
                                        If bHasFullAccess Then
                                            CylaTiaUtility.ResourceUserAccess.ApplyAccess(User, Details.RelativePath, UserPermission.GetMailboxName, EWS.DelegateFolderPermissionLevelType.Author)
                                        ElseIf bHasReadAccess Then
                                            CylaTiaUtility.ResourceUserAccess.ApplyAccess(User, Details.RelativePath, UserPermission.GetMailboxName, EWS.DelegateFolderPermissionLevelType.Reviewer)
                                        Else
                                            CylaTiaUtility.ResourceUserAccess.ApplyAccess(User, Details.RelativePath, UserPermission.GetMailboxName, EWS.DelegateFolderPermissionLevelType.None)
                                        End If

                                    End If
                                Next
                                ' Returns at this point so the calendar path never reaches the
                                ' generic permission-set code below.
                                Return True
                            End If

                            '' For non calendar types
                            Dim EWSPermissionSet As EWS.PermissionSetType = Nothing
                            ' The return value is not checked; a folder type without a
                            ' PermissionSetType leaves the set as Nothing, and the block below is
                            ' then skipped with no access changes.
                            GetPermissionSet(PropertyValue, EWSPermissionSet)

                            If EWSPermissionSet IsNot Nothing Then

                                Dim User As EWSUser = New EWSUser
                                User.Account = Details.Postoffice
                                User.UserName = Details.Mailbox

                                CylaTiaUtility.ResourceUserAccess.ClearAccess(User, Details.RelativePath)

                                ' Same per-user resolution, level override and three-tier mapping
                                ' as the calendar branch, using the generic permission enums.
                                For Each EWSPermission As EWS.PermissionType In EWSPermissionSet.Permissions

                                    Dim UserPermission As EWSUser = CylaTiaUtility.ResourceUserAccess.GetUser(EWSPermission.UserId, Details.Postoffice)

                                    If (UserPermission IsNot Nothing) Then
                                        Dim bHasFullAccess As Boolean = False, bHasReadAccess As Boolean = False
                                        GetAccessFromPermissions(EWSPermission, bHasFullAccess, bHasReadAccess)

                                        If EWSPermission.ReadItemsSpecified Then
                                            bHasReadAccess = bHasReadAccess OrElse EWSPermission.ReadItems <> EWS.PermissionReadAccessType.None
                                        End If

                                        Select Case EWSPermission.PermissionLevel
                                            Case EWS.PermissionLevelType.Owner, _
                                                    EWS.PermissionLevelType.PublishingEditor, _
                                                    EWS.PermissionLevelType.Editor, _
                                                    EWS.PermissionLevelType.PublishingAuthor, _
                                                    EWS.PermissionLevelType.Author, _
                                                    EWS.PermissionLevelType.NoneditingAuthor, _
                                                    EWS.PermissionLevelType.Contributor

                                                bHasReadAccess = True
                                                bHasFullAccess = True
                                            Case EWS.PermissionLevelType.Reviewer
                                                bHasFullAccess = False
                                                bHasReadAccess = True
                                            Case EWS.PermissionLevelType.None
                                        End Select

                                        If bHasFullAccess Then
                                            CylaTiaUtility.ResourceUserAccess.ApplyAccess(User, Details.RelativePath, UserPermission.GetMailboxName, EWS.DelegateFolderPermissionLevelType.Author)
                                        ElseIf bHasReadAccess Then
                                            CylaTiaUtility.ResourceUserAccess.ApplyAccess(User, Details.RelativePath, UserPermission.GetMailboxName, EWS.DelegateFolderPermissionLevelType.Reviewer)
                                        Else
                                            CylaTiaUtility.ResourceUserAccess.ApplyAccess(User, Details.RelativePath, UserPermission.GetMailboxName, EWS.DelegateFolderPermissionLevelType.None)
                                        End If
                                    End If

                                Next
                            End If
skip:
                        Catch ex As Exception
                            ' A failure while clearing, resolving or applying access reports
                            ' False; grants already applied before the failure remain.
                            bSuccess = False
                        End Try
                    Else
                        bSuccess = False
                    End If
                ' Fields other than display name and permission set fall through with success left
                ' True.
                Case Else
            End Select
        Catch ex As Exception
        End Try

        ' The outer handler swallows exceptions raised before or outside the inner handlers, such
        ' as a failure while parsing the folder id. The method then returns whatever success value
        ' had been set.
        Return bSuccess
    End Function


End Class
