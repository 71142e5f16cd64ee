Imports CylaTia.Administration.Web.Servers

''' <summary>
''' The installer's web-server routines that 006's Administration.Web.Servers.Site does not hold
''' (Site's Shared members are imported by the project and called by name).
''' </summary>
Public Module modIISLibrary

    Public Class ASPNetEnvironment
        Public ASPNetSiteFrameworkVersion As String = ""
    End Class

    Public Function ConfigurableWebServerIsAvailable() As Boolean
        Return GetWebServerManagerFactory() IsNot Nothing
    End Function

    ''' <summary>
    ''' Every application of every site whose path is "/" &amp; AliasName, and with
    ''' bIncludeChildren also the applications below it.
    ''' </summary>
    Public Function FindApplications(ByVal Manager As IWebServerManager, ByVal AliasName As String, ByVal bIncludeChildren As Boolean) As List(Of IApplication)
        Dim sPath As String = "/" & AliasName.TrimStart("/"c)
        Dim Found As New List(Of IApplication)
        For Each Site As IWebSite In Manager.Sites.Values
            For Each App As KeyValuePair(Of String, IApplication) In Site.Applications
                If String.Compare(App.Key, sPath, True) = 0 OrElse (bIncludeChildren AndAlso App.Key.StartsWith(sPath & "/", StringComparison.OrdinalIgnoreCase)) Then
                    Found.Add(App.Value)
                End If
            Next
        Next
        Return Found
    End Function

    ''' <summary>
    ''' Runs the application's pool on the given framework version; an empty version or a missing
    ''' pool leaves it as it is.
    ''' </summary>
    Public Sub ConfigureVirtualDirectoryFrameworkSiteMaps(ByVal Manager As IWebServerManager, ByVal App As IApplication, ByVal sFWVersion As String)
        If sFWVersion <> "" AndAlso Manager.ApplicationPools.ContainsKey(App.ApplicationPoolName) Then
            Manager.ApplicationPools(App.ApplicationPoolName).ManagedRuntimeVersion = sFWVersion
            Manager.CommitChanges()
        End If
    End Sub

    ''' <summary>
    ''' The installed IIS major version (HKLM\SOFTWARE\Microsoft\InetStp MajorVersion), 0 when none.
    ''' </summary>
    Public Function IISMajorVersion() As Integer
        Return GetRegistryLong("SOFTWARE\Microsoft\InetStp", "MajorVersion", 0)
    End Function

    Public Function IIS_6_Installed() As Boolean
        Return IISMajorVersion() = 6
    End Function

    Public Function AppPoolExists(ByVal AppPoolName As String) As Boolean
        Using Manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
            Return Manager.ApplicationPools.ContainsKey(AppPoolName)
        End Using
    End Function

    Public Function CreateNewAppPool(ByVal AppPoolName As String, ByVal UserName As String, ByVal Password As String, ByVal FrameworkVersion As String) As Boolean
        Using Manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
            Dim Pool As IApplicationPool = Manager.AddApplicationPool(AppPoolName)
            Pool.ManagedRuntimeVersion = FrameworkVersion
            Pool.SetIdentity(UserName, Password)
            Manager.CommitChanges()
        End Using
        Return True
    End Function

    Public Function SetAppPoolIdentity(ByVal AppPoolName As String, ByVal UserName As String, ByVal Password As String) As Boolean
        Using Manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
            If Not Manager.ApplicationPools.ContainsKey(AppPoolName) Then Return False
            Manager.ApplicationPools(AppPoolName).SetIdentity(UserName, Password)
            Manager.CommitChanges()
        End Using
        Return True
    End Function

    ''' <summary>
    ''' The framework version the named pool runs; Manager is opened here when Nothing is given.
    ''' </summary>
    Public Function DetectASPNetEnvironment(ByVal AppPoolName As String, ByVal Manager As IWebServerManager, ByVal Site As IWebSite) As ASPNetEnvironment
        Dim Env As New ASPNetEnvironment
        Dim OwnManager As IWebServerManager = Nothing
        If Manager Is Nothing Then
            OwnManager = GetWebServerManagerFactory().InstantiateManager()
            Manager = OwnManager
        End If
        If Manager.ApplicationPools.ContainsKey(AppPoolName) Then Env.ASPNetSiteFrameworkVersion = Manager.ApplicationPools(AppPoolName).ManagedRuntimeVersion
        If OwnManager IsNot Nothing Then OwnManager.Dispose()
        Return Env
    End Function

    Public Function AddUserToGroup(ByVal LogonID As String, ByVal Group As String) As Boolean
        Return AddUserToLocal(Group, LogonID, GetNodeName())
    End Function

End Module
