Imports System.Net

Namespace Administration.Web.Servers

    ''' <summary>
    ''' Opens managers of one kind of web server and makes the authentication settings it takes.
    ''' </summary>
    Public Interface IWebServerManagerFactory
        Function InstantiateManager() As IWebServerManager
        Function CreateAuthenticationMethodConfiguration(ByVal Method As WebServerManagement.AuthenticationMethod) As IAuthenticationMethodConfiguration
    End Interface

    ''' <summary>
    ''' The sites and application pools of a web server. Changes are saved by CommitChanges.
    ''' </summary>
    Public Interface IWebServerManager
        Inherits IDisposable
        ''' <summary>Keyed by IWebSite.Identifier, the site name.</summary>
        ReadOnly Property Sites() As Dictionary(Of String, IWebSite)
        ReadOnly Property ApplicationPools() As Dictionary(Of String, IApplicationPool)
        ''' <summary>The first site with this name, or Nothing.</summary>
        Function GetArbitrarySiteByName(ByVal Name As String) As IWebSite
        Function AddSite(ByVal Name As String, ByVal PhysicalPath As String, ByVal Protocol As String, ByVal Port As Integer, ByVal IPAddress As String, ByVal Host As String) As IWebSite
        Function AddApplicationPool(ByVal Name As String) As IApplicationPool
        Sub CommitChanges()
    End Interface

    ''' <summary>A site or an application: both take authentication settings.</summary>
    Public Interface IWebComponent
        Sub ConfigureAuthenticationMethod(ByVal Configuration As IAuthenticationMethodConfiguration)
        Sub ConfigureAuthenticationMethods(ByVal Configuration As AuthenticationMethodsConfiguration)
    End Interface

    Public Interface IWebSite
        Inherits IWebComponent
        ReadOnly Property Name() As String
        ReadOnly Property Identifier() As String
        ReadOnly Property Bindings() As List(Of IBinding)
        ''' <summary>Keyed by application path ("/", "/WebMail"); lookups ignore case and a leading "/".</summary>
        ReadOnly Property Applications() As Dictionary(Of String, IApplication)
        ReadOnly Property RootApplication() As IApplication
        ReadOnly Property HasHttpsBinding() As Boolean
        Function GetArbitraryHttpsBinding() As IBinding
        ''' <summary>
        ''' The first binding of this protocol; Port 0 and IPAddress "any" match every port and
        ''' address, an empty IPAddress matches bindings on all addresses.
        ''' </summary>
        Function GetHttpBinding(ByVal Protocol As String, ByVal Port As Integer, ByVal IPAddress As String, ByVal Host As String) As IBinding
        Function AddBinding(ByVal Protocol As String, ByVal Port As Integer, ByVal IPAddress As String, ByVal Host As String) As IBinding
        ''' <summary>An https binding from "IP:port:host" text and a certificate.</summary>
        Function AddBinding(ByVal BindingInformation As String, ByVal CertificateHash As Byte(), ByVal CertificateStoreName As String) As IBinding
        Sub RemoveBinding(ByVal Binding As IBinding)
        Function AddApplication(ByVal Path As String, ByVal PhysicalPath As String) As IApplication
        Sub RemoveApplication(ByVal Path As String)
        Sub ApplyDocumentFooterConfiguration(ByVal Configuration As DocumentFooterConfiguration)
    End Interface

    Public Interface IApplication
        Inherits IWebComponent
        ReadOnly Property Path() As String
        Property ApplicationPoolName() As String
        ReadOnly Property RootVirtualDirectory() As IVirtualDirectory
    End Interface

    Public Interface IVirtualDirectory
        Property PhysicalPath() As String
    End Interface

    Public Interface IApplicationPool
        ReadOnly Property Name() As String
        Property ManagedRuntimeVersion() As String
        ''' <summary>Runs the pool as this account.</summary>
        Sub SetIdentity(ByVal UserName As String, ByVal Password As String)
    End Interface

    Public Interface IBinding
        ReadOnly Property Protocol() As String
        Property Host() As String
        ''' <summary>Empty when the binding takes all addresses.</summary>
        Property IPAddress() As String
        Property Port() As Integer
        ReadOnly Property EndPoint() As IPEndPoint
        ReadOnly Property CertificateHash() As Byte()
        ReadOnly Property CertificateStoreName() As String
        ReadOnly Property BindsToAllAvailableIPAddresses() As Boolean
    End Interface

    Public Interface IAuthenticationMethodConfiguration
        ReadOnly Property Method() As WebServerManagement.AuthenticationMethod
        Property Enabled() As Boolean
    End Interface

    Public Interface IAnonymousAuthenticationConfiguration
        Inherits IAuthenticationMethodConfiguration
        ''' <summary>Nothing leaves the account as it is.</summary>
        Property UserName() As String
        Property Password() As String
    End Interface

    ''' <summary>Anonymous, basic and Windows authentication of one site or application.</summary>
    Public Class AuthenticationMethodsConfiguration
        Public ReadOnly Property AnonymousAuthentication() As IAnonymousAuthenticationConfiguration
        Public ReadOnly Property BasicAuthentication() As IAuthenticationMethodConfiguration
        Public ReadOnly Property WindowsAuthentication() As IAuthenticationMethodConfiguration

        Public Sub New(ByVal Factory As IWebServerManagerFactory)
            AnonymousAuthentication = CType(Factory.CreateAuthenticationMethodConfiguration(WebServerManagement.AuthenticationMethod.Anonymous), IAnonymousAuthenticationConfiguration)
            BasicAuthentication = Factory.CreateAuthenticationMethodConfiguration(WebServerManagement.AuthenticationMethod.Basic)
            WindowsAuthentication = Factory.CreateAuthenticationMethodConfiguration(WebServerManagement.AuthenticationMethod.Windows)
        End Sub

        Public Function Methods() As IAuthenticationMethodConfiguration()
            Return New IAuthenticationMethodConfiguration() {AnonymousAuthentication, BasicAuthentication, WindowsAuthentication}
        End Function
    End Class

    ''' <summary>Whether the server appends its document footer to the pages of a site.</summary>
    Public Class DocumentFooterConfiguration
        Public Property Enabled() As Boolean
    End Class

    Public Class WebServerManagement

        Public Enum AuthenticationMethod
            Anonymous
            Basic
            Windows
        End Enum

        Public Enum WebServerType
            InternetInformationServer
        End Enum

        ''' <summary>
        ''' IIS counts as installed from version 7, the first managed through
        ''' Microsoft.Web.Administration: HKLM\SOFTWARE\Microsoft\InetStp MajorVersion.
        ''' </summary>
        Public Shared Function IsServerTypeInstalled(ByVal ServerType As WebServerType) As Boolean
            Return RegistryAccess.GetRegistryLong("SOFTWARE\Microsoft\InetStp", "MajorVersion", 0, "") >= 7
        End Function

        ''' <summary>The factory of the installed web server, or Nothing when none is.</summary>
        Public Shared Function GetManagerFactory() As IWebServerManagerFactory
            If IsServerTypeInstalled(WebServerType.InternetInformationServer) Then Return New IISWebServerManagerFactory()
            Return Nothing
        End Function

    End Class

End Namespace
