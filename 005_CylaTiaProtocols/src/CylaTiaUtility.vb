' Shared helpers for a mail server's EWS protocol layer: stripping a mailto prefix, turning
' attachment ids into path details, collecting the attachment parts of a MIME message, deriving a
' hierarchy-change key from the write times of two marker files, and opening a store item from
' path details. The nested ResourceUserAccess class decides whether the authenticated user may
' read or fully modify a resource. It first sets the resource owner from path details, then
' applies public-folder, delegate or self rules, and it also reads and writes per-folder sharing
' rights through Security. Flags tracks a delimited flag list together with the additions and
' removals made since loading. AttachmentItemPathDetails adds an attachment instance and index to
' path details and encodes them back into ids, while the two FolderCollated classes group incoming
' ids by folder so each folder can be handled once.
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Web

Imports System.Xml
Imports System.Security.Cryptography


Imports PriraTo.Core.Helper
Imports System.IO

Public Class CylaTiaUtility

    Public Shared Function NormalizeEmailAddress(ByVal sEmailAddress As String) As String
        If Left(sEmailAddress, 7).ToLowerInvariant() = "mailto:" Then
            Return sEmailAddress.Substring(7)
        End If
        Return sEmailAddress
    End Function

    ''' <summary>
    ''' Returns True unless ParseAttachment reports failure, and creates pathDetails when the caller
    ''' passes Nothing. When a concrete AttachmentIdType carries a RootItemId, that root id is
    ''' parsed instead of the attachment id, and the result of that Parse is not checked, so this
    ''' branch always returns True.
    ''' </summary>
    Public Shared Function GetItemPathDetails(ByVal attachmentId As EWS.RequestAttachmentIdType, ByRef pathDetails As CylaTiaUtility.AttachmentItemPathDetails) As Boolean
        GetItemPathDetails = True
        If pathDetails Is Nothing Then
            pathDetails = New AttachmentItemPathDetails
        End If

        Dim concreteAttachmentId = TryCast(attachmentId, EWS.AttachmentIdType)

        If concreteAttachmentId IsNot Nothing Then
            If Not String.IsNullOrEmpty(concreteAttachmentId.RootItemId) Then
                pathDetails.Parse(concreteAttachmentId.RootItemId, ItemPathDetailsType.PathObjectType.Unspecified)
            Else
                GetItemPathDetails = pathDetails.ParseAttachment(attachmentId)
            End If
        Else
            GetItemPathDetails = pathDetails.ParseAttachment(attachmentId)
        End If

    End Function

    ''' <summary>
    ''' Adds the message itself, then each entry of its top-level BoundaryList, for every part that
    ''' IsAttachment accepts under the two options. Boundaries without a charset inherit the message
    ''' charset before the test, and this change stays on the boundary objects. The list is created
    ''' when Nothing, existing entries are kept, and the result is always True.
    ''' </summary>
    Public Shared Function ListBoundaries(ByVal oMessage As MIME.MIMEMessage, ByRef boundaryList As List(Of MIME.MIMEBoundary), Optional ByVal bTreatComplexTypesAsAttachments As Boolean = True, Optional ByVal bIncludeInlineContent As Boolean = False)


        If boundaryList Is Nothing Then
            boundaryList = New List(Of MIME.MIMEBoundary)
        End If

        If oMessage.IsAttachment(bTreatComplexTypesAsAttachments, bIncludeInlineContent) Then
            boundaryList.Add(oMessage)
        End If

        For Each oBoundary In oMessage.BoundaryList

            If String.IsNullOrEmpty(oBoundary.CharSet) Then
                oBoundary.CharSet = oMessage.CharSet
            End If

            If oBoundary.IsAttachment(bTreatComplexTypesAsAttachments, bIncludeInlineContent) Then
                boundaryList.Add(oBoundary)
            End If

        Next
        Return True
    End Function

    ''' <summary>
    ''' Always returns True. The combined timestamp is formatted with the current culture and then
    ''' Base64-encoded from UTF-8, so a key only matches a key built under the same culture. When no
    ''' marker file yields a time, the key is the empty string.
    ''' </summary>
    Public Shared Function GetStoreLastHierarchyChangeKey(ByRef sKey As String, ByVal sMailbox As String, ByVal sPostoffice As String) As Boolean
        GetStoreLastHierarchyChangeKey = True
        Dim ts As DateTime = Nothing
        If GetStoreLastHierarchyChange(ts, sMailbox, sPostoffice) Then
            sKey = ts.ToString(System.Globalization.CultureInfo.CurrentCulture)
            sKey = Convert.ToBase64String(Encoding.UTF8.GetBytes(sKey))
        Else
            sKey = ""
        End If
    End Function

    ''' <summary>
    ''' Creates oStoreItem when Nothing and fills it in place, so the caller keeps the opened item.
    ''' Succeeds only when OpenFolder(1) returns a positive value.
    ''' </summary>
    Public Shared Function OpenStoreFromPathDetails(ByRef oStoreItem As StoreItem, ByRef pathDetails As ItemPathDetailsType, Optional MessageClass As Integer = 0) As Boolean

        If oStoreItem Is Nothing Then
            oStoreItem = New StoreItem
        End If

        oStoreItem.Postoffice = pathDetails.Postoffice
        oStoreItem.Mailbox = pathDetails.Mailbox


        oStoreItem.Folder = pathDetails.GetStoreRelativeFolderPath()

        ' A nonzero MessageClass is taken as given. Otherwise the class is derived from the path,
        ' and class 1 becomes 54 when the file name ends in ".GRP"; this check is case-sensitive.
        If MessageClass Then
            oStoreItem.MessageClass = MessageClass
        Else
            oStoreItem.MessageClass = EWSUtility.GetStoreClassFromItemPath(pathDetails, 0)
            ' check for groups
            If (oStoreItem.MessageClass = 1) AndAlso (Not String.IsNullOrEmpty(pathDetails.FileName)) AndAlso (pathDetails.FileName.EndsWith(".GRP")) Then
                oStoreItem.MessageClass = 54
            End If
        End If

        Return oStoreItem.OpenFolder(1) > 0

    End Function


    ''' <summary>
    ''' Builds the file path under the user's store root and reads that file's last write time in
    ''' UTC. Returns False when the file is missing or reading it throws, and in that case ts keeps
    ''' whatever value the caller passed.
    ''' </summary>
    Public Shared Function GetStoreLastHierarchyChange(ByRef ts As DateTime, ByVal sMailbox As String, ByVal sPostoffice As String, sFileName As String) As Boolean
        GetStoreLastHierarchyChange = True
        Dim sFullFolder As String = ItemPathDetailsType.AppendPhysicalFolderPath(ItemPathDetailsType.GetStoreUserRootPath(sMailbox, sPostoffice), sFileName)

        If File.Exists(sFullFolder) Then
            Try
                ts = File.GetLastWriteTimeUtc(sFullFolder)
                GetStoreLastHierarchyChange = True
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Uses the later of the "_folder.xml" and "_change.dty" write times. For example, 10:00 and
    ''' 10:05 give 10:05. If only one file exists, its time is used.
    ''' </summary>
    Public Shared Function GetStoreLastHierarchyChange(ByRef ts As DateTime, ByVal sMailbox As String, ByVal sPostoffice As String) As Boolean


        If Not GetStoreLastHierarchyChange(ts, sMailbox, sPostoffice, "_folder.xml") Then
            ts = DateTime.MinValue
        End If

        Dim ts2 As DateTime = DateTime.MinValue
        If GetStoreLastHierarchyChange(ts2, sMailbox, sPostoffice, "_change.dty") Then
            If ts2 > ts Then
                ts = ts2
            End If
        End If

        ' For a DateTime, Nothing equals DateTime.MinValue, so this returns False only when
        ' neither marker file supplied a time.
        If ts = Nothing Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Holds the authenticated user and the owner of the requested resource. ValidateAccess sets
    ''' the two access flags and HasAccess reads them, so ValidateAccess must run first. The static
    ''' members read and write delegate sharing rights through Security.
    ''' </summary>
    Class ResourceUserAccess

        ''' <summary>
        ''' One resource name paired with its access code, as stored in an access list entry.
        ''' </summary>
        Class ResourceAccess
            Public Resource As String
            Public Access As String
        End Class

        ''' <summary>
        ''' Resources is keyed by resource name and holds the rights of one grantee.
        ''' </summary>
        Class UserAccess
            Public User As String
            Public Resources As Dictionary(Of String, ResourceAccess) = New Dictionary(Of String, ResourceAccess)
        End Class

        ''' <summary>
        ''' Maps a grantee user name, as read from the access file, to that user's resources.
        ''' </summary>
        Class DelegateAccess
            Inherits Dictionary(Of String, UserAccess)

        End Class

        Public AuthUser As EWSUser = Nothing
        Public ResourceUser As EWSUser = Nothing
        ''' <summary>
        ''' Relative folder path of the resource being checked; ValidateAccess sets it and
        ''' SetDelegateAccess builds the sharing path from it.
        ''' </summary>
        Public sFolder As String = ""
        Public bIsDelegate As Boolean = False

        Public bHasFullAccess As Boolean = False
        Public bHasReadAccess As Boolean = False

        ''' <summary>
        ''' "F" requires full access. Any other value, including lowercase "f", because the
        ''' comparison is exact, is satisfied by either read or full access.
        ''' </summary>
        Public Function HasAccess(Optional sMinumumAccessLevel As String = "F") As Boolean

            If sMinumumAccessLevel = "F" Then
                Return bHasFullAccess
            End If

            Return bHasFullAccess Or bHasReadAccess
        End Function

        ''' <summary>
        ''' Case-insensitive prefix test on the relative path. Any exception, such as a missing
        ''' RelativePath, counts as not public. The function is declared without a type, so it
        ''' returns Object.
        ''' </summary>
        Public Shared Function IsPublicFolderResource(ByVal PathDetails As ItemPathDetailsType)
            Try
                Dim sFolder As String = PathDetails.RelativePath.ToLowerInvariant()
                Return sFolder.StartsWith("$public") _
                  Or sFolder.StartsWith("/$public") _
                  Or sFolder.StartsWith("$publicroot") _
                  Or sFolder.StartsWith("/$$publicroot")
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Both the global configuration value and the per-user "Public Folders Modification
        ''' Permitted" option must allow it; the option has to equal exactly 1.
        ''' </summary>
        Public Shared Function PublicFoldersModificationPermitted(ByVal sAccount As String, ByVal sUserName As String) As Boolean
            If EWSConfig.PublicFoldersModificationPermitted.Value() = 0 Then
                Return False
            End If

            If CylaTia.Administration.Options.GetOptionValue("Public Folders Modification Permitted", sAccount, sUserName, 0, "WebMail", -1, Nothing) <> 1 Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' SetResourceUser and sFolder must be set first, because IsDelegateResource compares
        ''' ResourceUser with AuthUser and SetDelegateAccess builds its path from sFolder. Public
        ''' folders get read access when enabled in both configuration and system options, and full
        ''' access only when modification is also permitted. Other mailboxes use sharing rights, and
        ''' the user's own resources get full access.
        ''' </summary>
        Public Sub ValidateAccess(ByVal PathDetails As ItemPathDetailsType, Optional bRevertToSelf As Boolean = True)

            SetResourceUser(PathDetails)
            sFolder = PathDetails.RelativePath

            If IsPublicFolderResource(PathDetails) Then
                If EWSConfig.PublicFolders.Value() Then
                    ' The system option is compared as the string "1"; any other value falls
                    ' through and clears both flags.
                    Dim sValue As String = CylaTia.Administration.SystemOption.GetSystemOption(1, PathDetails.Postoffice, "Public Folders", "", "", Nothing)
                    If sValue = "1" Then
                        If PublicFoldersModificationPermitted(PathDetails.Postoffice, PathDetails.Mailbox) Then
                            bHasReadAccess = True
                            bHasFullAccess = True
                            Return
                        Else
                            bHasReadAccess = True
                            bHasFullAccess = False
                            Return
                        End If
                    End If
                End If

                bHasReadAccess = False
                bHasFullAccess = False

            ElseIf IsDelegateResource() Then

                ' When sharing is disabled and bRevertToSelf is True, the flags keep their earlier
                ' values, which are False on a fresh instance. Only bRevertToSelf False clears
                ' them explicitly.
                If Not SetDelegateAccess() Then
                    If Not bRevertToSelf Then
                        bHasReadAccess = False
                        bHasFullAccess = False
                    End If

                End If
            Else
                SetToSelf()
                bHasReadAccess = True
                bHasFullAccess = True
            End If
        End Sub

        ''' <summary>
        ''' Applies a level only for the folders whose Specified flag is set, so unspecified folders
        ''' keep their current rights. The ApplyAccess results are ignored and the function always
        ''' returns True, as an untyped Object.
        ''' </summary>
        Public Shared Function ApplyUserAccess(oUser As EWS.DelegateUserType, Owner As EWSUser, sUserMailbox As String)
            ApplyUserAccess = True

            If oUser.DelegatePermissions.CalendarFolderPermissionLevelSpecified Then
                ApplyAccess(Owner, "\Calendar", sUserMailbox, oUser.DelegatePermissions.CalendarFolderPermissionLevel)
            End If

            If oUser.DelegatePermissions.ContactsFolderPermissionLevelSpecified Then
                ApplyAccess(Owner, "\Contacts", sUserMailbox, oUser.DelegatePermissions.ContactsFolderPermissionLevel)
            End If

            If oUser.DelegatePermissions.InboxFolderPermissionLevelSpecified Then
                ApplyAccess(Owner, "\Inbox", sUserMailbox, oUser.DelegatePermissions.InboxFolderPermissionLevel)
            End If

            If oUser.DelegatePermissions.JournalFolderPermissionLevelSpecified Then
                ApplyAccess(Owner, "\Journal", sUserMailbox, oUser.DelegatePermissions.JournalFolderPermissionLevel)
            End If

            If oUser.DelegatePermissions.NotesFolderPermissionLevelSpecified Then
                ApplyAccess(Owner, "\Notes", sUserMailbox, oUser.DelegatePermissions.NotesFolderPermissionLevel)
            End If

            If oUser.DelegatePermissions.TasksFolderPermissionLevelSpecified Then
                ApplyAccess(Owner, "\Tasks", sUserMailbox, oUser.DelegatePermissions.TasksFolderPermissionLevel)
            End If

        End Function

        ''' <summary>
        ''' Anonymous and Default distinguished users become placeholder users named "{$ANONYMOUS}"
        ''' and "{$EVERYONE}" in the given postoffice. Any other distinguished user returns Nothing,
        ''' as does a lookup that finds no mailbox.
        ''' </summary>
        Public Shared Function GetUser(ByVal UserId As EWS.UserIdType, ByVal sPostoffice As String) As EWSUser
            Dim oUser As EWSUser = Nothing

            If UserId.DistinguishedUserSpecified Then
                If UserId.DistinguishedUser = EWS.DistinguishedUserType.Anonymous Then
                    Dim oGuest = New EWSUser
                    oGuest.UserName = "{$ANONYMOUS}"
                    oGuest.Account = sPostoffice

                    oUser = oGuest
                    Return oUser
                ElseIf UserId.DistinguishedUser = EWS.DistinguishedUserType.Default Then
                    Dim oGuest = New EWSUser
                    oGuest.UserName = "{$EVERYONE}"
                    oGuest.Account = sPostoffice

                    oUser = oGuest
                    Return oUser
                Else
                    ' Simple delegate - no global delegate resolution support needed we are only an Exchange server.  No need to know the rest of the world
                End If
            ElseIf Not String.IsNullOrEmpty(UserId.PrimarySmtpAddress) Then
                GetUserByEmailAddress(oUser, UserId.PrimarySmtpAddress, sPostoffice)
            ElseIf Not String.IsNullOrEmpty(UserId.SID) Then
                GetUserBySID(oUser, UserId.PrimarySmtpAddress, sPostoffice)
            End If

            Return oUser

        End Function

        Public Shared Function GetUserBySID(ByRef User As EWSUser, ByVal EmailAddress As String, ByVal Postoffice As String) As Boolean

            Return False

        End Function

        ''' <summary>
        ''' Returns False for an empty address or an address with no SMTP mapping in the postoffice,
        ''' and then leaves User untouched. On success, User is created if needed and gets the
        ''' mailbox name derived from the mapped value, plus the postoffice as Account.
        ''' </summary>
        Public Shared Function GetUserByEmailAddress(ByRef User As EWSUser, ByVal EmailAddress As String, ByVal Postoffice As String) As Boolean
            Dim MailboxExists = False

            If String.IsNullOrEmpty(EmailAddress) Then
                Return False
            End If

            Dim sMailbox = ""
            MailboxExists = CylaTia.Administration.AddressMap.SMTPMappingExists(EmailAddress, Postoffice, sMailbox, "")

            If MailboxExists Then

                If User Is Nothing Then
                    User = New EWSUser
                End If

                User.UserName = CylaTia.Administration.AddressMap.GetMailboxFromAddress(sMailbox)
                User.Account = Postoffice
            End If

            Return MailboxExists
        End Function

        ''' <summary>
        ''' A Nothing address gives False without a lookup; otherwise the call goes to the string
        ''' overload.
        ''' </summary>
        Public Shared Function GetUserByEmailAddress(ByRef User As EWSUser, ByVal EmailAddress As EWS.EmailAddressType, ByVal Postoffice As String) As Boolean
            Dim MailboxExists = False

            If EmailAddress IsNot Nothing Then
                MailboxExists = GetUserByEmailAddress(User, EmailAddress.EmailAddress, Postoffice)
            End If

            Return MailboxExists

        End Function


        ''' <summary>
        ''' ResourceUser is filled only when the address maps to a mailbox; on failure it keeps its
        ''' previous value.
        ''' </summary>
        Public Function SetResourceUser(ByVal EmailAddress As EWS.EmailAddressType, ByVal Postoffice As String) As Boolean
            Return GetUserByEmailAddress(ResourceUser, EmailAddress, Postoffice)
        End Function

        ''' <summary>
        ''' Mutates the existing ResourceUser object. After SetToSelf that object is AuthUser
        ''' itself, so this call also changes AuthUser's name and account. Always returns True.
        ''' </summary>
        Public Function SetResourceUser(ByVal oPath As ItemPathDetailsType) As Boolean
            If ResourceUser Is Nothing Then
                ResourceUser = New EWSUser
            End If

            ResourceUser.UserName = oPath.Mailbox
            ResourceUser.Account = oPath.Postoffice

            Return True
        End Function

        Public Sub New(ByVal oLogin As EWSUser)
            AuthUser = oLogin
        End Sub

        ''' <summary>
        ''' Makes ResourceUser refer to the same object as AuthUser.
        ''' </summary>
        Public Sub SetToSelf()
            bIsDelegate = False
            ResourceUser = AuthUser
        End Sub

        ''' <summary>
        ''' bIsDelegate is set even when sharing is disabled; in that case the result is False and
        ''' the flags are untouched. The path has backslashes turned into slashes, surrounding
        ''' slashes trimmed and everything uppercased. For example, postoffice "po", mailbox "bob"
        ''' and folder "\Calendar\" give "SF:PO/BOB/CALENDAR", which is checked against the
        ''' authenticated user's rights. Full access implies read access.
        ''' </summary>
        Public Function SetDelegateAccess() As Boolean
            bIsDelegate = True

            If EWSConfig.Sharing.Value Then
                Dim oAdminSecurity = New Security
                oAdminSecurity.CurrentPostoffice = Me.AuthUser.GetPostoffice()
                oAdminSecurity.CurrentUser = Me.AuthUser.GetMailboxName()

                Dim sResourcePath = "SF:" + ResourceUser.GetPostoffice() + "/" + ResourceUser.GetMailboxName() + "/" + sFolder.Replace("\", "/").Trim("/"c)

                bHasFullAccess = oAdminSecurity.HasAccess(sResourcePath.ToUpperInvariant(), "F")
                If bHasFullAccess Then
                    bHasReadAccess = True
                Else
                    bHasReadAccess = oAdminSecurity.HasAccess(sResourcePath.ToUpperInvariant(), "R")
                End If

                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' An empty resource mailbox counts as self, and mailboxes are compared case-insensitively.
        ''' Postoffices are compared only when both are non-empty. For example, auth "bob"@"PO1"
        ''' against resource "BOB"@"po2" is not self, while resource "BOB" with no postoffice is.
        ''' </summary>
        Public Function IsSelfResource() As Boolean
            ' Is the authenticated user requesting access to an owned private resource - as opposed to a another mailbox or public folders.
            IsSelfResource = String.IsNullOrEmpty(ResourceUser.GetMailboxName()) OrElse ResourceUser.GetMailboxName().ToLowerInvariant() = AuthUser.GetMailboxName().ToLowerInvariant()

            If IsSelfResource Then
                Dim sPostoffice As String = AuthUser.GetPostoffice()
                If Not String.IsNullOrEmpty(sPostoffice) Then
                    Dim ResPostoffice = ResourceUser.GetPostoffice()
                    If Not String.IsNullOrEmpty(ResPostoffice) Then
                        IsSelfResource = ResPostoffice.ToLowerInvariant() = sPostoffice.ToLowerInvariant()
                    End If
                End If
            End If

        End Function

        ''' <summary>
        ''' Author and Editor map to full access "F", and None maps to "". Reviewer, Custom and any
        ''' other value map to read access "R".
        ''' </summary>
        Public Shared Function GetPermissionLevel(ByVal Level As EWS.DelegateFolderPermissionLevelType) As String
            Select Case Level

                Case EWS.DelegateFolderPermissionLevelType.None
                    Return ""
                Case EWS.DelegateFolderPermissionLevelType.Author
                    Return "F"
                Case EWS.DelegateFolderPermissionLevelType.Editor
                    Return "F"
                Case EWS.DelegateFolderPermissionLevelType.Reviewer
                    Return "R"
                Case EWS.DelegateFolderPermissionLevelType.Custom
                    Return "R"

                Case Else
                    Return "R"

            End Select
        End Function

        ''' <summary>
        ''' Turns backslashes into forward slashes and removes one leading slash unless the whole
        ''' string is "/". For example, "\Calendar" becomes "Calendar" and "//x" becomes "/x". An
        ''' empty or Nothing input gives "".
        ''' </summary>
        Public Shared Function StripLeadingSlash(ByVal sResource As String) As String
            If Not String.IsNullOrEmpty(sResource) Then
                StripLeadingSlash = Replace(sResource, "\", "/")
                If Left(StripLeadingSlash, 1) = "/" And StripLeadingSlash <> "/" Then
                    StripLeadingSlash = Mid(StripLeadingSlash, 2)
                End If
            Else
                StripLeadingSlash = ""
            End If
        End Function

        ''' <summary>
        ''' The user entry is always created, even when the ACL is empty, but resources with an
        ''' empty ACL are not recorded. If a resource is already present for the user,
        ''' Dictionary.Add throws and the first entry wins. Always returns True.
        ''' </summary>
        Public Shared Function AddResourceAccess(ByRef DelegateAccess As DelegateAccess, ByVal sResource As String, ByVal sUser As String, ByVal sACL As String) As Boolean

            Dim oResourceAccess As ResourceAccess = New ResourceAccess
            oResourceAccess.Resource = sResource
            oResourceAccess.Access = sACL

            Dim oUserResourceAccess As UserAccess = Nothing
            If Not DelegateAccess.TryGetValue(sUser, oUserResourceAccess) Then
                oUserResourceAccess = New UserAccess
                DelegateAccess.Add(sUser, oUserResourceAccess)
            End If

            If Not String.IsNullOrEmpty(oResourceAccess.Access) Then
                Try
                    oUserResourceAccess.Resources.Add(oResourceAccess.Resource, oResourceAccess)
                Catch ex As Exception
                    ' Inconsequential - duplicate entry
                End Try
            End If
            Return True
        End Function

        ''' <summary>
        ''' Without a Security object this does nothing. Otherwise it reads "_Access.xml" from the
        ''' resource's store folder, and setting XmlResolver to Nothing keeps external references
        ''' from being resolved. Each child of the root must be an element with a USER attribute and
        ''' an ACL child. Any exception, including a comment node failing the XmlElement cast, ends
        ''' the loop silently while keeping the entries already added. Always returns True.
        ''' </summary>
        Public Shared Function GetResourceAccess(ByRef DelegateAccess As DelegateAccess, ByVal sResource As String, Optional ByVal sec As Security = Nothing) As Boolean
            If sec Is Nothing Then
                Return True
            End If

            Try
                Dim sAclFile As String = sec.GetStorePathFromResource(sResource, sec.CurrentUser) + "\_Access.xml"
                Dim oDoc As XmlDocument = New XmlDocument
                oDoc.XmlResolver = Nothing

                If File.Exists(sAclFile) Then
                    oDoc.Load(sAclFile)

                    For Each oNode As XmlElement In oDoc.DocumentElement.ChildNodes
                        Dim sUser As String = oNode.Attributes.GetNamedItem("USER").InnerText
                        Dim sACL As String = oNode.SelectSingleNode("ACL").InnerText

                        ResourceUserAccess.AddResourceAccess(DelegateAccess, sResource, sUser, sACL)
                    Next

                End If
            Catch ex As Exception

            End Try


            Return True
        End Function

        ''' <summary>
        ''' The result maps each grantee to the resources shared with them. When no list is given,
        ''' the six standard folder names are checked, and Security is scoped to the owner so paths
        ''' resolve inside the owner's store.
        ''' </summary>
        Public Shared Function GetDelegateAccess(ByVal OwnerMailbox As String, ByVal OwnerPostoffice As String, Optional Resources() As String = Nothing) As DelegateAccess
            GetDelegateAccess = New DelegateAccess

            Dim oAdminSecurity = New Security()
            oAdminSecurity.CurrentPostoffice = OwnerPostoffice
            oAdminSecurity.CurrentUser = OwnerMailbox

            If Resources Is Nothing Then
                Resources = {"Calendar", "Contacts", "Notes", "Journal", "Inbox", "Tasks"}
            End If

            For Each sResource In Resources
                GetResourceAccess(GetDelegateAccess, sResource, oAdminSecurity)
            Next

        End Function


        ''' <summary>
        ''' The path is appended as given, without slash stripping or case changes. Returns False if
        ''' anything throws.
        ''' </summary>
        Public Shared Function ClearAccess(ByVal Owner As EWSUser, sResourcePath As String) As Boolean
            Try

                Dim oAdminSecurity = New Security
                oAdminSecurity.CurrentPostoffice = Owner.GetPostoffice()
                oAdminSecurity.CurrentUser = Owner.GetMailboxName()

                Dim sResource = "SF:" + oAdminSecurity.CurrentPostoffice + "/" + oAdminSecurity.CurrentUser + "/" + sResourcePath

                oAdminSecurity.ClearAccess(sResource)

                Return True
            Catch ex As Exception

            End Try

            Return False
        End Function

        ''' <summary>
        ''' A level of None revokes the grantee's entry; any other level is granted as the "F" or
        ''' "R" code from GetPermissionLevel.
        ''' </summary>
        Public Shared Function ApplyAccess(ByVal Owner As EWSUser, ByVal sResourcePath As String, sMailbox As String, DelegatePermission As EWS.DelegateFolderPermissionLevelType) As Boolean
            If DelegatePermission = EWS.DelegateFolderPermissionLevelType.None Then
                Return RevokeAccess(Owner, sResourcePath, sMailbox)
            End If

            Return GrantAccess(Owner, sResourcePath, sMailbox, ResourceUserAccess.GetPermissionLevel(DelegatePermission))

        End Function

        ''' <summary>
        ''' Always returns True. The grantee is named as the owner's postoffice plus the mailbox, so
        ''' it is assumed to live in the same postoffice.
        ''' </summary>
        Public Shared Function RevokeAccess(ByVal Owner As EWSUser, sResourcePath As String, sMailbox As String) As Boolean

            RevokeAccess = True
            Dim oAdminSecurity = New Security()

            oAdminSecurity.CurrentPostoffice = Owner.GetPostoffice()
            oAdminSecurity.CurrentUser = Owner.GetMailboxName()

            Dim sResource = "SF:" + oAdminSecurity.CurrentPostoffice + "/" + oAdminSecurity.CurrentUser + "/" + sResourcePath
            oAdminSecurity.RemoveAccess(sResource, oAdminSecurity.CurrentPostoffice + "/" + sMailbox)

        End Function

        ''' <summary>
        ''' Returns False, changing nothing, when the mailbox or path is empty. The folder is first
        ''' registered as a share, then rights are set on the uppercased path. For example, owner
        ''' bob@po, path "\Calendar", mailbox "alice" and level "F" give resource
        ''' "SF:PO/BOB/CALENDAR" and grantee "PO/ALICE".
        ''' </summary>
        Public Shared Function GrantAccess(ByVal Owner As EWSUser, ByVal sResourcePath As String, sMailbox As String, Optional ByVal sAccess As String = "R") As Boolean

            Dim oAdminSecurity = New Security()
            oAdminSecurity.CurrentPostoffice = Owner.GetPostoffice()
            oAdminSecurity.CurrentUser = Owner.GetMailboxName()

            If Not String.IsNullOrEmpty(sMailbox) Then

                If Not String.IsNullOrEmpty(sResourcePath) Then
                    Dim sFolder As String = StripLeadingSlash(sResourcePath)

                    oAdminSecurity.AddShare(sFolder, "")

                    ' Now set the access
                    Dim sResource As String = "SF:" + Owner.GetPostoffice().ToUpperInvariant() + "/" + Owner.GetMailboxName().ToUpperInvariant() + "/" + sFolder.ToUpperInvariant()
                    Dim sEmailAddress As String = Owner.GetPostoffice().ToUpperInvariant() + "/" + sMailbox.ToUpperInvariant()

                    oAdminSecurity.SetAccess(sResource, sEmailAddress, sAccess)
                    Return True
                End If
            End If

            Return False
        End Function

        Public Function IsDelegateResource() As Boolean
            IsDelegateResource = Not IsSelfResource()

        End Function


    End Class


    ''' <summary>
    ''' lstFlags stays Nothing until Load gets a non-empty string or AddFlag runs. The added and
    ''' deleted lists record every change for GetNotification. Serialize always joins with a space
    ''' whatever delimiter was loaded, so Load("\Seen,\Flagged") serializes as "\Seen \Flagged".
    ''' </summary>
    Public Class Flags

        Private lstFlags As List(Of String) = Nothing
        Private lstFlagsAdded As List(Of String) = New List(Of String)
        Private lstFlagsDeleted As List(Of String) = New List(Of String)

        Public Sub New()
        End Sub

        Public Sub New(ByVal sFlags As String, ByVal sDelimiter As Char)
            Load(sFlags, sDelimiter)
        End Sub

        ''' <summary>
        ''' Lists additions first, then deletions, comma-separated with backslashes removed. For
        ''' example, adding "\Seen" and removing "\Draft" gives "+Seen,-Draft". Repeated calls are
        ''' repeated in the output.
        ''' </summary>
        Public Function GetNotification() As String
            Dim sNotification As String = String.Empty

            For Each sAddedFlag As String In lstFlagsAdded
                If Not String.IsNullOrEmpty(sNotification) Then
                    sNotification = sNotification & ","
                End If
                sNotification = sNotification & "+" & sAddedFlag.Replace("\", "")
            Next

            For Each sDeletedFlag As String In lstFlagsDeleted
                If Not String.IsNullOrEmpty(sNotification) Then
                    sNotification = sNotification & ","
                End If
                sNotification = sNotification & "-" & sDeletedFlag.Replace("\", "")
            Next

            Return sNotification
        End Function

        ''' <summary>
        ''' An empty string leaves the current list, possibly Nothing, unchanged. Loading never
        ''' clears the added or deleted lists. Split keeps empty entries, so "a,,b" gives three
        ''' flags.
        ''' </summary>
        Public Sub Load(ByVal sFlags As String, Optional ByVal sDelimiter As Char = ","c)
            If Not String.IsNullOrEmpty(sFlags) Then
                Me.lstFlags = New List(Of String)(sFlags.Split({sDelimiter}))
            End If
        End Sub

        ''' <summary>
        ''' Matches case-insensitive substrings, not whole flags, so "seen" is found in "\Seen". An
        ''' empty flag matches whenever the list has any entry.
        ''' </summary>
        Public Function FlagExists(ByVal sFlag As String) As Boolean
            If lstFlags IsNot Nothing Then
                Dim sLowerFlag As String = sFlag.ToLowerInvariant()
                For Each sExistingFlag As String In lstFlags
                    If sExistingFlag.ToLowerInvariant().Contains(sLowerFlag) Then
                        Return True
                    End If
                Next
            End If
            Return False
        End Function

        ''' <summary>
        ''' The flag is stored once, but it is recorded as added even when it already exists.
        ''' </summary>
        Public Sub AddFlag(ByVal sNewFlag As String)
            If lstFlags Is Nothing Then
                lstFlags = New List(Of String)
            End If

            If Not FlagExists(sNewFlag) Then
                lstFlags.Add(sNewFlag)
            End If

            lstFlagsAdded.Add(sNewFlag)
        End Sub

        ''' <summary>
        ''' Removes only the first case-insensitive exact match. Exit For is required because
        ''' continuing a For Each after Remove would throw. The deletion is recorded even when
        ''' nothing matched, but only if a list exists.
        ''' </summary>
        Public Sub RemoveFlag(ByVal sFlag As String)
            If lstFlags IsNot Nothing Then
                Dim sLowerFlag As String = sFlag.ToLowerInvariant()
                For Each sExistingFlag As String In lstFlags
                    If sExistingFlag.ToLowerInvariant() = sLowerFlag Then
                        lstFlags.Remove(sExistingFlag)
                        Exit For
                    End If
                Next
                lstFlagsDeleted.Add(sFlag)
            End If
        End Sub

        Public Function Serialize() As String
            If lstFlags IsNot Nothing Then
                Return String.Join(" ", lstFlags.ToArray())
            End If
            Return ""
        End Function

    End Class


    ''' <summary>
    ''' Index -1 means no attachment index. Together with the inherited Instance, it identifies a
    ''' part inside an item.
    ''' </summary>
    Public Class AttachmentItemPathDetails
        Inherits ItemPathDetailsType

        Public Index As Integer = -1
        Public ParentObjectGuid As String

        ''' <summary>
        ''' Returns False for a Nothing id. In the web-service format, the decoded id path is split
        ''' into keyed parts, and Instance and Index fall back to "" and -1 when absent. Otherwise
        ''' the raw id is split on the attachment delimiter: part 0 is the item path, part 1 the
        ''' instance and part 2 the index. For example, "p", "2", "3" give instance "2" and index 3,
        ''' and a missing, empty or non-numeric index gives -1.
        ''' </summary>
        Public Function ParseAttachment(ByVal attachmentId As EWS.RequestAttachmentIdType) As Boolean

            If attachmentId IsNot Nothing Then

                If EWSConfig.ItemIdFormat.Value() = EWSConfig.ItemIdFormatOptions.WebServiceFormat Then
                    Dim oServiceItemId = New WebServiceItemId(attachmentId.Id)
                    Dim Params = New Dictionary(Of Char, String)

                    Params = ItemPathDetailsBase.ParseParams(oServiceItemId.GetItemIdPath(), New Char() {EWSConfig.InstanceDelimiter(), EWSConfig.AttachmentDelimiter(), EWSConfig.IndexDelimiter()}, True, True)

                    If Not Params.TryGetValue(EWSConfig.AttachmentDelimiter(), Instance) Then
                        Instance = ""
                    End If

                    If Not Params.TryGetValue(EWSConfig.IndexDelimiter(), Index) Then
                        Index = -1
                    End If

                    Return Me.Parse(oServiceItemId, ItemPathDetailsType.PathObjectType.Unspecified)
                End If

                Dim sid = String.Empty

                sid = attachmentId.Id

                Dim idParts() As String = sid.Split({EWSConfig.AttachmentDelimiter()})

                If idParts.Count < 1 Then
                    Return False
                End If

                If Not Me.Parse(idParts(0), ItemPathDetailsType.PathObjectType.Unspecified) Then
                    Return False
                End If

                If idParts.Count > 1 Then
                    Instance = idParts(1)
                End If

                If idParts.Count > 2 Then
                    If Not String.IsNullOrEmpty(idParts(2)) Then
                        If Not Integer.TryParse(idParts(2), Index) Then
                            Index = -1
                        End If
                    Else
                        Index = -1
                    End If
                End If


                Return True
            End If

            Return False
        End Function

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies the base path fields; Index stays -1 and ParentObjectGuid stays Nothing.
        ''' </summary>
        Public Sub New(ByVal itempath As ItemPathDetailsType)
            SetBase(itempath)
        End Sub

        ''' <summary>
        ''' The copy starts with Index -1, because SetBase does not copy it. For example, Instance
        ''' "2" with Index 3 gives a parent with Instance "2", while Instance "2" with Index -1
        ''' gives a parent with Instance "" and refers to the item itself.
        ''' </summary>
        Public Function GetParent() As AttachmentItemPathDetails
            Dim oParentItemPath = New AttachmentItemPathDetails
            oParentItemPath.SetBase(Me)

            ' if this is an attachment then as a parent - reset the index
            If Me.Index > 0 Then
                oParentItemPath.Index = -1
            ElseIf Not String.IsNullOrEmpty(Me.Instance) Then
                ' See if it's a document and then remove the instance
                oParentItemPath.Instance = ""
                oParentItemPath.Index = -1
            End If

            Return oParentItemPath
        End Function

        ''' <summary>
        ''' Copies nine base fields; Index and ParentObjectGuid are left as they are.
        ''' </summary>
        Public Sub SetBase(itempath As ItemPathDetailsType)

            Me.ContainerObjectType = itempath.ContainerObjectType
            Me.Context = itempath.Context
            Me.FileName = itempath.FileName
            Me.FolderMappingScheme = itempath.FolderMappingScheme
            Me.Instance = itempath.Instance
            Me.Mailbox = itempath.Mailbox
            Me.Postoffice = itempath.Postoffice
            Me.RelativePath = itempath.RelativePath
            Me.Scheme = itempath.Scheme
        End Sub

#Region "WebServices"

        ''' <summary>
        ''' Builds an id from the fully qualified path, Instance and Index. Index is appended only
        ''' when it is greater than 0, so index 0 is dropped. The web-service form wraps the path in
        ''' an uncompressed, mailbox-GUID-based WebServiceItemId tied to ParentObjectGuid. The other
        ''' form Base64-encodes the path and appends both Instance and Index after the instance
        ''' delimiter.
        ''' </summary>
        Public Function GetPath() As String
            Dim sResultPath As String = String.Empty

            ' Path with attachment only throws an exception in Microsoft Exchange
            If EWSConfig.ItemIdFormat.Value() = EWSConfig.ItemIdFormatOptions.WebServiceFormat Then
                Dim sFQP = GetFullyQualifiedPath(True, Nothing)

                If Not String.IsNullOrEmpty(Me.Instance) Then
                    sFQP = sFQP & EWSConfig.InstanceDelimiter() & Me.Instance
                End If

                If Me.Index > 0 Then
                    sFQP = sFQP & EWSConfig.IndexDelimiter() & Me.Index
                End If

                Dim oServiceItemId = New WebServiceItemId()
                oServiceItemId.CompressionType = WebServiceItemId.CompressonType.None
                oServiceItemId.IdStorageType = WebServiceItemId.StorageType.MailboxItemMailboxGuidBased

                oServiceItemId.SetItemIdPath(sFQP, ParentObjectGuid)

                oServiceItemId.Serialise(sResultPath)

            Else
                ' Mailbox store Base64
                sResultPath = EWSUtility.EncodeTo64(GetFullyQualifiedPath(True, Nothing))

                If Not String.IsNullOrEmpty(Me.Instance) Then
                    sResultPath = sResultPath & EWSConfig.InstanceDelimiter() & Me.Instance
                End If

                If Me.Index > 0 Then
                    sResultPath = sResultPath & EWSConfig.InstanceDelimiter() & Me.Index
                End If
            End If
            Return sResultPath
        End Function

        ''' <summary>
        ''' Both formats return the Base64 of the fully qualified path. The non-web-service form
        ''' also appends the attachment delimiter and Instance when Index is greater than 0, so the
        ''' result names the containing instance rather than the attachment.
        ''' </summary>
        Public Function GetParentPath() As String
            ' This is the parent

            If EWSConfig.ItemIdFormat.Value() = EWSConfig.ItemIdFormatOptions.WebServiceFormat Then
                Dim sFQP = GetFullyQualifiedPath(True, Nothing)

                GetParentPath = EWSUtility.EncodeTo64(GetFullyQualifiedPath(True, Nothing))

                If Me.Index > 0 Then
                    sFQP = sFQP & EWSConfig.AttachmentDelimiter() & Me.Instance
                End If

            Else
                GetParentPath = EWSUtility.EncodeTo64(GetFullyQualifiedPath(True, Nothing))

                If Me.Index > 0 Then
                    GetParentPath = GetParentPath & EWSConfig.AttachmentDelimiter() & Me.Instance
                End If

            End If

        End Function

#End Region

    End Class

    ''' <summary>
    ''' ItemsFolders is keyed by relative path plus file name, so all attachments of one item share
    ''' a list.
    ''' </summary>
    Public Class FolderCollatedAttachmentIdList

        Public Class ItemList
            Inherits System.Collections.Generic.List(Of EWS.RequestAttachmentIdType)

            Public PathDetails As ItemPathDetailsType = New ItemPathDetailsType

        End Class

        Public ItemsFolders As New Dictionary(Of String, ItemList)()

        ''' <summary>
        ''' Splits the id path on both delimiters and returns the second part when there is one,
        ''' otherwise the whole id. For example, parts "abc", "2", "3" give "2", and "abc" alone
        ''' gives "abc".
        ''' </summary>
        Public Shared Function GetAttachmentKey(attachmentId As EWS.AttachmentIdType) As String

            Dim itemParts() As String
            Dim itemKey As String = 0 'The Default instance

            Dim sid = String.Empty
            If EWSConfig.ItemIdFormat.Value() = EWSConfig.ItemIdFormatOptions.WebServiceFormat Then
                Dim oServiceItemId = New WebServiceItemId(attachmentId.Id)
                sid = oServiceItemId.GetItemIdPath()
            Else
                sid = attachmentId.Id
            End If
            itemParts = sid.Split(New Char() {EWSConfig.AttachmentDelimiter(), EWSConfig.InstanceDelimiter()})

            If itemParts.Count <= 1 Then
                itemKey = itemParts(0)
            Else
                itemKey = itemParts(1)
            End If

            Return itemKey
        End Function

        ''' <summary>
        ''' Ids that fail to parse are skipped and make the result False, but the remaining ids are
        ''' still processed. Within each list, ids keep their input order. A Nothing array throws in
        ''' the For Each.
        ''' </summary>
        Public Function Parse(ItemIds() As EWS.RequestAttachmentIdType) As Boolean
            Parse = True
            Dim oItemPath As CylaTiaUtility.AttachmentItemPathDetails
            Dim itemKey As String

            For Each pItemId As EWS.RequestAttachmentIdType In ItemIds

                oItemPath = New AttachmentItemPathDetails

                If oItemPath.ParseAttachment(pItemId) Then
                    Dim oItemList As ItemList = Nothing

                    ' we manage groups as a physical group folder - different folders physically - expect no other option
                    itemKey = oItemPath.RelativePath & "/" & oItemPath.FileName

                    If Not ItemsFolders.TryGetValue(itemKey, oItemList) Then

                        oItemList = New ItemList()
                        oItemList.PathDetails.Postoffice = oItemPath.Postoffice
                        oItemList.PathDetails.Mailbox = oItemPath.Mailbox
                        oItemList.PathDetails.RelativePath = oItemPath.RelativePath
                        oItemList.PathDetails.FileName = oItemPath.FileName
                        ItemsFolders.Add(itemKey, oItemList)

                    End If

                    oItemList.Add(pItemId)
                Else
                    Parse = False
                End If
            Next

            Return Parse

        End Function
    End Class

    ''' <summary>
    ''' ItemsFolders groups items by folder, and SequentialList keeps them in input order. Both hold
    ''' the same Item objects, so a change made through one is seen through the other.
    ''' </summary>
    Public Class FolderCollatedItemIdList

        Public Class Item
            Public Id As String
            Public ChangeKey As String
            Public StatusDescription As String
            Public Processed As Boolean = False
            ''' <summary>
            ''' Stays ErrorItemNotFound until Parse marks the item NoError.
            ''' </summary>
            Public ResponseCode As EWS.ResponseCodeType = EWS.ResponseCodeType.ErrorItemNotFound
            Public item As EWS.ItemType
            Public IdInstance As String
        End Class
        Public Class ItemList
            Public Items As List(Of Item) = New List(Of Item)
            Public PathDetails As ItemPathDetailsType = New ItemPathDetailsType
        End Class

        Public ItemsFolders As New Dictionary(Of String, ItemList)()
        Public SequentialList As List(Of Item) = New List(Of Item)()


        ''' <summary>
        ''' Returns False only for a Nothing array, otherwise True. Type checks are exact, so other
        ''' id types, including subclasses, are added with empty path details. Each folder list
        ''' takes its Instance from the first item that created it, and each added item is marked
        ''' NoError with an empty description.
        ''' </summary>
        Public Function Parse(ItemIds() As EWS.BaseItemIdType) As Boolean
            Parse = True

            Dim oItem As Item
            Dim oMessage As EWS.BaseItemIdType
            Dim oItemPath As ItemPathDetailsType
            Dim oItemList As ItemList
            Dim itemKey As String

            If ItemIds IsNot Nothing Then

                For Each oMessage In ItemIds
                    oItemPath = New ItemPathDetailsType()
                    oItem = New Item

                    If oMessage.GetType() Is GetType(EWS.ItemIdType) Then
                        Dim pItemId = CType(oMessage, EWS.ItemIdType)

                        oItemPath.Parse(pItemId.Id, ItemPathDetailsType.PathObjectType.File)
                        oItem.ChangeKey = pItemId.ChangeKey

                        If Not String.IsNullOrEmpty(oItem.ChangeKey) Then
                            ' Change key is another way of identofying the message cross store - goes with the ID binding.
                        End If

                    ElseIf oMessage.GetType() Is GetType(EWS.OccurrenceItemIdType) Then
                        Dim pItemId = CType(oMessage, EWS.OccurrenceItemIdType)
                        ' This is an exception - list only the recurring master Id
                        oItemPath.Parse(pItemId.RecurringMasterId, ItemPathDetailsType.PathObjectType.Unspecified)
                        ' For an occurrence, the instance index is kept as the item's Instance
                        ' alongside the recurring master's path.
                        oItemPath.Instance = pItemId.InstanceIndex

                    End If

                    oItemList = Nothing

                    ' we manage groups as a physical group folder - different folders physically - expect no other option
                    itemKey = oItemPath.RelativePath

                    ' Group files get a separate "$Groups" key, so groups in a folder form their
                    ' own list apart from ordinary items.
                    If Not String.IsNullOrEmpty(oItemPath.FileName) AndAlso oItemPath.FileName.EndsWith(".GRP") Then
                        itemKey = itemKey & "$Groups"
                    End If

                    If Not ItemsFolders.TryGetValue(itemKey, oItemList) Then
                        oItemList = New CylaTiaUtility.FolderCollatedItemIdList.ItemList
                        oItemList.PathDetails.Postoffice = oItemPath.Postoffice
                        oItemList.PathDetails.Mailbox = oItemPath.Mailbox
                        oItemList.PathDetails.RelativePath = oItemPath.RelativePath
                        oItemList.PathDetails.Instance = oItemPath.Instance

                        ItemsFolders.Add(itemKey, oItemList)
                    End If

                    oItem.Id = oItemPath.FileName
                    oItem.IdInstance = oItemPath.Instance
                    oItem.ResponseCode = EWS.ResponseCodeType.NoError
                    oItem.StatusDescription = ""
                    oItemList.Items.Add(oItem)
                    SequentialList.Add(oItem)

                Next
            Else

                Return False
            End If

        End Function

    End Class

End Class
