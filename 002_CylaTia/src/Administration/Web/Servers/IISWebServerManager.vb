Imports System.Net
Imports MWA = Microsoft.Web.Administration

Namespace Administration.Web.Servers

    Friend Class IISWebServerManagerFactory
        Implements IWebServerManagerFactory

        Public Function InstantiateManager() As IWebServerManager Implements IWebServerManagerFactory.InstantiateManager
            Return New IISWebServerManager(New MWA.ServerManager())
        End Function

        Public Function CreateAuthenticationMethodConfiguration(ByVal Method As WebServerManagement.AuthenticationMethod) As IAuthenticationMethodConfiguration Implements IWebServerManagerFactory.CreateAuthenticationMethodConfiguration
            Return New IISAuthenticationConfiguration(Method)
        End Function
    End Class

    Friend Class IISAuthenticationConfiguration
        Implements IAnonymousAuthenticationConfiguration

        Public Sub New(ByVal Method As WebServerManagement.AuthenticationMethod)
            _Method = Method
        End Sub

        Private ReadOnly _Method As WebServerManagement.AuthenticationMethod
        Public ReadOnly Property Method() As WebServerManagement.AuthenticationMethod Implements IAuthenticationMethodConfiguration.Method
            Get
                Return _Method
            End Get
        End Property
        Public Property Enabled() As Boolean Implements IAuthenticationMethodConfiguration.Enabled
        Public Property UserName() As String Implements IAnonymousAuthenticationConfiguration.UserName
        Public Property Password() As String Implements IAnonymousAuthenticationConfiguration.Password

        ''' <summary>Writes the setting to the authentication section of a web configuration.</summary>
        Friend Shared Sub Apply(ByVal Configuration As MWA.Configuration, ByVal Method As IAuthenticationMethodConfiguration)
            Dim sName As String = Method.Method.ToString()
            Dim Section As MWA.ConfigurationSection = Configuration.GetSection("system.webServer/security/authentication/" & sName.ToLowerInvariant().Substring(0, 1) & sName.Substring(1) & "Authentication")
            Section("enabled") = Method.Enabled
            Dim Anonymous As IAnonymousAuthenticationConfiguration = TryCast(Method, IAnonymousAuthenticationConfiguration)
            If Anonymous Is Nothing Then Return
            If Anonymous.UserName IsNot Nothing Then Section("userName") = Anonymous.UserName
            If Anonymous.Password IsNot Nothing Then Section("password") = Anonymous.Password
        End Sub
    End Class

    ''' <summary>Compares application paths without case and without a leading "/".</summary>
    Friend Class ApplicationPathComparer
        Implements IEqualityComparer(Of String)

        Private Shared Function Normalise(ByVal Path As String) As String
            Return If(Path, "").TrimStart("/"c).ToLowerInvariant()
        End Function

        Public Overloads Function Equals(ByVal x As String, ByVal y As String) As Boolean Implements IEqualityComparer(Of String).Equals
            Return Normalise(x) = Normalise(y)
        End Function

        Public Overloads Function GetHashCode(ByVal obj As String) As Integer Implements IEqualityComparer(Of String).GetHashCode
            Return Normalise(obj).GetHashCode()
        End Function
    End Class

    Friend Class IISWebServerManager
        Implements IWebServerManager

        Private ReadOnly _Manager As MWA.ServerManager
        Private _Sites As Dictionary(Of String, IWebSite)

        Public Sub New(ByVal Manager As MWA.ServerManager)
            _Manager = Manager
        End Sub

        Public ReadOnly Property Sites() As Dictionary(Of String, IWebSite) Implements IWebServerManager.Sites
            Get
                If _Sites Is Nothing Then
                    _Sites = New Dictionary(Of String, IWebSite)(StringComparer.OrdinalIgnoreCase)
                    For Each Site As MWA.Site In _Manager.Sites
                        If Not _Sites.ContainsKey(Site.Name) Then _Sites.Add(Site.Name, New IISWebSite(Site))
                    Next
                End If
                Return _Sites
            End Get
        End Property

        Public ReadOnly Property ApplicationPools() As Dictionary(Of String, IApplicationPool) Implements IWebServerManager.ApplicationPools
            Get
                Dim Pools As New Dictionary(Of String, IApplicationPool)(StringComparer.OrdinalIgnoreCase)
                For Each Pool As MWA.ApplicationPool In _Manager.ApplicationPools
                    If Not Pools.ContainsKey(Pool.Name) Then Pools.Add(Pool.Name, New IISApplicationPool(Pool))
                Next
                Return Pools
            End Get
        End Property

        Public Function GetArbitrarySiteByName(ByVal Name As String) As IWebSite Implements IWebServerManager.GetArbitrarySiteByName
            Dim Site As IWebSite = Nothing
            Sites.TryGetValue(Name, Site)
            Return Site
        End Function

        Public Function AddSite(ByVal Name As String, ByVal PhysicalPath As String, ByVal Protocol As String, ByVal Port As Integer, ByVal IPAddress As String, ByVal Host As String) As IWebSite Implements IWebServerManager.AddSite
            Dim Site As New IISWebSite(_Manager.Sites.Add(Name, Protocol, IISBinding.Format(IPAddress, Port, Host), PhysicalPath))
            Sites(Site.Name) = Site
            Return Site
        End Function

        Public Function AddApplicationPool(ByVal Name As String) As IApplicationPool Implements IWebServerManager.AddApplicationPool
            Return New IISApplicationPool(_Manager.ApplicationPools.Add(Name))
        End Function

        Public Sub CommitChanges() Implements IWebServerManager.CommitChanges
            _Manager.CommitChanges()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _Manager.Dispose()
        End Sub
    End Class

    Friend Class IISWebSite
        Implements IWebSite

        Private ReadOnly _Site As MWA.Site

        Public Sub New(ByVal Site As MWA.Site)
            _Site = Site
        End Sub

        Public ReadOnly Property Name() As String Implements IWebSite.Name
            Get
                Return _Site.Name
            End Get
        End Property

        Public ReadOnly Property Identifier() As String Implements IWebSite.Identifier
            Get
                Return _Site.Name
            End Get
        End Property

        Public ReadOnly Property Bindings() As List(Of IBinding) Implements IWebSite.Bindings
            Get
                Return _Site.Bindings.Select(Function(b) CType(New IISBinding(b), IBinding)).ToList()
            End Get
        End Property

        Public ReadOnly Property Applications() As Dictionary(Of String, IApplication) Implements IWebSite.Applications
            Get
                Dim Apps As New Dictionary(Of String, IApplication)(New ApplicationPathComparer())
                For Each App As MWA.Application In _Site.Applications
                    If Not Apps.ContainsKey(App.Path) Then Apps.Add(App.Path, New IISApplication(App))
                Next
                Return Apps
            End Get
        End Property

        Public ReadOnly Property RootApplication() As IApplication Implements IWebSite.RootApplication
            Get
                Dim App As IApplication = Nothing
                Applications.TryGetValue("/", App)
                Return App
            End Get
        End Property

        Public ReadOnly Property HasHttpsBinding() As Boolean Implements IWebSite.HasHttpsBinding
            Get
                Return GetArbitraryHttpsBinding() IsNot Nothing
            End Get
        End Property

        Public Function GetArbitraryHttpsBinding() As IBinding Implements IWebSite.GetArbitraryHttpsBinding
            Return Bindings.FirstOrDefault(Function(b) String.Equals(b.Protocol, "https", StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetHttpBinding(ByVal Protocol As String, ByVal Port As Integer, ByVal IPAddress As String, ByVal Host As String) As IBinding Implements IWebSite.GetHttpBinding
            Dim sAddress As String = If(IPAddress, "")
            If sAddress = "*" Then sAddress = ""
            For Each Binding As IBinding In Bindings
                If String.Equals(Binding.Protocol, Protocol, StringComparison.OrdinalIgnoreCase) _
                    AndAlso (Port = 0 OrElse Binding.Port = Port) _
                    AndAlso (String.Equals(sAddress, "any", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(Binding.IPAddress, sAddress, StringComparison.OrdinalIgnoreCase)) _
                    AndAlso String.Equals(Binding.Host, If(Host, ""), StringComparison.OrdinalIgnoreCase) Then
                    Return Binding
                End If
            Next
            Return Nothing
        End Function

        Public Function AddBinding(ByVal Protocol As String, ByVal Port As Integer, ByVal IPAddress As String, ByVal Host As String) As IBinding Implements IWebSite.AddBinding
            Dim Binding As MWA.Binding = _Site.Bindings.CreateElement()
            Binding.Protocol = Protocol
            Binding.BindingInformation = IISBinding.Format(IPAddress, Port, Host)
            Return New IISBinding(_Site.Bindings.Add(Binding))
        End Function

        Public Function AddBinding(ByVal BindingInformation As String, ByVal CertificateHash As Byte(), ByVal CertificateStoreName As String) As IBinding Implements IWebSite.AddBinding
            Dim Binding As MWA.Binding = _Site.Bindings.CreateElement()
            Binding.Protocol = "https"
            Binding.BindingInformation = BindingInformation
            Binding.CertificateHash = CertificateHash
            Binding.CertificateStoreName = CertificateStoreName
            Return New IISBinding(_Site.Bindings.Add(Binding))
        End Function

        Public Sub RemoveBinding(ByVal Binding As IBinding) Implements IWebSite.RemoveBinding
            _Site.Bindings.Remove(CType(Binding, IISBinding).Binding)
        End Sub

        Public Function AddApplication(ByVal Path As String, ByVal PhysicalPath As String) As IApplication Implements IWebSite.AddApplication
            If Not Path.StartsWith("/") Then Path = "/" & Path
            Return New IISApplication(_Site.Applications.Add(Path, PhysicalPath))
        End Function

        Public Sub RemoveApplication(ByVal Path As String) Implements IWebSite.RemoveApplication
            Dim App As IApplication = Nothing
            If Applications.TryGetValue(Path, App) Then _Site.Applications.Remove(CType(App, IISApplication).Application)
        End Sub

        Public Sub ApplyDocumentFooterConfiguration(ByVal Configuration As DocumentFooterConfiguration) Implements IWebSite.ApplyDocumentFooterConfiguration
            _Site.GetWebConfiguration().GetSection("system.webServer/staticContent")("enableDocFooter") = Configuration.Enabled
        End Sub

        Public Sub ConfigureAuthenticationMethod(ByVal Configuration As IAuthenticationMethodConfiguration) Implements IWebComponent.ConfigureAuthenticationMethod
            IISAuthenticationConfiguration.Apply(_Site.GetWebConfiguration(), Configuration)
        End Sub

        Public Sub ConfigureAuthenticationMethods(ByVal Configuration As AuthenticationMethodsConfiguration) Implements IWebComponent.ConfigureAuthenticationMethods
            For Each Method As IAuthenticationMethodConfiguration In Configuration.Methods()
                ConfigureAuthenticationMethod(Method)
            Next
        End Sub
    End Class

    Friend Class IISApplication
        Implements IApplication

        Friend ReadOnly Application As MWA.Application

        Public Sub New(ByVal Application As MWA.Application)
            Me.Application = Application
        End Sub

        Public ReadOnly Property Path() As String Implements IApplication.Path
            Get
                Return Application.Path
            End Get
        End Property

        Public Property ApplicationPoolName() As String Implements IApplication.ApplicationPoolName
            Get
                Return Application.ApplicationPoolName
            End Get
            Set(ByVal value As String)
                Application.ApplicationPoolName = value
            End Set
        End Property

        Public ReadOnly Property RootVirtualDirectory() As IVirtualDirectory Implements IApplication.RootVirtualDirectory
            Get
                Dim Directory As MWA.VirtualDirectory = Application.VirtualDirectories("/")
                If Directory Is Nothing Then Return Nothing
                Return New IISVirtualDirectory(Directory)
            End Get
        End Property

        Public Sub ConfigureAuthenticationMethod(ByVal Configuration As IAuthenticationMethodConfiguration) Implements IWebComponent.ConfigureAuthenticationMethod
            IISAuthenticationConfiguration.Apply(Application.GetWebConfiguration(), Configuration)
        End Sub

        Public Sub ConfigureAuthenticationMethods(ByVal Configuration As AuthenticationMethodsConfiguration) Implements IWebComponent.ConfigureAuthenticationMethods
            For Each Method As IAuthenticationMethodConfiguration In Configuration.Methods()
                ConfigureAuthenticationMethod(Method)
            Next
        End Sub
    End Class

    Friend Class IISVirtualDirectory
        Implements IVirtualDirectory

        Private ReadOnly _Directory As MWA.VirtualDirectory

        Public Sub New(ByVal Directory As MWA.VirtualDirectory)
            _Directory = Directory
        End Sub

        Public Property PhysicalPath() As String Implements IVirtualDirectory.PhysicalPath
            Get
                Return _Directory.PhysicalPath
            End Get
            Set(ByVal value As String)
                _Directory.PhysicalPath = value
            End Set
        End Property
    End Class

    Friend Class IISApplicationPool
        Implements IApplicationPool

        Private ReadOnly _Pool As MWA.ApplicationPool

        Public Sub New(ByVal Pool As MWA.ApplicationPool)
            _Pool = Pool
        End Sub

        Public ReadOnly Property Name() As String Implements IApplicationPool.Name
            Get
                Return _Pool.Name
            End Get
        End Property

        Public Property ManagedRuntimeVersion() As String Implements IApplicationPool.ManagedRuntimeVersion
            Get
                Return _Pool.ManagedRuntimeVersion
            End Get
            Set(ByVal value As String)
                _Pool.ManagedRuntimeVersion = value
            End Set
        End Property

        Public Sub SetIdentity(ByVal UserName As String, ByVal Password As String) Implements IApplicationPool.SetIdentity
            _Pool.ProcessModel.IdentityType = MWA.ProcessModelIdentityType.SpecificUser
            _Pool.ProcessModel.UserName = UserName
            _Pool.ProcessModel.Password = Password
        End Sub
    End Class

    ''' <summary>A binding read from its "IP:port:host" text, where "*" stands for all addresses.</summary>
    Friend Class IISBinding
        Implements IBinding

        Friend ReadOnly Binding As MWA.Binding

        Public Sub New(ByVal Binding As MWA.Binding)
            Me.Binding = Binding
        End Sub

        Friend Shared Function Format(ByVal IPAddress As String, ByVal Port As Integer, ByVal Host As String) As String
            Return If(String.IsNullOrEmpty(IPAddress), "*", IPAddress) & ":" & Port & ":" & Host
        End Function

        Private Function Part(ByVal Index As Integer) As String
            Dim Parts() As String = Binding.BindingInformation.Split(":"c)
            Return If(Parts.Length > Index, Parts(Index), "")
        End Function

        Public ReadOnly Property Protocol() As String Implements IBinding.Protocol
            Get
                Return Binding.Protocol
            End Get
        End Property

        Public Property Host() As String Implements IBinding.Host
            Get
                Return Part(2)
            End Get
            Set(ByVal value As String)
                Binding.BindingInformation = Format(IPAddress, Port, value)
            End Set
        End Property

        Public Property IPAddress() As String Implements IBinding.IPAddress
            Get
                Return If(Part(0) = "*", "", Part(0))
            End Get
            Set(ByVal value As String)
                Binding.BindingInformation = Format(value, Port, Host)
            End Set
        End Property

        Public Property Port() As Integer Implements IBinding.Port
            Get
                Dim Value As Integer
                Integer.TryParse(Part(1), Value)
                Return Value
            End Get
            Set(ByVal value As Integer)
                Binding.BindingInformation = Format(IPAddress, value, Host)
            End Set
        End Property

        Public ReadOnly Property EndPoint() As IPEndPoint Implements IBinding.EndPoint
            Get
                Return Binding.EndPoint
            End Get
        End Property

        Public ReadOnly Property CertificateHash() As Byte() Implements IBinding.CertificateHash
            Get
                Return Binding.CertificateHash
            End Get
        End Property

        Public ReadOnly Property CertificateStoreName() As String Implements IBinding.CertificateStoreName
            Get
                Return Binding.CertificateStoreName
            End Get
        End Property

        Public ReadOnly Property BindsToAllAvailableIPAddresses() As Boolean Implements IBinding.BindsToAllAvailableIPAddresses
            Get
                Return IPAddress = ""
            End Get
        End Property
    End Class

End Namespace
