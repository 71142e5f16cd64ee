' Manages web sites through a web server manager factory that is built once and cached: it finds
' or creates a product site, adds and removes application directories, sets anonymous
' authentication, the app pool, default documents and the document footer, and grants file access.
' Methods that take a SiteId open their own manager, change components through the overload that
' takes the object, then call CommitChanges. Overloads that take an IWebSite or IApplication do
' not commit, so their changes persist only when the manager that owns that object is committed.
' The anonymous proxy password is stored encrypted in the registry by SetProxyPassword and read
' back by GetProxyPassword.
Imports CylaTia.Administration

Namespace Administration.Web.Servers
  Public Class Site

    ''' <summary>
    ''' Filled on the first call to GetWebServerManagerFactory and shared by every method here. If
    ''' the first attempt gives Nothing, later calls try again.
    ''' </summary>
    Private Shared _WebServerManagerFactory As IWebServerManagerFactory

    Public Shared Function GetWebServerManagerFactory() As IWebServerManagerFactory
      If _WebServerManagerFactory Is Nothing Then _WebServerManagerFactory = WebServerManagement.GetManagerFactory
      Return _WebServerManagerFactory
    End Function

    ''' <summary>
    ''' Looks up the site by the friendly name of the installed app. If no site is found and
    ''' creation is allowed, it builds one on all interfaces ("*"). Because the user name is left
    ''' empty, that site runs anonymous requests as IME_USER.
    ''' </summary>
    Public Shared Function GetCylaTiaAppSite(ByVal Manager As IWebServerManager, ByVal AppName As String, Optional ByRef bAllowCreation As Boolean = True) As IWebSite

      Dim strRootWebDir As String = GetInstalledWebAppPath(AppName)
      Dim WebSiteName As String = GetInstalledWebAppFriendlyName(AppName)
      Dim WebSite As IWebSite = Manager.GetArbitrarySiteByName(WebSiteName)

      ' If creation throws, the exception is absorbed and WebSite stays Nothing, so callers must
      ' test the result.
      If WebSite Is Nothing And bAllowCreation = True Then
        Try
          WebSite = WebSite_CreateNew(Manager, WebSiteName, strRootWebDir, AppName, String.Empty, String.Empty, "*")
        Catch ex As Exception
          Dim sMessage As String = ex.Message
          sMessage = ex.StackTrace
        End Try
      End If

      Return WebSite

    End Function

    ''' <summary>
    ''' Commits even when the site or application key is absent, and returns False in that case.
    ''' </summary>
    Public Shared Function SetWebProxyUserAccount(ByVal SiteId As String, ByVal ApplicationName As String, ByRef AccountName As String, ByRef AccountPassword As String, Optional ByRef bForceAppCreate As Boolean = True) As Boolean

      Dim bSuccess As Boolean = False
      Dim WebManagerFactory As IWebServerManagerFactory = GetWebServerManagerFactory()

      If WebManagerFactory IsNot Nothing Then
        Using Manager As IWebServerManager = WebManagerFactory.InstantiateManager
          If Manager.Sites.ContainsKey(SiteId) Then
            Dim Site As IWebSite = Manager.Sites(SiteId)
            If Site.Applications.ContainsKey(ApplicationName) Then
              Dim myApp As IApplication = Site.Applications(ApplicationName)
              bSuccess = SetWebProxyUserAccount(myApp, AccountName, AccountPassword, bForceAppCreate)
            End If
          End If
          ' Persists the authentication change made on myApp, which belongs to this manager.
          Manager.CommitChanges()
        End Using
      End If

      Return bSuccess

    End Function

    ''' <summary>
    ''' Returns True whenever a factory exists. The change is applied only to Component, so its
    ''' owning manager must still commit.
    ''' </summary>
    Public Shared Function SetWebProxyUserAccount(ByVal Component As IWebComponent, ByRef AccountName As String, ByRef AccountPassword As String, Optional ByRef bForceAppCreate As Boolean = True) As Boolean

      Dim bSuccess As Boolean = False
      Dim WebManagerFactory As IWebServerManagerFactory = GetWebServerManagerFactory()
      Dim anonymousAuthenticationConfiguration As IAnonymousAuthenticationConfiguration

      If WebManagerFactory IsNot Nothing Then

        anonymousAuthenticationConfiguration = WebManagerFactory.CreateAuthenticationMethodConfiguration(WebServerManagement.AuthenticationMethod.Anonymous)
        anonymousAuthenticationConfiguration.Enabled = True
        anonymousAuthenticationConfiguration.UserName = AccountName
        anonymousAuthenticationConfiguration.Password = AccountPassword

        Component.ConfigureAuthenticationMethod(anonymousAuthenticationConfiguration)
        bSuccess = True

      End If

      Return bSuccess

    End Function

    ''' <summary>
    ''' If SiteId is not found, RootDir stays empty and SetWebSiteDirectoryPathAccess does nothing.
    ''' </summary>
    Public Shared Sub SetWebSiteDirectoryAccess(ByRef SiteId As String, ByRef AccountName As String)

      Dim RootDir As String = String.Empty
      Dim WebManagerFactory As IWebServerManagerFactory = GetWebServerManagerFactory()

      If WebManagerFactory IsNot Nothing Then
        Using Manager As IWebServerManager = WebManagerFactory.InstantiateManager
          If Manager.Sites.ContainsKey(SiteId) Then
            RootDir = Manager.Sites(SiteId).RootApplication.RootVirtualDirectory.PhysicalPath
          End If
        End Using
      End If

      SetWebSiteDirectoryPathAccess(RootDir, AccountName)

    End Sub

    Private Shared Sub SetWebSiteDirectoryPathAccess(ByVal sPath As String, ByRef AccountName As String)

      If Not String.IsNullOrEmpty(sPath) Then
        GrantSingleDirectoryOwnerReadAccess(sPath, AccountName, False)
        ' The web.config file gets its own grant. For example, sPath "C:\site" checks and grants
        ' "C:\site\web.config".
        If FileExists(sPath & "\web.config") Then GrantSingleDirectoryOwnerReadAccess(sPath & "\web.config", AccountName, False)
      End If

    End Sub

    Public Shared Function RemoveWebDirectory(ByVal Site As IWebSite, ByRef WebDirectoryName As String) As Integer

      ' Adds a leading slash if missing, so "mail" becomes "/mail". The parameter is ByRef, so the
      ' caller's variable is changed too.
      If WebDirectoryName.StartsWith("/") = False Then WebDirectoryName = "/" & WebDirectoryName
      Site.RemoveApplication(WebDirectoryName)

    End Function

    Public Shared Function CreateWebDirectory(ByVal Site As IWebSite, ByRef WebDirectoryName As String, ByRef DirectoryPath As String, Optional ByRef AppPoolMode As Integer = 3, Optional ByRef AppPoolName As String = "CylaTiaAppPool") As IApplication

      Dim App As IApplication = Nothing

      Dim WebManagerFactory As IWebServerManagerFactory = GetWebServerManagerFactory()

      ' If the name already exists, TryGetValue puts the existing application in App, which is
      ' returned unchanged. If the factory is Nothing, the result is Nothing.
      If WebManagerFactory IsNot Nothing AndAlso Site.Applications.TryGetValue(WebDirectoryName, App) = False Then

        App = Site.AddApplication(WebDirectoryName, DirectoryPath)

        Dim authenticationMethodsConfiguration As AuthenticationMethodsConfiguration = New AuthenticationMethodsConfiguration(WebManagerFactory)
        authenticationMethodsConfiguration.AnonymousAuthentication.Enabled = True
        authenticationMethodsConfiguration.BasicAuthentication.Enabled = False
        authenticationMethodsConfiguration.WindowsAuthentication.Enabled = False

        App.ConfigureAuthenticationMethods(authenticationMethodsConfiguration)
        ' A mode of 0 leaves the pool as it is. Any other mode, such as the default 3, assigns
        ' AppPoolName.
        If AppPoolMode <> 0 Then App.ApplicationPoolName = AppPoolName

        ' The read grant goes to the web.config in the site root, not in the new application's
        ' DirectoryPath.
        AddFileSecurity(IO.Path.Combine(Site.RootApplication.RootVirtualDirectory.PhysicalPath, "web.config"), "IME_ADMIN", System.Security.AccessControl.FileSystemRights.Read, System.Security.AccessControl.AccessControlType.Allow)

      End If

      Return App

    End Function

    ''' <summary>
    ''' Returns the result of the IApplication overload, or False when the site or application is
    ''' not found; changes are committed either way.
    ''' </summary>
    Public Shared Function SetDefaultDocument(ByVal SiteId As String, ByVal ApplicationName As String, Optional ByRef DefDoc As String = "") As Boolean

      Dim bSuccess As Boolean = False
      Dim WebManagerFactory As IWebServerManagerFactory = GetWebServerManagerFactory()

      If WebManagerFactory IsNot Nothing Then
        Using Manager As IWebServerManager = WebManagerFactory.InstantiateManager
          If Manager.Sites.ContainsKey(SiteId) Then
            Dim Site As IWebSite = Manager.Sites(SiteId)
            If Site.Applications.ContainsKey(ApplicationName) Then
              Dim myApp As IApplication = Site.Applications(ApplicationName)
              bSuccess = SetDefaultDocument(myApp, DefDoc)
            End If
          End If
          Manager.CommitChanges()
        End Using
      End If

      Return bSuccess

    End Function

    Public Shared Function SetDefaultDocument(ByVal App As IApplication, Optional ByRef DefDoc As String = "") As Boolean

    End Function

    Public Shared Function WebSite_CreateNew(ByVal Manager As IWebServerManager, ByVal strSiteName As String, ByVal strRootDir As String, ByVal AppName As String, Optional ByVal AnonUser As String = "", Optional ByVal AnonPassword As String = "", Optional ByVal sInterface As String = "127.0.0.1") As IWebSite

      Dim NewWebSite As IWebSite = Nothing
      Dim WebManagerFactory As IWebServerManagerFactory = GetWebServerManagerFactory()

      If WebManagerFactory IsNot Nothing Then

        Dim os As New Platform.OSDetails
        ' On a workstation OS nothing is created and Nothing is returned.
        If os.OSProductType = Platform.OSDetails.ProductType.OSTypeWorkStation Then Exit Function

        Try
          ' Binds http on port 80 with the host header AppName plus ".localhost", so "mail" gives
          ' "mail.localhost". If binding to sInterface throws, the next line retries on 127.0.0.1.
          NewWebSite = Manager.AddSite(strSiteName, strRootDir, "http", 80, sInterface, AppName + ".localhost")
        Catch ex As Exception
          NewWebSite = Manager.AddSite(strSiteName, strRootDir, "http", 80, "127.0.0.1", AppName + ".localhost")
        End Try


        ' Set anonymous credentials
        Dim authenticationMethodsConfiguration As AuthenticationMethodsConfiguration = New AuthenticationMethodsConfiguration(WebManagerFactory)
        authenticationMethodsConfiguration.AnonymousAuthentication.Enabled = True
        ' Only when no AnonUser is given does this set the account: IME_USER, with the password
        ' decrypted from the registry.
        If AnonUser = "" Then
          authenticationMethodsConfiguration.AnonymousAuthentication.UserName = "IME_USER"
          authenticationMethodsConfiguration.AnonymousAuthentication.Password = GetProxyPassword("")
        End If
        authenticationMethodsConfiguration.BasicAuthentication.Enabled = False
        authenticationMethodsConfiguration.WindowsAuthentication.Enabled = False
        NewWebSite.ConfigureAuthenticationMethods(authenticationMethodsConfiguration)

        ' Setup the app pool.
        NewWebSite.RootApplication.ApplicationPoolName = "CylaTiaAppPool"

        ' Sets the root application's default document through the IApplication overload.
        SetDefaultDocument(NewWebSite.RootApplication, "DEFAULT.ASPX")

      End If

      Return NewWebSite

    End Function

    ''' <summary>
    ''' Opens its own manager and commits after applying the footer setting to the site.
    ''' </summary>
    Public Shared Sub SetDefaultFooter(ByVal SiteId As String, ByVal ApplicationName As String, ByRef bStatus As Boolean)
      Dim WebManagerFactory As IWebServerManagerFactory = GetWebServerManagerFactory()

      If WebManagerFactory IsNot Nothing Then
        Using Manager As IWebServerManager = WebManagerFactory.InstantiateManager
          If Manager.Sites.ContainsKey(SiteId) Then
            Dim Site As IWebSite = Manager.Sites(SiteId)
            SetDefaultFooter(Site, bStatus)
          End If
          Manager.CommitChanges()
        End Using
      End If

    End Sub

    ''' <summary>
    ''' The footer is switched on or off to match bStatus.
    ''' </summary>
    Public Shared Sub SetDefaultFooter(ByVal Site As IWebSite, ByRef bStatus As Boolean)

      Dim DocumentFooterConfiguration As DocumentFooterConfiguration = New DocumentFooterConfiguration()
      DocumentFooterConfiguration.Enabled = bStatus
      Site.ApplyDocumentFooterConfiguration(DocumentFooterConfiguration)

    End Sub

    ''' <summary>
    ''' Encrypts Password and stores the result as the "Hash" registry value, which GetProxyPassword
    ''' reads back.
    ''' </summary>
    Public Shared Sub SetProxyPassword(ByVal Password As String, Optional ByVal sHost As String = "")

      Dim Crypto As New Crypto

      Crypto.SourceString = Password
      Dim err As Integer = Crypto.Encrypt

      RegistryAccess.SetRegistryString("SOFTWARE\cylatia\cylatia\System", "Hash", Crypto.TargetString, &H80000002)

      Crypto = Nothing

    End Sub

    Public Shared Function GetProxyPassword(Optional ByVal sHost As String = "") As String

      Dim Crypto As New Crypto
      ' Reads the same "Hash" value that SetProxyPassword writes, with an empty string as the
      ' default.
      Dim EncPassword = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\System", "Hash", "", "")
      Crypto.SourceString = EncPassword
      Dim err As Integer = Crypto.Decrypt
      GetProxyPassword = Crypto.TargetString

      Crypto = Nothing

    End Function

    ''' <summary>
    ''' Returns True when IIS is installed. Otherwise the answer comes from the OS details.
    ''' </summary>
    Public Shared Function IISSupportMultipleSites() As Boolean

      Dim ret As Boolean = True
      Dim myOS As New Platform.OSDetails

      If WebServerManagement.IsServerTypeInstalled(WebServerManagement.WebServerType.InternetInformationServer) = False Then
        ret = myOS.SupportsMultipleIISSites
      Else
        ret = True
      End If

      Return ret

    End Function

  End Class

End Namespace
