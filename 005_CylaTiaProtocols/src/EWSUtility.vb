' Shared helpers that translate between the mail store's folder paths, files and index data and
' the EWS types used in requests and responses. Folder paths are normalized by
' NormalizeRelativePath and then mapped to distinguished folder names, container classes, index
' classes and folder or item objects; when the path alone does not decide, a folder's
' "container-class" option is read through GetFolderOption. Change keys come from an item's index
' stamp, falling back to its file time and then to the current time. FileSystemHelper can supply
' those file times from one directory scan or from the _index.tab file it saves beside _index.xml.
' Other helpers parse and write dates, build and search extended property paths, decide how much
' of a message to load for a response shape, and fill response status. LocalDomains is the one
' piece of process-wide state, filled lazily by IsLocalDomain under its own lock.
Imports CylaTia.Administration
Imports System.Text
Imports CylaTia.MIME
Imports System.Xml.Serialization
Imports CylaTia.Configuration
Imports PriraTo.DAVLIB
Imports System.Convert
Imports CylaTia.Folders
Imports CylaTia.Protocols.EWS

Public Class EWSUtility

    Public Const EWS_MSG_NAMESPACE As String = EWSSOAPRequest.nsMessagesURI

    ''' <summary>
    ''' Local domain names, used to avoid config DB hit
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared LocalDomains As New UniqueList

    ''' <summary>
    ''' Encodes the UTF-8 bytes of the text as Base64: "Hi" is bytes 0x48 0x69 and becomes "SGk=". A
    ''' null argument throws from GetBytes. DecodeFrom64 reverses the encoding.
    ''' </summary>
    Public Shared Function EncodeTo64(ByVal toEncode As String) As String
        Dim retval As String
        Dim toEncodeAsBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(toEncode)
        retval = System.Convert.ToBase64String(toEncodeAsBytes)
        Return retval
    End Function


    ''' <summary>
    ''' Round-trips the text through UTF-8 so the result holds only encodable characters. The
    ''' encoder's default replacement turns any unpaired surrogate into U+FFFD, a character XML
    ''' writers accept where they reject the lone surrogate. Null or empty input, or any exception,
    ''' gives "" rather than Nothing.
    ''' </summary>
    Public Shared Function EnsureValidWriterString(ByVal sInput As String) As String
        Try
            Dim bytes() As Byte = Nothing
            If Not String.IsNullOrEmpty(sInput) Then

                bytes = Text.Encoding.UTF8.GetBytes(sInput)
                EnsureValidWriterString = Encoding.UTF8.GetString(bytes)
            Else
                EnsureValidWriterString = ""
            End If

        Catch ex As Exception
            EnsureValidWriterString = ""
        End Try
    End Function

    ''' <summary>
    ''' Any failure, including text that is not valid Base64 or a null argument, yields an empty
    ''' string instead of an exception.
    ''' </summary>
    Public Shared Function DecodeFrom64(ByVal encodedData As String, Optional ByVal Charset As String = "UTF-8") As String
        Dim retval As String = ""
        Try
            Dim encodedDataAsBytes() As Byte = System.Convert.FromBase64String(encodedData)
            retval = System.Text.Encoding.UTF8.GetString(encodedDataAsBytes)
        Catch ex As Exception
            retval = ""

        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Folder kinds with explicit numeric values. The class and path mappings in this class only
    ''' produce Normal, Calendar, Contacts and Tasks, while CreateFolderObject and
    ''' GetDefaultItemClass accept any member.
    ''' </summary>
    Enum EWSFolderObjectType
        Normal = 0
        Calendar = 1
        Contacts = 2
        Tasks = 3
        Journal = 4
        Notes = 5
        DistributionList = 7
    End Enum

    ''' <summary>
    ''' Maps a user's resource access onto an EWS rights object. Holding the "F" right gives every
    ''' flag, any other non-null access gives read only, and a null access gives none. The rights
    ''' come back through the ByRef argument, and the Boolean is True on every path.
    ''' </summary>
    Shared Function GetEffectiveRights(ByVal UserAccess As CylaTiaUtility.ResourceUserAccess, ByRef EffectiveRights As EffectiveRightsType) As Boolean
        Dim bResult As Boolean = True
        If Not UserAccess Is Nothing Then
            If UserAccess.HasAccess("F") Then
                EffectiveRights = GetFullAccess()
            Else
                EffectiveRights = GetReadOnlyAccess()
            End If
        Else
            EffectiveRights = GetNoAccess()
        End If
        Return bResult
    End Function

    Shared Function GetFullAccess() As EffectiveRightsType
        Dim EffectiveRights As EffectiveRightsType = New EffectiveRightsType
        With EffectiveRights
            .CreateAssociated = True
            .CreateContents = True
            .CreateHierarchy = True
            .Delete = True
            .Modify = True
            .Read = True
            .ViewPrivateItems = True
            ' With the XML serializer's Specified pattern, ViewPrivateItems is written only when
            ' this companion flag is True.
            .ViewPrivateItemsSpecified = True
        End With
        Return EffectiveRights
    End Function

    ''' <summary>
    ''' Every flag is False, and ViewPrivateItemsSpecified False keeps ViewPrivateItems out of
    ''' serialized output altogether.
    ''' </summary>
    Shared Function GetNoAccess() As EffectiveRightsType
        Dim EffectiveRights As EffectiveRightsType = New EffectiveRightsType
        With EffectiveRights
            .CreateAssociated = False
            .CreateContents = False
            .CreateHierarchy = False
            .Delete = False
            .Modify = False
            .Read = False
            .ViewPrivateItems = False
            .ViewPrivateItemsSpecified = False
        End With
        Return EffectiveRights
    End Function

    Shared Function GetReadOnlyAccess() As EffectiveRightsType
        ' Starts from the no-access object so only Read differs; ViewPrivateItems stays
        ' unspecified and is left out of serialized output.
        Dim EffectiveRights As EffectiveRightsType = GetNoAccess()
        With EffectiveRights
            .Read = True
        End With
        Return EffectiveRights
    End Function

    Shared Function IsValidEmailAddress(ByVal sEmailAddress As String) As Boolean
        Return modConfig.IsValidEmail(sEmailAddress)
    End Function

    ''' <summary>
    ''' Tells whether a domain is one of the configured local SMTP domains. With bUseCache, the
    ''' whole matching domain list is loaded once into LocalDomains and tested in memory. Without
    ''' it, each call runs a filtered configuration query for that one name.
    ''' </summary>
    Shared Function IsLocalDomain(ByVal DomainName As String, Optional ByVal bUseCache As Boolean = False) As Boolean
        If (bUseCache) Then
            ' Only the looked-up name is lowercased. UniqueList compares with HashSet's default
            ' case-sensitive comparer, so a hit needs the stored entry to be lowercase as well.
            Dim LowerDomain As String = DomainName.ToLowerInvariant()
            ' An empty set is the only trigger for loading. A configuration result with no rows
            ' leaves the set empty, so the query repeats on later cached calls.
            If (LocalDomains.Count = 0) Then
                SyncLock LocalDomains.Mutex
                    Using oDomain = New CylaTia.Configuration.Providers.Domain()
                        oDomain.UseCache = True
                        Try
                            ' Only rows whose status column equals 1 are collected; the uncached
                            ' branch applies the same filter.
                            oDomain.AddFilter(CylaTia.Configuration.Schemas.SMTPDomainColumns.Status, CStr(1))
                            If oDomain.FindFirst Then
                                Do
                                    LocalDomains.Add(oDomain.GetPropertyAsString(CylaTia.Configuration.Schemas.SMTPDomainColumns.DomainName))
                                Loop While oDomain.FindNext()
                            End If
                        Catch ex As Exception
                            ' Setting False here does not end the function. The Contains lookup
                            ' below still runs and decides the result from whatever entries were
                            ' added before the error.
                            IsLocalDomain = False
                        Finally
                            oDomain.Close()
                        End Try
                    End Using
                End SyncLock
            End If

            ' The lookup takes the same lock as the fill, so it never reads the set while another
            ' thread is adding to it.
            SyncLock LocalDomains.Mutex
                IsLocalDomain = LocalDomains.Contains(LowerDomain)
            End SyncLock
        Else
            ' Uncached branch: one query per call, True when at least one row matches both the
            ' exact domain name and the status filter; a query error gives False.
            Using oDomain = New CylaTia.Configuration.Providers.Domain()
                oDomain.UseCache = True
                Try
                    oDomain.AddFilter(CylaTia.Configuration.Schemas.SMTPDomainColumns.DomainName, DomainName)
                    oDomain.AddFilter(CylaTia.Configuration.Schemas.SMTPDomainColumns.Status, CStr(1))
                    Return oDomain.FindFirst()
                Catch ex As Exception
                    Return False
                Finally
                    oDomain.Close()
                End Try
            End Using
        End If
    End Function

    Shared Function IsLocalEmailAddress(ByVal EmailAddress As String, Optional ByVal bUseCache As Boolean = False) As Boolean
        Dim sDomainName() As String = EmailAddress.Split("@"c)
        If sDomainName.Count = 2 Then
            Return IsLocalDomain(sDomainName(1), bUseCache)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds an SMTP address object for the given address. When the mailbox type is Unknown, a
    ''' local domain gives Mailbox; other domains give OneOff, or leave the type unspecified when
    ''' bMailboxTypeSpecifiedDefault is False. The locality check runs without the domain cache, so
    ''' each call may query configuration.
    ''' </summary>
    Shared Function GetEMailAddress(ByVal sEmailAddress As String, Optional ByVal sDisplayName As String = Nothing, Optional ByVal MailboxType As MailboxTypeType = MailboxTypeType.Unknown, Optional ByVal bMailboxTypeSpecifiedDefault As Boolean = True) As EmailAddressType
        Dim EmailAddress As EmailAddressType = New EmailAddressType

        EmailAddress.EmailAddress = sEmailAddress
        With EmailAddress
            If String.IsNullOrEmpty(sDisplayName) Then
                .Name = sEmailAddress
            Else
                .Name = sEmailAddress
            End If
        End With
        ' Defaults to specified; only the non-local branch with bMailboxTypeSpecifiedDefault False
        ' clears it again.
        EmailAddress.MailboxTypeSpecified = True
        If MailboxType = MailboxTypeType.Unknown Then
            If IsLocalEmailAddress(sEmailAddress) Then
                EmailAddress.MailboxType = MailboxTypeType.Mailbox
            Else
                If bMailboxTypeSpecifiedDefault Then
                    EmailAddress.MailboxType = MailboxTypeType.OneOff
                Else
                    EmailAddress.MailboxTypeSpecified = False
                End If
            End If
        End If

        EmailAddress.RoutingType = "SMTP"
        EmailAddress.Name = sEmailAddress
        Return EmailAddress
    End Function

    ''' <summary>
    ''' Chooses the EWS item subclass from the path's extension, compared case-insensitively. "cal",
    ''' "tsk" and "vcf" give calendar, task and contact items with a default IPM class; "mai" gives
    ''' a message with no class; anything else gives a plain item. A non-empty ItemClass argument
    ''' replaces the default.
    ''' </summary>
    Shared Function GetItemObject(ByVal oDetails As ItemPathDetailsType, Optional ByVal ItemClass As String = "") As ItemType
        Dim Item As ItemType

        Select Case oDetails.GetExtension().ToLowerInvariant()
            Case "cal"
                Item = New CalendarItemType
                If String.IsNullOrEmpty(ItemClass) Then
                    Item.ItemClass = "IPM.Appointment"
                End If
            Case "tsk"
                Item = New TaskType
                If String.IsNullOrEmpty(ItemClass) Then
                    Item.ItemClass = "IPM.Task"
                End If
            Case "vcf"
                Item = New ContactItemType
                If String.IsNullOrEmpty(ItemClass) Then
                    Item.ItemClass = "IPM.Contact"
                End If
            Case "mai" 'Mailbox
                Item = New MessageType
            Case Else
                Item = New ItemType
        End Select
        If Not String.IsNullOrEmpty(ItemClass) Then
            Item.ItemClass = ItemClass
        End If
        Return Item
    End Function

    ''' <summary>
    ''' Case-insensitive map from a folder container class to the store's numeric index class:
    ''' contacts and GAL contacts give 1, appointments 2, tasks 3. These are the same numbers
    ''' GetStoreClassFromItemPath uses for the matching well-known paths. Null, empty or unknown
    ''' classes give 0.
    ''' </summary>
    Shared Function GetIndexClassFromFolderClass(ByVal FolderClass As String) As Integer
        Dim retval As Integer
        If Not String.IsNullOrEmpty(FolderClass) Then
            Select Case FolderClass.ToLowerInvariant()
                Case "ipf.contact"
                    retval = 1
                Case "ipf.task"
                    retval = 3
                Case "ipf.appointment"
                    retval = 2
                Case "ipf.contact.galcontacts"
                    retval = 1
                Case Else
                    retval = 0
            End Select
        Else
            retval = 0
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Resolves the index class of the folder holding an item. Well-known folder paths map directly
    ''' and public-folder paths give 0. Any other folder has its "container-class" option read and
    ''' mapped through GetIndexClassFromFolderClass, and a read that does not return 1 gives 0.
    ''' Example: RelativePath "Calendar" normalizes to "/calendar" and returns 2.
    ''' </summary>
    Shared Function GetStoreClassFromItemPath(ByVal pathDetails As ItemPathDetailsType, Optional ByVal DefaultClass As Integer = 0) As Integer

        ' Normalizing first makes "Tasks", "\Tasks" and "/TASKS" all compare as "/tasks".
        Dim Path As String = NormalizeRelativePath(pathDetails.RelativePath).ToLowerInvariant()

        Select Case Path
            Case "/contacts"
                Return 1
            Case "/$vcfroot"
                Return 1
            Case "/calendar"
                Return 2
            Case "/tasks"
                Return 3
            Case "/notes"
                Return 23
            Case Else

                'Lookup it's container class

                Dim FolderClass As String = String.Empty

                Dim sRelativePath As String = Path.ToLowerInvariant()

                'Default to the undefined index class for the public folders at root level
                If sRelativePath.ToLowerInvariant().StartsWith("/$public") Or sRelativePath.ToLowerInvariant().StartsWith("$public") Then
                    Return 0
                End If


                ' A return of 1 is treated as a successful read, with FolderClass holding the
                ' class that was read.
                If MailFolder.FolderProperties.GetFolderOption(pathDetails.Postoffice, pathDetails.Mailbox, Path, "container-class", FolderClass, Nothing, Nothing) = 1 Then
                    Return GetIndexClassFromFolderClass(FolderClass)
                Else
                    Return 0
                End If

        End Select

    End Function

    ''' <summary>
    ''' Converts a path to forward-slash form with a leading slash: "Inbox\Sub" becomes
    ''' "/Inbox/Sub", "/Inbox" is unchanged and "" becomes "/". Case is kept, and a null path throws
    ''' from Replace.
    ''' </summary>
    Shared Function NormalizeRelativePath(ByVal sPath As String) As String
        NormalizeRelativePath = sPath.Replace("\", "/")
        If Not NormalizeRelativePath.StartsWith("/") Then NormalizeRelativePath = NormalizeRelativePath.Insert(0, "/")
    End Function


    ''' <summary>
    ''' Mirror of NormalizeRelativePath for backslash form: "Inbox/Sub" becomes "\Inbox\Sub". Unlike
    ''' that function, null or empty input returns "" rather than a lone separator or an exception.
    ''' </summary>
    Shared Function NormalizeFolderPath(ByVal sPath As String) As String
        NormalizeFolderPath = ""
        If Not String.IsNullOrEmpty(sPath) Then
            NormalizeFolderPath = sPath.Replace("/", "\")
            If Not NormalizeFolderPath.StartsWith("\") Then NormalizeFolderPath = NormalizeFolderPath.Insert(0, "\")
        End If
    End Function

    ''' <summary>
    ''' Only swaps the separators and adds no leading backslash, so "a/b" becomes "a\b".
    ''' </summary>
    Shared Function RelativePathToFilePath(ByVal sPath As String) As String
        RelativePathToFilePath = sPath.Replace("/", "\")
    End Function

    ''' <summary>
    ''' True when the path names a distinguished folder. With bNormalise the path gains a leading
    ''' slash, so "Inbox" and "\Inbox" both match. Of the table's bare symbols, only the "/$public"
    ''' form can then match; pass False to test "$root", "$msgfolderroot" or "$public" as given.
    ''' </summary>
    Shared Function IsDistinguishedFolder(ByVal RelativePath As String, Optional ByVal bNormalise As Boolean = True) As Boolean
        Dim DistinguishedName As DistinguishedFolderIdNameType
        Dim bResult As Boolean
        If bNormalise Then RelativePath = NormalizeRelativePath(RelativePath)
        bResult = TryGetDistinguishedNameFromFolderPath(RelativePath, DistinguishedName)
        Return bResult
    End Function

    ''' <summary>
    ''' Case-insensitive table from relative paths to distinguished names: slash-prefixed for mail
    ''' folders, bare for the $root and $msgfolderroot symbols, and either form for $public. Both
    ''' "/" and "$msgfolderroot" give msgfolderroot. On no match the function returns False and
    ''' leaves DistinguishedName as the caller had it.
    ''' </summary>
    Shared Function TryGetDistinguishedNameFromFolderPath(ByVal RelativePath As String, ByRef DistinguishedName As DistinguishedFolderIdNameType) As Boolean
        Dim bResult As Boolean = True
        Select Case RelativePath.ToLowerInvariant()
            Case "$root"
                DistinguishedName = DistinguishedFolderIdNameType.root
            Case "/", "$msgfolderroot"
                DistinguishedName = DistinguishedFolderIdNameType.msgfolderroot
            Case "/contacts"
                DistinguishedName = DistinguishedFolderIdNameType.contacts
            Case "/calendar"
                DistinguishedName = DistinguishedFolderIdNameType.calendar
            Case "/deleted items"
                DistinguishedName = DistinguishedFolderIdNameType.deleteditems
            Case "/drafts"
                DistinguishedName = DistinguishedFolderIdNameType.drafts
            Case "/inbox"
                DistinguishedName = DistinguishedFolderIdNameType.inbox
            Case "/journal"
                DistinguishedName = DistinguishedFolderIdNameType.journal
            Case "/junk e-mail"
                DistinguishedName = DistinguishedFolderIdNameType.junkemail
            Case "/notes"
                DistinguishedName = DistinguishedFolderIdNameType.notes
            Case "/outbox"
                DistinguishedName = DistinguishedFolderIdNameType.outbox
            Case "/sent items"
                DistinguishedName = DistinguishedFolderIdNameType.sentitems
            Case "/tasks"
                DistinguishedName = DistinguishedFolderIdNameType.tasks
            Case "/$public", "$public"
                DistinguishedName = DistinguishedFolderIdNameType.publicfoldersroot
            Case Else
                bResult = False
        End Select
        Return bResult
    End Function

    ''' <summary>
    ''' Display-cased path for each well-known folder, such as "/Sent Items". Passing that path back
    ''' through TryGetDistinguishedNameFromFolderPath matches again, because that function
    ''' lowercases first. Names without an entry here, such as directory, give an empty string.
    ''' </summary>
    Shared Function GetFolderPathFromDistinguishedName(ByVal distinguishedName As DistinguishedFolderIdNameType) As String
        Dim FolderPath As String = ""
        Select Case distinguishedName
            Case DistinguishedFolderIdNameType.root
                FolderPath = "/$ROOT"
            Case DistinguishedFolderIdNameType.msgfolderroot
                FolderPath = "/"
            Case DistinguishedFolderIdNameType.contacts
                FolderPath = "/Contacts"
            Case DistinguishedFolderIdNameType.calendar
                FolderPath = "/Calendar"
            Case DistinguishedFolderIdNameType.deleteditems
                FolderPath = "/Deleted Items"
            Case DistinguishedFolderIdNameType.drafts
                FolderPath = "/Drafts"
            Case DistinguishedFolderIdNameType.inbox
                FolderPath = "/Inbox"
            Case DistinguishedFolderIdNameType.journal
                FolderPath = "/Journal"
            Case DistinguishedFolderIdNameType.junkemail
                FolderPath = "/Junk E-Mail"
            Case DistinguishedFolderIdNameType.notes
                FolderPath = "/Notes"
            Case DistinguishedFolderIdNameType.outbox
                FolderPath = "/Outbox"
            Case DistinguishedFolderIdNameType.sentitems
                FolderPath = "/Sent Items"
            Case DistinguishedFolderIdNameType.tasks
                FolderPath = "/Tasks"
            Case DistinguishedFolderIdNameType.publicfoldersroot
                ' The public root comes back without a leading slash as "$PUBLICROOT", the symbol
                ' that ReplacePathSymbols and GetPathSymbolsRelativePath recognise
                ' case-insensitively at the start of a path.
                FolderPath = "$publicroot".ToUpperInvariant()
            Case Else
                FolderPath = ""
        End Select

        Return FolderPath
    End Function


    'Default listing must included mailbox root
    Shared Function SetDistinguishedFolderType(ByRef folder As BaseFolderType, sRelativeFolderPath As String) As Boolean

        ' The flag is cleared first, so a path outside the table leaves the folder without a
        ' distinguished id and the function returns False. Matching is exact and case-sensitive,
        ' so callers pass lowercased paths. Here "" and "/" mark the root, whereas
        ' TryGetDistinguishedNameFromFolderPath maps "/" to msgfolderroot; "/$vcfroot" maps to
        ' directory.
        folder.DistinguishedFolderIdSpecified = False

        Select Case sRelativeFolderPath
            Case "", "/"
                folder.DistinguishedFolderId = DistinguishedFolderIdNameType.root
                folder.DistinguishedFolderIdSpecified = True
            Case "/junk e-mail"
                folder.DistinguishedFolderId = DistinguishedFolderIdNameType.junkemail
                folder.DistinguishedFolderIdSpecified = True
            Case "/calendar"
                folder.DistinguishedFolderId = DistinguishedFolderIdNameType.calendar
                folder.DistinguishedFolderIdSpecified = True
            Case "/tasks"
                folder.DistinguishedFolderId = DistinguishedFolderIdNameType.tasks
                folder.DistinguishedFolderIdSpecified = True
            Case "/contacts"
                folder.DistinguishedFolderId = DistinguishedFolderIdNameType.contacts
                folder.DistinguishedFolderIdSpecified = True
            Case "/notes"
                folder.DistinguishedFolderId = DistinguishedFolderIdNameType.notes
                folder.DistinguishedFolderIdSpecified = True
            Case "/sent items"
                folder.DistinguishedFolderId = DistinguishedFolderIdNameType.sentitems
                folder.DistinguishedFolderIdSpecified = True
            Case "/inbox"
                folder.DistinguishedFolderId = DistinguishedFolderIdNameType.inbox
                folder.DistinguishedFolderIdSpecified = True
            Case "/outbox"
                folder.DistinguishedFolderId = DistinguishedFolderIdNameType.outbox
                folder.DistinguishedFolderIdSpecified = True
            Case "/drafts"
                folder.DistinguishedFolderId = DistinguishedFolderIdNameType.drafts
                folder.DistinguishedFolderIdSpecified = True
            Case "/deleted items"
                folder.DistinguishedFolderId = DistinguishedFolderIdNameType.deleteditems
                folder.DistinguishedFolderIdSpecified = True
            Case "/journal"
                folder.DistinguishedFolderId = DistinguishedFolderIdNameType.journal
                folder.DistinguishedFolderIdSpecified = True
            Case "/$public"
                folder.DistinguishedFolderId = DistinguishedFolderIdNameType.publicfoldersroot
                folder.DistinguishedFolderIdSpecified = True
            Case "/$vcfroot"
                folder.DistinguishedFolderId = DistinguishedFolderIdNameType.directory
                folder.DistinguishedFolderIdSpecified = True
        End Select
        Return folder.DistinguishedFolderIdSpecified

    End Function

    ''' <summary>
    ''' Exact, case-sensitive match on the class, so "IPF.Contact" gives a contacts folder but
    ''' "ipf.contact" gives a plain FolderType. GAL contacts also get a plain FolderType, and no
    ''' branch sets FolderClass on the returned object.
    ''' </summary>
    Shared Function CreateFolderObject(ByVal FolderClass As String) As BaseFolderType
        Select Case FolderClass
            Case "IPF.Contact"
                Return New ContactsFolderType
            Case "IPF.Task"
                Return New TasksFolderType
            Case "IPF.Appointment"
                Return New CalendarFolderType
            Case "IPF.Contact.GalContacts"
                Return New FolderType
            Case Else
                Return New FolderType
        End Select
    End Function

    ''' <summary>
    ''' An explicit folder class takes precedence. Only a null or empty class falls back to the
    ''' path, and that lookup may read the folder's options from storage.
    ''' </summary>
    Shared Function GetEWSFolderObjectType(ByVal sFolderClass As String, ByVal FolderRelativePath As String, ByVal Postoffice As String, ByVal Mailbox As String) As EWSFolderObjectType
        Dim FolderObjectType As EWSFolderObjectType = EWSFolderObjectType.Normal

        If String.IsNullOrEmpty(sFolderClass) Then
            FolderObjectType = GetFolderObjectTypeFromRelativePath(FolderRelativePath, Postoffice, Mailbox)
        Else
            FolderObjectType = GetEWSFolderObjectTypeByClass(sFolderClass)
        End If

        Return FolderObjectType

    End Function

    ''' <summary>
    ''' Case-insensitive class-to-kind map in which GAL contacts count as Contacts. Every other
    ''' class, including IPF.Note and IPF.Journal, gives Normal.
    ''' </summary>
    Shared Function GetEWSFolderObjectTypeByClass(ByVal sFolderClass As String) As EWSFolderObjectType
        Dim FolderObjectType As EWSFolderObjectType = EWSFolderObjectType.Normal

        If Not String.IsNullOrEmpty(sFolderClass) Then
            Select Case sFolderClass.ToLowerInvariant()
                Case "ipf.contact"
                    FolderObjectType = EWSFolderObjectType.Contacts
                Case "ipf.contact.galcontacts"
                    FolderObjectType = EWSFolderObjectType.Contacts
                Case "ipf.appointment"
                    FolderObjectType = EWSFolderObjectType.Calendar
                Case "ipf.task"
                    FolderObjectType = EWSFolderObjectType.Tasks
            End Select
        End If

        Return FolderObjectType

    End Function

    ''' <summary>
    ''' Creates a folder object with FolderClass already set, picking the kind through
    ''' GetEWSFolderObjectType. Calendar, contacts and tasks get their specific folder types.
    ''' Journal and every other kind get a plain FolderType with IPF.Journal or IPF.Note.
    ''' </summary>
    Shared Function CreateFolderObject(ByVal sMessageClass As String, ByVal FolderRelativePath As String, ByVal Postoffice As String, ByVal Mailbox As String) As BaseFolderType
        Dim Folder As BaseFolderType = Nothing
        Select Case GetEWSFolderObjectType(sMessageClass, FolderRelativePath, Postoffice, Mailbox)

            Case EWSFolderObjectType.Calendar
                Dim cal As CalendarFolderType = New CalendarFolderType()
                cal.FolderClass = "IPF.Appointment"
                Folder = cal

            Case EWSFolderObjectType.Contacts
                Folder = New ContactsFolderType()
                If Not String.IsNullOrEmpty(FolderRelativePath) Then
                    ' "$vcfroot" anywhere in the path, in any case, marks the contacts folder as
                    ' GAL contacts.
                    If FolderRelativePath.ToLowerInvariant().Contains("$vcfroot") Then
                        Folder.FolderClass = "IPF.Contact.GalContacts"
                    Else
                        Folder.FolderClass = "IPF.Contact"
                    End If
                Else
                    Folder.FolderClass = "IPF.Contact"

                End If

            Case EWSFolderObjectType.Tasks
                Dim task As TasksFolderType = New TasksFolderType()
                task.FolderClass = "IPF.Task"
                Folder = task

            Case EWSFolderObjectType.Journal
                Dim journal As FolderType = New FolderType()
                journal.FolderClass = "IPF.Journal"
                Folder = journal

            Case Else
                Dim folderNote As FolderType = New FolderType()
                folderNote.FolderClass = "IPF.Note"
                Folder = folderNote

        End Select
        Return Folder
    End Function

    ''' <summary>
    ''' Default class for new items in a folder of the given kind. Normal, Journal, Notes and
    ''' DistributionList all give IPM.Note.
    ''' </summary>
    Shared Function GetDefaultItemClass(ByVal folderObject As EWSFolderObjectType) As String

        Select Case folderObject

            Case EWSFolderObjectType.Contacts
                Return "IPM.Contact"

            Case EWSFolderObjectType.Tasks
                Return "IPM.Task"

            Case EWSFolderObjectType.Calendar
                Return "IPM.Appointment"

            Case Else
                Return "IPM.Note"

        End Select

    End Function

    ''' <summary>
    ''' The path-based overloads resolve the folder kind first, which can read the folder's
    ''' container-class option from storage.
    ''' </summary>
    Shared Function GetDefaultItemClass(ByVal pathDetails As ItemPathDetailsType) As String
        Return GetDefaultItemClass(GetFolderObjectTypeFromRelativePath(pathDetails.RelativePath, pathDetails.Postoffice, pathDetails.Mailbox))
    End Function

    Shared Function GetDefaultItemClass(ByVal sRelativePath As String, ByVal Postoffice As String, ByVal Mailbox As String) As String
        Return GetDefaultItemClass(GetFolderObjectTypeFromRelativePath(sRelativePath, Postoffice, Mailbox))
    End Function


    ''' <summary>
    ''' Maps a relative path that begins with a public-folder symbol onto the store's \PUBLIC
    ''' location, turning slashes into backslashes first. Example: "$public/Team/Docs" becomes
    ''' "\PUBLIC\Team\Docs". The symbol must sit at the very start, so "/$public/Team" only has its
    ''' slashes turned, giving "\$public\Team".
    ''' </summary>
    Shared Function ReplacePathSymbols(ByVal LocationDetails As ItemPathDetailsType) As String
        Dim RelativePath As String = LocationDetails.RelativePath.Replace("/", "\")

        'Remap $ to virtual storage location
        If RelativePath.ToLowerInvariant().StartsWith("$publicroot") Then
            ' "$publicroot" is tested before "$public" because "$public" is its prefix. In the
            ' reverse order, "$publicroot\X" would become "\PUBLICroot\X".
            RelativePath = "\PUBLIC" + RelativePath.Substring("$publicroot".Length)
        Else
            If RelativePath.ToLowerInvariant().StartsWith("$public") Then
                RelativePath = "\PUBLIC" + RelativePath.Substring("$public".Length)
            End If
        End If

        Return RelativePath
    End Function

    ''' <summary>
    ''' Strips a leading public-folder symbol, case-insensitively, and keeps the rest as it is:
    ''' "$publicroot/A" gives "/A", "$PUBLIC" gives "", and paths without the symbol come back
    ''' unchanged. The longer symbol is checked first for the same prefix reason as in
    ''' ReplacePathSymbols.
    ''' </summary>
    Shared Function GetPathSymbolsRelativePath(ByVal sPath As String) As String
        If sPath.ToLowerInvariant().StartsWith("$publicroot") Then
            GetPathSymbolsRelativePath = sPath.Substring("$publicroot".Length)
        Else
            If sPath.ToLowerInvariant().StartsWith("$public") Then
                GetPathSymbolsRelativePath = sPath.Substring("$public".Length)
            Else
                GetPathSymbolsRelativePath = sPath
            End If
        End If
    End Function


    ''' <summary>
    ''' Reads one folder option and returns the underlying reader's status code; callers in this
    ''' class treat 1 as success.
    ''' </summary>
    Shared Function GetFolderOption(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sFolderPath As String, ByVal sOptionName As String, ByRef sOptionValue As String, Optional ByVal sMailRoot As String = Nothing, Optional ByVal sNamespace As String = Nothing) As Integer

        ' The whole path is compared case-insensitively, so only the bare public root in its four
        ' spellings takes this branch. Folders below the root go to the mailbox folder lookup.
        If {"$public", "$publicroot", "/$public", "/$publicroot"}.Contains(sFolderPath.ToLowerInvariant()) Then
            Dim oPathDetails As New ItemPathDetailsType

            oPathDetails.Postoffice = sPostoffice
            oPathDetails.Mailbox = sMailbox
            oPathDetails.RelativePath = sFolderPath

            ' The root's options are read from the _option.xml file inside the store folder that
            ' ItemPathDetailsType resolves for the path.
            Return MailFolder.FolderProperties.GetFolderOption(oPathDetails.GetStoreFolderPath & "\_option.xml", sOptionName, sOptionValue)
        Else
            Return MailFolder.FolderProperties.GetFolderOption(sPostoffice, sMailbox, sFolderPath, sOptionName, sOptionValue, Nothing, Nothing)
        End If
    End Function

    ''' <summary>
    ''' Decides a folder's kind from its path. The contacts, GAL, calendar and tasks paths map
    ''' directly, and /notes is a normal folder. Any other path has its "container-class" option
    ''' read and mapped by GetEWSFolderObjectTypeByClass, and a failed read gives Normal. Example:
    ''' "Projects\Plans" normalizes to "/projects/plans" and is looked up in the folder options.
    ''' </summary>
    Shared Function GetFolderObjectTypeFromRelativePath(ByVal sRelativePath As String, ByVal Postoffice As String, ByVal Mailbox As String) As EWSFolderObjectType

        Dim Path As String = NormalizeRelativePath(sRelativePath).ToLowerInvariant()

        Select Case Path
            Case "/contacts" : Return EWSFolderObjectType.Contacts
            Case "/$vcfroot", "$vcfroot" : Return EWSFolderObjectType.Contacts
            Case "/calendar" : Return EWSFolderObjectType.Calendar
            Case "/tasks" : Return EWSFolderObjectType.Tasks
            Case "/notes" : Return EWSFolderObjectType.Normal
            Case Else
                'Lookup folder container class
                Dim FolderClass As String = String.Empty

                ' Normalized public-root paths such as "/$public" reach GetFolderOption's
                ' public-root branch from here.
                If GetFolderOption(Postoffice, Mailbox, Path, "container-class", FolderClass) = 1 Then
                    Return GetEWSFolderObjectTypeByClass(FolderClass)
                Else
                    Return EWSFolderObjectType.Normal
                End If

        End Select

    End Function

    ''' <summary>
    ''' Gives "true" or "false", the lowercase spelling of xs:boolean, where Boolean.ToString gives
    ''' "True" or "False".
    ''' </summary>
    Shared Function BoolToString(ByVal bBool As Boolean) As String
        Return bBool.ToString.ToLowerInvariant
    End Function

    'Will only convert "numbers string to int"
    Shared Function StringToInt(ByVal sIn As String, ByRef sOut As Integer) As Boolean
        ' Integer.TryParse with the current culture: "42" and " 42 " succeed, while "4.2" or "abc"
        ' return False with sOut set to 0.
        Return Integer.TryParse(sIn, sOut)
    End Function

    Shared Function StringToShort(ByVal sIn As String, ByRef sOut As Short) As Boolean
        ' Same contract for Short: "40000" is beyond the Int16 range, so it returns False with
        ' sOut 0.
        Return Short.TryParse(sIn, sOut)
    End Function

    ''' <summary>
    ''' Accepts "-1", the numeric form of VB's True, besides whatever Boolean.TryParse accepts
    ''' ("true" or "False" in any case). "1" and "0" fail, returning False with sOut False.
    ''' </summary>
    Shared Function StringToBool(ByVal sIn As String, ByRef sOut As Boolean) As Boolean
        If sIn = "-1" Then
            StringToBool = True
            sOut = True
        Else
            StringToBool = Boolean.TryParse(sIn, sOut)
        End If
    End Function

    Shared Function StringToDbl(ByVal sIn As String, ByRef sOut As Double) As Boolean
        ' Parses with the current culture, so the decimal separator that is accepted follows the
        ' thread's culture settings.
        Return Double.TryParse(sIn, sOut)
    End Function

    ''' <summary>
    ''' Fills an attachment's metadata from a MIME part: the size from the part's content length,
    ''' plus its content type, with the content-type name as the attachment name. A null attachment
    ''' is replaced by a new FileAttachmentType, which reaches the caller through the ByRef
    ''' argument. The modification time and IsInline are assigned but marked unspecified, so neither
    ''' is serialized.
    ''' </summary>
    Shared Function GetAttachmentFromBoundary(ByVal boundary As MIMEBoundary, ByRef attachment As AttachmentType, attachmentShape As AttachmentResponseShapeType, ByVal bGetContent As Boolean) As Boolean
        Dim bResult As Boolean = True

        If attachment Is Nothing Then attachment = New FileAttachmentType
        If attachment IsNot Nothing Then
            bResult = True
            attachment.SizeSpecified = True
            attachment.Size = boundary.GetContentLength()
            attachment.ContentType = boundary.ContentType
            attachment.Name = boundary.ContentTypeName
            attachment.LastModifiedTimeSpecified = False
            attachment.LastModifiedTime = Now
            attachment.IsInlineSpecified = False
            attachment.IsInline = False
            ' Exact type comparison: only FileAttachmentType itself, not a derived type, receives
            ' content.
            If attachment.GetType() Is GetType(FileAttachmentType) Then
                Dim FileAttachment As FileAttachmentType = DirectCast(attachment, FileAttachmentType)
                Try
                    If bGetContent Then

                        FileAttachment.Content = boundary.DecodeContent()
                    Else
                        FileAttachment.Content = Nothing
                    End If

                Catch ex As Exception
                    ' A decoding failure leaves an empty array rather than Nothing, so content
                    ' that was not requested (Nothing) stays distinguishable from content that
                    ' failed to decode.
                    Dim EmptyContent() As Byte = New Byte() {}
                    FileAttachment.Content = EmptyContent
                End Try
            End If

            Dim AttachmentId As String = attachment.AttachmentId.Id


        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Parses an enum member name, case-sensitively, and maps it through the enum overload. A name
    ''' that is not a member, or null, gives Nothing, while a member with no path gives "", so
    ''' callers can tell the two apart.
    ''' </summary>
    Shared Function GetFolderPathFromDistinguishedName(ByVal distinguishedName As String) As String
        Dim FolderPath As String = ""

        Try
            Dim result As DistinguishedFolderIdNameType = CType(System.Enum.Parse(GetType(DistinguishedFolderIdNameType), distinguishedName), DistinguishedFolderIdNameType)
            FolderPath = GetFolderPathFromDistinguishedName(result)
        Catch ex As Exception
            FolderPath = Nothing
        End Try

        Return FolderPath
    End Function

    ''' <summary>
    ''' Passes the DateTime where GetBytes expects a string, so VB's implicit conversion renders it
    ''' as text in the current culture first. The Base64 result changes whenever the time changes,
    ''' which the folder-level change keys rely on.
    ''' </summary>
    Shared Function SerializeDate(ByVal oDate As DateTime) As String
        Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(oDate))
    End Function

    ''' <summary>
    ''' Builds the key as the date part, then "|" and the flags with "\RECENT" removed. Example:
    ''' date part "D" with flags "\SEEN \RECENT \FLAGGED" gives "\SEEN  \FLAGGED", whose double
    ''' space collapses, so the key is "D|\SEEN \FLAGGED". Flags of just "\RECENT" leave nothing,
    ''' and the key stays "D". The removal is case-sensitive.
    ''' </summary>
    Shared Function GetStoreItemChangeKey(ByVal sDatePart As String, Optional ByVal sFlags As String = Nothing) As String
        GetStoreItemChangeKey = sDatePart
        If Not String.IsNullOrEmpty(sFlags) Then
            Dim sFlagsList As String = sFlags.Replace("\RECENT", "").Replace("  ", " ")
            If Not String.IsNullOrEmpty(sFlagsList) Then GetStoreItemChangeKey += "|" + sFlagsList
        End If
        Return GetStoreItemChangeKey
    End Function

    ''' <summary>
    ''' The parameter has no declared type, so it is Object and converted at the call.
    ''' GetLastWriteTimeUtc returns a fixed placeholder time instead of throwing when the file is
    ''' missing.
    ''' </summary>
    Shared Function GetFileLastModified(ByVal sMessagePath) As DateTime
        Return IO.File.GetLastWriteTimeUtc(sMessagePath)
    End Function

    ''' <summary>
    ''' Any failure in resolving the path or reading its time falls back to the current UTC time.
    ''' </summary>
    Shared Function GetItemLastModifiedDateTime(ByVal pathDetails As ItemPathDetailsType) As DateTime
        Try
            Return GetFileLastModified(pathDetails.GetMessageFilePath())
        Catch ex As Exception
            Return Now.ToUniversalTime
        End Try
    End Function

    Shared Function GetItemCreationDateTime(ByVal pathDetails As ItemPathDetailsType) As DateTime
        Try
            Return IO.File.GetLastWriteTimeUtc(pathDetails.GetMessageFilePath())
        Catch ex As Exception
            Return Now.ToUniversalTime
        End Try
    End Function

    ''' <summary>
    ''' Date part taken from the item file's last write time, converted to DOS date-time form. A
    ''' FileSystemHelper entry is preferred over a file system query. Returns "" when the details
    ''' have no file name, when no date can be found, or when anything throws.
    ''' </summary>
    Shared Function GetStoreItemFileModifiedTimeStamp(ByVal pathDetails As ItemPathDetailsType, Optional ByVal fsiHelper As FileSystemHelper = Nothing) As String
        Dim sChangeKey As String = ""
        Try
            If Not String.IsNullOrEmpty(pathDetails.FileName) Then
                'Specify a ItemFileModified date
                Dim FileDate As DateTime = Nothing

                'Try and get the modified date from the filesystem info object if the caller caches and specifies it..
                If Not fsiHelper Is Nothing Then
                    ' Helper keys are lowercase file names, as GetFileMap stores them, so the
                    ' lookup lowercases too.
                    If Not fsiHelper.TryGetValue(pathDetails.FileName.ToLowerInvariant(), FileDate) Then
                        FileDate = Nothing
                    End If
                End If

                'Try & query it from the file system if not specified by the caller
                If FileDate = Nothing Then
                    ' Comparing a DateTime with Nothing tests against DateTime.MinValue, so the
                    ' file system is asked only when no helper was given or it had no entry.
                    Dim sFileName As String = pathDetails.GetMessageFilePath()
                    If IO.File.Exists(sFileName) Then
                        FileDate = EWSUtility.GetFileLastModified(sFileName)
                    End If
                End If

                ' Leaving "" when neither source has a date lets each caller pick its own
                ' fallback.
                If FileDate <> Nothing Then
                    sChangeKey = EWSUtility.GetStoreItemChangeKey(StoreLibrary.DateTimeToDosDateTime(FileDate), Nothing)
                End If

            End If
        Catch ex As Exception
            sChangeKey = ""
        End Try
        Return sChangeKey
    End Function

    ''' <summary>
    ''' Same as GetStoreItemFileModifiedTimeStamp, except that a missing date becomes the current
    ''' UTC time in DOS date-time form. Pass bUseCurrentTimeIfMissing False to get "" instead.
    ''' Errors give "".
    ''' </summary>
    Shared Function GetStoreItemFileModifiedStamp(ByVal pathDetails As ItemPathDetailsType, Optional ByVal fsiHelper As FileSystemHelper = Nothing, Optional ByVal bUseCurrentTimeIfMissing As Boolean = True) As String
        Try

            'Should we specify a dummy one here if it cant be determined ?

            Dim sChangeKey As String = GetStoreItemFileModifiedTimeStamp(pathDetails, fsiHelper)
            If String.IsNullOrEmpty(sChangeKey) Then
                If bUseCurrentTimeIfMissing Then
                    sChangeKey = StoreLibrary.DateTimeToDosDateTime(DateTime.UtcNow())
                End If
            End If

            Return sChangeKey

        Catch ex As Exception
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Builds an item change key: a date part, optionally followed by "|" and flags. The date comes
    ''' from the item's index stamp, else its file time, else the current UTC time. Flags come from
    ''' the caller or from the index. Example: index stamp "D" with index flags "\SEEN" gives
    ''' "D|\SEEN"; with bUseFileDate the index is skipped and, when sFlags is Nothing, no flags are
    ''' added.
    ''' </summary>
    Shared Function GetStoreItemChangeKey(ByVal oStore As StoreItem, Optional ByVal pathDetails As ItemPathDetailsType = Nothing, Optional ByVal sFlags As String = Nothing, Optional ByVal bUseFileDate As Boolean = False, Optional ByVal fsiHelper As FileSystemHelper = Nothing) As String
        Try
            Dim sFileName As String = String.Empty
            If Not pathDetails Is Nothing Then
                sFileName = pathDetails.FileName
            End If

            ' Items without a file name get a folder-level key instead: a hash of the folder path
            ' and the serialized write time of the folder's _index.xml. Every such item in the
            ' folder therefore shares one key until the index is rewritten.
            If Not String.IsNullOrEmpty(sFileName) Then

                Dim sDateChanged As String = String.Empty

                ' bUseFileDate skips the index stamp entirely and goes straight to the file time.
                If Not bUseFileDate Then
                    sDateChanged = StoreIndexUtility.GetStoreItemModifiedStamp(oStore, sFileName, "")

                    If (Not String.IsNullOrEmpty(sDateChanged)) Then
                        ' Flags are fetched only when the caller passed Nothing and the index had
                        ' a stamp; an empty string from the caller suppresses the lookup.
                        If sFlags Is Nothing Then
                            If Not pathDetails Is Nothing Then
                                sFlags = StoreIndexUtility.GetStoreItemFlags(oStore, pathDetails.FileName)
                            End If
                        End If
                    End If
                End If

                ' Fallback order: index stamp, then file time (from the helper or the file
                ' system), then the current UTC time.
                If String.IsNullOrEmpty(sDateChanged) Then
                    'fallback to the file date
                    sDateChanged = GetStoreItemFileModifiedTimeStamp(pathDetails, fsiHelper)
                End If


                If String.IsNullOrEmpty(sDateChanged) Then
                    'File missing ! So , dummy change key
                    sDateChanged = StoreLibrary.DateTimeToDosDateTime(DateTime.UtcNow())
                End If

                Return GetStoreItemChangeKey(sDateChanged, sFlags)

            Else


                'Fallback, Return a 'bad' change key. Should be ok as the index has been scavenged...
                Return StoreIndexUtility.GetStringChangeHash(pathDetails.GetStoreFolderPath() + "|" +
                                                             SerializeDate(IO.File.GetLastWriteTimeUtc(pathDetails.GetStoreFolderPath() + "\_index.xml")))

            End If
        Catch ex As Exception
            ' Any exception gives a key from the current UTC time, including a null pathDetails
            ' that reaches the folder-level branch.
            Return StoreLibrary.DateTimeToDosDateTime(DateTime.UtcNow())
        End Try

    End Function

    ''' <summary>
    ''' The default sFlags here is "" rather than Nothing, so this overload skips the index flag
    ''' lookup unless Nothing is passed explicitly. No store object is passed to the main overload.
    ''' </summary>
    Shared Function GetStoreItemChangeKey(ByVal pathDetails As ItemPathDetailsType, Optional ByVal sFlags As String = "", _
                    Optional ByVal fsiHelper As FileSystemHelper = Nothing, Optional ByVal bUseFileDate As Boolean = False) As String

        Return GetStoreItemChangeKey(Nothing, pathDetails, sFlags, bUseFileDate, fsiHelper)

    End Function

    ''' <summary>
    ''' Folder change key: a hash of the store folder path and the serialized write time of its
    ''' _index.xml, so it changes whenever the index file is rewritten. Without an index file the
    ''' current UTC time is used, so the key moves with the clock. Null details or any error give
    ''' GetCurrentChangeKey instead.
    ''' </summary>
    Shared Function GetStoreFolderChangeKey(ByVal pathDetails As ItemPathDetailsType) As String
        Try
            If Not pathDetails Is Nothing Then
                Dim FileModifiedDate As DateTime
                Try
                    If IO.File.Exists(pathDetails.GetStoreFolderPath() & "\_index.xml") Then
                        FileModifiedDate = IO.File.GetLastWriteTimeUtc(pathDetails.GetStoreFolderPath() & "\_index.xml")
                    Else
                        FileModifiedDate = Now.ToUniversalTime()
                    End If

                    Return StoreIndexUtility.GetStringChangeHash(pathDetails.GetStoreFolderPath() + "|" + SerializeDate(FileModifiedDate))
                Catch ex As Exception
                    Return GetCurrentChangeKey()
                End Try
            End If
            Return GetCurrentChangeKey()
        Catch ex As Exception
            Return GetCurrentChangeKey()

        End Try
    End Function
    'Date is stored in UTC
    Shared Function GetCurrentChangeKey() As String
        ' Base64 of the current UTC time in the current culture's general format. It carries no
        ' path, so two calls that render the same time text get the same key.
        Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(DateTime.UtcNow.ToString(Globalization.CultureInfo.CurrentCulture)))
    End Function

    ''' <summary>
    ''' Turns an EWS folder id into store path details. A distinguished id becomes the matching
    ''' relative path, owned by the requesting user, or by the mailbox owner when sharing is allowed
    ''' and a mailbox is named. Any other id is cast to FolderIdType and parsed from its Id string.
    ''' A null folder gives Nothing.
    ''' </summary>
    Shared Function GetItemPathDetailsFromFolderId(ByVal folder As BaseFolderIdType, ByVal oUser As EWSUser, Optional ByVal bAllowSharing As Boolean = False) As ItemPathDetailsType
        Dim ItemPathDetails As New ItemPathDetailsType
        If Not folder Is Nothing Then
            ' Exact type test, so a class derived from DistinguishedFolderIdType would take the
            ' FolderIdType branch.
            If folder.GetType() Is GetType(DistinguishedFolderIdType) Then
                Dim distinguishedFolder As DistinguishedFolderIdType = DirectCast(folder, DistinguishedFolderIdType)
                If distinguishedFolder IsNot Nothing Then
                    Dim FolderName = System.Enum.GetName(GetType(DistinguishedFolderIdNameType), distinguishedFolder.Id)
                    ItemPathDetails.RelativePath = GetFolderPathFromDistinguishedName(FolderName)

                    ' Delegation: the named mailbox is resolved within the caller's postoffice,
                    ' and if no user is found the details fall back to the caller's own mailbox.
                    If bAllowSharing AndAlso Not distinguishedFolder.Mailbox Is Nothing Then

                        'Accept delegation
                        Dim ResourceUser As EWSUser = Nothing

                        CylaTiaUtility.ResourceUserAccess.GetUserByEmailAddress(ResourceUser, distinguishedFolder.Mailbox, oUser.GetPostoffice)
                        If Not ResourceUser Is Nothing Then
                            ItemPathDetails.SetUser(ResourceUser)
                        Else
                            ItemPathDetails.SetUser(oUser)
                        End If
                    Else
                        ItemPathDetails.SetUser(oUser)
                    End If

                Else
                    ItemPathDetails.RelativePath = ""
                End If
                ' Distinguished folders yield a server-relative path, so the context is set to
                ' Server here; parsed ids get whatever context Parse sets.
                ItemPathDetails.Context = ItemPathDetailsType.RelativePathContext.Server
            Else
                Dim serverFolder As FolderIdType = DirectCast(folder, FolderIdType)
                If serverFolder IsNot Nothing Then
                    ItemPathDetails.Parse(serverFolder.Id, ItemPathDetailsType.PathObjectType.Folder)
                Else
                    Return Nothing
                End If
            End If
        Else
            Return Nothing
        End If

        Return ItemPathDetails

    End Function

    ''' <summary>
    ''' Picks the default distinguished folder for saving an item. Tasks, calendar items and
    ''' contacts go to their own folders, matched by exact runtime type. Everything else goes to
    ''' Sent Items for SendOnly or SendAndSaveCopy, and to Drafts for any other or unspecified
    ''' disposition. The id comes back through FolderId, and the result is True on every path.
    ''' </summary>
    Shared Function GetTargetFolderIdByObject(ByRef FolderId As BaseFolderIdType, ByVal item As ItemType, bMessageDispositionSpecified As Boolean, MessageDisposition As MessageDispositionType) As Boolean
        Dim bResult As Boolean = True
        Dim DistinguishedFolderId As New DistinguishedFolderIdType
        If item.GetType Is GetType(TaskType) Then
            DistinguishedFolderId.Id = DistinguishedFolderIdNameType.tasks
        Else
            If item.GetType Is GetType(CalendarItemType) Then
                DistinguishedFolderId.Id = DistinguishedFolderIdNameType.calendar
            Else
                If item.GetType Is GetType(ContactItemType) Then
                    DistinguishedFolderId.Id = DistinguishedFolderIdNameType.contacts
                Else
                    If bMessageDispositionSpecified Then
                        If MessageDisposition = MessageDispositionType.SendOnly Or MessageDisposition = MessageDispositionType.SendAndSaveCopy Then
                            DistinguishedFolderId.Id = DistinguishedFolderIdNameType.sentitems
                        Else
                            DistinguishedFolderId.Id = DistinguishedFolderIdNameType.drafts
                        End If
                    Else
                        DistinguishedFolderId.Id = DistinguishedFolderIdNameType.drafts
                    End If

                End If
            End If
        End If
        FolderId = DistinguishedFolderId
        Return bResult

    End Function

    Shared Function GetItemPathDetailsFromFolderId(ByVal folder As TargetFolderIdType, ByVal oUser As EWSUser) As ItemPathDetailsType
        If Not folder Is Nothing Then
            ' Sharing is allowed only when the configured Sharing value is non-zero; a null target
            ' gives Nothing.
            Return GetItemPathDetailsFromFolderId(folder.Item, oUser, (EWSConfig.Sharing.Value <> 0))
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Clamps inVal in place: with bounds 1 and 100, 500 becomes 100, -3 becomes 1 and 50 is
    ''' unchanged. The upper bound is tested first, so if MinVal exceeds MaxVal a large value ends
    ''' at MaxVal.
    ''' </summary>
    Shared Sub RestrictRange(ByRef inVal As Integer, MinVal As Integer, MaxVal As Integer)
        If inVal > MaxVal Then
            inVal = MaxVal
        ElseIf inVal < MinVal Then
            inVal = MinVal
        End If
    End Sub


    ''' <summary>
    ''' Returns "" when the id cannot be resolved. This overload goes through the BaseFolderIdType
    ''' path without sharing; the TargetFolderIdType overload below follows the sharing setting.
    ''' </summary>
    Shared Function GetRelativeFolderPathFromFolderId(ByVal folder As FolderIdType, ByVal oUser As EWSUser) As String
        Dim ItemPathDetails As ItemPathDetailsType = GetItemPathDetailsFromFolderId(folder, oUser)
        If Not ItemPathDetails Is Nothing Then
            Return ItemPathDetails.RelativePath
        Else
            Return ""
        End If
    End Function

    Shared Function GetRelativeFolderPathFromFolderId(ByVal folder As TargetFolderIdType, ByVal oUser As EWSUser) As String
        Dim ItemPathDetails As ItemPathDetailsType = GetItemPathDetailsFromFolderId(folder, oUser)
        If Not ItemPathDetails Is Nothing Then
            Return ItemPathDetails.RelativePath
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Derives a message class from the id's file extension, case-insensitively: .vcf contact, .cal
    ''' appointment, .tsk task, .grp distribution list. .mai, any other ending and a null id give
    ''' IPM.Note. Example: "item.GRP" gives "IPM.DistList".
    ''' </summary>
    Shared Function GetMessageClassFromId(ByVal sId As String) As String
        If Not sId Is Nothing Then
            If sId.ToLowerInvariant().EndsWith(".mai") Then
                Return "IPM.Note"
            Else
                If sId.ToLowerInvariant().EndsWith(".vcf") Then
                    Return "IPM.Contact"
                Else
                    If sId.ToLowerInvariant().EndsWith(".cal") Then
                        Return "IPM.Appointment"
                    Else
                        If sId.ToLowerInvariant().EndsWith(".tsk") Then
                            Return "IPM.Task"
                        Else
                            If sId.ToLowerInvariant().EndsWith(".grp") Then
                                Return "IPM.DistList"
                            Else
                                If sId.ToLowerInvariant().EndsWith(".mai") Then
                                    Return "IPM.Note"
                                Else
                                    Return "IPM.Note"
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Else
            Return "IPM.Note"
        End If

    End Function

    ''' <summary>
    ''' Copies both arrays into a new one of their combined length: lengths 3 and 2 give five bytes,
    ''' with array2 starting at index 3. Two empty arrays give an empty result because the upper
    ''' bound is -1. Declared without Shared, so it needs an EWSUtility instance.
    ''' </summary>
    Function JoinByteArrays(ByVal array1() As Byte, ByVal array2() As Byte) As Byte()
        Dim result(array1.Length + array2.Length - 1) As Byte
        array1.CopyTo(result, 0)
        array2.CopyTo(result, array1.Length)
        Return result
    End Function

    ''' <summary>
    ''' Writes yyyy-MM-ddTHH:mm:ss without fractions or offset. "Z" is appended only when the
    ''' value's Kind is Utc and the qualifier is wanted; Local and Unspecified values are written
    ''' unconverted. ParseDate reads the "Z" back as Utc.
    ''' </summary>
    Shared Function WriteDate(ByVal dtValue As DateTime, Optional bIncludeGMTQualifier As Boolean = True) As String

        Dim sTime As String = dtValue.ToString("yyyy-MM-ddTHH:mm:ss")
        If bIncludeGMTQualifier AndAlso dtValue.Kind = DateTimeKind.Utc Then
            sTime += "Z"
        End If
        Return sTime

    End Function

    ''' <summary>
    ''' Splits a date string into its first 19 characters and the rest; ParseDate uses the rest only
    ''' to detect "Z". The parameterless constructor leaves Parts as Nothing.
    ''' </summary>
    Class DateInfo
        Public Parts As String() = Nothing
        Public SourceDate As String

        Sub New()

        End Sub

        Sub New(ByVal sDate As String)
            Parse(sDate)
        End Sub

        Sub Parse(ByVal sDate As String)
            SourceDate = sDate
            Dim Parts As New List(Of String)()
            ' 19 is the length of yyyy-MM-ddTHH:mm:ss as WriteDate writes it. A string with a
            ' trailing "Z" gives two parts, the second being "Z", and shorter strings give one
            ' part holding the whole text. A null string throws.
            If sDate.Length >= 19 Then
                Parts.Add(sDate.Substring(0, 19))
                If sDate.Length > 19 Then
                    Parts.Add(sDate.Substring(19))
                End If
            Else
                Parts.Add(sDate)
            End If
            Me.Parts = Parts.ToArray()
        End Sub

    End Class

    ''' <summary>
    ''' Load levels that GetLoadContext compares numerically. Default shares value 0 with IndexOnly,
    ''' so the two are interchangeable and ToString may report either name.
    ''' </summary>
    Enum MessageLoadContext
        IndexOnly = 0
        Headers = 1
        Message = 2
        [Default] = 0
    End Enum

    ''' <summary>
    ''' Decides how much of a stored message must be read to answer a request shape. The base shape
    ''' sets the starting level, MIME content forces Message, and each additional property can only
    ''' raise the level. A null shape gives Message, and an exception gives Headers. Example: the
    ''' Default shape starts at Headers, and adding itemBody raises it to Message.
    ''' </summary>
    Shared Function GetLoadContext(ItemShape As ItemResponseShapeType) As MessageLoadContext
        Dim Context As MessageLoadContext = MessageLoadContext.Default
        Try
            If Not ItemShape Is Nothing Then

                'Widen the default shape based on specification
                If ItemShape.BaseShape = DefaultShapeNamesType.IdOnly Then
                    ' IdOnly stays at Default, which equals IndexOnly, so the message is not read
                    ' unless an additional property asks for more.
                    Context = MessageLoadContext.Default
                ElseIf ItemShape.BaseShape = DefaultShapeNamesType.AllProperties Then
                    Context = MessageLoadContext.Message
                Else
                    Context = MessageLoadContext.Headers
                End If

                ' MIME content needs the full message whatever the base shape.
                If ItemShape.IncludeMimeContentSpecified AndAlso ItemShape.IncludeMimeContent Then
                    Context = MessageLoadContext.Message
                End If

                ' Message is the highest level, so once it is reached the additional properties
                ' need not be examined.
                If Context >= MessageLoadContext.Message Then
                    Return MessageLoadContext.Message
                Else


                    'Set to message load context if we want to return a body at all
                    If Not ItemShape.AdditionalProperties Is Nothing Then
                        Dim addProp As BasePathToElementType
                        For Each addProp In ItemShape.AdditionalProperties
                            ' Any indexed field, and any path type not matched by the branches
                            ' below, forces a full message load.
                            If addProp.GetType() Is GetType(PathToIndexedFieldType) Then
                                Dim PathToIndexedField As PathToIndexedFieldType = DirectCast(addProp, PathToIndexedFieldType)
                                Context = MessageLoadContext.Message

                            ElseIf addProp.GetType() Is GetType(PathToUnindexedFieldType) Then

                                Dim PathToUnindexedField As PathToUnindexedFieldType = DirectCast(addProp, PathToUnindexedFieldType)

                                ' VB Select Case does not fall through, so the empty cases leave
                                ' the level unchanged: creation and received times, subject, flag,
                                ' item class, and read and draft state. Body fields force Message.
                                Select Case PathToUnindexedField.FieldURI
                                    Case UnindexedFieldURIType.itemDateTimeCreated
                                    Case UnindexedFieldURIType.itemDateTimeReceived

                                    Case UnindexedFieldURIType.itemSubject
                                    Case UnindexedFieldURIType.itemFlag
                                    Case UnindexedFieldURIType.itemItemClass
                                    Case UnindexedFieldURIType.messageIsRead
                                    Case UnindexedFieldURIType.itemIsDraft
                                    Case UnindexedFieldURIType.itemBody
                                        Context = MessageLoadContext.Message
                                    Case UnindexedFieldURIType.itemFirstBody
                                        Context = MessageLoadContext.Message
                                    Case Else
                                        ' Raises but never lowers the level, so a context already
                                        ' at Message is kept.
                                        If Context < MessageLoadContext.Headers Then
                                            Context = MessageLoadContext.Headers
                                        End If
                                End Select


                            ElseIf addProp.GetType() Is GetType(PathToExtendedFieldType) Then
                                Dim ExtendedProperty As PathToExtendedFieldType = DirectCast(addProp, PathToExtendedFieldType)
                                If Not String.IsNullOrEmpty(ExtendedProperty.PropertyTag) Then
                                    ' The listed tags and names are served without loading the
                                    ' message. Any other tag or name, or an extended property
                                    ' given only by id, forces Message; an entry with none of tag,
                                    ' name or id changes nothing.
                                    Select Case ExtendedProperty.PropertyTag
                                        Case "4225"
                                        Case "0x1081"
                                        Case "0x1082"
                                        Case "4226"
                                        Case "0x7D"
                                        Case "125"
                                        Case Else
                                            Context = MessageLoadContext.Message
                                    End Select
                                Else
                                    If Not String.IsNullOrEmpty(ExtendedProperty.PropertyName) Then
                                        Select Case ExtendedProperty.PropertyName.ToLowerInvariant()
                                            Case "watchforreplynotifywhenreplied"
                                            Case "watchforreplynotifywhennotreplied"
                                            Case "snooze"
                                            Case "notes"
                                            Case Else
                                                Context = MessageLoadContext.Message
                                        End Select
                                    ElseIf ExtendedProperty.PropertyIdSpecified Then
                                        Context = MessageLoadContext.Message
                                    End If
                                End If
                            Else
                                Context = MessageLoadContext.Message
                            End If
                        Next
                    End If

                End If


            Else
                ' No shape at all is treated as a request for everything.
                Context = MessageLoadContext.Message
            End If

        Catch ex As Exception
            'Default to this
            Context = MessageLoadContext.Headers
        End Try
        Return Context
    End Function

    ''' <summary>
    ''' Subtracts one so month 1 maps to the member with value 0. The cast does no range check, so
    ''' numbers outside 1 to 12 produce values with no named member.
    ''' </summary>
    Shared Function GetMonthNameByOrdinal(ByVal MonthIndex As Integer) As MonthNamesType
        Return CType(MonthIndex - 1, MonthNamesType)
    End Function

    ''' <summary>
    ''' The part after the first 19 characters only sets the kind: a suffix containing "Z" gives
    ''' Utc, and any other suffix, such as fractions or an offset, is dropped with the kind left
    ''' Unspecified. Strings shorter than 19 characters go to DateTime.Parse with the invariant
    ''' culture, which throws on bad input.
    ''' </summary>
    Shared Function ParseDate(ByVal sDate As String) As DateTime
        Dim DateInfo = New DateInfo(sDate)
        Dim dtKind As DateTimeKind = DateTimeKind.Unspecified
        If DateInfo.Parts.Length > 1 AndAlso DateInfo.Parts(1).Contains("Z") Then

            dtKind = DateTimeKind.Utc
        End If

        If sDate.Length >= 19 Then
            Return DateTime.SpecifyKind(ParseISO8601Date(DateInfo.Parts(0)), dtKind)
        Else

            Dim dtmFormatProvider As System.Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

            Return DateTime.Parse(sDate, dtmFormatProvider)

        End If
    End Function

    ''' <summary>
    ''' Removes every "Z" and accepts the standard "s" and "u" patterns with the invariant culture;
    ''' a "Z" anywhere marks the result Utc. A parse failure returns the current local time instead
    ''' of throwing.
    ''' </summary>
    Shared Function ParseISO8601Date(ByVal sDate As String) As DateTime
        Dim dtKind As DateTimeKind = DateTimeKind.Unspecified
        Try

            If sDate.Contains("Z") Then
                dtKind = DateTimeKind.Utc
                sDate = sDate.Replace("Z", "")
            End If

            Return DateTime.SpecifyKind(DateTime.ParseExact(sDate, {"s", "u"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None), dtKind)

        Catch ex As Exception

            Return Now()
        End Try
    End Function

    ''' <summary>
    ''' Appends an extended property addressed by property-set GUID string and name, holding
    ''' DataValue, with the tag cleared and the id unspecified. A distinguished set is written only
    ''' when DistinguishedPropertySetSpecified is True; otherwise the Meeting default goes unused.
    ''' Returns True once the property is added.
    ''' </summary>
    Shared Function AddExtendedPropertySetId(ByRef lstProps As List(Of ExtendedPropertyType),
                                         ByVal sPropertySetId As String,
                                         ByVal MAPIPropertyType As MapiPropertyTypeType,
                                         ByVal sPropertyName As String,
                                         ByVal DataValue As Object,
                                         Optional DistinguishedPropertySetSpecified As Boolean = False,
                                         Optional DistinguishedPropertySetId As DistinguishedPropertySetType = DistinguishedPropertySetType.Meeting) As Boolean
        Dim Prop As New ExtendedPropertyType
        With Prop
            .ExtendedFieldURI = New PathToExtendedFieldType
            .ExtendedFieldURI.PropertyType = MAPIPropertyType
        End With
        With Prop
            If Not String.IsNullOrEmpty(sPropertySetId) Then
                .ExtendedFieldURI.PropertySetId = sPropertySetId
            Else
                ' Debug.Assert only fires in debug builds; in release builds the property is added
                ' without a set id.
                Debug.Assert(Not String.IsNullOrEmpty(sPropertySetId))
            End If
            .ExtendedFieldURI.DistinguishedPropertySetIdSpecified = DistinguishedPropertySetSpecified
            If DistinguishedPropertySetSpecified Then
                .ExtendedFieldURI.DistinguishedPropertySetId = DistinguishedPropertySetId
            End If

            .ExtendedFieldURI.PropertyIdSpecified = False
            .ExtendedFieldURI.PropertyTag = ""
            .ExtendedFieldURI.PropertyName = sPropertyName
            .Item = DataValue
        End With

        lstProps.Add(Prop)
        Return True
    End Function


    ''' <summary>
    ''' Appends an extended property addressed by tag, with an empty name and no id; the
    ''' distinguished-set flag is assigned explicitly either way. The tag string is stored as given,
    ''' so the caller chooses hex ("0x...") or decimal form.
    ''' </summary>
    Shared Function AddExtendedPropertyTag(ByRef lstProps As List(Of ExtendedPropertyType), _
                                         ByVal PropertyTag As String, _
                                         ByVal MAPIPropertyType As MapiPropertyTypeType, _
                                         ByVal DataValue As Object, _
                           Optional DistinguishedPropertySetSpecified As Boolean = False, _
                            Optional DistinguishedPropertySetId As DistinguishedPropertySetType = DistinguishedPropertySetType.Meeting) As Boolean
        Dim Prop As New ExtendedPropertyType
        With Prop
            .ExtendedFieldURI = New PathToExtendedFieldType
            .ExtendedFieldURI.PropertyType = MAPIPropertyType
        End With
        With Prop
            If DistinguishedPropertySetSpecified Then
                .ExtendedFieldURI.DistinguishedPropertySetIdSpecified = True
                .ExtendedFieldURI.DistinguishedPropertySetId = DistinguishedPropertySetId
            Else
                .ExtendedFieldURI.DistinguishedPropertySetIdSpecified = False
            End If


            .ExtendedFieldURI.PropertyIdSpecified = False
            .ExtendedFieldURI.PropertyTag = PropertyTag
            .ExtendedFieldURI.PropertyName = ""
            .Item = DataValue
        End With

        lstProps.Add(Prop)
        Return True
    End Function
    ''' <summary>
    ''' Appends an id-addressed extended property with PropertyIdSpecified set, so the id is
    ''' serialized. The name defaults to "", and the tag keeps whatever value a new
    ''' PathToExtendedFieldType has. DistinguishedPropertySetIdSpecified is assigned only when True.
    ''' </summary>
    Shared Function AddExtendedPropertyId(ByRef lstProps As List(Of ExtendedPropertyType), _
                                         ByVal PropertyId As Integer, _
                                         ByVal MAPIPropertyType As MapiPropertyTypeType, _
                                         ByVal DataValue As Object, _
                           Optional DistinguishedPropertySetSpecified As Boolean = False, _
                            Optional DistinguishedPropertySetId As DistinguishedPropertySetType = DistinguishedPropertySetType.Meeting, _
                           Optional sPropertyName As String = "") As Boolean
        Dim Prop As New ExtendedPropertyType
        With Prop
            .ExtendedFieldURI = New PathToExtendedFieldType
            .ExtendedFieldURI.PropertyType = MAPIPropertyType
        End With
        With Prop
            If DistinguishedPropertySetSpecified Then
                .ExtendedFieldURI.DistinguishedPropertySetIdSpecified = True
                .ExtendedFieldURI.DistinguishedPropertySetId = DistinguishedPropertySetId
            End If
            .ExtendedFieldURI.PropertyId = PropertyId
            .ExtendedFieldURI.PropertyIdSpecified = True
            .ExtendedFieldURI.PropertyName = sPropertyName
            .Item = DataValue
        End With

        lstProps.Add(Prop)
        Return True
    End Function

    ''' <summary>
    ''' Accepts hex with a "0x" prefix in either case, or plain decimal: "0x1A" and "26" both give
    ''' 26. Null input or bad digits throw, since nothing here catches.
    ''' </summary>
    Shared Function TagToInteger(ByVal PropertyTag As String) As Integer
        Dim TagAsInteger As Integer
        'can be 0xTag, or just be an integer itself
        If PropertyTag.ToLowerInvariant().StartsWith("0x") Then
            TagAsInteger = Convert.ToInt32(PropertyTag.Substring(2), 16)
        Else
            TagAsInteger = Integer.Parse(PropertyTag)
        End If
        Return TagAsInteger
    End Function

    ''' <summary>
    ''' Null or empty tags never match. In numeric mode the tag's integer value is compared with
    ''' lcTarget through VB's implicit conversion, so "0x1a" matches a target of "26". Otherwise the
    ''' lowercased tag must equal lcTarget exactly, which callers pass already lowercased.
    ''' </summary>
    Shared Function TagMatches(ByVal PropertyTag As String, ByVal lcTarget As String, Optional ByVal bNumericComparison As Boolean = False) As Boolean
        Dim bMatch As Boolean = False
        If Not String.IsNullOrEmpty(PropertyTag) Then
            If bNumericComparison Then
                If TagToInteger(PropertyTag) = lcTarget Then
                    bMatch = True
                End If
            Else
                If PropertyTag.ToLowerInvariant = lcTarget Then
                    bMatch = True
                End If
            End If
        End If
        Return bMatch
    End Function

    ''' <summary>
    ''' Reports whether the requested additional properties contain an extended field matching
    ''' targetTag, stopping at the first match. An entry is matched by name, by tag or, when it has
    ''' no tag, by its non-zero property id. Comparison is lowercase, so name matching ignores case,
    ''' and a null list gives False.
    ''' </summary>
    Shared Function ExtendedPropertyExists(ByVal additionalProperties As BasePathToElementType(), ByVal targetTag As String, Optional ByVal bNumericComparison As Boolean = False, Optional ByVal bMatchByName As Boolean = False) As Boolean
        Dim bFound As Boolean = False
        Dim lcTarget As String

        If bNumericComparison Then
            ' In numeric mode the target is replaced by its decimal text: "0x1A" becomes "26",
            ' which TagMatches then compares with each tag's integer value.
            targetTag = TagToInteger(targetTag)
        End If

        If Not additionalProperties Is Nothing Then
            lcTarget = targetTag.ToLowerInvariant()
            For Each addProp In additionalProperties
                If addProp.GetType() Is GetType(PathToExtendedFieldType) Then

                    Dim extendedProp As PathToExtendedFieldType = DirectCast(addProp, PathToExtendedFieldType)
                    Dim sTargetTag As String = String.Empty

                    If bMatchByName Then
                        sTargetTag = extendedProp.PropertyName
                    Else
                        If Not String.IsNullOrEmpty(extendedProp.PropertyTag) Then
                            sTargetTag = extendedProp.PropertyTag
                        Else
                            ' PropertyId is tested as a Boolean, so an id of 0 counts as absent
                            ' and that entry is skipped.
                            If extendedProp.PropertyId Then
                                sTargetTag = extendedProp.PropertyId.ToString()
                            End If
                        End If
                    End If

                    If Not String.IsNullOrEmpty(sTargetTag) Then
                        If TagMatches(sTargetTag, lcTarget, bNumericComparison) Then
                            bFound = True
                            Exit For
                        End If
                    End If
                End If
            Next

        End If
        Return bFound
    End Function

    ''' <summary>
    ''' True when any requested additional property is an unindexed field path with exactly the
    ''' given field URI. A null list gives False, and so does any exception.
    ''' </summary>
    Shared Function UnindexedPropertyExists(ByVal additionalProperties As BasePathToElementType(), ByVal target As UnindexedFieldURIType) As Boolean
        Dim bFound As Boolean = False
        Try

            If Not additionalProperties Is Nothing Then
                For Each addProp In additionalProperties
                    If addProp.GetType() Is GetType(PathToUnindexedFieldType) Then
                        Dim unindexedProp As PathToUnindexedFieldType = DirectCast(addProp, PathToUnindexedFieldType)
                        If Not unindexedProp Is Nothing Then
                            If unindexedProp.FieldURI = target Then
                                bFound = True
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If
            Return bFound
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Marks a response as successful, with code NoError and link key "0". MessageText changes only
    ''' when text is passed, so any earlier text otherwise stays. DescriptiveLinkKeySpecified is
    ''' left as it was, whereas SetErrorResponseMessage sets it.
    ''' </summary>
    Shared Sub SetSuccessResponseMessage(ByVal responseMessage As ResponseMessageType, Optional ByVal messageText As String = Nothing)
        responseMessage.ResponseClass = ResponseClassType.Success
        responseMessage.ResponseCodeSpecified = True
        responseMessage.ResponseCode = ResponseCodeType.NoError
        responseMessage.DescriptiveLinkKey = "0"
        responseMessage.ResponseCodeSpecified = True
        If Not messageText Is Nothing Then
            responseMessage.MessageText = messageText
        End If
    End Sub

    ''' <summary>
    ''' Marks a response as failed with the given code. Without text, the code's enum name becomes
    ''' the message, so ErrorItemNotFound gives the text "ErrorItemNotFound".
    ''' </summary>
    Shared Sub SetErrorResponseMessage(ByVal responseMessage As ResponseMessageType, ByVal responseCode As ResponseCodeType, Optional ByVal messageText As String = Nothing)
        responseMessage.ResponseClass = ResponseClassType.Error
        responseMessage.ResponseCode = responseCode
        responseMessage.ResponseCodeSpecified = True

        If Not String.IsNullOrEmpty(messageText) Then
            responseMessage.MessageText = messageText
        Else
            responseMessage.MessageText = responseCode.ToString()
        End If

        responseMessage.DescriptiveLinkKeySpecified = True
        responseMessage.DescriptiveLinkKey = "0"

    End Sub

    ''' <summary>
    ''' Builds a fixed-layout binary entry id from six byte fields and renders it as hex. The
    ''' constructor sizes the fields 4 + 16 + 2 + 16 + 6 + 2 = 46 bytes, so GetHexString returns 92
    ''' lowercase hex characters unless a caller replaces a field with an array of another length.
    ''' </summary>
    Class EntryId
        ''' <summary>
        ''' A fixed 16-byte value shared by all instances. PadZero and FlagsLongTerm are likewise
        ''' shared arrays, of 2 and 4 zero bytes.
        ''' </summary>
        Public Shared ReadOnly PublicDatabaseGuid As Byte() = {&H1A, &H44, &H73, &H90, &HAA, &H66, &H11, &HCD, &H9B, &HC8, &H0, &HAA, &H0, &H2F, &HC4, &H5A}
        Public Shared ReadOnly PadZero As Byte() = {0, 0}
        Public Shared ReadOnly FlagsLongTerm As Byte() = {0, 0, 0, 0}
        Public Flags As Byte()
        Public ProviderUID As Byte()
        Public FolderType As Byte()
        Public DatabaseGuid As Byte()
        Public GlobalCounter As Byte()
        Public Pad As Byte()

        Sub New()
            Flags = New Byte(4 - 1) {}
            ProviderUID = New Byte(16 - 1) {}
            FolderType = New Byte(2 - 1) {}
            DatabaseGuid = New Byte(16 - 1) {}
            GlobalCounter = New Byte(6 - 1) {}
            Pad = New Byte(2 - 1) {}
        End Sub
        ''' <summary>
        ''' Field order here fixes the byte layout: flags, provider, folder type, database, counter,
        ''' pad.
        ''' </summary>
        Function GetBytes() As Byte()

            Dim ByteList As New List(Of Byte)

            ByteList.AddRange(Flags)
            ByteList.AddRange(ProviderUID)
            ByteList.AddRange(FolderType)
            ByteList.AddRange(DatabaseGuid)
            ByteList.AddRange(GlobalCounter)
            ByteList.AddRange(Pad)

            Return ByteList.ToArray
        End Function

        ''' <summary>
        ''' Two lowercase hex digits per byte in array order: bytes {10, 255} give "0aff", and an
        ''' empty array gives "".
        ''' </summary>
        Shared Function ByteArrayToHexString(ba As Byte()) As String
            Dim hex As New StringBuilder(ba.Length * 2)
            For Each b As Byte In ba
                hex.AppendFormat("{0:x2}", b)
            Next
            Return hex.ToString()
        End Function

        Function GetHexString() As String
            Return ByteArrayToHexString(GetBytes())
        End Function

    End Class

    ''' <summary>
    ''' XML-serializable statistics in the EWS types namespace. Every field starts at zero or False,
    ''' so a new instance reports no clutter activity.
    ''' </summary>
    <Serializable(), System.Diagnostics.DebuggerStepThroughAttribute(), XmlType(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types"), System.ComponentModel.DesignerCategoryAttribute("code")> _
    Class ClutterStatisticsType
        Public TimeWindow As Integer = 0
        Public TimeWindowUnit As Integer = 0
        Public NumberOfEmailsWouldGoToClutter As Integer = 0
        Public HasEverClassifiedAsClutter As Boolean = False
    End Class

    ''' <summary>
    ''' The defaults describe the feature as unavailable, with an empty options URL and zeroed
    ''' statistics, so a response can be sent without setting anything.
    ''' </summary>
    <Serializable(), System.Diagnostics.DebuggerStepThroughAttribute(), XmlType(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types"), System.ComponentModel.DesignerCategoryAttribute("code")> _
    Class ClutterInfoType
        Public ClutterState As String = "Unavailable"        '[Unavailable, Disabled, Enabled]
        Public NotificationState As String = "Unavailable"  '[Unavailable, NotNotified, Notifying, Notified]
        Public ClutterOptionsUrl As String = ""
        Public ClutterStatistics As New ClutterStatisticsType
    End Class
    ''' <summary>
    ''' Response message in the EWS messages namespace carrying a ClutterInfoType. Its status fields
    ''' come from ResponseMessageType and can be filled by SetSuccessResponseMessage or
    ''' SetErrorResponseMessage.
    ''' </summary>
    <System.Serializable(), System.Diagnostics.DebuggerStepThroughAttribute(), XmlType(Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages"), System.ComponentModel.DesignerCategoryAttribute("code")> _
      Class GetClutterStateResponseType
        Inherits ResponseMessageType
        Public ClutterInfo As New ClutterInfoType
    End Class

    ''' <summary>
    ''' Map from lowercase item file name to UTC last write time for one store folder, so item dates
    ''' can be supplied without a file system call per item. It is built by scanning the folder
    ''' (GetFileMap) or loaded from _index.tab (Load). Save writes it back and sets the helper
    ''' file's own time to the _index.xml time, which lets Load detect a rewritten index.
    ''' </summary>
    Class FileSystemHelper
        Inherits Dictionary(Of String, DateTime)
        ''' <summary>
        ''' Folder the map describes; the _index.xml and _index.tab paths are built from it.
        ''' </summary>
        Dim HelperPath As String
        Dim IndexHelperFilePath As String
        ''' <summary>
        ''' Cached write time of _index.xml; Nothing (DateTime.MinValue) means it has not been read
        ''' yet.
        ''' </summary>
        Private IndexDate As DateTime = Nothing

        ''' <summary>
        ''' Reads the _index.xml write time once and caches it, and bForce rereads it. FileInfo does
        ''' not throw for a missing file; it reports a placeholder time.
        ''' </summary>
        Private Function GetIndexVersionDate(Optional ByVal bForce As Boolean = False) As DateTime
            If IndexDate = Nothing Or bForce Then
                Dim sIndexPath As String = Me.HelperPath + "\_index.xml"

                Dim fInfo As New IO.FileInfo(sIndexPath)
                IndexDate = fInfo.LastWriteTimeUtc

            End If
            Return IndexDate
        End Function

        ''' <summary>
        ''' Loads the map saved in _index.tab only while it is still current, meaning the helper
        ''' file's write time equals that of _index.xml, as Save arranges. FileMap is assigned only
        ''' when the times match, so a stale or missing helper leaves it unchanged and Load returns
        ''' False. A parse error after that point returns False with a partly filled map.
        ''' </summary>
        Shared Function Load(ByVal sPath As String, ByRef FileMap As FileSystemHelper) As Boolean
            Load = True
            Try
                Dim _indexhelper, _index As String, _index_date, _indexhelper_date As DateTime

                _indexhelper = sPath & "\_index.tab"
                _index = sPath + "\_index.xml"
                _index_date = Nothing
                _indexhelper_date = Nothing

                _index_date = IO.File.GetLastWriteTimeUtc(_index)
                _indexhelper_date = IO.File.GetLastWriteTimeUtc(_indexhelper)

                ' Opening the helper file throws for a missing _index.tab, sending control to the
                ' catch; the GetLastWriteTimeUtc calls above do not throw.
                Using fs As New IO.FileStream(sPath + "\_index.tab", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read), sr As New IO.StreamReader(fs)
                    If _indexhelper_date <> Nothing Then
                        ' Equal times mean _index.xml has not been rewritten since Save stamped
                        ' this helper.
                        If _index_date = _indexhelper_date.ToUniversalTime Then
                            FileMap = New EWSUtility.FileSystemHelper
                            FileMap.IndexDate = _index_date
                            FileMap.IndexHelperFilePath = _indexhelper
                            FileMap.HelperPath = sPath


                            Dim sLine As String = String.Empty
                            Dim EOF As Boolean = False
                            Dim Details() As String
                            Do
                                sLine = sr.ReadLine()
                                ' Reading stops at the first empty line as well as at the end of
                                ' the stream, so entries after a blank line are not loaded.
                                EOF = String.IsNullOrEmpty(sLine)

                                If Not EOF Then
                                    Details = sLine.Split(vbTab)
                                    ' Lines without a tab are skipped, including the index-time
                                    ' header that Save writes first.
                                    If Details.Length > 1 Then
                                        ' Dictionary.Add throws on a duplicate key, and the catch
                                        ' then makes Load return False.
                                        FileMap.Add(Details(0), DateTime.Parse(Details(1)).ToUniversalTime())
                                    End If
                                End If

                            Loop Until EOF

                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If

                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Rewrites _index.tab. The first line holds the cached index time, followed by one
        ''' key&lt;TAB&gt;value line per entry, with both times in the round-trip "o" format.
        ''' Returns False on any I/O error, by which point the previous helper file may already be
        ''' deleted.
        ''' </summary>
        Function Save() As Boolean
            Dim FileMap As FileSystemHelper = Me
            Try
                Save = True
                If String.IsNullOrEmpty(IndexHelperFilePath) Then IndexHelperFilePath = Me.HelperPath + "\_index.tab"
                ' Deleted first because the stream opens with CreateNew, which fails when the file
                ' exists.
                IO.File.Delete(IndexHelperFilePath)
                Using fs As New IO.FileStream(IndexHelperFilePath, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.Write), sw As New IO.StreamWriter(fs)
                    sw.WriteLine(Me.GetIndexVersionDate().ToString("o"))
                    For Each Key In FileMap
                        sw.WriteLine(Key.Key & vbTab & Key.Value.ToString("o"))
                    Next
                End Using
                ' Stamping the helper with the index time is what Load compares later; a later
                ' rewrite of _index.xml makes the times differ, and the helper is then rejected.
                IO.File.SetLastWriteTimeUtc(IndexHelperFilePath, IndexDate)
            Catch ex As Exception
                Save = False
            End Try
            Return Save
        End Function

        ''' <summary>
        ''' Scans the folder once and records the write time of each .mai, .cal, .vcf and .tsk entry
        ''' under its lowercase name. A positive iTimeout in milliseconds bounds the scan, and 0
        ''' means no limit. Returns True when the scan finished, and False on timeout (keeping a
        ''' partial map) or on an exception (with fsh set to Nothing).
        ''' </summary>
        Shared Function GetFileMap(ByVal sPath As String, ByRef fsh As FileSystemHelper, Optional ByVal iTimeout As Integer = 0) As Boolean
            Dim sWatch As New Stopwatch()
            sWatch.Start()
            Dim tspanLoadedAt = sWatch.Elapsed
            Dim di As New IO.DirectoryInfo(sPath)
            Try
                GetFileMap = True
                fsh = New FileSystemHelper()
                Dim msgFile As String

                'Iterate every file on the file system (rather slow on some file systems)
                For Each fi In di.GetFileSystemInfos

                    ' The time budget is checked before each entry, so a single slow entry can
                    ' push the total past iTimeout.
                    If iTimeout > 0 AndAlso sWatch.ElapsedMilliseconds > iTimeout Then
                        GetFileMap = False
                        Exit For
                    End If

                    msgFile = fi.Name.ToLowerInvariant()

                    ' Only item files are kept; index, option and other files in the folder are
                    ' ignored.
                    If msgFile.EndsWith(".mai") OrElse
                        msgFile.EndsWith(".cal") OrElse
                            msgFile.EndsWith(".vcf") OrElse
                             msgFile.EndsWith(".tsk") Then

                        fsh.Add(msgFile, fi.LastWriteTimeUtc)
                    End If
                Next

                ' The paths are set after the loop, including when the time budget ran out, so a
                ' partial map can still be saved. GetIndexVersionDate then caches the _index.xml
                ' time that Save stamps onto the helper file.
                fsh.HelperPath = sPath
                'Also , grab the index date (each record needs to contain it)
                fsh.GetIndexVersionDate()
                fsh.IndexHelperFilePath = sPath & "\_index.tab"
            Catch ex As Exception
                fsh = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Overload with no time limit that returns Nothing when the directory scan throws.
        ''' </summary>
        Shared Function GetFileMap(ByVal sPath As String) As FileSystemHelper
            Dim FSI As FileSystemHelper = Nothing
            GetFileMap(sPath, FSI)
            Return FSI
        End Function

    End Class

    ''' <summary>
    ''' String set that carries its own lock object and keeps HashSet's default case-sensitive
    ''' comparer. IsLocalDomain takes Mutex around both its fill and its lookup.
    ''' </summary>
    Class UniqueList
        Inherits HashSet(Of String)
        Public Mutex As Object = New Object()
    End Class

End Class
