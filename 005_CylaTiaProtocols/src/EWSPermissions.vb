' Builds the EWS permission entries reported for a folder from the access records held by
' ResourceUserAccess. SetPermissionSet collects a DelegateAccess map for the folder. Depending on
' the folder type it either passes the map to GetPermissionList or loops over it itself. Each map
' entry goes through GetPermissionSet, which fills in the user identity and picks a full,
' read-only or no-access preset. The presets are layered: a Base routine sets the fields shared by
' all permission types, and the Folder and Calendar variants call it first and then add read
' access and level.
Imports CylaTia.Protocols.CylaTiaUtility
Imports CylaTia.Administration
Imports CylaTia.Protocols.EWS

Module EWSPermissions
    ''' <summary>
    ''' Full-access preset shared by folder and calendar permissions: every flag is True and
    ''' edit/delete are All. Each value is written together with its Specified flag set True,
    ''' because the generated EWS proxy types only serialize optional value fields whose Specified
    ''' flag is set.
    ''' </summary>
    Public Sub SetBaseFullAccessPermissionSet(ByRef Permission As BasePermissionType)
        Permission.CanCreateItemsSpecified = True
        Permission.CanCreateItems = True
        Permission.CanCreateSubFoldersSpecified = True
        Permission.CanCreateSubFolders = True
        Permission.IsFolderOwnerSpecified = True
        Permission.IsFolderOwner = True
        Permission.IsFolderVisibleSpecified = True
        Permission.IsFolderVisible = True
        Permission.IsFolderContactSpecified = True
        Permission.IsFolderContact = True
        Permission.EditItemsSpecified = True
        Permission.EditItems = PermissionActionType.All
        Permission.DeleteItemsSpecified = True
        Permission.DeleteItems = PermissionActionType.All
        Permission.IsFolderVisibleSpecified = True
        Permission.IsFolderVisible = True
    End Sub
    ''' <summary>
    ''' Folder variant of the full-access preset: it applies the base flags first, then adds
    ''' full-detail reading and the PublishingEditor level on top.
    ''' </summary>
    Public Sub SetFolderFullAccessPermissionSet(ByRef Permission As PermissionType)
        SetBaseFullAccessPermissionSet(Permission)

        Permission.ReadItemsSpecified = True
        Permission.ReadItems = PermissionReadAccessType.FullDetails
        Permission.PermissionLevel = PermissionLevelType.PublishingEditor
    End Sub
    ''' <summary>
    ''' Calendar variant of the full-access preset: read access uses the calendar read-access enum,
    ''' and the level is Owner.
    ''' </summary>
    Public Sub SetCalendarFullAccessPermissionSet(ByRef Permission As CalendarPermissionType)
        SetBaseFullAccessPermissionSet(Permission)

        Permission.ReadItemsSpecified = True
        Permission.ReadItems = CalendarPermissionReadAccessType.TimeOnly
        Permission.CalendarPermissionLevel = CalendarPermissionLevelType.Owner
    End Sub

    ''' <summary>
    ''' No-access preset: every flag is False and edit/delete are None. Each Specified flag is still
    ''' set, so the denials are serialized rather than omitted.
    ''' </summary>
    Public Sub SetBaseNoPermissionSet(ByRef Permission As BasePermissionType)
        Permission.CanCreateItemsSpecified = True
        Permission.CanCreateItems = False
        Permission.CanCreateSubFoldersSpecified = True
        Permission.CanCreateSubFolders = False
        Permission.IsFolderOwnerSpecified = True
        Permission.IsFolderOwner = False
        Permission.IsFolderVisibleSpecified = True
        Permission.IsFolderVisible = False
        Permission.IsFolderContactSpecified = True
        Permission.IsFolderContact = False
        Permission.EditItemsSpecified = True
        Permission.EditItems = PermissionActionType.None
        Permission.DeleteItemsSpecified = True
        Permission.DeleteItems = PermissionActionType.None
        Permission.IsFolderVisibleSpecified = True
        Permission.IsFolderVisible = False
    End Sub
    ''' <summary>
    ''' Used for the Default and Anonymous entries built by GetUserDefaultPermission, and for users
    ''' whose access record has no resources.
    ''' </summary>
    Public Sub SetFolderNoPermissionSet(ByRef Permission As PermissionType)
        SetBaseNoPermissionSet(Permission)
        Permission.ReadItemsSpecified = True
        Permission.ReadItems = PermissionReadAccessType.None
        Permission.PermissionLevel = PermissionLevelType.None
    End Sub
    ''' <summary>
    ''' Calendar no-access variant; it sets read access but leaves CalendarPermissionLevel
    ''' untouched.
    ''' </summary>
    Public Sub SetCalendarNoPermissionSet(ByRef Permission As CalendarPermissionType)
        SetBaseNoPermissionSet(Permission)

        Permission.ReadItemsSpecified = True
        Permission.ReadItems = CalendarPermissionReadAccessType.TimeOnly
    End Sub

    ''' <summary>
    ''' Read-only preset: it matches the no-access base flags except that the folder ends up
    ''' visible.
    ''' </summary>
    Public Sub SetBaseReadOnlyPermissionSet(ByRef Permission As BasePermissionType)
        Permission.CanCreateItemsSpecified = True
        Permission.CanCreateItems = False
        Permission.CanCreateSubFoldersSpecified = True
        Permission.CanCreateSubFolders = False
        Permission.IsFolderOwnerSpecified = True
        Permission.IsFolderOwner = False
        Permission.IsFolderVisibleSpecified = True
        Permission.IsFolderVisible = False
        Permission.IsFolderContactSpecified = True
        Permission.IsFolderContact = False
        Permission.EditItemsSpecified = True
        Permission.EditItems = PermissionActionType.None
        Permission.DeleteItemsSpecified = True
        Permission.DeleteItems = PermissionActionType.None
        Permission.IsFolderVisibleSpecified = True
        Permission.IsFolderVisible = True
    End Sub

    Public Sub SetFolderReadOnlyPermissionSet(ByRef Permission As PermissionType)
        SetBaseReadOnlyPermissionSet(Permission)

        Permission.ReadItemsSpecified = True
        Permission.ReadItems = PermissionReadAccessType.FullDetails
        Permission.PermissionLevel = PermissionLevelType.PublishingEditor
    End Sub
    ''' <summary>
    ''' Calendar read-only variant, using the Reviewer level.
    ''' </summary>
    Public Sub SetCalendarReadOnlyPermissionSet(ByRef Permission As CalendarPermissionType)
        SetBaseReadOnlyPermissionSet(Permission)

        Permission.ReadItemsSpecified = True
        Permission.ReadItems = CalendarPermissionReadAccessType.TimeOnly
        Permission.CalendarPermissionLevel = CalendarPermissionLevelType.Reviewer
    End Sub

    ''' <summary>
    ''' Builds a no-access PermissionType for a distinguished user (Default or Anonymous);
    ''' GetPermissionList uses it to add entries that the access map did not supply.
    ''' </summary>
    Public Function GetUserDefaultPermission(Optional DistinguishedId As DistinguishedUserType = DistinguishedUserType.Default)
        Dim Permission As PermissionType = New PermissionType

        Permission.UserId = New UserIdType
        With Permission.UserId
            .DistinguishedUser = DistinguishedId
        End With

        SetFolderNoPermissionSet(Permission)

        ' Set after the preset so the DistinguishedUser value is included when the permission is
        ' serialized.
        Permission.UserId.DistinguishedUserSpecified = True
        GetUserDefaultPermission = Permission

    End Function

    ''' <summary>
    ''' Fills Permission for one access-map entry whose key EWSUser parses as a user. A Nothing
    ''' Permission is replaced with a new PermissionType; callers pass a CalendarPermissionType
    ''' instance to get the calendar presets. The preset is chosen by the object's exact runtime
    ''' type, so any other type only gets the base flags. The result is True on both paths; when the
    ''' key does not parse, Permission is returned as passed.
    ''' </summary>
    Public Function GetPermissionSet(kpvUser As KeyValuePair(Of String, ResourceUserAccess.UserAccess), ByRef Permission As BasePermissionType) As Boolean
        Dim User As EWSUser = New EWSUser
        Dim Source As KeyValuePair(Of String, ResourceUserAccess.ResourceAccess)

        GetPermissionSet = True

        If User.Parse(kpvUser.Key) Then
            If Permission Is Nothing Then
                Permission = New PermissionType
            End If

            Permission.UserId = New UserIdType
            ' The placeholder mailbox names {$ANONYMOUS} and {$EVERYONE} map to the distinguished
            ' Anonymous and Default users. Any other mailbox is identified by SID, primary SMTP
            ' address and display name, with DistinguishedUserSpecified cleared.
            Select Case User.GetMailboxName
                Case "{$ANONYMOUS}"
                    Permission.UserId.DistinguishedUserSpecified = True
                    Permission.UserId.DistinguishedUser = DistinguishedUserType.Anonymous
                Case "{$EVERYONE}"
                    Permission.UserId.DistinguishedUserSpecified = True
                    Permission.UserId.DistinguishedUser = DistinguishedUserType.Default
                Case Else
                    Permission.UserId.SID = User.GetMailboxSID
                    Permission.UserId.PrimarySmtpAddress = User.GetDefaultEMailAddress
                    Permission.UserId.DisplayName = User.GetMailboxName
                    Permission.UserId.DistinguishedUserSpecified = False
            End Select

            ' Only the user's first resource record decides the access: Access "F" selects full
            ' access, any other value selects read-only, and a user with no resource records gets
            ' no access. For example, a first record with Access "R" on a calendar gives the
            ' Reviewer preset.
            If kpvUser.Value.Resources.Count > 0 Then
                Source = kpvUser.Value.Resources.FirstOrDefault
                If Source.Value.Access = "F" Then
                    If Permission.GetType Is GetType(PermissionType) Then
                        SetFolderFullAccessPermissionSet(CType(Permission, PermissionType))
                    ElseIf Permission.GetType Is GetType(CalendarPermissionType) Then
                        SetCalendarFullAccessPermissionSet(CType(Permission, CalendarPermissionType))
                    Else
                        SetBaseFullAccessPermissionSet(Permission)
                    End If
                Else
                    If Permission.GetType Is GetType(PermissionType) Then
                        SetFolderReadOnlyPermissionSet(CType(Permission, PermissionType))
                    ElseIf Permission.GetType Is GetType(CalendarPermissionType) Then
                        SetCalendarReadOnlyPermissionSet(CType(Permission, CalendarPermissionType))
                    Else
                        SetBaseReadOnlyPermissionSet(Permission)
                    End If
                End If
            Else
                If Permission.GetType Is GetType(PermissionType) Then
                    SetFolderNoPermissionSet(Permission)
                ElseIf Permission.GetType Is GetType(CalendarPermissionType) Then
                    SetCalendarNoPermissionSet(Permission)
                Else
                    SetBaseNoPermissionSet(Permission)
                End If
            End If
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Converts every entry of the delegate map to a PermissionType and makes sure the list holds a
    ''' Default and an Anonymous entry.
    ''' </summary>
    Public Function GetPermissionList(oDelegateAccess As ResourceUserAccess.DelegateAccess) As List(Of PermissionType)
        Dim PermissionList As List(Of PermissionType) = New List(Of PermissionType)
        Dim fAnonDefined As Boolean
        Dim fDefaultDefined As Boolean

        Try
            fAnonDefined = False
            fDefaultDefined = False

            For Each KeyPair As KeyValuePair(Of String, ResourceUserAccess.UserAccess) In oDelegateAccess
                Dim Permission As PermissionType = Nothing
                If GetPermissionSet(KeyPair, Permission) Then
                    ' Records whether the map already supplied the distinguished entries, so the
                    ' defaults below are only added when missing.
                    If Permission.UserId.DistinguishedUserSpecified Then
                        If Permission.UserId.DistinguishedUser = DistinguishedUserType.Anonymous Then
                            fAnonDefined = True
                        Else
                            fDefaultDefined = True
                        End If
                    End If
                    PermissionList.Add(Permission)
                End If
            Next

            ' Both inserts go to index 0, so when neither entry was supplied the list starts
            ' Default, Anonymous, then the map's users in enumeration order.
            If Not fAnonDefined Then
                PermissionList.Insert(0, GetUserDefaultPermission(DistinguishedUserType.Anonymous))
            End If
            If Not fDefaultDefined Then
                PermissionList.Insert(0, GetUserDefaultPermission(DistinguishedUserType.Default))
            End If
        Catch ex As Exception

        End Try
        ' An exception stops processing early, and the entries collected up to that point are
        ' still returned.
        Return PermissionList
    End Function

    ''' <summary>
    ''' Attaches a permission set to an EWS folder on behalf of the user given by UserMailbox and
    ''' UserPostoffice. Public-folder paths build the access map from the public-folder rules; other
    ''' paths use the user's delegate records.
    ''' </summary>
    Public Sub SetPermissionSet(EWSFolder As BaseFolderType, pathDetails As ItemPathDetailsType, _
                                UserMailbox As String, UserPostoffice As String)
        Dim DelegateAccess As ResourceUserAccess.DelegateAccess
        Dim IsPublicFolder As Boolean
        Dim Security As Security
        Dim lstCalPermissions As List(Of CalendarPermissionType)

        Try
            DelegateAccess = New ResourceUserAccess.DelegateAccess

            If ResourceUserAccess.IsPublicFolderResource(pathDetails) Then
                ' Public folders default to read access. "F" is granted only when public folders
                ' are not disabled in EWSConfig, the postoffice's "Public Folders" system option
                ' is "1", and ResourceUserAccess permits modification for this mailbox.
                Dim sAccess As String = "R"
                IsPublicFolder = False
                If EWSConfig.PublicFolders.Value <> EWSConfig.PublicFolders.Enum.Disabled Then
                    If SystemOption.GetSystemOption("1", pathDetails.Postoffice, "Public Folders", _
                                                    "", "", Nothing) = "1" Then

                        If ResourceUserAccess.PublicFoldersModificationPermitted(pathDetails.Postoffice, pathDetails.Mailbox) Then
                            sAccess = "F"
                        End If
                    End If
                End If

                ' The same access level goes to the anonymous and everyone placeholders and to the
                ' requesting user, all in the SF:postoffice/mailbox/ key form whose mailbox part
                ' GetPermissionSet maps to distinguished users.
                ResourceUserAccess.AddResourceAccess(DelegateAccess, pathDetails.GetStoreRelativeFolderPath(), "SF:" & UserPostoffice & "/{$ANONYMOUS}/", sAccess)
                ResourceUserAccess.AddResourceAccess(DelegateAccess, pathDetails.GetStoreRelativeFolderPath(), "SF:" & UserPostoffice & "/{$EVERYONE}/", sAccess)

                ResourceUserAccess.AddResourceAccess(DelegateAccess, pathDetails.GetStoreRelativeFolderPath(), "SF:" & UserPostoffice & "/" & UserMailbox & "/", sAccess)
            Else
                ' For other folders the access map is loaded through a Security object carrying
                ' the requesting postoffice and user.
                Security = New Security
                Security.CurrentPostoffice = UserPostoffice
                Security.CurrentUser = UserMailbox
                ResourceUserAccess.GetResourceAccess(DelegateAccess, pathDetails.GetStoreRelativeFolderPath(), Security)
            End If

            ' Dispatch is on the exact folder type; folder types other than these four get no
            ' permission set.
            If EWSFolder.GetType() Is GetType(FolderType) Then
                CType(EWSFolder, FolderType).PermissionSet = New PermissionSetType
                CType(EWSFolder, FolderType).PermissionSet.Permissions = GetPermissionList(DelegateAccess).ToArray
            ElseIf EWSFolder.GetType Is GetType(CalendarFolderType) Then
                ' Calendar folders are built separately so each entry is a CalendarPermissionType.
                ' This path bypasses GetPermissionList, so no Default or Anonymous entries are
                ' added.
                CType(EWSFolder, CalendarFolderType).PermissionSet = New CalendarPermissionSetType
                lstCalPermissions = New List(Of CalendarPermissionType)
                For Each KeyPair As KeyValuePair(Of String, ResourceUserAccess.UserAccess) In DelegateAccess
                    Dim CalPermission As CalendarPermissionType = New CalendarPermissionType

                    If GetPermissionSet(KeyPair, CalPermission) Then
                        lstCalPermissions.Add(CalPermission)
                    End If
                Next
                CType(EWSFolder, CalendarFolderType).PermissionSet.CalendarPermissions = lstCalPermissions.ToArray
            ElseIf EWSFolder.GetType Is GetType(ContactsFolderType) Then
                CType(EWSFolder, ContactsFolderType).PermissionSet = New PermissionSetType
                CType(EWSFolder, ContactsFolderType).PermissionSet.Permissions = GetPermissionList(DelegateAccess).ToArray
            ElseIf EWSFolder.GetType Is GetType(TasksFolderType) Then
                CType(EWSFolder, TasksFolderType).PermissionSet = New PermissionSetType
                CType(EWSFolder, TasksFolderType).PermissionSet.Permissions = GetPermissionList(DelegateAccess).ToArray
            End If
        Catch ex As Exception

        End Try

    End Sub
End Module
