' Plans and applies the web-server and DNS setup that lets one domain serve ActiveSync and
' AutoDiscover, then runs the changes on a BackgroundWorker thread. A caller first sets
' DomainName, the selected site ids, the certificate store and hash pairs, and the Required and
' Create flags. It can set these directly or through the SelectProtocolsSite helpers and the
' site-listing queries. It may then call GetConfigurationSummary to preview the plan, and finally
' starts the worker so that OnDoWork carries it out. Each web-server step opens its own manager
' from a lazily created factory, disposes it afterwards, and commits only when the selected site
' id is found. Progress goes out as ReportProgress messages, including the field-by-field details
' of any DNS record that is not created automatically.
Imports CylaTia.Administration.Web.Servers
Imports System.Text.RegularExpressions

''' <summary>
''' RunWorkerAsync runs the OnDoWork override below on a thread-pool thread. That override reads the
''' settings properties of this class without any locking.
''' </summary>
Public Class ActiveSyncConfiguration
    Inherits System.ComponentModel.BackgroundWorker

    Private _DomainName As String
    Public Property DomainName() As String
        Get
            Return _DomainName
        End Get
        Set(ByVal value As String)
            ' Clearing the cached zone answer makes CanManageSelectedZone check again for the new
            ' domain. The cached DNS connection result and the cached custom configuration are not
            ' cleared here.
            _DomainName = value
            _CanManageSelectedZone = Nothing
        End Set
    End Property

    ''' <summary>
    ''' ConfigureActiveSync and ConfigureAutoDiscover both start True, so both halves of the summary
    ''' and of OnDoWork run unless a caller turns one off.
    ''' </summary>
    Private _ConfigureActiveSync As Boolean = True
    Public Property ConfigureActiveSync() As Boolean
        Get
            Return _ConfigureActiveSync
        End Get
        Set(ByVal value As Boolean)
            _ConfigureActiveSync = value
        End Set
    End Property

    Private _ConfigureAutoDiscover As Boolean = True
    Public Property ConfigureAutoDiscover() As Boolean
        Get
            Return _ConfigureAutoDiscover
        End Get
        Set(ByVal value As Boolean)
            _ConfigureAutoDiscover = value
        End Set
    End Property

    Private _AutoDiscoverDeploymentMode As AutoDiscoverDeploymentMode = AutoDiscoverDeploymentMode.NotSelected
    Public Property AutoDiscoverDeploymentMode() As AutoDiscoverDeploymentMode
        Get
            Return _AutoDiscoverDeploymentMode
        End Get
        Set(ByVal value As AutoDiscoverDeploymentMode)
            _AutoDiscoverDeploymentMode = value
        End Set
    End Property

    Private _ServerManagerFactory As IWebServerManagerFactory = Nothing
    Public ReadOnly Property ServerManagerFactory() As IWebServerManagerFactory
        Get

            ' The factory is created on first use and then reused. Every InstantiateManager call
            ' in this class goes through this one instance, and each of those calls gets a fresh
            ' manager that is disposed by its Using block.
            If _ServerManagerFactory Is Nothing Then
                _ServerManagerFactory = WebServerManagement.GetManagerFactory()
            End If

            Return _ServerManagerFactory

        End Get
    End Property

    Private _DnsManager As CylaTia.Platform.DNSManagement
    Public ReadOnly Property DnsManager() As CylaTia.Platform.DNSManagement
        Get
            ' The DNS manager is created lazily. CanMangeDns connects this same instance, and the
            ' Configure record calls in OnDoWork then use it.
            If _DnsManager Is Nothing Then
                _DnsManager = New CylaTia.Platform.DNSManagement
            End If
            Return _DnsManager
        End Get
    End Property

    Private _CanManageDns As Boolean?
    ''' <summary>
    ''' Indicates whether or not the DNS can be managed
    ''' </summary>
    Public ReadOnly Property CanMangeDns() As Boolean
        Get
            ' The connection is attempted only on the first read, with an empty string argument.
            ' After that, the cached IsConnected result is returned without reconnecting, even if
            ' the DNS server later becomes reachable or stops being reachable.
            If Not _CanManageDns.HasValue Then
                Me.DnsManager.Connect("")
                _CanManageDns = Me.DnsManager.IsConnected
            End If

            Return _CanManageDns
        End Get
    End Property

    Private _CanManageSelectedZone As Boolean?
    ''' <summary>
    ''' Indicates whether or not the selected DNS zone can be managed
    ''' </summary>
    Public ReadOnly Property CanManageSelectedZone() As Boolean
        Get
            ' AndAlso stops after a failed connection, so IsLocalZone is never asked when DNS
            ' cannot be managed. The result stays cached until DomainName is set again.
            If Not _CanManageSelectedZone.HasValue Then
                _CanManageSelectedZone = (Me.CanMangeDns AndAlso Me.CanMangeDnsZone(Me.DomainName))
            End If

            Return _CanManageSelectedZone
        End Get
    End Property

    Public Function CanMangeDnsZone(ByVal DomainName As String) As Boolean
        ' The call returns False when the DNS connection failed or when the named zone is not
        ' local. IsLocalZone runs only after a successful connection because OrElse
        ' short-circuits.
        If Not Me.CanMangeDns OrElse Not Me.DnsManager.IsLocalZone(DomainName) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Each binding host is compared with the whole name "autodiscover." plus DomainName. For
    ''' DomainName "example.com", a binding host of "autodiscover.example.com" matches, while
    ''' "mail.example.com" or a blank host does not. When DomainName is empty, the method returns
    ''' False without scanning the sites.
    ''' </summary>
    Public Function IsDomainAlreadyConfiguredForAutoDiscover(ByVal ServerManager As IWebServerManager) As Boolean
        Dim result As Boolean = False

        If Not String.IsNullOrEmpty(Me.DomainName) Then

            For Each WebSite As IWebSite In ServerManager.Sites.Values
                For Each B As IBinding In WebSite.Bindings
                    If B.Host = String.Format("autodiscover.{0}", Me.DomainName) Then
                        result = True
                        Exit For
                    End If
                Next

                ' Exit For in the binding loop leaves only that inner loop, so this check of the
                ' flag is what ends the scan of the remaining sites after the first match.
                If result Then
                    Exit For
                End If
            Next

        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns a dictionary (indexed by domain names present as (for example) host names in autodiscover host names)
    ''' of domains which already have AutoDiscover configured
    ''' </summary>
    Public Function GetDomainsAlreadyConfiguredForAutoDiscover() As Dictionary(Of String, String)
        ' The dictionary is used as a set: each key and its value are the same domain text.
        Dim Result As New Dictionary(Of String, String)

        Using ServerManager As IWebServerManager = Me.ServerManagerFactory.InstantiateManager()
            For Each CurrentSite As IWebSite In ServerManager.Sites.Values
                For Each B As IBinding In CurrentSite.Bindings
                    ' The pattern takes everything after the first "autodiscover." in the host. A
                    ' host of "autodiscover.example.com" yields "example.com". The pattern is
                    ' case-sensitive because no RegexOptions are passed, so a host of
                    ' "AutoDiscover.example.com" is not picked up.
                    Dim M As Match = Regex.Match(B.Host, "^autodiscover\.(.+)$")

                    If M.Success Then
                        Dim AssociatedDomain As String = M.Groups(1).Value

                        ' Several sites or bindings can carry the same autodiscover host. This
                        ' guard stops Dictionary.Add from throwing on the second one.
                        If Not Result.ContainsKey(AssociatedDomain) Then
                            Result.Add(AssociatedDomain, AssociatedDomain)
                        End If
                    End If
                Next
            Next
        End Using

        Return Result
    End Function

    ''' <summary>
    ''' Indicates whether autodiscover has already been configured for the currently selected domain
    ''' </summary>
    Public Function IsDomainAlreadyConfiguredForAutoDiscover() As Boolean
        Dim result As Boolean = False

        ' When DomainName is empty, no server manager is opened at all and the method returns
        ' False.
        If Not String.IsNullOrEmpty(Me.DomainName) Then

            Using ServerManager As IWebServerManager = Me.ServerManagerFactory.InstantiateManager()
                result = IsDomainAlreadyConfiguredForAutoDiscover(ServerManager)
            End Using

        End If

        Return result
    End Function

    ''' <summary>
    ''' Indicates whether ActiveSync has already been configured for a specified domain
    ''' </summary>
    Public Shared Function IsDomainAlreadyConfiguredForActiveSync(ByVal DomainName As String) As Boolean
        ' The answer comes from the stored custom AutoDiscover configuration, not from the web
        ' server bindings.
        Return CylaTia.Installation.AutodiscoverCustomisation.AutodiscoverCustomConfiguration.ActiveSyncCustomConfigurationExists(DomainName)
    End Function

    ''' <summary>
    ''' Indicates whether ActiveSync has already been configured for the currently selected domain
    ''' </summary>
    Public Function IsDomainAlreadyConfiguredForActiveSync() As Boolean
        Return IsDomainAlreadyConfiguredForActiveSync(Me.DomainName)
    End Function

    ''' <summary>
    ''' A site is included when at least one of its bindings is https and binds to all available IP
    ''' addresses. Exit For after the first such binding keeps each site in the list at most once.
    ''' </summary>
    Public Function GetSitesWithSslBindingOnAllInterfaces(ByVal ServerManager As IWebServerManager) As List(Of IWebSite)
        Dim result As New List(Of IWebSite)

        For Each WebSite As IWebSite In ServerManager.Sites.Values
            ' for each website, determine if there are any https bindings, AND if that https binding binds to all available IP addresses
            For Each B As IBinding In WebSite.Bindings
                If B.Protocol = "https" AndAlso B.BindsToAllAvailableIPAddresses Then
                    result.Add(WebSite)
                    Exit For
                End If
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns a certificate corresponding to a specified certificate hash from a specified certificate store
    ''' </summary>
    Public Function GetCertificate(ByVal StoreName As String, ByVal CertificateHash As Byte()) As Security.Cryptography.X509Certificates.X509Certificate2
        Dim result As Security.Cryptography.X509Certificates.X509Certificate2 = Nothing

        ' open the specified certificate store for the local machine
        Dim Store As New Security.Cryptography.X509Certificates.X509Store(StoreName, Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
        ' The store is opened in the LocalMachine location. With OpenExistingOnly, Open throws
        ' instead of creating the store when StoreName does not exist. That exception reaches the
        ' caller, and FindWildcardCertificateBinding catches it.
        Store.Open(Security.Cryptography.X509Certificates.OpenFlags.OpenExistingOnly)

        ' enumerate all of the certificates to find one that
        ' matches the specified certificate hash
        Dim Certificate As Security.Cryptography.X509Certificates.X509Certificate2
        ' This is a linear scan of the store. Each certificate's hash is compared byte for byte
        ' with CertificateHash, and the first match is returned. If nothing matches, the result
        ' stays Nothing.
        Dim E As Security.Cryptography.X509Certificates.X509Certificate2Enumerator = Store.Certificates.GetEnumerator()
        While E.MoveNext()
            Certificate = E.Current
            If CylaTia.Installation.WebSiteDetails.ByteArraysEqual(Certificate.GetCertHash(), CertificateHash) Then
                result = Certificate
                Exit While
            End If
        End While

        ' close the certificate store
        Store.Close()

        Return result
    End Function

    Public Function GetCertificateFromBinding(ByVal Binding As IBinding) As Security.Cryptography.X509Certificates.X509Certificate2
        Dim result As Security.Cryptography.X509Certificates.X509Certificate2 = Nothing

        ' Only https bindings carry a certificate, so any other protocol returns Nothing without
        ' opening a store.
        If Binding.Protocol = "https" Then
            ' A binding with no store name falls back to the local machine's personal store, named
            ' "My".
            Dim StoreName As String = Security.Cryptography.X509Certificates.StoreName.My.ToString()
            If Not String.IsNullOrEmpty(Binding.CertificateStoreName) Then
                StoreName = Binding.CertificateStoreName
            End If
            result = GetCertificate(StoreName, Binding.CertificateHash)
        End If

        Return result
    End Function

    Public Function GetCertificateSubjectFromBinding(ByVal Binding As IBinding) As String
        Dim Result As String = String.Empty

        Dim Certificate As Security.Cryptography.X509Certificates.X509Certificate2 = GetCertificateFromBinding(Binding)

        ' The result is an empty string when the binding is not https or its certificate is not
        ' found. Callers test for that with IsNullOrEmpty.
        If Certificate IsNot Nothing Then
            Result = Certificate.Subject
        End If

        Return Result
    End Function

    ''' <summary>
    ''' The first binding whose certificate subject contains "*." plus DomainName is returned. A
    ''' binding whose certificate cannot be read, or whose store cannot be opened, is skipped.
    ''' </summary>
    Public Function FindWildcardCertificateBinding(ByVal Site As IWebSite) As IBinding
        Dim Result As IBinding = Nothing

        For Each Binding As IBinding In Site.Bindings
            Try
                ' use exception handling to mask any exceptions when accessing invalid/corrupt certificates
                Dim bindingSubject As String = GetCertificateSubjectFromBinding(Binding)

                ' This is a substring test on the whole subject. For DomainName "example.com", a
                ' subject of "CN=*.example.com, O=Org" matches. A subject of "CN=*.example.com.au"
                ' also matches, because the text is contained in it.
                If Not String.IsNullOrEmpty(bindingSubject) AndAlso bindingSubject.Contains(String.Format("*.{0}", Me.DomainName)) Then
                    Result = Binding
                    Exit For
                End If
            Catch ex As Exception
                ' ignore certificate errors
            End Try
        Next

        Return Result
    End Function

    ''' <summary>
    ''' Only sites outside the reserved name prefix that have a wildcard-certificate binding for the
    ''' current DomainName are returned.
    ''' </summary>
    Public Function GetSitesWithWildcardCertificateBinding(ByVal ServerManager As IWebServerManager) As List(Of IWebSite)
        Dim result As New List(Of IWebSite)

        For Each WebSite As IWebSite In ServerManager.Sites.Values
            ' Names are matched by the prefix "CylaTia " including the trailing space, so a
            ' site named "CylaTiaX" is not excluded.
            If Not WebSite.Name.StartsWith("CylaTia ") AndAlso
                FindWildcardCertificateBinding(WebSite) IsNot Nothing Then

                result.Add(WebSite)
            End If
        Next WebSite

        Return result
    End Function

    ''' <summary>
    ''' The first https binding whose host is blank or starts with "autodiscover." is returned. An
    ''' https binding for "mail.example.com" is not eligible, and neither is an http binding with a
    ''' blank host.
    ''' </summary>
    Public Function FindEligibleSslBinding(ByVal Site As IWebSite) As IBinding
        Dim Result As IBinding = Nothing

        For Each Binding As IBinding In Site.Bindings
            ' is this an SSL binding?
            If Binding.Protocol = "https" Then
                ' is this SSL binding host name blank ("all unassigned hostnames") or explicitly specifying autodiscover?
                If String.IsNullOrEmpty(Binding.Host) OrElse
                    Binding.Host.StartsWith("autodiscover.") Then
                    Result = Binding
                    Exit For
                End If
            End If
        Next

        Return Result
    End Function

    Public Function GetEligibleSslSites(ByVal ServerManager As IWebServerManager) As List(Of IWebSite)
        Dim result As New List(Of IWebSite)

        For Each WebSite As IWebSite In ServerManager.Sites.Values
            ' Sites whose name starts with the reserved prefix are left out, in the same way as in
            ' GetSitesWithWildcardCertificateBinding.
            If Not WebSite.Name.StartsWith("CylaTia ") AndAlso
                FindEligibleSslBinding(WebSite) IsNot Nothing Then

                result.Add(WebSite)
            End If
        Next WebSite

        Return result
    End Function

    ''' <summary>
    ''' With RequireSsl False, every site not prefixed "CylaTia " is returned.
    ''' </summary>
    Public Function GetEligibleActiveSyncSites(ByVal ServerManager As IWebServerManager, Optional ByVal RequireSsl As Boolean = True) As List(Of IWebSite)
        Dim result As New List(Of IWebSite)

        For Each WebSite As IWebSite In ServerManager.Sites.Values
            If Not WebSite.Name.StartsWith("CylaTia ") Then
                ' With the default RequireSsl of True, a site needs an https binding to qualify.
                ' When RequireSsl is False, Not RequireSsl short-circuits, so HasHttpsBinding is
                ' never called.
                If Not RequireSsl OrElse WebSite.HasHttpsBinding Then
                    result.Add(WebSite)
                End If
            End If
        Next WebSite

        Return result
    End Function

    Public Function GetProtocolsSiteSslBinding(ByVal ServerManager As IWebServerManager) As IBinding
        Dim Result As IBinding = Nothing

        ' The Protocols site is found by its fixed name. The result is Nothing when that site is
        ' absent; otherwise it is whatever binding GetArbitraryHttpsBinding returns.
        Dim ProtocolsSite As IWebSite = ServerManager.GetArbitrarySiteByName("CylaTia Protocols")

        If ProtocolsSite IsNot Nothing Then
            Result = ProtocolsSite.GetArbitraryHttpsBinding()
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Return the IP address for a sub domain if it has an A record.
    ''' Return null if no address can be determined.
    ''' </summary>
    Public Function FindSubDomainIPAddress(ByVal SubDomain As String, ByVal Domain As String) As System.Net.IPAddress
        Dim result As System.Net.IPAddress = Nothing

        Try
            ' The name looked up is SubDomain, a dot, then Domain. For example, ("autodiscover",
            ' "example.com") resolves "autodiscover.example.com".
            Dim HostEntry As Net.IPHostEntry = Net.Dns.GetHostEntry(SubDomain & "." & Domain)

            ' Only the first entry of AddressList is taken, whatever its address family. Any
            ' lookup failure, such as an unknown name, is caught below and leaves the result as
            ' Nothing.
            For Each IPAddress As System.Net.IPAddress In HostEntry.AddressList
                result = IPAddress
                Exit For
            Next IPAddress

        Catch ex As Exception

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the web site name for the specified site id
    ''' </summary>
    Private Function GetSiteName(ByVal SiteId As String) As String
        Dim result As String = String.Empty

        Using ServerManager As IWebServerManager = Me.ServerManagerFactory.InstantiateManager()

            Dim SelectedSite As IWebSite = Nothing

            ' An id that is not among the manager's sites gives an empty name instead of throwing.
            If ServerManager.Sites.TryGetValue(SiteId, SelectedSite) Then
                result = SelectedSite.Name
            End If

        End Using

        Return result
    End Function

    ''' <summary>
    ''' Returns the web site name for the selected ActiveSync site
    ''' </summary>
    Public ReadOnly Property SelectedActiveSyncSiteName() As String
        Get
            ' Each read of this property or of SelectedAutoDiscoverSiteName opens and disposes a
            ' new server manager.
            Return Me.GetSiteName(Me.SelectedActiveSyncSiteId)
        End Get
    End Property
    Public ReadOnly Property SelectedAutoDiscoverSiteName() As String
        Get
            Return Me.GetSiteName(Me.SelectedAutoDiscoverSiteId)
        End Get
    End Property

    Public ReadOnly Property ProtocolsSiteIsSelectedForActiveSync() As Boolean
        Get
            ' Selection is decided by the site name, not by the id, so any site given the
            ' Protocols site's fixed name counts as selected.
            Return (Me.SelectedActiveSyncSiteName = "CylaTia Protocols")
        End Get
    End Property
    Public ReadOnly Property ProtocolsSiteIsSelectedForAutoDiscover() As Boolean
        Get
            Return (Me.SelectedAutoDiscoverSiteName = "CylaTia Protocols")
        End Get
    End Property

    Private _ProtocolsSiteAlreadyConfiguredForSsl As Boolean?
    Public ReadOnly Property IsProtocolsSiteAlreadyConfiguredForSsl() As Boolean
        Get
            If Not _ProtocolsSiteAlreadyConfiguredForSsl.HasValue Then

                ' False is stored before the lookup, so a missing Protocols site is cached as
                ' False. GetProtocolsSiteDetails may set this cache to True before the first read.
                _ProtocolsSiteAlreadyConfiguredForSsl = False

                Using ServerManager As IWebServerManager = Me.ServerManagerFactory.InstantiateManager()
                    Dim CylaTiaProtocolsSite As IWebSite = ServerManager.GetArbitrarySiteByName("CylaTia Protocols")

                    If CylaTiaProtocolsSite IsNot Nothing Then
                        _ProtocolsSiteAlreadyConfiguredForSsl = CylaTiaProtocolsSite.HasHttpsBinding
                    End If
                End Using

            End If

            Return _ProtocolsSiteAlreadyConfiguredForSsl
        End Get
    End Property

    ''' <summary>
    ''' This holds a snapshot of the Protocols site: its id, the IP of its https binding (or of its
    ''' http binding when it has no https), and the store and hash of that https binding's
    ''' certificate.
    ''' </summary>
    Private Class ProtocolsSiteDetails
        Public Id As String
        Public BindingIPAddress As String
        Public SslBindingCertificateStoreName As String
        Public SslBindingCertificateHash As Byte()
    End Class

    Private _ProtocolsSiteDetails As ProtocolsSiteDetails
    Private Function GetProtocolsSiteDetails() As ProtocolsSiteDetails
        ' The details are read once and cached. When the Protocols site does not exist, the field
        ' stays Nothing, so every later call looks the site up again and returns Nothing again.
        If _ProtocolsSiteDetails Is Nothing Then
            Using ServerManager As IWebServerManager = Me.ServerManagerFactory.InstantiateManager()
                Dim CylaTiaProtocolsSite As IWebSite = ServerManager.GetArbitrarySiteByName("CylaTia Protocols")

                If CylaTiaProtocolsSite IsNot Nothing Then

                    ' instantiate the protocols site details object
                    _ProtocolsSiteDetails = New ProtocolsSiteDetails

                    ' store the protocols site id
                    _ProtocolsSiteDetails.Id = CylaTiaProtocolsSite.Identifier

                    ' determine if the protocols site is already configured for SSL
                    Dim SslBinding As IBinding = CylaTiaProtocolsSite.GetArbitraryHttpsBinding()

                    ' The presence of an https binding here also marks the site as already
                    ' configured for SSL, sharing the cache used by
                    ' IsProtocolsSiteAlreadyConfiguredForSsl.
                    If SslBinding IsNot Nothing Then

                        ' store the protocols site IP address
                        _ProtocolsSiteDetails.BindingIPAddress = SslBinding.IPAddress

                        ' store details of the protocol site ssl certificate
                        _ProtocolsSiteDetails.SslBindingCertificateStoreName = SslBinding.CertificateStoreName
                        _ProtocolsSiteDetails.SslBindingCertificateHash = SslBinding.CertificateHash

                        ' remember that the protocols site is already configured for SSL
                        _ProtocolsSiteAlreadyConfiguredForSsl = True

                    Else

                        ' determine the protocols site http binding
                        Dim HttpBinding As IBinding = CylaTiaProtocolsSite.GetHttpBinding("http",
                                                                                             0,
                                                                                             "any",
                                                                                             "")

                        ' On this path the certificate store and hash stay Nothing. After
                        ' SelectProtocolsSiteForActiveSync, OnDoWork therefore creates an http
                        ' binding on port 80. After SelectProtocolsSiteForAutoDiscover, OnDoWork
                        ' throws, because the AutoDiscover binding requires a certificate hash.
                        If HttpBinding IsNot Nothing Then

                            ' store the protocols site IP address
                            _ProtocolsSiteDetails.BindingIPAddress = HttpBinding.IPAddress

                        End If

                    End If

                End If
            End Using
        End If

        Return _ProtocolsSiteDetails
    End Function

    Public Sub SelectProtocolsSiteForActiveSync()
        ' When the Protocols site does not exist, Config is Nothing and none of the selection
        ' properties are changed.
        Dim Config As ProtocolsSiteDetails = Me.GetProtocolsSiteDetails()

        If Config IsNot Nothing Then

            ' set the selected active sync site
            Me.SelectedActiveSyncSiteId = Config.Id

            ' set the active sync binding IP address
            Me.ActiveSyncBindingIP = Config.BindingIPAddress

            ' set the sync certificate details
            Me.ActiveSyncCertificateStoreName = Config.SslBindingCertificateStoreName
            ' A hash of Nothing here is what later makes OnDoWork and the summary choose http
            ' instead of https for the ActiveSync binding.
            Me.ActiveSyncCertificateHash = Config.SslBindingCertificateHash

            ' do not install the active sync application (it's already present)
            Me.InstallActiveSyncApplication = False

            ' do create the active sync binding
            Me.CreateActiveSyncBinding = True

        End If
    End Sub

    Public Sub SelectProtocolsSiteForAutoDiscover()
        ' This mirrors SelectProtocolsSiteForActiveSync, but it also sets the deployment mode and
        ' fills in the AutoDiscover site, IP and certificate properties.
        Dim Config As ProtocolsSiteDetails = Me.GetProtocolsSiteDetails()

        If Config IsNot Nothing Then

            ' set the selected autodiscover site
            Me.SelectedAutoDiscoverSiteId = Config.Id

            ' set the auto discover deployment mode
            Me.AutoDiscoverDeploymentMode = AutoDiscoverDeploymentMode.CylaTiaProtocolsSite

            ' set the auto discover binding IP address
            Me.AutoDiscoverBindingIP = Config.BindingIPAddress

            ' set the autodiscover certificate details
            Me.AutoDiscoverCertificateStoreName = Config.SslBindingCertificateStoreName
            Me.AutoDiscoverCertificateHash = Config.SslBindingCertificateHash

            ' do not install the autodiscover application (it's already present)
            Me.InstallAutoDiscoverApplication = False

            ' do create the autodiscover binding
            Me.CreateAutoDiscoverBinding = True

        End If
    End Sub

    ''' <summary>
    ''' Attempts to return the secure host name for a certificate issued with a specified domain name
    ''' </summary>
    Public Shared Function GetSecureHostFromCertificate(ByVal Certificate As Security.Cryptography.X509Certificates.X509Certificate2) As String
        ' When the subject has no CN part, the whole subject string is returned unchanged.
        Dim result As String = Certificate.Subject

        ' The pattern captures the text after the first "CN=" up to the next comma. A subject of
        ' "CN=mail.example.com, O=Org" yields "mail.example.com", and a subject of
        ' "CN=*.example.com" yields "*.example.com".
        Dim m As Match = Regex.Match(Certificate.Subject, "CN=([^,]+)")
        If m.Success Then
            result = m.Groups(1).Value
        End If

        Return result
    End Function

    ''' <summary>
    ''' Attempts to return the DNS host name for the SSL certificate bound to the selected AutoDiscover binding
    ''' </summary>
    Private Function GetDnsHostFromCertificate() As String
        ' Every failure throws an exception instead of returning a value. GetConfigurationSummary
        ' catches the exception and shows its message. OnDoWork does not catch it, so it ends the
        ' work and surfaces through the worker's completion.
        Dim Result As String

        ' The AutoDiscover certificate is used for both the SRV record and the CNAME record, even
        ' when only ActiveSync was configured.
        If Me.AutoDiscoverCertificateHash IsNot Nothing Then
            Dim Certificate As Security.Cryptography.X509Certificates.X509Certificate2 = Me.GetCertificate(Me.AutoDiscoverCertificateStoreName, Me.AutoDiscoverCertificateHash)
            If Certificate IsNot Nothing Then
                Result = ActiveSyncConfiguration.GetSecureHostFromCertificate(Certificate)

                If Result.StartsWith("*.") Then
                    ' since we have a wildcard certificate; we will determine a host name from the autodiscover or www sub domain name, and use that

                    Dim DomainName As String = Result.Substring(2)

                    ' Each candidate host is checked with a live DNS lookup, so the chosen host
                    ' depends on the resolver's answers when the method runs.
                    If Me.FindSubDomainIPAddress("autodiscover", DomainName) IsNot Nothing Then
                        Result = String.Format("autodiscover.{0}", DomainName)
                    ElseIf Me.FindSubDomainIPAddress("www", DomainName) IsNot Nothing Then
                        Result = String.Format("www.{0}", DomainName)
                    Else
                        ' The wildcard certificate is usable only when one of the two candidate
                        ' hosts resolves. If neither does, no SRV or CNAME target can be named.
                        Throw New Exception("Unable to find host name for DNS SRV and CNAME records to match wildcard certificate.")
                    End If

                End If
            Else
                ' GetCertificate returned Nothing, meaning no certificate in the selected store
                ' has the selected hash.
                Throw New Exception("SSL certificate not found; unable to create DNS SRV or CNAME records.")
            End If
        Else
            ' A hash of Nothing means no certificate was chosen. The store is never opened in this
            ' case.
            Throw New Exception("No SSL certificate selected; unable to create DNS SRV or CNAME records.")
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Provides a summary of the actions to be taken
    ''' </summary>
    Public Function GetConfigurationSummary() As String
        ' The summary follows the same branches as OnDoWork. For a DNS record that is required but
        ' not created, it lists what must be done by hand instead of the step-by-step record
        ' fields.
        Dim sb As New Text.StringBuilder

        ' summarise about what about to configure regarding ActiveSync
        If Me.ConfigureActiveSync Then

            ' determine the subdomain name to create sites for
            If String.IsNullOrEmpty(Me.ActiveSyncSubDomainName) Then
                ' This is a side effect: an empty ActiveSync subdomain is set to "autodiscover"
                ' here. OnDoWork does not apply this default itself, so with an empty subdomain it
                ' builds the host name from whatever value is present unless this summary was
                ' produced first.
                Me.ActiveSyncSubDomainName = "autodiscover"
            End If

            ' summarise install the active sync application
            If Me.InstallActiveSyncApplication Then
                sb.AppendLine(String.Format("Install ActiveSync application on web site named ""{0}"".", Me.SelectedActiveSyncSiteName))
            End If

            If Me.CreateActiveSyncBinding Then
                ' A missing ActiveSync certificate hash means an http binding, and a present hash
                ' means https. OnDoWork derives the protocol the same way, together with port 80
                ' or 443.
                Dim BindingProtocol As String = If(Me.ActiveSyncCertificateHash Is Nothing, "http", "https")
                Dim BindingHostName As String = String.Format("{0}.{1}", Me.ActiveSyncSubDomainName, Me.DomainName)
                sb.AppendLine(String.Format("Create ActiveSync {0} binding for {1} on {2} on web site named ""{3}"".",
                                            BindingProtocol,
                                            BindingHostName,
                                            DirectCast(IIf(String.IsNullOrEmpty(Me.ActiveSyncBindingIP), "all unassigned IP addresses", Me.ActiveSyncBindingIP), String),
                                            Me.SelectedActiveSyncSiteName))
            End If

            ' summarise create an AutoDiscover URL reporting configuration for this domain, or modify the existing configuration
            If Not Me.ActiveSyncAutoDiscoverCustomConfigurationExists OrElse Me.ModifyActiveSyncAutoDiscoverCustomConfiguration Then
                ' The configuration is created when none exists. It is modified only when the flag
                ' is set, and the ActiveSyncAutoDiscoverCustomConfiguration getter sets that flag
                ' when it builds a default.
                sb.AppendLine(String.Format("{0} the customised AutoDiscover URL reporting configuration for this domain.", DirectCast(IIf(Me.ActiveSyncAutoDiscoverCustomConfigurationExists, "Modify", "Create"), String)))
            End If

        End If

        ' if we are configuring autodiscover, describe the changes which will be made
        If Me.ConfigureAutoDiscover Then

            ' The AutoDiscover binding host is always "autodiscover." plus DomainName, whatever
            ' ActiveSyncSubDomainName holds.
            Dim BindingHostName As String = String.Format("autodiscover.{0}", Me.DomainName)

            ' Web server steps are listed only when a binding or an install is requested and an
            ' AutoDiscover site id is set. Otherwise the "no changes" line is written.
            If Me.WebServerConfigurationChangesRequired AndAlso Not String.IsNullOrEmpty(Me.SelectedAutoDiscoverSiteId) Then

                ' summarise install the autodiscover application
                If Me.InstallAutoDiscoverApplication Then
                    sb.AppendLine(String.Format("Install AutoDiscover application on web site named ""{0}"".", Me.SelectedAutoDiscoverSiteName))
                End If

                ' summarise create the autodiscover SSL binding
                If Me.CreateAutoDiscoverBinding Then
                    sb.AppendLine(String.Format("Create AutoDiscover SSL binding for {0} on {1} on web site named ""{2}"".",
                                                BindingHostName,
                                                DirectCast(IIf(String.IsNullOrEmpty(Me.AutoDiscoverBindingIP), "all unassigned IP addresses", Me.AutoDiscoverBindingIP), String),
                                                Me.SelectedAutoDiscoverSiteName))
                End If

            Else
                sb.AppendLine("No web server configuration changes scheduled for AutoDiscover.")

            End If

            ' detect whether we have permission to modify DNS for the selected zone
            If Not Me.CanManageSelectedZone Then

                ' The warning appears only when the zone cannot be managed and at least one DNS
                ' record is required. The reason suffix is added when DNS connected but the zone
                ' is not local.
                If Me.ActiveSyncDnsARecordRequired OrElse
                    Me.AutoDiscoverDnsARecordRequired OrElse
                    Me.AutoDiscoverDnsSrvRecordRequired OrElse
                    Me.AutoDiscoverDnsCnameRecordRequired Then

                    ' The reason suffix follows the cached CanMangeDns value. OnDoWork tests
                    ' DnsManager.IsConnected instead, which holds the same value once CanMangeDns
                    ' has been read.
                    sb.AppendLine(String.Format(Environment.NewLine & "Unable to manage your DNS{0}. Instructions will be provided for manual DNS configuration. You will need to manually perform the following DNS operations:" & Environment.NewLine,
                                                DirectCast(IIf(Me.CanMangeDns, " because the zone does not exist", String.Empty), String)
                                                ))

                End If

            End If

            ' summarise DNS configuration changes
            If Me.ActiveSyncDnsARecordRequired Then
                sb.AppendLine(String.Format("Configure ActiveSync DNS A Record for {0}.",
                                            DirectCast(IIf(String.IsNullOrEmpty(Me.ActiveSyncDnsARecordIPAddress), "a public IP address", Me.ActiveSyncDnsARecordIPAddress), String)
                                    ))
            End If

            If Me.AutoDiscoverDnsARecordRequired Then
                sb.AppendLine(String.Format("Configure AutoDiscover DNS A Record for {0}.",
                                            DirectCast(IIf(String.IsNullOrEmpty(Me.AutoDiscoverDnsARecordIPAddress), "a public IP address", Me.AutoDiscoverDnsARecordIPAddress), String)
                    ))
            End If

            ' The ActiveSync A record is summarised only inside the ConfigureAutoDiscover block.
            ' With ConfigureAutoDiscover False, no DNS line appears at all.
            If Me.AutoDiscoverDnsSrvRecordRequired OrElse
                Me.AutoDiscoverDnsCnameRecordRequired Then

                Dim SecureHost As String = String.Empty

                ' If the certificate lookup fails, its message replaces both the SRV line and the
                ' CNAME line, so the summary can still be shown.
                Try

                    SecureHost = Me.GetDnsHostFromCertificate()

                    If Me.AutoDiscoverDnsSrvRecordRequired Then
                        sb.AppendLine(String.Format("Configure AutoDiscover DNS SRV Record for {0}.",
                                                    SecureHost
                                            ))
                    End If

                    If Me.AutoDiscoverDnsCnameRecordRequired Then
                        sb.AppendLine(String.Format("Configure AutoDiscover DNS Zone {0}, CNAME Record for {1} to host {2}.",
                                                    Me.DomainName,
                                                    SecureHost,
                                                    BindingHostName
                                                ))
                    End If

                Catch ex As Exception
                    sb.AppendLine(ex.Message)
                End Try

            End If

        End If

        Return sb.ToString
    End Function

    ''' <summary>
    ''' The steps run in a fixed order. First come the ActiveSync site changes and their commit,
    ''' then the custom AutoDiscover configuration, then the AutoDiscover site changes and their
    ''' commit, then the DNS records. An exception thrown partway leaves the earlier committed steps
    ''' in place. MyBase.OnDoWork is not called, so handlers attached to the DoWork event are not
    ''' raised.
    ''' </summary>
    Protected Overrides Sub OnDoWork(ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' make necessary configuration changes

        ' perform ActiveSync configuration changes (create binding, install application, write custom AutoDiscover configuration changes)
        If Me.ConfigureActiveSync Then

            Using ServerManager As IWebServerManager = Me.ServerManagerFactory.InstantiateManager()

                Dim SelectedSite As IWebSite = Nothing

                ' When the selected ActiveSync site id is not found, no binding, install or commit
                ' happens, and no message is reported. The custom configuration below is still
                ' saved.
                If ServerManager.Sites.TryGetValue(Me.SelectedActiveSyncSiteId, SelectedSite) Then

                    Me.ReportProgress(0, String.Format("Configuring web site ""{0}"" for ActiveSync.", SelectedSite.Name))

                    If Me.InstallActiveSyncApplication Then

                        Me.ReportProgress(0, "Installing ActiveSync application.")

                        Dim WebSite As New CylaTia.Installation.WebSiteDetails(SelectedSite)
                        WebSite.InstallActiveSync(Me.ServerManagerFactory, ServerManager)

                    End If

                    If Me.CreateActiveSyncBinding Then

                        ' Without a certificate hash, the binding uses http on port 80; with one,
                        ' it uses https on port 443.
                        Dim BindingProtocol As String = If(Me.ActiveSyncCertificateHash Is Nothing, "http", "https")
                        Dim BindingPort As Integer = If(Me.ActiveSyncCertificateHash Is Nothing, 80, 443)
                        ' An empty binding IP becomes "*". IIf returns an Object here, which is
                        ' then assigned to the String.
                        Dim BindingIP As String = IIf(String.IsNullOrEmpty(Me.ActiveSyncBindingIP), "*", Me.ActiveSyncBindingIP)
                        Dim BindingHostName As String = String.Format("{0}.{1}", Me.ActiveSyncSubDomainName, Me.DomainName)

                        ' if the binding already exists; don't attempt to re-create it
                        If SelectedSite.GetHttpBinding(BindingProtocol, 0, "any", BindingHostName) Is Nothing Then
                            Me.ReportProgress(0, String.Format("Adding ActiveSync {0} binding for {1} on {2}.",
                                                       BindingProtocol,
                                                       BindingHostName,
                                                       DirectCast(IIf(String.IsNullOrEmpty(Me.ActiveSyncBindingIP), "all unassigned IP addresses", Me.ActiveSyncBindingIP), String)
                                                       ))
                            ' The http binding is added with protocol, port, IP and host as
                            ' separate values. The https binding needs the certificate, so it uses
                            ' the overload that takes a binding-information string plus the
                            ' certificate.
                            If Me.ActiveSyncCertificateHash Is Nothing Then
                                SelectedSite.AddBinding(BindingProtocol, BindingPort, BindingIP, BindingHostName)
                            Else
                                ' The string has the form IP:port:host. For example, with no IP,
                                ' subdomain "autodiscover" and domain "example.com", it is
                                ' "*:443:autodiscover.example.com".
                                Dim BindingInformation As String = String.Format("{0}:{1}:{2}", BindingIP, BindingPort, BindingHostName)
                                SelectedSite.AddBinding(BindingInformation,
                                                        Me.ActiveSyncCertificateHash,
                                                        Me.ActiveSyncCertificateStoreName)
                            End If

                        Else
                            Me.ReportProgress(0,
                                              String.Format("Skipping creation of ActiveSync {0} binding for {1} because it already exists.",
                                                            BindingProtocol,
                                                            BindingHostName
                                                            ))
                        End If

                    End If

                    ' commit the changes
                    ServerManager.CommitChanges()

                End If

            End Using

            ' create an AutoDiscover URL reporting configuration for this domain, or modify the existing configuration
            If Not Me.ActiveSyncAutoDiscoverCustomConfigurationExists OrElse Me.ModifyActiveSyncAutoDiscoverCustomConfiguration Then

                ' The verb is chosen by whether the configuration exists before saving. "Creating"
                ' is reported when none existed, even though the getter set the Modify flag.
                Me.ReportProgress(0,
                                  String.Format("{0} the customised AutoDiscover URL reporting configuration for this domain.",
                                                DirectCast(IIf(Me.ActiveSyncAutoDiscoverCustomConfigurationExists, "Modifying", "Creating"), String)
                                                )
                                  )

                ' Reading ActiveSyncAutoDiscoverCustomConfiguration here loads the stored
                ' configuration or builds the default one before the save.
                CylaTia.Installation.AutodiscoverCustomisation.AutodiscoverCustomConfiguration.SaveActiveSyncCustomConfiguration(Me.DomainName,
                                                                                                                                    Me.ActiveSyncAutoDiscoverCustomConfiguration)

            End If

        End If

        ' if we are configuring autodiscover, make the necessary changes
        If Me.ConfigureAutoDiscover Then

            ' The same host name is used for the AutoDiscover binding and as the owner in the
            ' CNAME record and the manual A-record details below.
            Dim BindingHostName As String = String.Format("autodiscover.{0}", Me.DomainName)

            ' AutoDiscover web changes need a requested binding or install plus a selected site
            ' id. An id that is not found in the server's sites then skips the changes silently.
            If Me.WebServerConfigurationChangesRequired AndAlso Not String.IsNullOrEmpty(Me.SelectedAutoDiscoverSiteId) Then

                Using ServerManager As IWebServerManager = Me.ServerManagerFactory.InstantiateManager()

                    Dim SelectedSite As IWebSite = Nothing

                    If ServerManager.Sites.TryGetValue(Me.SelectedAutoDiscoverSiteId, SelectedSite) Then

                        Me.ReportProgress(0, String.Format("Configuring web site ""{0}"" for AutoDiscover.", SelectedSite.Name))

                        If Me.InstallAutoDiscoverApplication Then

                            Me.ReportProgress(0, "Installing AutoDiscover application.")

                            Dim WebSite As New CylaTia.Installation.WebSiteDetails(SelectedSite)
                            WebSite.InstallAutoDiscover(Me.ServerManagerFactory, ServerManager)

                        End If

                        If Me.CreateAutoDiscoverBinding Then

                            ' if the binding already exists; don't attempt to re-create it
                            If SelectedSite.GetHttpBinding("https", 0, "any", BindingHostName) Is Nothing Then
                                ' Unlike ActiveSync, AutoDiscover never falls back to http. A
                                ' missing hash throws before CommitChanges, so this manager's
                                ' changes are not committed and no DNS step runs.
                                If Me.AutoDiscoverCertificateHash IsNot Nothing Then
                                    Me.ReportProgress(0, String.Format("Adding AutoDiscover SSL binding for {0} on {1}.",
                                                           BindingHostName,
                                                           DirectCast(IIf(String.IsNullOrEmpty(Me.AutoDiscoverBindingIP), "all unassigned IP addresses", Me.AutoDiscoverBindingIP), String)
                                                           ))
                                    ' If() is used here rather than IIf, so the IP expression
                                    ' stays typed as String. The port is fixed at 443.
                                    Dim BindingInformation As String = String.Format("{0}:{1}:{2}",
                                                                                     If(String.IsNullOrEmpty(Me.AutoDiscoverBindingIP), "*", Me.AutoDiscoverBindingIP),
                                                                                     443,
                                                                                     BindingHostName)
                                    SelectedSite.AddBinding(BindingInformation,
                                                            Me.AutoDiscoverCertificateHash,
                                                            Me.AutoDiscoverCertificateStoreName)
                                Else
                                    Throw New Exception("No SSL certificate selected; unable to create AutoDiscover SSL binding.")
                                End If

                            Else
                                Me.ReportProgress(0,
                                                  String.Format("Skipping creation of AutoDiscover SSL binding for {0} because it already exists.",
                                                                BindingHostName
                                                                ))
                            End If

                        End If

                        ' commit the changes
                        ServerManager.CommitChanges()

                    End If

                End Using

            Else
                Me.ReportProgress(0, "No web server configuration changes scheduled for AutoDiscover.")

            End If


            ' detect whether we have permission to modify DNS for the selected zone
            If Not Me.CanManageSelectedZone Then

                ' report which actions we will attempt to take regards DNS configuration
                If Me.ActiveSyncDnsARecordRequired OrElse
                    Me.AutoDiscoverDnsARecordRequired OrElse
                    Me.AutoDiscoverDnsSrvRecordRequired OrElse
                    Me.AutoDiscoverDnsCnameRecordRequired Then

                    ' DnsManager.IsConnected holds the value from the first CanMangeDns read,
                    ' which CanManageSelectedZone has just triggered.
                    Me.ReportProgress(0,
                                      String.Format("Unable to manage your DNS{0}. You will need to create the following DNS records:",
                                                    DirectCast(IIf(Me.DnsManager.IsConnected, " because the zone does not exist", String.Empty), String)
                                                    ))

                End If

            End If

            ' The ActiveSync A record is handled only when ConfigureAutoDiscover is True, because
            ' it sits inside this block.
            If Me.ActiveSyncDnsARecordRequired Then
                ' Completed becomes True only after a successful ConfigureARecord. Every other
                ' path, whether the zone is unmanageable, creation was declined, or the call
                ' failed, falls through to print the manual record details.
                Dim Completed As Boolean = False

                If Me.CanManageSelectedZone Then

                    If Me.CreateActiveSyncDnsARecord Then

                        ' A missing IP throws and ends the whole worker run, unlike a failing
                        ' ConfigureARecord, which is only reported.
                        If String.IsNullOrEmpty(Me.ActiveSyncDnsARecordIPAddress) Then
                            Throw New Exception("Unable to create ActiveSync DNS A Record, because no public IP address was selected.")
                        End If

                        Me.ReportProgress(0,
                                          String.Format("Configuring ActiveSync DNS A Record for {0}.",
                                                        Me.ActiveSyncDnsARecordIPAddress
                                                        ))

                        Try

                            ' The A record is created in the DomainName zone with the ActiveSync
                            ' subdomain as its owner. An empty subdomain is passed as it stands.
                            Me.DnsManager.ConfigureARecord(Me.DomainName,
                                                           Me.ActiveSyncSubDomainName,
                                                           Me.ActiveSyncDnsARecordIPAddress)
                            Completed = True

                        Catch ex As Exception
                            Me.ReportProgress(0,
                                              String.Format(Environment.NewLine &
                                                                "Failed to create ActiveSync DNS A record: {0}. The record may already exist. You should verify its existence or create the following DNS record:",
                                                            ex.Message
                                                            )
                                              )
                        End Try

                    Else
                        Me.ReportProgress(0,
                                          "You have selected not to create a DNS A record for ActiveSync. You will need to create the following DNS record:")
                    End If

                End If

                If Not Completed Then
                    Me.ReportProgress(0, Environment.NewLine & "DNS A Record")
                    Me.ReportProgress(0, String.Format("ContainerName: {0}", Me.DomainName))
                    Me.ReportProgress(0, String.Format("OwnerName: {0}", Me.ActiveSyncSubDomainName))
                    ' The placeholder text replaces the address when no IP was chosen, so the
                    ' manual instructions stay readable.
                    Me.ReportProgress(0, String.Format("IPAddress: {0}", DirectCast(IIf(String.IsNullOrEmpty(Me.ActiveSyncDnsARecordIPAddress), "a public IP address", Me.ActiveSyncDnsARecordIPAddress), String)))

                End If

            End If

            If Me.AutoDiscoverDnsARecordRequired Then
                Dim Completed As Boolean = False

                If Me.CanManageSelectedZone Then

                    If Me.CreateAutoDiscoverDnsARecord Then

                        If String.IsNullOrEmpty(Me.AutoDiscoverDnsARecordIPAddress) Then
                            Throw New Exception("Unable to create AutoDiscover DNS A Record, because no public IP address was selected.")
                        End If

                        Me.ReportProgress(0,
                                          String.Format("Configuring AutoDiscover DNS A Record for {0}.",
                                                        Me.AutoDiscoverDnsARecordIPAddress
                                                        ))

                        Try

                            ' The owner passed here is the literal "autodiscover". The manual
                            ' fallback below prints the full BindingHostName instead.
                            Me.DnsManager.ConfigureARecord(Me.DomainName,
                                                           "autodiscover",
                                                           Me.AutoDiscoverDnsARecordIPAddress)
                            Completed = True

                        Catch ex As Exception
                            Me.ReportProgress(0,
                                              String.Format(Environment.NewLine &
                                                                "Failed to create AutoDiscover DNS A record: {0}. The record may already exist. You should verify its existence or create the following DNS record:",
                                                            ex.Message
                                                            )
                                              )
                        End Try

                    Else
                        Me.ReportProgress(0,
                                          "You have selected not to create a DNS A record for AutoDiscover. You will need to create the following DNS record:")
                    End If

                End If

                If Not Completed Then
                    Me.ReportProgress(0, Environment.NewLine & "DNS A Record")
                    Me.ReportProgress(0, String.Format("ContainerName: {0}", Me.DomainName))
                    Me.ReportProgress(0, String.Format("OwnerName: {0}", BindingHostName))
                    Me.ReportProgress(0, String.Format("IPAddress: {0}", DirectCast(IIf(String.IsNullOrEmpty(Me.AutoDiscoverDnsARecordIPAddress), "a public IP address", Me.AutoDiscoverDnsARecordIPAddress), String)))

                End If

            End If

            If Me.AutoDiscoverDnsSrvRecordRequired OrElse
                Me.AutoDiscoverDnsCnameRecordRequired Then

                ' The secure host is resolved once for both records. It is not inside a Try, so a
                ' certificate failure aborts before any SRV or CNAME work is done or reported.
                Dim SecureHost As String = Me.GetDnsHostFromCertificate()

                If Me.AutoDiscoverDnsSrvRecordRequired Then
                    Dim Completed As Boolean = False

                    If Me.CanManageSelectedZone Then

                        If Me.CreateAutoDiscoverDnsSrvRecord Then
                            Me.ReportProgress(0,
                                              String.Format(Environment.NewLine &
                                                            "Configuring AutoDiscover DNS SRV Record for {0}.",
                                                            SecureHost
                                                            ))
                            Try

                                ' The SRV owner comes from GetAutoDiscoverLookupForDomain, and the
                                ' target is the certificate-derived host on port 443. The manual
                                ' fallback prints the same owner, target and port.
                                Me.DnsManager.ConfigureSRVRecord(Me.DomainName,
                                                                 CylaTia.Platform.DNSManagement.GetAutoDiscoverLookupForDomain(Me.DomainName),
                                                                 SecureHost,
                                                                 443)
                                Completed = True

                            Catch ex As Exception
                                Completed = False
                                Me.ReportProgress(0,
                                    String.Format(Environment.NewLine &
                                                      "Failed to create a DNS SRV record: {0}. The record may already exist. You should verify its existence or create the following DNS record:",
                                                  ex.Message
                                                  )
                                    )
                            End Try
                        Else
                            Me.ReportProgress(0, Environment.NewLine & "You have selected not to create a DNS SRV record. You will need to create the following DNS record:")
                        End If

                    End If

                    If Not Completed Then
                        Me.ReportProgress(0, Environment.NewLine & "DNS SRV Record")
                        Me.ReportProgress(0, String.Format("ContainerName: {0}",
                                                           Me.DomainName))
                        Me.ReportProgress(0, String.Format("OwnerName: {0}",
                                                           CylaTia.Platform.DNSManagement.GetAutoDiscoverLookupForDomain(Me.DomainName)))
                        Me.ReportProgress(0, String.Format("SRVDomainName: {0}",
                                                           SecureHost))
                        Me.ReportProgress(0, String.Format("Port: {0}",
                                                           443))
                        ' Priority and weight appear only in the manual instructions.
                        ' ConfigureSRVRecord is not given them here.
                        Me.ReportProgress(0, "Priority: 0")
                        Me.ReportProgress(0, "Weight: 0")
                    End If

                End If

                If Me.AutoDiscoverDnsCnameRecordRequired Then
                    Dim Completed As Boolean = False

                    If Me.CanManageSelectedZone Then

                        If Me.CreateAutoDiscoverDnsCnameRecord Then
                            Me.ReportProgress(0,
                                              String.Format(Environment.NewLine &
                                                            "Configuring AutoDiscover DNS Zone {0}, CNAME Record for {1} to host {2}.",
                                                            Me.DomainName,
                                                            SecureHost,
                                                            BindingHostName
                                                            ))
                            Try

                                ' The CNAME points BindingHostName, such as
                                ' "autodiscover.example.com", at the certificate-derived secure
                                ' host within the DomainName zone.
                                Me.DnsManager.ConfigureCNAMERecord(Me.DomainName,
                                                                   BindingHostName,
                                                                   SecureHost)
                                Completed = True

                            Catch ex As Exception
                                Completed = False
                                Me.ReportProgress(0,
                                                  String.Format(Environment.NewLine &
                                                              "Failed to create a DNS CNAME record: {0}. The record may already exist as either an A or CNAME record. You should verify its existence or create the following DNS record:",
                                                              ex.Message
                                                            )
                                    )
                            End Try
                        Else
                            Me.ReportProgress(0, Environment.NewLine & "You have selected not to create a DNS CNAME record. You will need to create the following DNS record:")
                        End If

                    End If

                    If Not Completed Then
                        Me.ReportProgress(0, Environment.NewLine & "DNS CNAME Record")
                        Me.ReportProgress(0, String.Format("ContainerName: {0}",
                                                           Me.DomainName))
                        Me.ReportProgress(0, String.Format("OwnerName: {0}",
                                                           BindingHostName))
                        Me.ReportProgress(0, String.Format("PrimaryName: {0}",
                                                           SecureHost))
                    End If

                End If


            End If

        End If

    End Sub

    Public Sub New()
        MyBase.New()
        ' ReportProgress throws an InvalidOperationException when WorkerReportsProgress is False.
        ' Every message in OnDoWork depends on this line.
        Me.WorkerReportsProgress = True
    End Sub

    ''' <summary>
    ''' This id is the key used to look up the site in the server manager's Sites. It matches the
    ''' Tag set by LoadListOfSitesWithAllIPSslBindings and the Id set by
    ''' SelectProtocolsSiteForActiveSync.
    ''' </summary>
    Private _SelectedActiveSyncSiteId As String
    Public Property SelectedActiveSyncSiteId() As String
        Get
            Return _SelectedActiveSyncSiteId
        End Get
        Set(ByVal value As String)
            _SelectedActiveSyncSiteId = value
        End Set
    End Property

    Private _CreateActiveSyncBinding As Boolean = False
    Public Property CreateActiveSyncBinding() As Boolean
        Get
            Return _CreateActiveSyncBinding
        End Get
        Set(ByVal value As Boolean)
            _CreateActiveSyncBinding = value
        End Set
    End Property

    ''' <summary>
    ''' This name is joined with a dot in front of DomainName for the ActiveSync binding host, and
    ''' it is used as the owner of the ActiveSync A record.
    ''' </summary>
    Private _ActiveSyncSubDomainName As String
    Public Property ActiveSyncSubDomainName() As String
        Get
            Return _ActiveSyncSubDomainName
        End Get
        Set(ByVal value As String)
            _ActiveSyncSubDomainName = value
        End Set
    End Property

    Private _InstallActiveSyncApplication As Boolean = False
    Public Property InstallActiveSyncApplication() As Boolean
        Get
            Return _InstallActiveSyncApplication
        End Get
        Set(ByVal value As Boolean)
            _InstallActiveSyncApplication = value
        End Set
    End Property

    ''' <summary>
    ''' CreateAutoDiscoverBinding starts True, while InstallAutoDiscoverApplication starts False. By
    ''' default, OnDoWork therefore tries to create the AutoDiscover https binding when an
    ''' AutoDiscover site id is set.
    ''' </summary>
    Private _CreateAutoDiscoverBinding As Boolean = True
    Public Property CreateAutoDiscoverBinding() As Boolean
        Get
            Return _CreateAutoDiscoverBinding
        End Get
        Set(ByVal value As Boolean)
            _CreateAutoDiscoverBinding = value
        End Set
    End Property

    ''' <summary>
    ''' Returns true if any web server configuration changes are required
    ''' </summary>
    Private ReadOnly Property WebServerConfigurationChangesRequired() As Boolean
        Get
            ' This is True when either AutoDiscover web step is requested. Together with a
            ' selected site id, it gates both the summary and OnDoWork.
            Return (Me.CreateAutoDiscoverBinding OrElse Me.InstallAutoDiscoverApplication)
        End Get
    End Property

    Private _SelectedAutoDiscoverSiteId As String
    Public Property SelectedAutoDiscoverSiteId() As String
        Get
            Return _SelectedAutoDiscoverSiteId
        End Get
        Set(ByVal value As String)
            _SelectedAutoDiscoverSiteId = value
        End Set
    End Property

    Private _InstallAutoDiscoverApplication As Boolean = False
    Public Property InstallAutoDiscoverApplication() As Boolean
        Get
            Return _InstallAutoDiscoverApplication
        End Get
        Set(ByVal value As Boolean)
            _InstallAutoDiscoverApplication = value
        End Set
    End Property

    ''' <summary>
    ''' An empty value means "*" in the binding. The summary and the progress messages show it as
    ''' all unassigned IP addresses.
    ''' </summary>
    Private _ActiveSyncBindingIP As String
    Public Property ActiveSyncBindingIP() As String
        Get
            Return _ActiveSyncBindingIP
        End Get
        Set(ByVal value As String)
            _ActiveSyncBindingIP = value
        End Set
    End Property

    Private _AutoDiscoverBindingIP As String
    Public Property AutoDiscoverBindingIP() As String
        Get
            Return _AutoDiscoverBindingIP
        End Get
        Set(ByVal value As String)
            _AutoDiscoverBindingIP = value
        End Set
    End Property

    Private _ActiveSyncCertificateStoreName As String
    Public Property ActiveSyncCertificateStoreName() As String
        Get
            Return _ActiveSyncCertificateStoreName
        End Get
        Set(ByVal value As String)
            _ActiveSyncCertificateStoreName = value
        End Set
    End Property

    Private _AutoDiscoverCertificateStoreName As String
    Public Property AutoDiscoverCertificateStoreName() As String
        Get
            Return _AutoDiscoverCertificateStoreName
        End Get
        Set(ByVal value As String)
            _AutoDiscoverCertificateStoreName = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing versus non-Nothing decides between the http/80 and https/443 ActiveSync bindings.
    ''' Its store name is used only for https.
    ''' </summary>
    Private _ActiveSyncCertificateHash As Byte()
    Public Property ActiveSyncCertificateHash() As Byte()
        Get
            Return _ActiveSyncCertificateHash
        End Get
        Set(ByVal value As Byte())
            _ActiveSyncCertificateHash = value
        End Set
    End Property

    ''' <summary>
    ''' AutoDiscover always requires this hash. When it is Nothing, OnDoWork throws, and
    ''' GetDnsHostFromCertificate throws as well.
    ''' </summary>
    Private _AutoDiscoverCertificateHash As Byte()
    Public Property AutoDiscoverCertificateHash() As Byte()
        Get
            Return _AutoDiscoverCertificateHash
        End Get
        Set(ByVal value As Byte())
            _AutoDiscoverCertificateHash = value
        End Set
    End Property

    ''' <summary>
    ''' The Required flags decide which records the summary and OnDoWork consider, and the Create
    ''' flags decide whether each one is created automatically. The defaults require both A records
    ''' and the SRV record.
    ''' </summary>
    Private _ActiveSyncDnsARecordRequired As Boolean = True
    Public Property ActiveSyncDnsARecordRequired() As Boolean
        Get
            Return _ActiveSyncDnsARecordRequired
        End Get
        Set(ByVal value As Boolean)
            _ActiveSyncDnsARecordRequired = value
        End Set
    End Property

    Private _AutoDiscoverDnsARecordRequired As Boolean = True
    Public Property AutoDiscoverDnsARecordRequired() As Boolean
        Get
            Return _AutoDiscoverDnsARecordRequired
        End Get
        Set(ByVal value As Boolean)
            _AutoDiscoverDnsARecordRequired = value
        End Set
    End Property

    Private _AutoDiscoverDnsSrvRecordRequired As Boolean = True
    Public Property AutoDiscoverDnsSrvRecordRequired() As Boolean
        Get
            Return _AutoDiscoverDnsSrvRecordRequired
        End Get
        Set(ByVal value As Boolean)
            _AutoDiscoverDnsSrvRecordRequired = value
        End Set
    End Property

    ''' <summary>
    ''' CNAME starts as not required. When both SRV and CNAME are False, GetDnsHostFromCertificate
    ''' is not called.
    ''' </summary>
    Private _AutoDiscoverDnsCnameRecordRequired As Boolean = False
    Public Property AutoDiscoverDnsCnameRecordRequired() As Boolean
        Get
            Return _AutoDiscoverDnsCnameRecordRequired
        End Get
        Set(ByVal value As Boolean)
            _AutoDiscoverDnsCnameRecordRequired = value
        End Set
    End Property

    ''' <summary>
    ''' All Create flags start False. Even with a manageable zone, each required record is therefore
    ''' reported as declined and printed for manual setup until a caller sets the matching flag.
    ''' </summary>
    Private _CreateActiveSyncDnsARecord As Boolean = False
    Public Property CreateActiveSyncDnsARecord() As Boolean
        Get
            Return _CreateActiveSyncDnsARecord
        End Get
        Set(ByVal value As Boolean)
            _CreateActiveSyncDnsARecord = value
        End Set
    End Property

    Private _CreateAutoDiscoverDnsARecord As Boolean = False
    Public Property CreateAutoDiscoverDnsARecord() As Boolean
        Get
            Return _CreateAutoDiscoverDnsARecord
        End Get
        Set(ByVal value As Boolean)
            _CreateAutoDiscoverDnsARecord = value
        End Set
    End Property

    Private _CreateAutoDiscoverDnsSrvRecord As Boolean = False
    Public Property CreateAutoDiscoverDnsSrvRecord() As Boolean
        Get
            Return _CreateAutoDiscoverDnsSrvRecord
        End Get
        Set(ByVal value As Boolean)
            _CreateAutoDiscoverDnsSrvRecord = value
        End Set
    End Property

    Private _CreateAutoDiscoverDnsCnameRecord As Boolean = False
    Public Property CreateAutoDiscoverDnsCnameRecord() As Boolean
        Get
            Return _CreateAutoDiscoverDnsCnameRecord
        End Get
        Set(ByVal value As Boolean)
            _CreateAutoDiscoverDnsCnameRecord = value
        End Set
    End Property

    ''' <summary>
    ''' An empty address is shown as "a public IP address" in the summary and manual details. It
    ''' makes automatic creation throw when the matching Create flag is set.
    ''' </summary>
    Private _ActiveSyncDnsARecordIPAddress As String = String.Empty
    Public Property ActiveSyncDnsARecordIPAddress() As String
        Get
            Return _ActiveSyncDnsARecordIPAddress
        End Get
        Set(ByVal value As String)
            _ActiveSyncDnsARecordIPAddress = value
        End Set
    End Property

    Private _AutoDiscoverDnsARecordIPAddress As String = String.Empty
    Public Property AutoDiscoverDnsARecordIPAddress() As String
        Get
            Return _AutoDiscoverDnsARecordIPAddress
        End Get
        Set(ByVal value As String)
            _AutoDiscoverDnsARecordIPAddress = value
        End Set
    End Property

    Private _ActiveSyncAutoDiscoverCustomConfiguration As CylaTia.Installation.AutodiscoverCustomisation.Protocol = Nothing
    Public ReadOnly Property ActiveSyncAutoDiscoverCustomConfiguration() As CylaTia.Installation.AutodiscoverCustomisation.Protocol
        Get
            ' Once loaded or built, the configuration is cached for the life of the object. The
            ' DomainName setter does not clear it.
            If _ActiveSyncAutoDiscoverCustomConfiguration Is Nothing Then

                ' check if there is an existing ActiveSync/AutoDiscover configuration for the selected domain

                _ActiveSyncAutoDiscoverCustomConfiguration = CylaTia.Installation.AutodiscoverCustomisation.AutodiscoverCustomConfiguration.GetActiveSyncCustomConfiguration(Me.DomainName)

                ' if don't already have a configuration for the selected domain; instantiate a default configuration
                If _ActiveSyncAutoDiscoverCustomConfiguration Is Nothing Then

                    Dim Host As String

                    ' The default host depends on the domain mode. Mode 1 puts the domain value in
                    ' front of DomainName, so a value v with "example.com" gives "v.example.com".
                    ' Mode 2 uses the value as it stands. Any other mode uses DomainName itself.
                    Select Case CylaTia.Installation.ActiveSyncSiteManager.AutoDiscoveryDomainMode
                        Case 1
                            Host = String.Format("{0}.{1}", CylaTia.Installation.ActiveSyncSiteManager.AutoDiscoveryDomainValue, Me.DomainName)
                        Case 2
                            Host = CylaTia.Installation.ActiveSyncSiteManager.AutoDiscoveryDomainValue
                        Case Else
                            Host = Me.DomainName
                    End Select

                    _ActiveSyncAutoDiscoverCustomConfiguration = New CylaTia.Installation.AutodiscoverCustomisation.Protocol("ActiveSync")

                    With _ActiveSyncAutoDiscoverCustomConfiguration
                        .UseSSL = CylaTia.Installation.ActiveSyncSiteManager.AutoDiscoveryReportsSSL
                        ' Port 443 goes with SSL and 80 without, so the reported port always
                        ' matches UseSSL.
                        .Port = DirectCast(IIf(CylaTia.Installation.ActiveSyncSiteManager.AutoDiscoveryReportsSSL, 443, 80), Integer)
                        ' After the host is set, the Modify flag is set so that the summary and
                        ' OnDoWork save this new default even though nothing existed to modify.
                        .Host = Host
                    End With

                    ' remember to create the custom configuration, or update the existing custom configuration
                    Me.ModifyActiveSyncAutoDiscoverCustomConfiguration = True
                End If

            End If

            Return _ActiveSyncAutoDiscoverCustomConfiguration
        End Get
    End Property

    Public ReadOnly Property ActiveSyncAutoDiscoverCustomConfigurationExists() As Boolean
        Get
            ' This property is not cached. Each read asks the stored configuration again, so it
            ' turns True once OnDoWork has saved a configuration.
            Return CylaTia.Installation.AutodiscoverCustomisation.AutodiscoverCustomConfiguration.ActiveSyncCustomConfigurationExists(Me.DomainName)
        End Get
    End Property

    ''' <summary>
    ''' This flag is set by the custom configuration getter when it builds a default. Otherwise a
    ''' caller sets it to request that an existing configuration be overwritten.
    ''' </summary>
    Private _ModifyActiveSyncAutoDiscoverCustomConfiguration As Boolean = False
    Public Property ModifyActiveSyncAutoDiscoverCustomConfiguration() As Boolean
        Get
            Return _ModifyActiveSyncAutoDiscoverCustomConfiguration
        End Get
        Set(ByVal value As Boolean)
            _ModifyActiveSyncAutoDiscoverCustomConfiguration = value
        End Set
    End Property

    ''' <summary>
    ''' Clears the list first, then adds one item per site, with the site name as text and the
    ''' site identifier in Tag. CylaTia sites are included unless IncludeCylaTiaSites is
    ''' False.
    ''' </summary>
    Public Shared Sub LoadListOfSitesWithAllIPSslBindings(ByVal SitesList As System.Windows.Forms.ListView, ByVal Wizard As ActiveSyncConfigurationWizard, Optional ByVal IncludeCylaTiaSites As Boolean = True)
        ' Clearing first lets the list be reloaded without duplicating entries.
        SitesList.Items.Clear()

        Dim EligibleSiteListItem As System.Windows.Forms.ListViewItem
        ' The manager is opened through the wizard's Config object rather than through an instance
        ' of this class, which is why this method can be Shared.
        Using ServerManager As IWebServerManager = Wizard.Config.ServerManagerFactory.InstantiateManager()

            Dim EligibleSites As List(Of IWebSite) = Wizard.Config.GetSitesWithSslBindingOnAllInterfaces(ServerManager)

            For Each WebSite As IWebSite In EligibleSites
                ' if we're excluding CylaTia sites and this is a CylaTia site; skip it
                If IncludeCylaTiaSites OrElse Not WebSite.Name.StartsWith("CylaTia ") Then
                    ' The displayed text is the site name. The identifier is kept in Tag so that a
                    ' selection can be mapped back to a Sites key.
                    EligibleSiteListItem = SitesList.Items.Add(WebSite.Name)
                    EligibleSiteListItem.Tag = WebSite.Identifier
                End If
            Next WebSite

        End Using
    End Sub

End Class
