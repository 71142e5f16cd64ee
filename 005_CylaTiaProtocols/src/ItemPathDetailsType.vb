' Translates between mail store items and the encoded item and folder IDs given to web service
' clients. Parse decodes an ID in the configured format, either a WebServiceItemId or a Base64
' path, and hands the path to the base class's ParseURI. ApplyFolderMappingScheme then resolves
' persistent folder UIDs and sets Context. GetEncodedPath builds IDs in the other direction
' through GetFullyQualifiedPath. The GetStoreFolderPath overloads turn relative paths into
' physical folders under the mail root, and EnsurePathWithinRoot rejects results that fall outside
' that root. The remaining helpers derive folder and item classes, display names and long-term
' entry IDs from the same path fields.
Imports CylaTia
Imports CylaTia.Administration
Imports CylaTia.Folders
Imports System.Web

''' <summary>
''' Builds on ItemPathDetailsBase, which supplies RelativePath, Mailbox, Postoffice, FileName,
''' FolderMappingScheme and ParseURI as used throughout.
''' </summary>
Public Class ItemPathDetailsType
    Inherits ItemPathDetailsBase
    ''' <summary>
    ''' Only Folder changes behaviour: Parse does not split instance, attachment and index suffixes
    ''' off folder IDs.
    ''' </summary>
    Public Enum PathObjectType
        Unspecified
        File
        Folder
    End Enum
    ''' <summary>
    ''' GetEntryId writes these as two bytes in host byte order into EntryId.FolderType; it uses
    ''' only PrivateFolder and PublicFolder.
    ''' </summary>
    Public Enum FolderTypes As Short
        PrivateFolder = 1S
        PublicFolder = 3S
        MappedPublicFolder = 5S
        PrivateMessage = 7S
        PublicMessage = 9S
        MappedPublicMessage = 11S
        PublicNewsgroupFolder = 13S
    End Enum

    ''' <summary>
    ''' ApplyFolderMappingScheme sets this to Server for mapped or Embedded paths, and to Orphaned
    ''' for a persistent UID that has no mapping.
    ''' </summary>
    Public Enum RelativePathContext
        NotSpecified
        Client
        Server
        Orphaned
    End Enum
    ''' <summary>
    ''' Occurrence suffix carried after EWSConfig.InstanceDelimiter in encoded IDs; stored as text,
    ''' GetEncodedPath appends it again and GetOccurenceIndex reads it as a number.
    ''' </summary>
    Public Instance As String

    Public ContainerObjectType As EWSUtility.EWSFolderObjectType

    ' Used to embed the point of reference for the Relative path
    Public Context As RelativePathContext = RelativePathContext.NotSpecified

    ''' <summary>
    ''' These are lowercase prefixes compared against lowercased paths. "$public" is also a prefix
    ''' of "$publicroot", so any test for the root form must come first.
    ''' </summary>
    Public Const PublicMailboxRoot As String = "$publicroot"
    Public Const PublicMailbox As String = "$public"
    ''' <summary>
    ''' Only the encoded-ID constructor sets this, from Parse; the other constructors leave it True.
    ''' </summary>
    Public IsValid As Boolean = True

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Parses with Unspecified, so instance, attachment and index suffixes are split off as they
    ''' are for an item.
    ''' </summary>
    Public Sub New(sEncodedId As String)
        IsValid = Parse(sEncodedId, PathObjectType.Unspecified)
    End Sub
    Public Sub New(sRelativePath As String, MailboxName As String, Postoffice As String)
        MyBase.New(sRelativePath, MailboxName, Postoffice)
    End Sub
    ''' <summary>
    ''' Returns 0 for an empty, Nothing or non-numeric Instance; for example "3" gives 3 and "x"
    ''' gives 0.
    ''' </summary>
    Public Function GetOccurenceIndex() As Integer
        Dim Occurence As Integer = 0
        If Not Integer.TryParse(Instance, Occurence) Then
            Occurence = 0
        End If
        Return Occurence
    End Function
    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so any reference-type fields stay shared between the
    ''' original and the copy.
    ''' </summary>
    Public Function GetClone() As ItemPathDetailsType
        Return Me.MemberwiseClone
    End Function
    ''' <summary>
    ''' Writes the parsed SID's sub-authority values at byte offsets 0, 4, 8 and 12 of the caller's
    ''' buffer. It returns False and leaves the buffer untouched when the SID is empty, the buffer
    ''' holds fewer than 16 bytes, or the SID does not parse.
    ''' </summary>
    Public Function GetSIDBytes(sSID As String, ByRef ProviderUID() As Byte) As Boolean
        GetSIDBytes = False
        If String.IsNullOrEmpty(sSID) Then Exit Function
        If ProviderUID.Count < 16 Then Exit Function
        Dim sidAuth As New SecurityIdentifiers.SIDAuthority
        If sidAuth.Parse(sSID) Then
            BitConverter.GetBytes(sidAuth.SubAuthority1).CopyTo(ProviderUID, 0)
            BitConverter.GetBytes(sidAuth.SubAuthority2).CopyTo(ProviderUID, 4)
            BitConverter.GetBytes(sidAuth.SubAuthority3).CopyTo(ProviderUID, 8)
            BitConverter.GetBytes(sidAuth.SubAuthority3).CopyTo(ProviderUID, 12)
            Return True
        End If

    End Function
    ''' <summary>
    ''' Reads the mailbox SID through EWSUser and converts it with GetSIDBytes, so the buffer keeps
    ''' its old contents when no SID comes back.
    ''' </summary>
    Public Function GetMailboxGuid(Postoffice As String, Mailbox As String, ByRef ProviderUID() As Byte) As Boolean
        Dim oMailboxUser As New EWSUser(Me.Postoffice, Me.Mailbox)
        Dim sMailboxSID As String = oMailboxUser.GetMailboxSID
        Return GetSIDBytes(sMailboxSID, ProviderUID)
    End Function

    ''' <summary>
    ''' Fills a long-term entry ID in place and creates one when the caller passes Nothing. Public
    ''' paths get the public database GUID. Private paths get the mailbox SID bytes as both provider
    ''' and database GUID, plus a global counter from the folder map when the path is a
    ''' distinguished folder.
    ''' </summary>
    Public Function GetEntryId(ByRef EntryId As EWSUtility.EntryId) As Boolean
        GetEntryId = True
        If EntryId Is Nothing Then
            EntryId = New EWSUtility.EntryId
        End If
        EntryId.Flags = EWSUtility.EntryId.FlagsLongTerm
        If ItemPathDetailsType.IsPublicFolder(RelativePath) Then
            EntryId.ProviderUID = EWSUtility.EntryId.PublicDatabaseGuid
            BitConverter.GetBytes(FolderTypes.PublicFolder).CopyTo(EntryId.FolderType, 0)
        Else
            GetMailboxGuid(Me.Postoffice, Me.Mailbox, EntryId.ProviderUID)
            BitConverter.GetBytes(FolderTypes.PrivateFolder).CopyTo(EntryId.FolderType, 0)
            ' Array assignment copies the reference, so DatabaseGuid and ProviderUID share the
            ' same bytes.
            EntryId.DatabaseGuid = EntryId.ProviderUID
            Dim FolderMapEntry As EWSFolderMapEntry = EWSFolderMap.GetDistinguishedFolderMapByPath(Me.RelativePath)
            If FolderMapEntry IsNot Nothing Then
                Dim ObjectIndexBytes(7) As Byte
                ObjectIndexBytes = BitConverter.GetBytes(FolderMapEntry.ObjectID)
                ' Reversing on little-endian hosts puts the most significant byte first on every
                ' platform.
                If BitConverter.IsLittleEndian Then
                    ObjectIndexBytes = ObjectIndexBytes.Reverse.ToArray
                End If
                ' Starts at byte 2 and skips the two most significant bytes. For an 8-byte
                ' ObjectID and a 6-byte counter, bytes 2 to 7 are copied, so ObjectID 0x0102 gives
                ' 00 00 00 00 01 02.
                For i As Short = 0 To EntryId.GlobalCounter.Length - 1
                    EntryId.GlobalCounter(i) = ObjectIndexBytes(i + 2)
                Next
            End If
        End If
        ' Both branches reach this point, so Pad is set for public and private entries alike.
        EntryId.Pad = EWSUtility.EntryId.PadZero
    End Function

    ''' <summary>
    ''' Decides whether an item class may be stored in a folder class. The item class is lowercased,
    ''' but FolderClass must match exactly, so "ipf.task" returns False. An empty folder class is
    ''' treated like IPF.Note, and any unlisted folder class returns False.
    ''' </summary>
    Public Shared Function GetFolderClassPermitsObject(FolderClass As String, sObjectClass As String) As Boolean
        GetFolderClassPermitsObject = False
        Dim ObjectClass As String = sObjectClass.ToLowerInvariant
        Select Case FolderClass
            Case "IPF.Contact",
                "IPF.Contact.GalContact"
                Return ObjectClass = "ipm.contact" Or ObjectClass = "ipm.distlist"
            Case "IPF.Task"
                Return ObjectClass = "ipm.task"
            Case "IPF.Appointment"
                Return ObjectClass = "ipm.appointment"
            Case "IPF.StickyNote"
                ' Sticky notes and journals accept plain notes and items with no class.
                Return ObjectClass = "ipm.note" Or String.IsNullOrEmpty(ObjectClass)
            Case "IPF.Journal"
                Return ObjectClass = "ipm.note" Or String.IsNullOrEmpty(ObjectClass)
            Case "IPF.Note",
            "" 'Also default container type
                ' Matching is exact, so subclasses not in this list, such as "ipm.note.custom",
                ' are rejected. The empty entry admits items with no class.
                Dim ObjectClasses = {"ipm.note", "ipm.schedule.meeting.request", "ipm.schedule.meeting.cancelled", "ipm.schedule.meeting.resp", "ipm.schedule.meeting.resp.pos", "ipm.schedule.meeting.resp.neg", "ipm.schedule.meeting.resp.tent", "ipm.note.mobile.sms", ""}
                Return ObjectClasses.Contains(ObjectClass)
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Creates the store folder only for /Calendar, /Contacts, /Tasks and /Notes, compared
    ''' case-sensitively. CreateDirectory does nothing if the folder already exists, and any
    ''' creation error is swallowed.
    ''' </summary>
    Public Function EnsureCriticalFoldersExists() As Boolean
        EnsureCriticalFoldersExists = False
        If Me.RelativePath = "/Calendar" Then
            Try
                IO.Directory.CreateDirectory(Me.GetStoreFolderPath)
            Catch ex As Exception

            End Try
        End If
        If Me.RelativePath = "/Contacts" Then
            Try
                IO.Directory.CreateDirectory(Me.GetStoreFolderPath)
            Catch ex As Exception

            End Try
        End If
        If Me.RelativePath = "/Tasks" Then
            Try
                IO.Directory.CreateDirectory(Me.GetStoreFolderPath)
            Catch ex As Exception

            End Try
        End If
        If Me.RelativePath = "/Notes" Then
            Try
                IO.Directory.CreateDirectory(Me.GetStoreFolderPath)
            Catch ex As Exception

            End Try
        End If
    End Function
    ''' <summary>
    ''' Slashes and case are normalized first, so "\Calendar" becomes "/calendar" and gives
    ''' IPF.Appointment. For other paths, public paths and instances with no mailbox give IPF.Note;
    ''' everything else gets the container class stored with the mail folder.
    ''' </summary>
    Public Function GetFolderClass() As String
        Dim sRelativePath As String = NormalizeRelativePath(Me.RelativePath)
        Dim LoweredRelativePath As String = sRelativePath.ToLowerInvariant
        Select Case LoweredRelativePath
            Case "/contacts"
                Return "IPF.Contact"
            Case "/tasks"
                Return "IPF.Task"
            Case "/calendar"
                Return "IPF.Appointment"
            Case "/deleted items"
                Return "IPF.Note"
            Case "/$vcfroot", "/vcfroot"
                Return "IPF.Contact.GalContact"
            Case Else
                If Not String.IsNullOrEmpty(Mailbox) Then
                    If (LoweredRelativePath.StartsWith(PublicMailbox) Or LoweredRelativePath.StartsWith("/$public")) Then
                        Return "IPF.Note"
                    Else
                        Return MailFolder.GetContainerClassFromRelativeFolderPath(Me.RelativePath, Postoffice, Me.Mailbox)
                    End If
                Else
                    Return "IPF.Note"
                End If
        End Select
    End Function

    ''' <summary>
    ''' Returns a number for the four well-known folders and 0 for everything else, including
    ''' Deleted Items.
    ''' </summary>
    Public Function GetDefaultContainerClass(Optional StoreClass As Integer = -1) As Integer
        GetDefaultContainerClass = 0
        Dim sRelativePath As String = NormalizeRelativePath(Me.RelativePath)
        Select Case sRelativePath.ToLowerInvariant
            Case "/deleted items" : GetDefaultContainerClass = 0
            Case "/contacts" : GetDefaultContainerClass = 1
            Case "/tasks" : GetDefaultContainerClass = 3
            Case "/calendar" : GetDefaultContainerClass = 2
            Case Else
                ' Dont default any other, because if it is left , the default folder class will apply
        End Select

    End Function
    ''' <summary>
    ''' Without StoreClass, the item class comes from the file extension. With StoreClass, 1, 54 and
    ''' 55 also use the extension, 2 and 3 give fixed classes, and any other value gives IPM.Note.
    ''' For example, StoreClass 2 gives IPM.Appointment whatever the extension.
    ''' </summary>
    Public Function GetDefaultItemClass(Optional StoreClass As Integer = -1) As String
        Dim ContainerClass As Integer = 0
        Dim sCat As String

        If StoreClass = -1 Then
            ContainerClass = GetDefaultContainerClass(StoreClass)
            sCat = GetStoreItemClassByExtension()
        Else
            Select Case StoreClass
                Case 1, 54, 55
                    sCat = GetStoreItemClassByExtension()
                Case 2
                    sCat = "IPM.Appointment"
                Case 3
                    sCat = "IPM.Task"
                Case Else
                    sCat = "IPM.Note"
            End Select
        End If
        Return sCat
    End Function
    ''' <summary>
    ''' Maps the extension to an item class without regard to case, so "meeting.CAL" gives
    ''' IPM.Appointment; an unknown or missing extension gives an empty string.
    ''' </summary>
    Public Function GetStoreItemClassByExtension() As String
        GetStoreItemClassByExtension = ""
        Dim Extension As String = Me.GetExtension.ToLowerInvariant
        Select Case Extension
            Case "cal"
                Return "IPM.Appointment"
            Case "vcf"
                Return "IPM.Contact"
            Case "grp"
                Return "IPM.DistList"
            Case "tsk"
                Return "IPM.Task"
            Case "mai"
                Return "IPM.Note"
        End Select
    End Function
    ''' <summary>
    ''' Copies only mailbox and post office; RelativePath and FileName are left as they are.
    ''' </summary>
    Public Sub SetUser(oUser As EWSUser)
        Me.Mailbox = oUser.GetMailboxName
        Me.Postoffice = oUser.GetPostoffice
    End Sub
    ''' <summary>
    ''' Removes only one leading separator of either kind, so "//a" becomes "/a".
    ''' </summary>
    Public Shared Function RemoveLeadingSlash(sPath As String) As String
        If sPath.StartsWith("/") Or sPath.StartsWith("\") Then
            Return sPath.Remove(0, 1)
        Else
            Return sPath
        End If
    End Function
    ''' <summary>
    ''' Converts backslashes and guarantees a leading slash, so "Inbox\Sub" becomes "/Inbox/Sub" and
    ''' an empty string becomes "/".
    ''' </summary>
    Public Shared Function NormalizeRelativePath(sPath As String) As String
        NormalizeRelativePath = sPath.Replace("\", "/")
        If Not NormalizeRelativePath.StartsWith("/") Then
            NormalizeRelativePath = NormalizeRelativePath.Insert(0, "/")
        End If
    End Function
    ''' <summary>
    ''' Returns the text before the last separator, so "Inbox\Sub\Leaf" gives "/Inbox/Sub". A
    ''' top-level "/Inbox" gives "" because its only slash is at index 0.
    ''' </summary>
    Public Shared Function GetParentFolderPathSegment(sRelativePath As String) As String
        If String.IsNullOrEmpty(sRelativePath) Then Return ""
        Dim sParentPath As String = NormalizeRelativePath(sRelativePath)
        Try
            Dim lastSeparatorLocation As Integer = sParentPath.LastIndexOf("/")
            If lastSeparatorLocation > 0 Then
                Return sParentPath.Substring(0, lastSeparatorLocation)
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Normalization guarantees a slash, so this returns the text after the last one: "/Inbox/Sub"
    ''' gives "Sub" and a trailing slash gives "".
    ''' </summary>
    Public Shared Function GetChildFolderPathSegment(sRelativePath As String) As String
        If String.IsNullOrEmpty(sRelativePath) Then Return ""
        Dim sParentPath As String = NormalizeRelativePath(sRelativePath)
        Try
            Dim lastSeparatorLocation As Integer = sParentPath.LastIndexOf("/")
            If lastSeparatorLocation >= 0 Then
                Return sParentPath.Substring(lastSeparatorLocation + 1)
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The public root forms show as "Root". Otherwise the name is read from the file system so the
    ''' casing stored on disk is used. It falls back to the last path segment when nothing is found
    ''' or the lookup throws. With FetchFromStore False, any other path gives an empty name.
    ''' </summary>
    Public Function GetDisplayName(Optional FetchFromStore As Boolean = True) As String
        GetDisplayName = ""
        Try
            If RelativePath.ToLowerInvariant = PublicMailbox Or RelativePath.ToLowerInvariant = PublicMailboxRoot Then
                GetDisplayName = "Root"
                Exit Try
            End If
            If FetchFromStore Then
                Dim StorePath As String = GetStoreFolderPath()
                Dim dirInfo As New IO.DirectoryInfo(StorePath)
                ' Using the folder name as a search pattern in the parent returns the entry as it
                ' is spelled on disk, which can differ in case from the requested path.
                Dim ReleativeFolderInfo = dirInfo.Parent.GetFileSystemInfos(dirInfo.Name)
                If ReleativeFolderInfo.Length >= 1 Then
                    GetDisplayName = ReleativeFolderInfo(0).Name
                Else
                    GetDisplayName = GetChildFolderPathSegment(Me.RelativePath)
                End If
            End If
        Catch ex As Exception
            ' We failed to find a name - fall back to the last segment of the relative path
            GetDisplayName = GetChildFolderPathSegment(Me.RelativePath)
        End Try
        ' Every outcome, including "Root" and the empty name, passes through RFC3501_DecodeMailbox
        ' before it is returned.
        Return Global.CylaTia.Mailbox.RFC3501_DecodeMailbox(GetDisplayName)
    End Function
    ''' <summary>
    ''' For example, mail root "C:\Mail" and post office "po1" give "C:\Mail\po1\PUBROOT".
    ''' </summary>
    Public Shared Function GetStorePublicRootPath(sPostoffice As String)
        Return Common.GetMailRoot + "\" + sPostoffice + "\PUBROOT"
    End Function
    ''' <summary>
    ''' Each mailbox has its own folder under the post office's MAILROOT.
    ''' </summary>
    Public Shared Function GetStoreUserRootPath(sMailbox As String, sPostoffice As String) As String
        Return Common.GetMailRoot + "\" + sPostoffice + "\MAILROOT\" + sMailbox
    End Function
    ''' <summary>
    ''' Resolves the child path against this mailbox's root only, with no handling of public or
    ''' $root prefixes. Throws UnauthorizedAccessException if the result escapes that root.
    ''' </summary>
    Public Function GetStoreFolderPath(ChildFolderPath As String) As String
        Dim RelativeFolderPath As String = GetStoreUserRootPath(Me.Mailbox, Postoffice)
        RelativeFolderPath = EnsurePathWithinRoot(RelativeFolderPath, AppendFolderPath(RelativeFolderPath, EWSUtility.NormalizeRelativePath(ChildFolderPath)))
        Return RelativeFolderPath
    End Function
    ''' <summary>
    ''' Both paths are resolved with GetFullPath before comparison, so ".." segments are collapsed.
    ''' CombinedPath itself is returned unresolved when it equals the root or lies beneath it.
    ''' </summary>
    Private Shared Function EnsurePathWithinRoot(RootFolder As String, CombinedPath As String) As String
        ' GetFullPath gives "/" where the paths hold "\" when MONO_IOMAP maps them on Mono.
        Dim FullRoot As String = IO.Path.GetFullPath(RootFolder).TrimEnd("\"c, IO.Path.DirectorySeparatorChar)
        Dim FullPath As String = IO.Path.GetFullPath(CombinedPath).TrimEnd("\"c, IO.Path.DirectorySeparatorChar)
        If Not FullPath.Equals(FullRoot, StringComparison.OrdinalIgnoreCase) AndAlso Not FullPath.StartsWith(FullRoot + "\", StringComparison.OrdinalIgnoreCase) AndAlso Not FullPath.StartsWith(FullRoot + IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
            Throw New UnauthorizedAccessException("Path is outside the mail store folder.")
        End If
        Return CombinedPath
    End Function
    ''' <summary>
    ''' Matches "/$public" or "$public" in any case, which also covers both $publicroot forms.
    ''' </summary>
    Public Shared Function IsPublicFolder(RelativePath As String) As Boolean
        Dim sPath As String = RelativePath.ToLowerInvariant
        Return sPath.StartsWith("/$public") Or sPath.StartsWith(ItemPathDetailsType.PublicMailbox)
    End Function
    ''' <summary>
    ''' Any $publicroot path collapses to "$public"; all other paths are returned as stored.
    ''' </summary>
    Public Function GetStoreRelativeFolderPath() As String
        If Me.RelativePath.ToLowerInvariant.StartsWith(ItemPathDetailsType.PublicMailboxRoot) Then
            Return ItemPathDetailsType.PublicMailbox
        Else
            Return Me.RelativePath
        End If
    End Function
    ''' <summary>
    ''' Picks the store root from the path prefix, testing $publicroot before $public so the longer
    ''' prefix wins. It then strips the prefix and appends the normalized remainder; bRootOnly
    ''' returns the bare root. Four branches match folder names to the casing on disk through
    ''' StoreLibrary.MatchFolderCase. Every branch that appends a path checks it with
    ''' EnsurePathWithinRoot.
    ''' </summary>
    Public Shared Function GetStoreFolderPath(ByVal Postoffice As String, ByVal Mailbox As String, ByVal RelativePath As String, Optional bRootOnly As Boolean = False) As String
        Dim RelativeFolderPath As String
        Dim sPath As String = RelativePath.ToLowerInvariant
        If sPath.StartsWith(ItemPathDetailsType.PublicMailboxRoot) Then
            RelativeFolderPath = GetStorePublicRootPath(Postoffice)
            If Not bRootOnly Then
                ' Drops the 11 characters of "$publicroot", so "$publicroot/Team" appends "/Team"
                ' under PUBROOT; the remainder is lowercased before case matching.
                RelativeFolderPath = EnsurePathWithinRoot(RelativeFolderPath, RelativeFolderPath + StoreLibrary.MatchFolderCase(RelativeFolderPath, EWSUtility.NormalizeFolderPath(RelativePath.ToLower.Substring(ItemPathDetailsType.PublicMailboxRoot.Length))))
            End If
        ElseIf sPath.StartsWith("/" + ItemPathDetailsType.PublicMailboxRoot) Then
            RelativeFolderPath = GetStorePublicRootPath(Postoffice)
            If Not bRootOnly Then
                ' Same as above, plus one character for the leading slash.
                RelativeFolderPath = EnsurePathWithinRoot(RelativeFolderPath, RelativeFolderPath + StoreLibrary.MatchFolderCase(RelativeFolderPath, EWSUtility.NormalizeFolderPath(RelativePath.ToLower.Substring(ItemPathDetailsType.PublicMailboxRoot.Length + 1))))
            End If
        ElseIf sPath.StartsWith("/" + ItemPathDetailsType.PublicMailbox) Then
            RelativeFolderPath = GetStorePublicRootPath(Postoffice)
            If Not bRootOnly Then
                ' Substring(8) drops "/$public". This branch keeps the caller's casing and does no
                ' case matching.
                RelativeFolderPath = EnsurePathWithinRoot(RelativeFolderPath, RelativeFolderPath + EWSUtility.NormalizeFolderPath(RelativePath.Substring(8)))
            End If
        ElseIf sPath.StartsWith(ItemPathDetailsType.PublicMailbox) Then
            RelativeFolderPath = GetStorePublicRootPath(Postoffice)
            If Not bRootOnly Then
                ' Substring(7) drops the seven characters of "$public".
                RelativeFolderPath = EnsurePathWithinRoot(RelativeFolderPath, RelativeFolderPath + StoreLibrary.MatchFolderCase(RelativeFolderPath, EWSUtility.NormalizeFolderPath(RelativePath.ToLower.Substring(7))))
            End If
        ElseIf sPath.StartsWith("$vcfroot") Then
            ' Maps to the post office's VCFROOT folder; any remainder of the path and bRootOnly
            ' are ignored.
            RelativeFolderPath = Common.GetMailRoot + "\" + Postoffice + "\VCFROOT"
        ElseIf sPath.StartsWith("/$root") Then
            RelativeFolderPath = GetStoreUserRootPath(Mailbox, Postoffice)
            If Not bRootOnly Then
                ' Substring(6) drops "/$root". The rest goes under the mailbox root with no case
                ' matching.
                RelativeFolderPath = EnsurePathWithinRoot(RelativeFolderPath, RelativeFolderPath + EWSUtility.NormalizeFolderPath(RelativePath.Substring(6)))
            End If
        ElseIf sPath.StartsWith("$root") Then
            RelativeFolderPath = GetStoreUserRootPath(Mailbox, Postoffice)
            If Not bRootOnly Then
                ' Substring(5) drops "$root".
                RelativeFolderPath = EnsurePathWithinRoot(RelativeFolderPath, RelativeFolderPath + EWSUtility.NormalizeFolderPath(RelativePath.Substring(5)))
            End If
        Else
            ' Plain paths resolve under the mailbox root, so "/Inbox/Sub" becomes MAILROOT\mailbox
            ' plus the case-matched remainder.
            RelativeFolderPath = GetStoreUserRootPath(Mailbox, Postoffice)
            If Not bRootOnly Then
                RelativeFolderPath = EnsurePathWithinRoot(RelativeFolderPath, RelativeFolderPath + StoreLibrary.MatchFolderCase(RelativeFolderPath, EWSUtility.NormalizeFolderPath(RelativePath)))
            End If
        End If
        Return RelativeFolderPath
    End Function
    ''' <summary>
    ''' Uses this instance's fields and always returns the full path, never just the root.
    ''' </summary>
    Public Function GetStoreFolderPath() As String
        Return GetStoreFolderPath(Me.Postoffice, Me.Mailbox, Me.RelativePath)
    End Function
    ''' <summary>
    ''' Appends FileName to the resolved folder and throws UnauthorizedAccessException if the
    ''' combined path resolves outside that folder.
    ''' </summary>
    Public Function GetMessageFilePath() As String
        Dim FilePath As String = Me.GetStoreFolderPath
        FilePath = EnsurePathWithinRoot(FilePath, AppendFolderPath(FilePath, EWSUtility.NormalizeFolderPath(Me.FileName)))
        Return FilePath
    End Function
    ''' <summary>
    ''' A backslash in the root marks a physical path, so forward slashes in the child are
    ''' converted; otherwise the parts are joined with forward slashes.
    ''' </summary>
    Public Shared Function AppendFolderPath(RootFolder As String, ChildPath As String) As String
        If RootFolder.Contains("\") Then
            Return AppendPhysicalFolderPath(RootFolder, ChildPath.Replace("/", "\"))
        Else
            Return AppendRelativeFolderPath(RootFolder, ChildPath)
        End If
    End Function
    ''' <summary>
    ''' Adds a backslash only when neither side supplies one, and an empty child returns the root
    ''' unchanged. If both sides carry a separator, both are kept, so "C:\a\" and "\b" give
    ''' "C:\a\\b".
    ''' </summary>
    Public Shared Function AppendPhysicalFolderPath(RootFolder As String, ChildPath As String) As String
        Dim RelativeFolderPath As String = RootFolder
        If Not String.IsNullOrEmpty(ChildPath) Then
            If Not RootFolder.EndsWith("\") And Not (ChildPath.StartsWith("\")) Then
                RelativeFolderPath += "\"
            End If
        End If
        RelativeFolderPath += ChildPath
        Return RelativeFolderPath
    End Function
    ''' <summary>
    ''' Unlike the physical variant, this adds "/" even for an empty child, so "/Inbox" and "" give
    ''' "/Inbox/".
    ''' </summary>
    Public Shared Function AppendRelativeFolderPath(RootFolder As String, ChildPath As String) As String
        Dim RelativeFolderPath As String = RootFolder
        If Not RootFolder.EndsWith("/") And Not (ChildPath.StartsWith("/")) Then
            RelativeFolderPath += "/"
        End If
        RelativeFolderPath += ChildPath
        Return RelativeFolderPath
    End Function
    ''' <summary>
    ''' sPath has no declared type, so it is Object and its string methods are late-bound.
    ''' "/Inbox/Sub" gives "/Inbox"; "/Inbox" and paths without "/" give "".
    ''' </summary>
    Public Shared Function GetParentRelativePath(sPath) As String
        Dim bIndex As Integer = sPath.LastIndexOf("/")
        If bIndex >= 0 Then
            Return sPath.Substring(0, bIndex)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns the text after the last dot, so "a.b.cal" gives "cal". A name with no dot, or whose
    ''' only dot is at index 0 as in ".hidden", gives "".
    ''' </summary>
    Public Function GetExtension() As String
        Dim breakPos As Integer = Me.FileName.LastIndexOf(".")
        If breakPos > 0 Then
            Return Me.FileName.Substring(breakPos + 1)
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Extracts the item path from an owner ID in either format and picks up an instance suffix if
    ''' there is one. It then loads the path through ParseURI and applies the folder mapping scheme.
    ''' A non-empty InstanceIndex overrides any instance found in the ID. A decoding failure or
    ''' empty path clears RelativePath and returns False.
    ''' </summary>
    Public Function ParseInstance(sOwnerEncodedId As String, InstanceIndex As String) As Boolean
        Dim sItemPath As String = String.Empty
        Try
            If EWSConfig.ItemIdFormat.Value = EWSConfig.IdFormatType.WebServiceItemId Then
                Dim sourceItemId As New WebServiceItemId
                If Not sourceItemId.Parse(sOwnerEncodedId) Then Exit Try
                Dim MailboxItemTypeDestination As WebServiceItemId.MailboxItemMailboxGuidBase = sourceItemId.StorageObject
                If MailboxItemTypeDestination IsNot Nothing Then
                    ' Exactly two parts means path plus instance; with more parts, Instance is
                    ' left unchanged.
                    Dim strIdparts() As String = MailboxItemTypeDestination.StoreIdBytes.Split(EWSConfig.InstanceDelimiter)
                    sItemPath = strIdparts(0)
                    If strIdparts.Count = 2 Then
                        Instance = strIdparts(1)
                    End If
                Else
                    sItemPath = String.Empty
                End If
            Else
                Dim StrIdparts() As String
                StrIdparts = sOwnerEncodedId.Split(EWSConfig.InstanceDelimiter)
                ' In the plain format only the part before the delimiter is Base64; the instance
                ' follows it as plain text.
                sItemPath = EWSUtility.DecodeFrom64(StrIdparts(0), "UTF-8")
                If Not String.IsNullOrEmpty(sItemPath) AndAlso StrIdparts.Count = 2 Then
                    Instance = StrIdparts(1)
                End If
            End If
        Catch ex As Exception
            sItemPath = String.Empty
        End Try

        If Not String.IsNullOrEmpty(sItemPath) Then
            MyBase.ParseURI(sItemPath)
            If Not String.IsNullOrEmpty(InstanceIndex) Then
                Instance = InstanceIndex
            End If
            ' The result now depends on the scheme; for example, a Persistent scheme returns False
            ' when it cannot find the mailbox.
            Return ApplyFolderMappingScheme()
        Else
            Me.RelativePath = ""
            Return False
        End If
    End Function

    ''' <summary>
    ''' Under Persistent, RelativePath holds a folder UID that is replaced with the mapped path. An
    ''' unknown UID stays as it is and is marked Orphaned, or Server for $vcfroot, yet the call
    ''' still succeeds; only a missing mailbox gives False. Embedded succeeds with Server context.
    ''' Any other scheme returns False and leaves Context unchanged.
    ''' </summary>
    Public Function ApplyFolderMappingScheme() As Boolean
        ApplyFolderMappingScheme = False
        Select Case Me.FolderMappingScheme
            Case FolderMappingSchemeType.Persistent
                ' If we are in Embedded ID mode, the folder id has been extracted and by this stage we know the mailbox
                Dim oMailbox As EWSMailbox = EWSOrganizationCollection.GetMailbox(EWSData.Organizations, Me.Postoffice, Me.Mailbox, True)
                If oMailbox IsNot Nothing Then
                    Dim FolderMapping As EWSFolderMapEntry = Nothing
                    If oMailbox.TryGetFolderMappingByUID(Me.RelativePath, FolderMapping) Then
                        Me.RelativePath = FolderMapping.Path
                        Me.Context = RelativePathContext.Server
                        ApplyFolderMappingScheme = True
                    Else
                        ' The comparison ignores case, so "$VCFROOT" is also treated as a server
                        ' path.
                        If Me.RelativePath.ToLower = "$vcfroot" Then
                            Me.Context = RelativePathContext.Server
                        Else
                            Me.Context = RelativePathContext.Orphaned
                        End If
                        ApplyFolderMappingScheme = True
                    End If
                Else
                    ' Failed to find mailbox
                    ApplyFolderMappingScheme = False
                End If
                ' In PathName mode we keep the relative path specified in the call
            Case FolderMappingSchemeType.Embedded
                ApplyFolderMappingScheme = True
                Context = RelativePathContext.Server
        End Select
    End Function
    ''' <summary>
    ''' Chooses the route by the configured ID format. Both routes parse as Unspecified, so item
    ''' suffixes are split off.
    ''' </summary>
    Public Function Parse(itemId As EWS.ItemIdType) As Boolean
        If EWSConfig.ItemIdFormat.Value = EWSConfig.IdFormatType.WebServiceItemId Then
            Dim wsItemId As New WebServiceItemId(itemId.Id)
            Return Parse(wsItemId, PathObjectType.Unspecified)
        Else
            Return Parse(itemId.Id, PathObjectType.Unspecified)
        End If
    End Function


    ''' <summary>
    ''' For IDs that are not folders, ParseParams splits off instance, attachment and index
    ''' suffixes. The remaining path is read back under the vbNullChar key. Only the instance is
    ''' kept here, and it is reset to empty when absent. Folder IDs go to ParseURI whole.
    ''' </summary>
    Public Function Parse(wsid As WebServiceItemId, ObjectType As PathObjectType) As Boolean
        Dim sItemPath As String = wsid.GetItemIdPath
        If ObjectType <> PathObjectType.Folder Then
            ' May be delimited by multilpe delimeters - instance, attachment or index
            Dim istnDeta As Dictionary(Of Char, String) = ParseParams(sItemPath, {EWSConfig.InstanceDelimiter, EWSConfig.AttachmentDelimiter, EWSConfig.IndexDelimiter}, True, True)
            istnDeta.TryGetValue(vbNullChar, sItemPath)
            If Not istnDeta.TryGetValue(EWSConfig.InstanceDelimiter, Instance) Then
                Instance = String.Empty
            End If
        End If
        MyBase.ParseURI(sItemPath)
        Return ApplyFolderMappingScheme()
    End Function
    ''' <summary>
    ''' In the WebServiceItemId format, the string is wrapped and parsed with the requested type.
    ''' Otherwise the text after the first instance delimiter becomes Instance, so "abc" + delimiter
    ''' + "2" gives "2". Without a delimiter, Instance keeps its earlier value. Either way it is
    ''' passed to ParseInstance as the override.
    ''' </summary>
    Public Function Parse(sEncodedId As String, ObjectType As PathObjectType) As Boolean
        'if the ID is a web service itemid, change the ID to point to the holding ID embedded as the Store ID itemproperty
        If EWSConfig.ItemIdFormat.Value = EWSConfig.IdFormatType.WebServiceItemId Then
            Dim wsitmt As New WebServiceItemId(sEncodedId)
            Return Parse(wsitmt, ObjectType)
        End If
        Dim nOccurence As String() = sEncodedId.Split(EWSConfig.InstanceDelimiter)
        If nOccurence.Count > 1 Then
            Instance = nOccurence(1)
        End If
        Return ParseInstance(nOccurence(0), Instance)
    End Function
    ''' <summary>
    ''' With folder mapping on and a non-public path, the result is "UID:" plus the lowercased post
    ''' office and mailbox, then the folder map ID, as in "UID:po1/user1/id". Otherwise it is "SF:"
    ''' plus the same prefix and the lowercased normalized path, as in "SF:po1/user1/inbox". The
    ''' file name keeps its case and is appended after "/" when requested and present.
    ''' </summary>
    Public Function GetFullyQualifiedPath(Optional bIncludeFileName As Boolean = True, Optional oMailbox As EWSMailbox = Nothing) As String
        Dim sPath As String = String.Empty
        Dim IsUseFoldeMapping As Boolean = EWSConfig.FolderMappingMode.Value = EWSConfig.FolderMappingModeType.Folders
        If IsUseFoldeMapping AndAlso Me.RelativePath.ToLowerInvariant.Contains(ItemPathDetailsType.PublicMailbox) Then
            IsUseFoldeMapping = False ' folder id references not currently supported for public folders
        End If
        If IsUseFoldeMapping Then
            sPath = "UID:" + Me.Postoffice.ToLowerInvariant + "/" + Me.Mailbox.ToLowerInvariant

            If oMailbox Is Nothing Then
                ' Looked up only when the caller passes no mailbox; GetEncodedPath passes the
                ' mailbox it has already fetched.
                oMailbox = EWSOrganizationCollection.GetMailbox(EWSData.Organizations, Me.Postoffice, Me.Mailbox, True)
            End If
            Dim FolderMap As EWSFolderMap = oMailbox.LoadFolderMap(False)
            Dim FolderMapEntry As EWSFolderMapEntry = Nothing
            ' When the path has no mapping, the ID ends at the mailbox name with no folder ID.
            If oMailbox.TryGetFolderMappingByPath(NormalizeRelativePath(Me.RelativePath.ToLowerInvariant), FolderMapEntry) Then
                sPath += "/" + FolderMapEntry.Id
            End If
        Else
            sPath = "SF:" + Me.Postoffice.ToLowerInvariant + "/" + Me.Mailbox.ToLowerInvariant
            sPath += NormalizeRelativePath(Me.RelativePath.ToLowerInvariant)
        End If

        If bIncludeFileName Then
            If Not String.IsNullOrEmpty(Me.FileName) Then
                If Not sPath.EndsWith("/") Then
                    sPath += "/"
                End If
                sPath += Me.FileName
            End If
        End If
        Return sPath
    End Function
    ''' <summary>
    ''' In the WebServiceItemId format, the fully qualified path, instance and suffix are stored
    ''' uncompressed with the mailbox's object GUID and then serialised. In the plain format only
    ''' the path is Base64-encoded, and the suffix and instance are appended as plain text. The two
    ''' formats put suffix and instance in opposite order.
    ''' </summary>
    Public Function GetEncodedPath(Optional bIncludeFileName As Boolean = True, Optional Suffix As String = "") As String
        GetEncodedPath = String.Empty
        If EWSConfig.ItemIdFormat.Value = EWSConfig.IdFormatType.WebServiceItemId Then
            Dim oMailbox As EWSMailbox = EWSOrganizationCollection.GetMailbox(EWSData.Organizations, Me.Postoffice, Me.Mailbox, True)

            Dim newItmTypeNew As New WebServiceItemId
            newItmTypeNew.CompressionType = WebServiceItemId.CompressonType.None
            newItmTypeNew.IdStorageType = WebServiceItemId.StorageType.MailboxItemMailboxGuidBased
            Dim IdPath As String = GetFullyQualifiedPath(bIncludeFileName, oMailbox)
            If Not String.IsNullOrEmpty(Me.Instance) Then
                IdPath += EWSConfig.InstanceDelimiter + Me.Instance
            End If
            If Not String.IsNullOrEmpty(Suffix) Then
                IdPath += Suffix
            End If
            newItmTypeNew.SetItemIdPath(IdPath, oMailbox.GetObjectGuid)
            newItmTypeNew.Serialise(GetEncodedPath)
        Else
            GetEncodedPath = EWSUtility.EncodeTo64(GetFullyQualifiedPath(bIncludeFileName, Nothing)) + Suffix
            If Not String.IsNullOrEmpty(Me.Instance) Then
                GetEncodedPath += EWSConfig.InstanceDelimiter + Me.Instance
            End If
        End If
        Return GetEncodedPath
    End Function
End Class
