' Provisions and removes the core mail objects of a CylaTia server through the Administration
' wrappers: postoffices, domains, logins, mailboxes, SMTP address maps, directory entries, groups
' and lists. Provision and Remove choose a path from the scope name. Postoffice provisioning runs
' CreateDomains, which adds a postoffice and domain for each name and then calls CreateMailboxes;
' that adds each login, mailbox, address map, directory entry and local folder in turn. The
' settings properties hold per-instance defaults (mailbox names, passwords, quota), and per-call
' parameters overwrite them before creation reads them. Removal runs the other way: mappings,
' logins, domains, directory entries and the postoffice record go first, then registry bindings
' and local folders.
Imports System.Net
Imports CylaTia.Administration.modConfig
Imports System.IO
Imports CylaTia.Administration
Imports System.ComponentModel
Imports CylaTia.Core
Imports CylaTia.MailboxSearching
Imports System.Text.RegularExpressions

Namespace Provision
Partial Public Class ProvisionCylaTia
    Inherits ProvisionBase
#Region "Configuration class"

    ''' <summary>
    ''' Identifier of this provider; Provision writes it into its failure log message.
    ''' </summary>
    Public Overrides ReadOnly Property Code As String
        Get
            Return "CylaTia"
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return "Core Messaging Services (postoffice/domain, mailboxes and e-mail addresses)"
        End Get
    End Property

    ''' <summary>
    ''' Browsable(False) keeps the inherited Enabled switch out of a property grid, while reads and
    ''' writes still go straight to the base value.
    ''' </summary>
    <Browsable(False)> _
    Public Overrides Property Enabled As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal value As Boolean)
            MyBase.Enabled = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Server name for remote work, empty by default. It is passed to the registry read in
    ''' CreateInDirectory and set as the mailbox host in CreateMailboxes. Through IsRemote it also
    ''' decides whether local mailroot folders are created.
    ''' </summary>
    Private _Host As String = String.Empty

    Public Property Host As String
        Get
            Return _Host

        End Get
        Set(ByVal value As String)
            _Host = value
        End Set
    End Property

    ''' <summary>
    ''' Backing field for the grid setting below; it starts as True.
    ''' </summary>
    Public _PostofficeMustMatchDomain As Boolean = True
    <Browsable(True), DisplayName("Postoffice must match domain"), Description("Determines whether the postoffice name must match the domain name or if a user is allowed to enter a custom postoffice name."), Category("General")> _
    Public Property PostofficeMustMatchDomain As Boolean
        Get
            Return _PostofficeMustMatchDomain
        End Get
        Set(ByVal value As Boolean)
            _PostofficeMustMatchDomain = value
        End Set
    End Property

    ''' <summary>
    ''' Default admin mailbox names for new postoffices. Nothing means CreateDomains creates only a
    ''' Postmaster admin. The Admins parameter can replace this array through
    ''' Postoffice_SetOverridableProperties.
    ''' </summary>
    Public _admins As String() = Nothing
    <Browsable(True), DisplayName("Default Administrator Mailboxes"), Description("List of administrator mailboxes to be automatically created when a new postoffice is created"), Category("Postoffice Creation")> _
    Public Property admins As String()
        Get
            Return _admins
        End Get
        Set(ByVal value As String())
            _admins = value
        End Set
    End Property

    ''' <summary>
    ''' Default user mailbox names. Nothing means no user mailboxes are created. The Users parameter
    ''' can replace this array for a call.
    ''' </summary>
    Public _users As String() = Nothing
    <Browsable(True), DisplayName("Default User Mailboxes"), Description("List of user mailboxes to be automatically created when a new postoffice is created"), Category("Postoffice Creation")> _
    Public Property users As String()
        Get
            Return _users
        End Get
        Set(ByVal value As String())
            _users = value
        End Set
    End Property

    ''' <summary>
    ''' Password for user logins. When it is Nothing or empty, CreateMailboxes gives each login its
    ''' own random password from GetRandomPassword.
    ''' </summary>
    Private _UserPassword As String = Nothing
    <Browsable(True), DisplayName("Default User Password"), Description("Default password to be assigned to mailbox users. A blank password means a system generated password will be assigned"), Category("Postoffice Creation")> _
    Public Property UserPassword As String
        Get
            Return _UserPassword
        End Get
        Set(ByVal value As String)
            _UserPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Admin password, handled like UserPassword: when it is empty, each admin login gets its own
    ''' random password.
    ''' </summary>
    Private _AdminPassword As String = Nothing

    <Browsable(True), DisplayName("Default Administrator Password"), Description("Default password to be assigned to administrators. A blank password means a system generated password will be assigned"), Category("Postoffice Creation")> _
      Public Property AdminPassword As String
        Get
            Return _AdminPassword
        End Get
        Set(ByVal value As String)
            _AdminPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Quota in kilobytes for new mailboxes, passed as the mailbox Limit. The value -1 stands for
    ''' unlimited, and the MailboxQuota property shows it as the word Unlimited.
    ''' </summary>
    Private _MailboxQuota As Long = -1
    ''' <summary>
    ''' Read from the registry on every access, with no backing field. A missing value defaults to
    ''' 1, so the result is True unless the stored number is 0. _Host selects which server's
    ''' registry is read. Provision_Postoffice passes this flag to CreateDomains to decide whether
    ''' directory entries are created.
    ''' </summary>
    <Browsable(True), DisplayName("Create In Directory"), Description("Specifies whether addresses will automatically be created for any postoffice domains"), Category("Mailbox Creation")> _
       Public ReadOnly Property CreateInDirectory As Boolean
        Get
            Return Administration.RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia", "Create Emails for All Domains", 1, _Host) <> 0

        End Get
    End Property

    ''' <summary>
    ''' Exposes the Long quota as text, so that a grid can show and accept the word Unlimited.
    ''' </summary>
    <Browsable(True), DisplayName("Mailbox Quota"), Description("Default quota/limit (in KiloBytes) assigned to a mailboxes when it is created"), Category("Mailbox Creation")> _
          Public Property MailboxQuota As String
        Get
            ' -1 reads back as the word. Any other value reads back as its digits: for example,
            ' 2048 becomes "2048" through the implicit Long-to-String conversion.
            If _MailboxQuota = -1 Then
                Return "Unlimited"
            End If

            Return _MailboxQuota
        End Get
        Set(ByVal value As String)
            ' Any text containing "unlimited" in any letter case, such as "Unlimited (no cap)",
            ' stores -1 and leaves the setter.
            If value.ToUpper.Contains("UNLIMITED") Then
                _MailboxQuota = -1
                Exit Property
            End If

            ' IsNumeric accepts "-1", which also stores the unlimited value. A decimal string such
            ' as "1.5" passes too, and the Long conversion rounds it. Conversion errors are
            ' rethrown to the caller.
            If IsNumeric(value) Then
                Try
                    _MailboxQuota = CType(value, Long)
                Catch ex As Exception
                    Throw ex
                End Try
            Else

                ' Any other text, such as "10MB", is rejected with an exception, and the previous
                ' quota stays in place.
                Throw New Exception("Value must either be Unlimited, -1 or a whole number in Kilobytes")

            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Returns 1 without reading anything; all settings come from the properties and the per-call
    ''' parameters.
    ''' </summary>
    Public Overrides Function LoadConfiguration() As Long
        Return 1
    End Function

    ''' <summary>
    ''' Copies per-call overrides into the instance fields, so they stay in effect for later calls
    ''' on the same object. Each list is replaced only when its parameter is present; otherwise the
    ''' configured default stays.
    ''' </summary>
    Private Sub Postoffice_SetOverridableProperties(Options As ProvisionParameterManager)
        ' Mailbox lists are list parameters (one item per name, as Domains), not single strings.
        If Options.GetItemsArrayByName("Admins") IsNot Nothing Then _admins = Options.GetItemsArrayByName("Admins")
        If Options.GetItemsArrayByName("Users") IsNot Nothing Then _users = Options.GetItemsArrayByName("Users")
        OverrideProperty(_AdminPassword, Options, "AdminPassword", False, Nothing, True)
        OverrideProperty(_UserPassword, Options, "UserPassword", False, Nothing, True)
    End Sub

    ''' <summary>
    ''' Handles the POSTOFFICE scope: it requires a Domains list, applies the overrides, then hands
    ''' everything to CreateDomains. It returns 1 on success and 0 when any exception occurs. That
    ''' includes the missing-Domains case and CreateDomains throwing because a postoffice could not
    ''' be added.
    ''' </summary>
    Private Function Provision_Postoffice(ByVal Options As ProvisionParameterManager, Optional ByVal Scope As String = Nothing) As Long
        Provision_Postoffice = 1

        Try
            Dim sDomains As String() = Options.GetItemsArrayByName("Domains")

            If sDomains Is Nothing Then
                Log("Invalid domainNames Parameter")
                Throw New Exception("Invalid Parameters")
            End If

            ' The Postoffice parameter may be absent; CreateDomains then names each postoffice
            ' after its domain.
            Dim sPostoffice As String = Options.GetItemByName("Postoffice")


            ' The overrides must be applied before CreateDomains, because CreateDomains reads the
            ' admin and user lists and the passwords from the fields.
            Postoffice_SetOverridableProperties(Options)


            CreateDomains(sDomains, Me.admins, Me.users, _AdminPassword, _UserPassword, sPostoffice, CreateInDirectory)

        Catch ex As Exception
            Provision_Postoffice = 0
        End Try

    End Function

    ''' <summary>
    ''' Handles the MAILBOX scope: it adds the configured admin and user mailboxes to existing
    ''' domains. Domains come from the parameter or, when that is missing, from the domains of the
    ''' named postoffice. Without either, it returns 0.
    ''' </summary>
    Private Function Provision_Mailbox(ByVal Options As ProvisionParameterManager, Optional ByVal Scope As String = Nothing) As Long
        Provision_Mailbox = 1

        Dim sDomains As String()
        Dim sPostoffice As String
        Dim sAccess As String


        Try

            sDomains = Options.GetItemsArrayByName("Domains")
            sPostoffice = Options.GetItemByName("Postoffice")
            sAccess = Options.GetItemByName("Access")

            Dim createInDirectoryParam As String = Options.GetItemByName("CreateInDirectory")
            Dim createInDirectory As Boolean = IIf(createInDirectoryParam, "1", "0")

            If sDomains Is Nothing Then

                If sPostoffice Is Nothing Then
                    Log("Invalid domainNames Parameter")
                    Throw New Exception("Invalid Parameters")
                Else
                    ' Fetches every domain owned by the postoffice. If this yields Nothing, the
                    ' branch below logs the problem and the catch returns 0.
                    sDomains = GetAccountDomains(sPostoffice)
                End If



            End If

            If sDomains IsNot Nothing Then

                Dim adminMailboxes = Me.admins
                Dim userMailboxes = Me.users

                ' Each domain is handled on its own. Split with no delimiter breaks on spaces, so
                ' a domain name becomes a one-element array. Each configured list is then created
                ' with ADMIN or USER rights and the current quota.
                For Each domainName As String In sDomains

                    If adminMailboxes IsNot Nothing Then
                        CreateMailboxes(Split(domainName), adminMailboxes, _AdminPassword, "ADMIN", _MailboxQuota, sPostoffice, True, createInDirectory)
                    End If

                    If userMailboxes IsNot Nothing Then
                        CreateMailboxes(Split(domainName), userMailboxes, _UserPassword, "USER", _MailboxQuota, sPostoffice, True, createInDirectory)
                    End If

                Next

            Else
                Log("The domain names list or postoffice is invalid")
                Throw New Exception("he domain names list or postoffice is invalid")


            End If

        Catch ex As Exception
            ' Any exception, including the ones thrown for bad parameters, becomes a 0 result
            ' instead of propagating.
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Entry point for provisioning. It dispatches on the scope name, logs the provider code when
    ''' the result is 0, and then always runs the base Provision. The base call's return value is
    ''' discarded, so the caller gets the scope handler's result. For example, an unknown scope such
    ''' as "DOMAIN" is logged and returns 0.
    ''' </summary>
    Public Overrides Function Provision(ByVal Options As ProvisionParameterManager, Optional ByVal Scope As String = Nothing) As Long
        Provision = 0 ' Assume Fail
        Dim ScopeName = GetScope(Scope, "POSTOFFICE")

        Select Case ScopeName
            Case "POSTOFFICE"
                Provision = Provision_Postoffice(Options, Scope)
            Case "MAILBOX"
                Provision = Provision_Mailbox(Options, Scope)
            Case Else
                Log("Provisioning Method does not exist: " & Scope)
                Provision = 0
        End Select

        If Provision = 0 Then
            Log("Failed to Provision: " & Code)
        End If

        ' Runs whether or not the scope-specific work succeeded.
        MyBase.Provision(Options, Scope)

        ' Return Value
    End Function

#Region "Removal"

    ''' <summary>
    ''' Function to remove all of the Directory Entries for a given Postoffice
    ''' </summary>
    ''' <param name="sPostoffice">The Postoffice to remove the Directory entries for</param>
    ''' <param name="sHost">The CylaTia server to remove the entries from</param>
    ''' <returns>1 if success, 0 otherwise</returns>
    Function RemoveDirectoryEntries(ByVal sPostoffice As String, Optional sHost As String = "") As Integer
        ' Only Account narrows the removal. The other filter fields are blanked and the entry type
        ' is -1, so every directory entry of the postoffice is removed by one RemoveDirectory
        ' call. Its result is returned; an exception is logged and turned into 0.
        Using oDirectory As New Administration.Directory
            Try

                With oDirectory
                    .Host = sHost
                    .SetHost()
                    .Account = sPostoffice
                    .DirectoryEntryID = ""
                    .DisplayName = ""
                    .EntryType = -1 ' fetch any entry
                    .MailAddress = ""
                    .DirectoryLocatorID = ""
                    Return .RemoveDirectory()
                End With

            Catch ex As Exception
                Log("Error removing postoffice directory entries. Error: " & ex.Message)
                Return 0
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Removes the domains configured in a postoffice
    ''' </summary>
    ''' <param name="sPostoffice">Postoffice to remove the domains from</param>
    ''' <param name="sDomain"></param>
    ''' <param name="sHost">Host machine to perform removal on</param>
    ''' <remarks></remarks>
    Public Sub RemovePostofficeDomain(ByVal sPostoffice As String, ByVal sDomain As String, Optional ByVal sHost As String = "")

        Try

            ' Removes domain records of the postoffice; RemovePostoffice passes an empty domain
            ' name. The RemoveDomain result is not checked and exceptions are only logged, so the
            ' caller always continues.
            Using oDomain As New Administration.Domain
                With oDomain
                    .Host = sHost
                    .SetHost()
                    .AccountName = sPostoffice
                    .DomainName = sDomain
                    .DomainRedirectionHosts = ""
                    .DomainRedirectionStatus = -1
                    .Status = -1

                    .RemoveDomain()


                End With
            End Using

        Catch ex As Exception
            Log("Error removing domain. Error: " & ex.Message)
        End Try
    End Sub


#End Region


    ''' <summary>
    ''' Removes one domain and what hangs off it, in this order: the domain record, the SMTP address
    ''' maps for the domain, then blacklist entries targeting it. The owning postoffice is not
    ''' passed in; it is read back from the domain lookup.
    ''' </summary>
    Public Sub DeleteDomain(sDomain As String, Optional sHost As String = "")
        Try
            Dim sPostoffice As String

            Using oDomain As New Administration.Domain
                sPostoffice = ""
                With oDomain
                    .Host = sHost
                    .SetHost()
                    .AccountName = sPostoffice
                    .DomainName = sDomain
                    .DomainRedirectionHosts = ""
                    .DomainRedirectionStatus = -1
                    .Status = -1

                    ' When GetDomain finds the domain, it fills AccountName with the owner. The
                    ' search fields are reset before RemoveDomain so the removal matches the
                    ' domain again. If the lookup fails, sPostoffice stays empty and the map and
                    ' blacklist steps below still run with an empty account.
                    If .GetDomain() = 1 Then
                        sPostoffice = .AccountName

                        .DomainName = sDomain
                        .DomainRedirectionHosts = ""
                        .DomainRedirectionStatus = -1
                        .Status = -1

                        .RemoveDomain()
                    End If

                End With

                Using oAddressMap As New AddressMap
                    With oAddressMap
                        .Host = sHost
                        .SetHost()
                        .Account = sPostoffice
                        .DestinationAddress = ""
                        .Scope = ""
                        ' The wildcard source covers every SMTP address at the domain; for
                        ' example, domain D1 gives "[SMTP:*@D1]".
                        .SourceAddress = "[SMTP:*@" & sDomain & "]"
                        .RemoveAddressMap(True)
                    End With
                End Using

                ' Blacklist entries are matched by the domain they target, with any status.
                Using oBlacklist As New DomainBlacklist
                    With oBlacklist
                        .Host = sHost
                        .SetHost()
                        .Account = sPostoffice
                        .BannedDomainName = ""
                        .Status = -1
                        .TargetDomainName = sDomain
                        .RemoveBlacklist()


                    End With
                End Using

            End Using


        Catch ex As Exception
            ' An error in any step is logged and ends the procedure, so a failure in an early step
            ' skips the later removals.
            Log("Error removing domain. Error: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Remove all the premission associated with 
    ''' </summary>
    ''' <param name="sPostoffice"></param>
    ''' <param name="sUser"></param>
    ''' <param name="sHost"></param>
    ''' <remarks></remarks>
    Public Sub RemoveAuth(ByRef sPostoffice As String, ByRef sUser As String, Optional ByVal sHost As String = "")
        ' Removes logins of the postoffice whose user name matches sUser, with any status;
        ' RemovePostoffice passes an empty user name. The RemoveLogin result is ignored, and
        ' exceptions reach the caller.
        Using oLogin As New Administration.Login

            With oLogin
                .Host = sHost
                .SetHost()
                .Account = sPostoffice
                .Password = ""
                .Status = -1
                .UserName = sUser
                .Description = ""

                .RemoveLogin()
            End With

        End Using
    End Sub

    ''' <summary>
    ''' Removes the postoffice's address maps whose destination is sDestination, with source and
    ''' scope left blank; RemovePostoffice passes an empty destination. It returns True unless an
    ''' exception is raised; the RemoveAddressMap result itself is not checked.
    ''' </summary>
    Private Shared Function DeleteMapping(ByRef sDestination As String, ByRef sPostoffice As String, Optional ByVal sHost As String = "") As Boolean


        Try
            Using oMap As New Administration.AddressMap
                With oMap
                    .Host = sHost
                    .SetHost()
                    .Account = sPostoffice
                    .DestinationAddress = sDestination
                    .Scope = ""
                    .SourceAddress = ""
                    .RemoveAddressMap(False)
                End With

            End Using

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Function to remove a Postoffice from the database
    ''' </summary>
    ''' <param name="Postoffice">The postoffice to remove</param>
    ''' <param name="sHost">The MailAdministrator server to perfom provisioning on</param>
    ''' <returns>Return value of removal</returns>
    ''' <remarks></remarks>
    Public Function RemovePostoffice(ByVal Postoffice As String, Optional ByVal sHost As String = "") As Integer

        ' iRet holds the result of the first RemovePostoffice call and is what the function
        ' returns; the later steps do not change it.
        Dim iRet As Long = 0
        Dim oIP As IPAddress

        ' An empty or Nothing name is logged and thrown before any object is touched.
        If Not String.IsNullOrEmpty(Postoffice) Then

            Using oPostoffice As New Administration.Postoffice

                ' First remove all bindings and mappings
                With oPostoffice

                    ' First remove the AddressMaps. 
                    ' All Address Maps associated with a postoffice point to a postoffice (eg. Postoffice\mailbox), and
                    'they must exist for a postoffice to exist
                    ' However a postoffice DOES NOT point back to the AddressMap
                    ' This will leave orphaned AddressMaps, which will cause any new
                    ' Postoffices with the same name to inherit the existing postoffice mappings
                    If Not DeleteMapping("", Postoffice, "") Then
                        Log("Error deleting mapping for address.")
                    End If

                    ' Remove postoffice admin rights
                    RemoveAuth(Postoffice, "")
                    ' Domain records and directory entries of the postoffice are removed next.
                    ' Both helpers catch and log their own errors, so a failure there does not
                    ' stop the removal.
                    RemovePostofficeDomain(Postoffice, "", "")

                    RemoveDirectoryEntries(Postoffice, "")

                    ' The first pass matches the postoffice by Account, with Name left blank.
                    .Host = ""
                    .SetHost()
                    .Account = Postoffice
                    .Name = ""
                    .Status = -1

                    iRet = .RemovePostoffice()

                    ' if iRet <> 1 then there has been a general failure
                    ' Can still continue to test if it has been added to the postoffice list and either table, and remove it from there

                    .Host = ""
                    ' The second pass matches by Name, with Account left blank. Its result is
                    ' ignored, so the returned value depends only on the first pass.
                    .SetHost()
                    .Account = ""
                    .Name = Postoffice
                    .Status = -1

                    ' Remove from the postoffice tables if it exists
                    .RemovePostoffice()

                    ' If this postoffice is the server's default authentication account, that
                    ' default is cleared and disabled in the registry.
                    If Postoffice = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\providers\authentication", "Default Account", sHost, "") Then
                        ' Set default account to nothing
                        RegistryAccess.SetRegistryString("SOFTWARE\cylatia\cylatia\providers\authentication", "Default Account", "", &H80000002)
                        RegistryAccess.SetRegistryLong("SOFTWARE\cylatia\cylatia\providers\authentication", "Default Account Enabled", 0, &H80000002)
                    End If


                    ' Remove all bindings for this postoffice
                    ' Get all IP addresses
                    Dim ipAddresses As IPAddress() = Administration.modLibrary.GetIPAddresses(4)
                    Dim sAccount As String
                    ' Each local IP address has its own Bindings registry key naming the
                    ' postoffice that serves it. Bindings pointing at this postoffice have their
                    ' account blanked and their status set to 0.
                    For Each oIP In ipAddresses
                        ' Get the postoffice that handels this SMTP ip
                        sAccount = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\Bindings\" & oIP.ToString, "Account", "", "")
                        If sAccount = Postoffice Then
                            RegistryAccess.SetRegistryString("SOFTWARE\cylatia\cylatia\Bindings\" & oIP.ToString, "Account", "", &H80000002)
                            RegistryAccess.SetRegistryLong("SOFTWARE\cylatia\cylatia\Bindings\" & oIP.ToString, "Account Status", 0, &H80000002)
                        End If
                    Next

                    ' The loopback address gets the same check through its fixed key.
                    sAccount = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\Bindings\127.0.0.1", "Account", "", "")
                    If sAccount = Postoffice Then
                        RegistryAccess.SetRegistryString("SOFTWARE\cylatia\cylatia\Bindings\127.0.0.1", "Account", "", &H80000002)
                        RegistryAccess.SetRegistryLong("SOFTWARE\cylatia\cylatia\Bindings\127.0.0.1", "Account Status", 0, &H80000002)
                    End If

                    ' Folders are deleted only on a local host: the postoffice's config folder and
                    ' its mail root folder, each recursively. This removes every stored file under
                    ' them.
                    If Not IsRemote(sHost) Then
                        If IO.Directory.Exists(Administration.modConfig.GetMailConfigDirectory(sHost) & "\postoffices\" & Postoffice) Then
                            IO.Directory.Delete(Administration.modConfig.GetMailConfigDirectory(sHost) & "\postoffices\" & Postoffice, True)
                        End If

                        If IO.Directory.Exists(Administration.modConfig.GetMailRoot() & "\" & Postoffice) Then
                            IO.Directory.Delete(GetMailRoot() & "\" & Postoffice, True)
                        End If
                    End If


                End With
            End Using

        Else
            Log("Invalid Postoffice Parameter")
            Throw New Exception("Invalid Parameters")
        End If

        Return iRet

    End Function


    ''' <summary>
    ''' Function to remove a Postoffice from the database
    ''' </summary>
    ''' <param name="Options">ProvisionParameterManager hashtable. Must contain the parameter for "Postoffice"</param>
    ''' <param name="Scope">Must be "POSTOFFICE"</param>
    ''' <param name="sHost">The MailAdministrator server to perfom provisioning on</param>
    ''' <returns>Return value of removal</returns>
    ''' <remarks></remarks>
    Private Function Remove_Postoffice(ByVal Options As ProvisionParameterManager, Optional ByVal Scope As String = Nothing, Optional ByVal sHost As String = "") As Long

        ' Only a missing Postoffice parameter is caught here; an empty string is passed on, and
        ' RemovePostoffice throws for it. Remove does not catch either exception, so both reach
        ' its caller.
        Remove_Postoffice = 0

        Dim sPostoffice As String = Options.GetItemByName("Postoffice")

        If sPostoffice Is Nothing Then
            Log("Invalid Postoffice or Domains parameter")
            Throw New Exception("Invalid Parameters")
        Else
            ' Valid paramater
            Remove_Postoffice = RemovePostoffice(sPostoffice, sHost)
        End If


    End Function

    Private Function Remove_Mailbox(ByVal Options As ProvisionParameterManager, Optional ByVal Scope As String = Nothing) As Long
        Return 0
    End Function

    ''' <summary>
    ''' Dispatches removal by scope the same way Provision does, always passing an empty host. It
    ''' then always runs the base Remove, whose result is discarded.
    ''' </summary>
    Public Overrides Function Remove(ByVal Options As ProvisionParameterManager, Optional ByVal Scope As String = Nothing) As Long
        Remove = 0 ' Assume Fail

        Dim ScopeName = GetScope(Scope, "POSTOFFICE")

        Select Case ScopeName
            Case "POSTOFFICE"
                Remove = Remove_Postoffice(Options, Scope, "")
            Case "MAILBOX"
                Remove = Remove_Mailbox(Options, Scope)
            Case Else
                Log("Provisioning Method does not exist: " & Scope)
                Remove = 0
        End Select

        MyBase.Remove(Options, Scope)
        ' Return Value
    End Function

    ''' <summary>
    ''' Add mailboxes directory entries for a domain.
    ''' Create an Directory entry and default email address line item for each mailbox name specified, 
    ''' and assign it to the specified domainName
    ''' </summary>
    ''' <param name="domainName">Domain to insert directory items for</param>
    ''' <param name="MailboxNames">Mailbox names to create directory items for</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddDirectoryEntries(domainName As String, MailboxNames As String(), Optional ByVal PostofficeName As String = "") As Long

        ' The result reflects only the AddDirectory call for the last mailbox; an empty
        ' MailboxNames array returns 0.
        AddDirectoryEntries = 0

        Using oDirectory As New CylaTia.Administration.Directory

            ' With no postoffice given, the owner is looked up from the domain. If that lookup
            ' returns Nothing, the branch below logs and returns 0.
            If String.IsNullOrEmpty(PostofficeName) Then
                PostofficeName = GetPostofficeFromDomainName(domainName, True)
            End If


            If Not String.IsNullOrEmpty(PostofficeName) Then

                For Each sMailbox As String In MailboxNames

                    With oDirectory

                        .Account = PostofficeName

                        .DirectoryEntryID = "[" & sMailbox & "]"
                        .DirectoryLocatorID = "VCF://" & oDirectory.Account & "/" & sMailbox & "/$VCFROOT/" & .DirectoryEntryID
                        .MailAddress = "[SMTP:" & sMailbox & "@" & domainName & "]"
                        .DisplayName = sMailbox
                        .EntryType = 0

                        AddDirectoryEntries = .AddDirectory

                        If AddDirectoryEntries = 1 Then
                            Log("Created Directory Entry " & oDirectory.MailAddress & " for Mailbox: " & sMailbox & " on Postoffice: " & PostofficeName)
                        Else
                            Log("Failed to create Directory Entry " & oDirectory.MailAddress & " for Mailbox: " & sMailbox & " on Postoffice: " & PostofficeName)
                        End If

                        ' Besides the AddDirectory call above, the entry is also written through
                        ' the shared StoreLibrary and Directory entry functions. With the flag set
                        ' to True, the working entry is cleared, the properties below are set on
                        ' it, and Directory_CreateEntry stores it as a new entry.
                        Dim UseBulkDirectoryInsert As Boolean = True

                        If UseBulkDirectoryInsert Then
                            StoreLibrary.DirectoryEntry_Clear()

                        Else
                            StoreLibrary.Directory_ClearFilter()
                            StoreLibrary.Directory_SetFilterProperty("POSTOFFICE", PostofficeName)


                            If Not String.IsNullOrEmpty(sMailbox) Then
                                StoreLibrary.Directory_SetFilterProperty("MAILBOX", sMailbox)
                            End If

                            StoreLibrary.Directory_SetFilterProperty("DIRECTORYID", .DirectoryEntryID)
                            StoreLibrary.Directory_GetEntry()
                        End If

                        ' The properties are set on the shared working entry, so they must come
                        ' after the clear above and before the create call. The plain and PR_
                        ' property names each receive the same encoded value.
                        CylaTia.Administration.Directory.VB_DirectoryEntry_SetProperty("", "POSTOFFICE", PostofficeName)
                        If Not String.IsNullOrEmpty(sMailbox) Then
                            CylaTia.Administration.Directory.VB_DirectoryEntry_SetProperty("", "MAILBOX", sMailbox)
                        End If
                        CylaTia.Administration.Directory.VB_DirectoryEntry_SetProperty("", "DIRECTORYID", .DirectoryEntryID)
                        CylaTia.Administration.Directory.VB_DirectoryEntry_SetProperty("", "DISPLAYNAME", PriraTo.TransferEncoding.EncodeMIMEHeader(sMailbox, "UTF-8", False, False))
                        CylaTia.Administration.Directory.VB_DirectoryEntry_SetProperty("", "PR_DISPLAY_NAME", PriraTo.TransferEncoding.EncodeMIMEHeader(sMailbox, "UTF-8", False, False))

                        CylaTia.Administration.Directory.VB_DirectoryEntry_SetProperty("", "EMAIL", PriraTo.TransferEncoding.EncodeMIMEHeader(oDirectory.MailAddress, "UTF-8", False, False))
                        CylaTia.Administration.Directory.VB_DirectoryEntry_SetProperty("", "PR_EMAIL_ADDRESS", PriraTo.TransferEncoding.EncodeMIMEHeader(oDirectory.MailAddress, "UTF-8", False, False))

                        If UseBulkDirectoryInsert Then
                            StoreLibrary.Directory_CreateEntry()
                        Else
                            StoreLibrary.DirectoryEntry_Commit()
                        End If

                    End With

                Next
            Else
                Log("Failed to create Directory Entry " & oDirectory.MailAddress & " on Postoffice: " & PostofficeName & ". Postoffice does not exist.")
                Return 0
            End If
        End Using
        Return AddDirectoryEntries

    End Function

    ''' <summary>
    ''' Strips the "[TYPE:" prefix and the closing bracket. For "[SMTP:a@b]", the prefix is 6
    ''' characters and the length is 10, so Substring(6, 3) gives "a@b". Text that lacks the prefix
    ''' for the requested type or the closing bracket returns an empty string.
    ''' </summary>
    Public Shared Function GetAddressMapAddress(ByRef sAddressMap As String, Optional ByVal sType As String = "SMTP") As String
        GetAddressMapAddress = ""
        Dim sMatch As String
        sMatch = "[" & sType & ":"
        If sAddressMap.StartsWith(sMatch) And sAddressMap.EndsWith("]") Then
            GetAddressMapAddress = sAddressMap.Substring(sMatch.Length, sAddressMap.Length - sMatch.Length - 1)
        End If
    End Function

    ' This will set the default AND reply address without touching the other properties
    Public Shared Sub SetReturnAddress(ByRef sPostoffice As String, ByRef sMailbox As String, ByRef sHost As String)

        ' Finds the first address map that delivers to the mailbox's SF destination. Its SMTP
        ' address is stored as the ReplyAddress option at option scope 2, keyed by
        ' "postoffice/mailbox". If no map is found, nothing is written.
        Using oSystemConfig As New Administration.SystemOption
            Using oMap As New Administration.AddressMap
                With oMap
                    .Host = sHost
                    .SetHost()
                    .Account = sPostoffice
                    .DestinationAddress = "[SF:" & sPostoffice & "/" & sMailbox & "]"
                    .Scope = ""
                    .SourceAddress = ""
                    .Status = -1

                End With

                If oMap.FindFirstAddressMap() = 1 Then
                    With oSystemConfig
                        .Host = sHost
                        .SetHost()
                        .Scope = 2
                        .Query = sPostoffice & "/" & sMailbox
                        .ValueName = "ReplyAddress"
                        .Value = GetAddressMapAddress(oMap.SourceAddress)
                        .SetOption()
                    End With
                End If

            End Using
        End Using

    End Sub

    ' This will set the default AND reply address without touching the other properties
    Public Shared Sub SetDefaultAndReturnAddress(ByRef sPostoffice As String, ByRef sMailbox As String, ByRef sHost As String)


        ' Walks every address map that delivers to the mailbox. The first one found is the
        ' fallback. An address at a domain equal to the postoffice name is preferred and ends the
        ' walk. The chosen address is written to both ReplyAddress and DefaultAddress. For
        ' example, with postoffice P1, mailbox sales, and maps "[SMTP:sales@D2]" then
        ' "[SMTP:sales@P1]", both options get "sales@P1".
        Using oSystemConfig As New Administration.SystemOption
            Using oMap As New Administration.AddressMap

                Dim sDefaultAddress As String = ""
                Dim sReplyAddress As String = ""

                With oMap
                    .Host = sHost
                    .SetHost()
                    .Account = sPostoffice
                    .DestinationAddress = "[SF:" & sPostoffice & "/" & sMailbox & "]"
                    .Scope = ""
                    .SourceAddress = ""
                    .Status = -1

                End With

                If oMap.FindFirstAddressMap() = 1 Then
                    sReplyAddress = oMap.SourceAddress

                    Do
                        If oMap.SourceAddress = "[SMTP:" & sMailbox & "@" & sPostoffice & "]" Then
                            sDefaultAddress = oMap.SourceAddress
                            Exit Do
                        End If

                        ' The filter fields are set again before each FindNextAddressMap call, the
                        ' same pattern the other enumerations in this class use.
                        With oMap
                            .Account = sPostoffice
                            .DestinationAddress = "[SF:" & sPostoffice & "/" & sMailbox & "]"
                            .SourceAddress = ""
                            .Scope = ""
                            .Status = -1

                        End With
                    Loop While oMap.FindNextAddressMap() = 1

                End If

                ' An empty reply address means no map was found, so no options are written.
                If sReplyAddress.Length > 0 Then

                    With oSystemConfig
                        .Host = sHost
                        .SetHost()
                        .Scope = 2
                        .Query = sPostoffice & "/" & sMailbox
                        .ValueName = "ReplyAddress"
                        If sDefaultAddress.Length > 0 Then
                            .Value = GetAddressMapAddress(sDefaultAddress)

                        Else
                            .Value = GetAddressMapAddress(sReplyAddress)
                        End If


                        .SetOption()

                        .ValueName = "DefaultAddress"
                        If sDefaultAddress.Length > 0 Then
                            .Value = GetAddressMapAddress(sDefaultAddress)

                        Else
                            .Value = GetAddressMapAddress(sReplyAddress)
                        End If

                        .SetOption()
                    End With

                End If


            End Using
        End Using


    End Sub


    ''' <summary>
    ''' Adds one SMTP address map per mailbox, each routed to "[SF:account/mailbox]". The account is
    ''' the postoffice, or the domain when no postoffice is given. Every name is attempted even
    ''' after a failure; failures are logged, and a single exception is thrown at the end.
    ''' CreateMailboxes does not catch it, so it ends that call.
    ''' </summary>
    Private Sub AddAddresses(domainName As String, MailboxNames As String(), _
                                     Optional PostofficeName As String = "", Optional bSetAsReplyAddress As Boolean = True)

        Dim iRet As Long = 1

        Using oMap As New Administration.AddressMap
            With oMap
                .Host = ""
                If String.IsNullOrEmpty(PostofficeName) Then
                    .Account = domainName ' Default to configuring for the domain
                Else
                    .Account = PostofficeName ' Should always point to the postoffice, as the provider is looking most specifically on lookup for this domain
                End If

                .Scope = ""
                .Status = 1

                For Each sMailbox As String In MailboxNames

                    ' For example, mailbox sales, postoffice P1 and domain D2 give the source
                    ' "[SMTP:sales@D2]" and the destination "[SF:P1/sales]".
                    .DestinationAddress = "[SF:" & .Account & "/" & sMailbox & "]"

                    ' Because we have pointed the lookup to the postoffice, the postoffice name must be explicit in the source address
                    .SourceAddress = "[SMTP:" & sMailbox & "@" & domainName & "]"

                    If .AddAddressMap() <> 1 Then
                        Log("Unable to create Address: " & .SourceAddress & " for Mailbox: " & sMailbox & " on Postoffice: " & .Account)
                        iRet = 0
                    Else
                        Log("Created Address: " & .SourceAddress & " for Mailbox: " & sMailbox & " on Postoffice: " & .Account)
                    End If
                Next

            End With
        End Using

        If iRet = 0 Then
            Throw New Exception("Could not add all address maps")
        End If

    End Sub

    ''' <summary>
    ''' Mind the argument order: the helper takes the mailbox first and the postoffice second.
    ''' </summary>
    Public Sub ApplyMailboxDefaults(ByVal Postoffice As String, ByVal Mailbox As String)
        ApplyDefaultMailboxSettings(Mailbox, Postoffice)
    End Sub

    ''' <summary>
    ''' The implicit values are UnModerated = 0 and Moderated = 1; CreateList casts them to Long as
    ''' the list type.
    ''' </summary>
    Enum MailListType
        UnModerated
        Moderated
    End Enum

    ''' <summary>
    ''' Adds a list with every annotation, prefix, suffix and message option switched off. It
    ''' returns True when AddList returns anything other than 0. Both addresses go through
    ''' FormatAsExternalSMTPAddress first. An LS mapping for the list address is then created
    ''' whether or not AddList succeeded.
    ''' </summary>
    Public Shared Function CreateList(ByVal PostofficeName As String, ByVal ListName As String, ByVal ListType As ProvisionCylaTia.MailListType, ByVal sExternalSMTPAddress As String, sModerator As String, ByVal sDescription As String, Optional ByVal ListStatus As Integer = 1, Optional ByVal sHost As String = "") As Boolean

        Using oList As New Administration.List
            With oList
                .Host = sHost
                .SetHost()
                .AccountName = PostofficeName
                .Description = sDescription
                .FooterAnnotation = ""
                .FooterAnnotationStatus = 0
                .HeaderAnnotation = ""
                .HeaderAnnotationStatus = 0
                .ListAddress = Administration.modLibrary.FormatAsExternalSMTPAddress(sExternalSMTPAddress, False)
                .ListName = ListName
                .ListStatus = ListStatus
                .ListType = CType(ListType, Long)
                .ModeratorAddress = Administration.modLibrary.FormatAsExternalSMTPAddress(sModerator, False)
                .ReplyToMode = 0
                .PostingMode = 0
                .Password = ""
                .HelpMessageFileStatus = 0
                .SubScriptionMode = 0
                .SubjectPrefix = ""
                .SubjectPrefixStatus = 0
                .SubjectSuffix = ""
                .SubjectSuffixStatus = 0
                .SubscriptionMode = 0
                .UnsubscribeMessageFile = ""
                .UnsubscribeMessageFileStatus = 0
                .FromAddressMode = 0
            End With

            CreateList = Not (oList.AddList = 0)

            Dim sSource As String
            sSource = "[LS:" & PostofficeName & "/" & oList.ListName & "]"
            DeleteMapping(sSource, oList.ListName)
            AddressMap.CreateMapping("LS", oList.ListAddress, PostofficeName, oList.ListName, "")

        End Using
    End Function

    ''' <summary>
    ''' Adds a group whose recipient address is "[SF:postoffice/group]" and, when an external
    ''' address is given, maps that address to the group. It returns True whenever nothing throws;
    ''' the AddGroup result is not checked.
    ''' </summary>
    Public Shared Function CreateGroup(ByVal PostofficeName As String, _
                                       ByVal GroupName As String, _
                                       ByVal GroupStatus As Integer, _
                                       Optional ByVal sExternalSMTPAddress As String = "", _
                                       Optional ByVal sHost As String = "") As Boolean


        Using oGroup As New Administration.Group
            With oGroup
                .Host = sHost
                .SetHost()
                .GroupFile = ""
                .GroupName = GroupName
                .GroupStatus = GroupStatus
                .Postoffice = PostofficeName
                .RecipientAddress = "[SF:" & PostofficeName & "/" & GroupName & "]"
            End With

            oGroup.Host = sHost
            oGroup.SetHost()
            ' This overwrites the GroupStatus argument, so the group is always added with status
            ' 1.
            oGroup.GroupStatus = 1


            oGroup.AddGroup()


            Dim sSource As String
            sSource = "[SF:" & PostofficeName & "/" & GroupName & "]"
            DeleteMapping(sSource, GroupName)

            If Not String.IsNullOrEmpty(sExternalSMTPAddress) Then
                ' A bare address is wrapped only when IsValidEmail accepts it; for example,
                ' "team@D1" becomes "[SMTP:team@D1]". An address that fails the check goes to
                ' CreateMapping unchanged.
                If Not sExternalSMTPAddress.StartsWith("[SMTP:") Then
                    If IsValidEmail(sExternalSMTPAddress) Then
                        sExternalSMTPAddress = "[SMTP:" & sExternalSMTPAddress & "]"
                    End If
                End If

                AddressMap.CreateMapping("SF", sExternalSMTPAddress, PostofficeName, oGroup.GroupName, "")
            End If

        End Using

        Return True

    End Function

    ''' <summary>
    ''' Returns False, boxed as Object, when RemoveGroup returns 0; mappings and files are then left
    ''' alone. Otherwise it removes the address maps delivering to the group and, on a local host,
    ''' deletes the group's files. It then returns True.
    ''' </summary>
    Shared Function DeleteGroup(ByVal sGroup As String, ByVal sPostoffice As String, Optional ByVal sHost As String = "") As Object

        DeleteGroup = True

        Using myGroup As New Administration.Group
            With myGroup
                .Host = sHost
                .SetHost()
                .GroupFile = ""
                .GroupName = sGroup
                .GroupStatus = -1 ' accept any status
                .Postoffice = sPostoffice
                .RecipientAddress = ""

                If .RemoveGroup() = 0 Then
                    Return False
                End If

                DeleteMapping("[SF:" & sPostoffice & "/" & sGroup & "]", sPostoffice, sHost)

                ' Not remote remove entries from list
                ' Remove any files associated with the group if available
                If Not IsRemote(sHost) Then
                    ' The pattern "group.*" matches files named after the group with any
                    ' extension, and only in the groups folder itself.
                    DeleteFiles(GetMailConfigDirectory(sHost) & "\postoffices\" & sPostoffice & "\groups", sGroup & ".*", IO.SearchOption.TopDirectoryOnly)
                End If

            End With
        End Using

    End Function

    ''' <summary>
    ''' Delegates to the shared utility; CreateMailboxes calls it when choosing each login's
    ''' password.
    ''' </summary>
    Public Function GetRandomPassword() As String
        Return Utilities.RandomPassword()
    End Function
    ''' <summary>
    ''' Create mailboxes on the supplied domain Name
    ''' </summary>
    ''' <param name="domainNames">Domain to create the mailbox on. </param>
    ''' <param name="MailboxNames">Mailbox to create. Seperate mulitiple entries with space</param>
    ''' <remarks></remarks>
    Public Sub CreateMailboxes(domainNames As String(), MailboxNames As String(), _
                               Optional ByVal Password As String = "", Optional ByVal Rights As String = "USER", _
                               Optional ByVal Limit As Long = -1, Optional ByVal PostofficeName As String = "", _
                               Optional CreateAddresses As Boolean = True, _
                               Optional CreateDirectoryEntries As Boolean = False)

        ' Resolves the two inputs first. With domains but no postoffice, the owner of the first
        ' domain is used. With a postoffice but no domains, all of its domains are used. With
        ' neither, or when no owner can be found, it logs and throws.
        If domainNames IsNot Nothing Then
            If String.IsNullOrEmpty(PostofficeName) Then
                PostofficeName = GetPostofficeFromDomainName(domainNames(0), True)
            End If

            If String.IsNullOrEmpty(PostofficeName) Then
                Log("Invalid Parameters. Unable to derive a valid postoffice name from either the suppled domain name or the specified postoffice name.")
                Throw New Exception("Invalid Parameters. Unable to derive a valid postoffice name from either the suppled domain name or the specified postoffice name.")
            End If
        Else
            If Not String.IsNullOrEmpty(PostofficeName) Then
                domainNames = GetAccountDomains(PostofficeName)
            Else
                Log("Invalid Parameters. domainNames and PostofficeName cannot both be empty")
                Throw New Exception("Invalid Parameters")
            End If
        End If

        ' Each mailbox goes through a fixed chain: login, then mailbox, then addresses and
        ' directory entry, then local folders and defaults, then the default and reply address. A
        ' failed login or mailbox is logged, that mailbox is skipped, and the loop moves on to the
        ' next name.
        If Not String.IsNullOrEmpty(PostofficeName) Then


            For Each sMailbox As String In MailboxNames

                Log("Create Login for Mailbox: " & sMailbox & " on Postoffice: " & PostofficeName)

                Using oLogin As New Administration.Login

                    With oLogin
                        .Account = PostofficeName
                        .Description = ""
                        .Host = ""
                        .LastAttempt = 0
                        .LastSuccessfulLogin = 0
                        .LoginAttempts = 0
                        ' The login user name is qualified with the postoffice, for example
                        ' sales@P1. An empty Password gives this login its own random password, so
                        ' logins created in one call do not share one.
                        .Password = IIf(String.IsNullOrEmpty(Password), GetRandomPassword(), Password)
                        .Rights = Rights
                        .UserName = sMailbox & "@" & PostofficeName
                        .Status = 1

                        If .AddLogin = 1 Then

                            Using oMailbox As New Administration.Mailbox

                                oMailbox.Host = _Host
                                oMailbox.Limit = Limit ' -1 means no limit
                                oMailbox.Postoffice = PostofficeName
                                oMailbox.RedirectAddress = ""
                                oMailbox.RedirectStatus = 0
                                oMailbox.MailboxName = sMailbox
                                oMailbox.Size = 0
                                oMailbox.Status = 1

                                If oMailbox.AddMailbox = 1 Then
                                    Log("Created Mailbox: " & oMailbox.MailboxName & " on Postoffice: " & PostofficeName)

                                    If CreateAddresses Then

                                        ' Create the address maps for the SMTP mailts assoictaed with this mailbox
                                        For Each sDomain As String In domainNames
                                            ' Split with no delimiter breaks on spaces, so a plain
                                            ' mailbox name becomes a one-element array; each
                                            ' domain gets its own address for the mailbox.
                                            AddAddresses(sDomain, Split(sMailbox), oMailbox.Postoffice, True)
                                        Next


                                        If domainNames.Length > 0 Then
                                            ' Create the GAL entry for the mailbox (on domainNames.0)
                                            If CreateDirectoryEntries Then

                                                ' The directory entry goes on the domain equal to
                                                ' the postoffice name when the list contains it,
                                                ' otherwise on the first domain. For example,
                                                ' domains {D2, P1} on postoffice P1 use P1, while
                                                ' {D2, D3} use D2.
                                                If Array.IndexOf(domainNames, oMailbox.Postoffice) >= 0 Then
                                                    AddDirectoryEntries(oMailbox.Postoffice, Split(sMailbox), oMailbox.Postoffice)
                                                Else
                                                    AddDirectoryEntries(domainNames(0), Split(sMailbox), oMailbox.Postoffice)
                                                End If

                                            End If
                                        End If


                                    End If


                                    ' Create the mailroot directories
                                    If Not IsRemote(_Host) Then
                                        ' The standard folders are created under
                                        ' mailroot\<postoffice>\mailroot\<mailbox> only on a local
                                        ' host. CreateDirectory does nothing for a folder that
                                        ' already exists.
                                        Dim strPathToMailbox As String = Administration.modConfig.GetMailRoot() & "\" & oMailbox.Postoffice & "\mailroot\" & sMailbox
                                        IO.Directory.CreateDirectory(strPathToMailbox & "\Inbox")
                                        IO.Directory.CreateDirectory(strPathToMailbox & "\Sent Items")
                                        IO.Directory.CreateDirectory(strPathToMailbox & "\Drafts")
                                        IO.Directory.CreateDirectory(strPathToMailbox & "\Deleted Items")
                                        IO.Directory.CreateDirectory(strPathToMailbox & "\Junk E-mail")



                                        ApplyMailboxDefaults(oMailbox.Postoffice, sMailbox)
                                    End If

                                    ' Runs for local and remote hosts, after the addresses are
                                    ' created, so the maps it searches already exist.
                                    SetDefaultAndReturnAddress(oMailbox.Postoffice, sMailbox, _Host)


                                Else
                                    Log("Creation of Mailbox " & sMailbox & " on Postoffice " & oMailbox.Postoffice & " failed")

                                End If
                            End Using
                        Else
                            Log("Creation of Login " & sMailbox & " on Postoffice " & PostofficeName & " failed")

                        End If

                    End With
                End Using
            Next
        Else
            Log("Postoffice does not exist")
            Throw New Exception("Invalid Parameters. Postoffice does not exist.")
        End If

    End Sub

    ''' <summary>
    ''' Finds the postoffice that owns a domain. When no domain record matches and the flag is set,
    ''' a postoffice named exactly like the domain counts as the owner. Otherwise the result is
    ''' Nothing.
    ''' </summary>
    Public Function GetPostofficeFromDomainName(DomainName As String, Optional UseDomainNameAsDefault As Boolean = True)
        Using oDomain As New Administration.Domain

            With oDomain
                ' Every field except DomainName is blanked or set to -1, so the search matches on
                ' the domain alone.
                .AccountName = ""
                .AliasMode = -1
                .AliasName = ""
                .DomainName = DomainName
                .DomainRedirectionHosts = ""
                .DomainRedirectionStatus = -1
                .Host = ""
                .PollForMessages = -1
                .PollInterval = -1
                .RetainMode = -1
                .Status = -1
                .UpStreamHost = ""

                If .FindFirstDomain = 1 Then
                    Return .AccountName
                Else
                    If UseDomainNameAsDefault Then
                        If Administration.Postoffice.PostofficeExists(DomainName) = True Then
                            Return DomainName ' Best case/common scenario 
                        Else
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If
                End If

            End With
        End Using
    End Function
    ''' <summary>
    ''' Creates, on the local machine, the postoffice's config folders (postoffices\&lt;name&gt; and
    ''' its groups folder) and its mail root folders (&lt;name&gt;, mailroot, pubroot), each only if
    ''' missing. It then copies the default settings templates in.
    ''' </summary>
    Public Shared Sub CreatePostofficeDirectoryStructure(ByVal sPostoffice As String)
        If Not IO.Directory.Exists(Administration.modConfig.GetMailConfigDirectory("") & "\postoffices") Then
            IO.Directory.CreateDirectory(Administration.modConfig.GetMailConfigDirectory("") & "\postoffices")
        End If

        If Not IO.Directory.Exists(Administration.modConfig.GetMailConfigDirectory("") & "\postoffices\" & sPostoffice) Then
            IO.Directory.CreateDirectory(Administration.modConfig.GetMailConfigDirectory("") & "\postoffices\" & sPostoffice)
        End If


        If Not IO.Directory.Exists(Administration.modConfig.GetMailConfigDirectory("") & "\postoffices\" & sPostoffice & "\groups") Then
            IO.Directory.CreateDirectory(Administration.modConfig.GetMailConfigDirectory("") & "\postoffices\" & sPostoffice & "\groups")

        End If

        If Not IO.Directory.Exists(Administration.modConfig.GetMailRoot() & "\" & sPostoffice) Then
            IO.Directory.CreateDirectory(Administration.modConfig.GetMailRoot() & "\" & sPostoffice)
        End If

        If Not IO.Directory.Exists(GetMailRoot() & "\" & sPostoffice & "\mailroot") Then
            IO.Directory.CreateDirectory(GetMailRoot() & "\" & sPostoffice & "\mailroot")
        End If

        If Not IO.Directory.Exists(GetMailRoot() & "\" & sPostoffice & "\pubroot") Then
            IO.Directory.CreateDirectory(GetMailRoot() & "\" & sPostoffice & "\pubroot")
        End If


        ApplyPostofficeDefaults(sPostoffice)

    End Sub

    ''' <summary>
    ''' Copies the shared postoffice.sys and mailbox.sys templates, when present, into the
    ''' postoffice's config folder. Copy is called with overwrite False, so an existing
    ''' per-postoffice file raises IOException. That exception is swallowed, and the existing file
    ''' is left as it was.
    ''' </summary>
    Public Shared Sub ApplyPostofficeDefaults(ByVal sPostoffice As String)
        If IO.File.Exists(GetMailConfigDirectory("") & "\postoffices\postoffice.sys") Then
            Try
                IO.File.Copy(GetMailConfigDirectory("") & "\postoffices\postoffice.sys", _
                            GetMailConfigDirectory("") & "\postoffices\" & _
                                        sPostoffice & "\postoffice.sys", False)
            Catch ex As IO.IOException
                ' Assume NO action for un-replacable file
            End Try

        End If

        If IO.File.Exists(GetMailConfigDirectory("") & "\postoffices\mailbox.sys") Then
            Try
                IO.File.Copy(GetMailConfigDirectory("") & "\postoffices\mailbox.sys", _
                             GetMailConfigDirectory("") & "\postoffices\" & _
                                        sPostoffice & "\mailbox.sys", False)
            Catch ex As IO.IOException
                ' Assume NO action for un-replacable file
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Performs a case-insensitive substring match, not an equality test: looking for "Postmaster"
    ''' also matches "postmaster" and "PostmasterBackup". CreateDomains uses it to decide whether to
    ''' add a separate Postmaster mailbox.
    ''' </summary>
    Public Function ArrayContainsItem(ByRef arrItems As String(), sValue As String) As Boolean
        For Each item In arrItems
            If item.IndexOf(sValue, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If

        Next
        Return False
    End Function

    ''' <summary>
    ''' Adds one active domain to an existing postoffice on the local host, with alias, redirection
    ''' and polling switched off. It returns the AddDomain result, which the rest of this class
    ''' treats as success when it is 1.
    ''' </summary>
    Public Shared Function CreateDomain(ByVal Postoffice As String, ByVal Domain As String) As Integer
        Using oDomain As New Administration.Domain

            With oDomain
                .AccountName = Postoffice
                .AliasMode = 0
                .AliasName = "" ' Only necessary for alias and SMTPList
                .DomainName = Domain
                .DomainRedirectionHosts = ""
                .DomainRedirectionStatus = 0
                .Host = ""
                .PollForMessages = 0
                .PollInterval = 0
                .RetainMode = 0
                .Status = 1
                .UpStreamHost = ""

                Return .AddDomain
            End With

        End Using
    End Function

    ''' <summary>
    ''' For each domain, adds a postoffice (named PostofficeName, or the domain itself when none is
    ''' given), builds its folders, adds the domain, then adds the mailboxes. A postoffice that
    ''' cannot be added is logged and skipped, and the remaining domains are still processed.
    ''' Afterwards, one exception reports that at least one was skipped.
    ''' </summary>
    Public Sub CreateDomains(domainNames As String(), AdminMailboxNames As String(), UserMailboxNames As String(), _
                             Optional ByVal AdminPassword As String = "", Optional ByVal UserPassword As String = "", _
                             Optional ByVal PostofficeName As String = "", Optional ByVal CreateDirectoryEntries As Boolean = False)


        Dim iRet As Long = 1

        For Each domainName In domainNames


            ' Create the postoffice, mailbox etc
            Using oPostoffice As New Administration.Postoffice

                If String.IsNullOrEmpty(PostofficeName) Then
                    oPostoffice.Account = domainName
                Else
                    oPostoffice.Account = PostofficeName
                End If

                oPostoffice.Host = ""
                oPostoffice.Name = oPostoffice.Account
                oPostoffice.Status = 1

                ' The domain and mailboxes are created only when the postoffice was newly added.
                ' If AddDomain fails, no mailboxes are created for that domain and nothing is
                ' logged.
                If oPostoffice.AddPostoffice = 1 Then
                    Log("Created Postoffice: " & oPostoffice.Name)

                    CreatePostofficeDirectoryStructure(oPostoffice.Name)

                    ' Create the domain
                    ' Add the initial user and domain
                    Using oDomain As New Administration.Domain

                        With oDomain
                            .AccountName = oPostoffice.Account
                            .AliasMode = 0
                            .AliasName = "" ' Only necessary for alias and SMTPList
                            .DomainName = domainName
                            .DomainRedirectionHosts = ""
                            .DomainRedirectionStatus = 0
                            .Host = ""
                            .PollForMessages = 0
                            .PollInterval = 0
                            .RetainMode = 0
                            .Status = 1
                            .UpStreamHost = ""

                            ' Create the domain
                            If .AddDomain() = 1 Then
                                Log("Created Domain: " & .DomainName & " on Postoffice: " & oPostoffice.Name)

                                ' Create the admin and user mailboxes

                                If AdminMailboxNames Is Nothing Then
                                    ' Every new postoffice gets a Postmaster admin. With no admin
                                    ' list, Postmaster is the only admin. With a list that has no
                                    ' entry containing "postmaster", Postmaster is added first
                                    ' without a directory entry, then the list is created. A list
                                    ' entry such as "postmaster" is created from the list itself.
                                    CreateMailboxes(Split(domainName), Split("Postmaster"), AdminPassword, "ADMIN", _MailboxQuota, oPostoffice.Account, True, CreateDirectoryEntries)
                                Else
                                    If Not ArrayContainsItem(AdminMailboxNames, "Postmaster") Then
                                        ' We always want a postmaster account regardless
                                        CreateMailboxes(Split(domainName), Split("Postmaster"), AdminPassword, "ADMIN", _MailboxQuota, oPostoffice.Account, True, False)

                                    End If

                                    CreateMailboxes(Split(domainName), AdminMailboxNames, AdminPassword, "ADMIN", _MailboxQuota, oPostoffice.Account, True, CreateDirectoryEntries)

                                End If

                                ' Create the users
                                If Not UserMailboxNames Is Nothing Then
                                    ' User mailboxes get USER rights and UserPassword. All
                                    ' mailboxes created here use the quota field and get SMTP
                                    ' addresses.
                                    CreateMailboxes(Split(domainName), UserMailboxNames, UserPassword, "USER", _MailboxQuota, oPostoffice.Account, True, CreateDirectoryEntries)
                                End If

                            End If
                        End With
                    End Using
                Else
                    Log("Unable to create Postoffice: " & oPostoffice.Name & ". The postoffice may already exist.")
                    iRet = 0
                End If
            End Using
        Next

        If iRet = 0 Then
            Throw New Exception("One or more postoffices were not provisioned because they already existed")
        End If

    End Sub

    ''' <summary>
    ''' Returns fixed answers: this provider is never listed as visible and is always mandatory.
    ''' </summary>
    Public Overrides Function IsVisible() As Boolean
        Return False
    End Function

    Public Overrides Function IsMandatory() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Removes one member address from a group. sMailbox is set as the group member's mailbox
    ''' field, and the callers in this class pass the group name there. The result is ignored and
    ''' any exception is swallowed, so group cleanup continues past a single failure.
    ''' </summary>
    Shared Sub DeleteGroupMember(ByVal sAddress As String, _
                                 ByVal sMailbox As String, _
                                 ByVal sPostoffice As String)

        Try

            Using oGroupMember As New Administration.GroupMember

                Dim l As Long

                With oGroupMember
                    .Address = sAddress
                    .Mailbox = sMailbox
                    .Postoffice = sPostoffice

                    l = .RemoveGroupMember
                End With

            End Using

        Catch ex As Exception
        End Try


    End Sub


    ''' <summary>
    ''' Returns False without further work when RemoveList returns 0. After a removal, it drops the
    ''' list's LS address map. When no host is given, it also deletes the list's files and its
    ''' header and footer annotation files from the local config folder.
    ''' </summary>
    Public Shared Function DeleteList(ByVal sList As String, _
                                      ByVal sPostoffice As String, _
                                      Optional ByVal sHost As String = "") As Boolean

        Using oList As New Administration.List

            Dim i As Integer

            With oList
                .Host = sHost
                .SetHost()
                .AccountName = sPostoffice
                .Description = ""
                .FooterAnnotation = ""
                .FooterAnnotationStatus = -1
                .HeaderAnnotation = ""
                .HeaderAnnotationStatus = -1
                .ListAddress = ""
                .ListName = sList
                .ListStatus = -1
                .ListType = -1
                .ModeratorAddress = ""

                i = .RemoveList

                ' Try to remove the mailmap
                If i = 0 Then ' 0 Means failure - assume cannot find the list to remove
                    Return False ' thus should stop processing
                End If

                DeleteMapping("[LS:" & sPostoffice & "/" & sList & "]", sPostoffice, sHost)


                ' For all lists created in a 4.4 upgrade, these will not be needed
                ' for fixing potential problems with replication.
                If String.IsNullOrEmpty(sHost) Then
                    ' Get mail config directory for current server
                    DeleteFiles(GetMailConfigDirectory(sHost) & "\postoffices\" & sPostoffice & "\lists", _
                           oList.ListName & ".*", IO.SearchOption.TopDirectoryOnly)
                    DeleteFiles(GetMailConfigDirectory(sHost) & "\postoffices\" & sPostoffice & "\annotations", _
                           oList.ListName & "-HEADER.*", IO.SearchOption.TopDirectoryOnly)
                    DeleteFiles(GetMailConfigDirectory(sHost) & "\postoffices\" & sPostoffice & "\annotations", _
                           oList.ListName & "-FOOTER.*", IO.SearchOption.TopDirectoryOnly)
                End If

            End With

            Return True

        End Using

    End Function

    ''' <summary>
    ''' For every address map that delivers to the mailbox, removes that source address from every
    ''' list of the postoffice. The filter is reset before each FindNextAddressMap, and the search
    ''' is closed at the end even when nothing was found.
    ''' </summary>
    Public Shared Sub DeleteMappingsFromLists(ByVal sPostoffice As String, _
                                              ByVal sMailbox As String)

        Using oMap As New Administration.AddressMap
            With oMap
                .Account = sPostoffice
                .DestinationAddress = "[SF:" & sPostoffice & "/" & sMailbox & "]"
                .Scope = ""
                .SourceAddress = ""
                .Status = -1

                If .FindFirstAddressMap() = 1 Then
                    Do
                        RemoveAddressFromLists(sPostoffice, .SourceAddress)

                        .Account = sPostoffice
                        .DestinationAddress = "[SF:" & sPostoffice & "/" & sMailbox & "]"
                        .Scope = ""
                        .SourceAddress = ""
                        .Status = -1

                    Loop While .FindNextAddressMap() = 1

                End If

                .FindClose()

            End With
        End Using

    End Sub

    ''' <summary>
    ''' Removes one address from one list, matching any member type and status. Failures are
    ''' swallowed, so RemoveAddressFromLists can move on to the next list.
    ''' </summary>
    Public Shared Sub ListMemberDelete(ByVal sAddress As String, ByVal sList As String, ByVal sPostoffice As String)

        Try

            Using oListMember As New Administration.ListMember
                Dim l As Long

                With oListMember
                    .AccountName = sPostoffice
                    .Address = sAddress
                    .ListMemberType = -1
                    .ListName = sList
                    .Status = -1

                    l = .RemoveListMember

                End With

            End Using

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Enumerates every list of the postoffice and asks ListMemberDelete to remove the address from
    ''' each. The filter is reset before each FindNextList, and any exception ends the walk
    ''' silently.
    ''' </summary>
    Public Shared Sub RemoveAddressFromLists(ByVal sPostoffice As String, ByVal sAddress As String)
        Try
            Using oList As New Administration.List

                With oList
                    .AccountName = sPostoffice
                    .Description = ""
                    .FooterAnnotation = ""
                    .FooterAnnotationStatus = -1
                    .HeaderAnnotation = ""
                    .HeaderAnnotationStatus = -1
                    .ListAddress = ""
                    .ListName = ""
                    .ListStatus = -1
                    .ListType = -1
                    .ModeratorAddress = ""

                    If oList.FindFirstList = 1 Then
                        Do
                            With oList
                                ListMemberDelete(sAddress, .ListName, sPostoffice)

                                .AccountName = sPostoffice
                                .Description = ""
                                .FooterAnnotation = ""
                                .FooterAnnotationStatus = -1
                                .HeaderAnnotation = ""
                                .HeaderAnnotationStatus = -1
                                .ListAddress = ""
                                .ListName = ""
                                .ListStatus = -1
                                .ListType = -1
                                .ModeratorAddress = ""

                            End With

                        Loop While oList.FindNextList = 1
                    End If

                    oList.FindClose()

                End With

            End Using
        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Does the same walk as DeleteMappingsFromLists, but removes each address the mailbox receives
    ''' mail on from every group of the postoffice.
    ''' </summary>
    Public Shared Sub DeleteMappingsFromGroups(ByVal sPostoffice As String, ByVal sMailbox As String)

        Using oMap As New Administration.AddressMap
            With oMap
                .Account = sPostoffice
                .DestinationAddress = "[SF:" & sPostoffice & "/" & sMailbox & "]"
                .Scope = ""
                .SourceAddress = ""
                .Status = -1

                If .FindFirstAddressMap() = 1 Then
                    Do

                        RemoveMemberFromGroups(sPostoffice, .SourceAddress)

                        .Account = sPostoffice
                        .DestinationAddress = "[SF:" & sPostoffice & "/" & sMailbox & "]"
                        .Scope = ""
                        .SourceAddress = ""
                        .Status = -1


                    Loop While .FindNextAddressMap() = 1

                End If

                .FindClose()

            End With
        End Using

    End Sub

    ''' <summary>
    ''' Enumerates every group of the postoffice and removes the address from each through
    ''' DeleteGroupMember, which swallows its own errors. The search is closed afterwards, and other
    ''' exceptions are swallowed here.
    ''' </summary>
    Public Shared Sub RemoveMemberFromGroups(ByVal sPostoffice As String, ByVal sAddress As String)

        Try
            Using oGroup As New Administration.Group
                With oGroup
                    .GroupFile = ""
                    .GroupName = ""
                    .Postoffice = sPostoffice
                    .RecipientAddress = ""
                    .GroupStatus = -1

                    If oGroup.FindFirstGroup() = 1 Then
                        Do
                            With oGroup

                                DeleteGroupMember(sAddress, .GroupName, sPostoffice)

                                .GroupFile = ""
                                .GroupName = ""
                                .Postoffice = sPostoffice
                                .RecipientAddress = ""
                                .GroupStatus = -1

                            End With

                        Loop While oGroup.FindNextGroup() = 1
                    End If

                    oGroup.FindClose()

                End With
            End Using
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Removes a mailbox and what refers to it, returning a status code. It returns 1 for success;
    ''' 2 when the login or account is empty, or no login name can be formed; 4 when the mailbox
    ''' name is empty; and 6 when the mailbox record cannot be removed. If RemoveLogin does not
    ''' return 1, the other steps are skipped and the starting value 1 is returned.
    ''' </summary>
    Public Shared Function RemoveMailbox(ByVal sMailboxLogin As String, ByVal sAccount As String) As Long

        Dim iRet As Long = 1
        Dim iMapRet As Long = 0

        ' Ensure the mailbox details are all present
        If String.IsNullOrEmpty(sMailboxLogin) Then
            iRet = 2
            Return iRet
        End If

        If String.IsNullOrEmpty(sAccount) Then
            iRet = 2
            Return iRet
        End If

        Dim sMailboxName As String

        Using oLogin As New CylaTia.Administration.Login
            ' The mailbox name derived from the login ID is used in every later step. The login
            ' itself is matched by that name qualified with the account.
            sMailboxName = CylaTia.Administration.Mailbox.GetMailboxNameFromLoginID(sMailboxLogin)

            With oLogin
                .Account = sAccount
                .LastAttempt = -1
                .LastSuccessfulLogin = -1
                .LoginAttempts = -1
                .Password = ""
                .Rights = ""
                .Status = -1
                .UserName = CylaTia.Administration.Mailbox.FullyQualifiedLoginID(sMailboxName, sAccount)

                If Len(.UserName) <= 0 Then
                    iRet = 2
                    RemoveMailbox = iRet
                    Exit Function
                End If


                ' The login is removed first. Lists, groups, the mailbox record, the search index,
                ' the address maps and the directory entry are handled only after that succeeds.
                If .RemoveLogin() = 1 Then
                    If Len(sAccount) = 0 Then
                        iRet = 3
                        RemoveMailbox = iRet
                        Exit Function
                    End If

                    ' Remove any Lists
                    DeleteMappingsFromLists(sAccount, sMailboxName)


                    ''''' Remove any groups
                    DeleteMappingsFromGroups(sAccount, sMailboxName)

                    ' Besides its SMTP addresses, the mailbox's own "[SF:account/mailbox]" address
                    ' is removed from every group of the account.
                    Using oGroup As New CylaTia.Administration.Group
                        With oGroup
                            .GroupFile = ""
                            .GroupName = ""
                            .Postoffice = sAccount
                            .RecipientAddress = ""
                            .GroupStatus = -1

                            If .FindFirstGroup() = 1 Then
                                Do
                                    DeleteGroupMember("[SF:" & sAccount & "/" & sMailboxName & "]", .GroupName, sAccount)

                                    .GroupFile = ""
                                    .GroupName = ""
                                    .Postoffice = sAccount
                                    .RecipientAddress = ""
                                    .GroupStatus = -1

                                Loop While .FindNextGroup() = 1
                            End If

                            .FindClose()
                        End With
                    End Using

                    Using oMailbox As New CylaTia.Administration.Mailbox

                        With oMailbox

                            .Postoffice = sAccount
                            .MailboxName = sMailboxName
                            .RedirectAddress = ""
                            .RedirectStatus = -1
                            .Size = -1
                            .Limit = -1
                            .Status = -1

                            If .RemoveMailbox() = 1 Then

                                If Len(sAccount) = 0 Then
                                    iRet = 3
                                    RemoveMailbox = iRet
                                    Exit Function
                                End If

                                ' Remove all of the indexed emails for a given mailbox
                                MailboxSearch.DeleteSearchIndex(sAccount, sMailboxName)

                                ' Removes every map delivering to the mailbox, including any
                                ' already handled by the list and group steps. The result is kept
                                ' in iMapRet but does not affect the returned code.
                                Using oAddressMap As New Administration.AddressMap

                                    ' May have already removed some maps above from lists etc but that is fine. We want to delete ALL maps for this mailbox
                                    With oAddressMap
                                        .Account = sAccount
                                        .DestinationAddress = "[SF:" & sAccount & "/" & sMailboxName & "]"
                                        .SourceAddress = ""
                                        .Scope = ""

                                        If Len(sMailboxName) <= 0 Then
                                            iRet = 4
                                            RemoveMailbox = iRet
                                            Exit Function
                                        End If

                                        ' Delete all addressmaps which have this mailbox as their destination
                                        ' Need to remove all of the corresponding server records for any address maps
                                        iMapRet = .RemoveAddressMap(False)

                                    End With

                                End Using

                                Dim iDeleteEntry As Integer = 0

                                ' The directory entry is looked up with the shared filter
                                ' functions by postoffice, mailbox and "[mailbox]" ID. When that
                                ' lookup does not return 1, the entry is opened by the mailbox's
                                ' locator instead. Directory_DeleteEntry runs only when one of the
                                ' two worked.
                                Using oDirEntry As New Administration.Directory

                                    Dim m_sDirectoryID As String = "" ' Clears the directory ID on load

                                    m_sDirectoryID = "[" & sMailboxName & "]"

                                    ' Set the filter to be the Mailbox
                                    iMapRet = Administration.Directory.Directory_ClearFilter()

                                    iMapRet = Administration.Directory.Directory_SetFilterProperty("POSTOFFICE", sAccount)
                                    iMapRet = Administration.Directory.Directory_SetFilterProperty("MAILBOX", sMailboxName)
                                    iMapRet = Administration.Directory.Directory_SetFilterProperty("DIRECTORYID", m_sDirectoryID)


                                    ' Get the record
                                    Dim entryType As Integer = Administration.Directory.Directory_GetEntry()

                                    If entryType <> 1 Then

                                        Dim sDLI As String = Administration.Mailbox.GetMailboxDLI(sAccount, sMailboxName)

                                        Dim iOpenRet As Integer = Administration.Directory.Directory_OpenEntry(sDLI, "")

                                        ' No point in trying to remove an entry that cannot be opened
                                        If iOpenRet = 1 Then
                                            iDeleteEntry = 1
                                        End If
                                    Else
                                        iDeleteEntry = 1
                                    End If
                                End Using

                                If iDeleteEntry = 1 Then
                                    Administration.Directory.Directory_DeleteEntry()
                                End If

                                ' Success is reported once the mailbox record is removed, whatever
                                ' the map and directory results were.
                                iRet = 1

                            Else

                                iRet = 6
                            End If

                        End With
                    End Using
                End If

            End With
        End Using

        RemoveMailbox = iRet

    End Function

End Class
End Namespace
