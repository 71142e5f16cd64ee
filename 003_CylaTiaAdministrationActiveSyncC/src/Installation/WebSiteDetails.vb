Imports CylaTia.Administration.Web.Servers

Namespace Global.CylaTia.Installation

    ''' <summary>
    ''' Installs the ActiveSync and AutoDiscover applications on a web site. Both are served by
    ''' the CylaTia Protocols web application, so each new application points at the Protocols
    ''' site's directory and runs in its application pool.
    ''' </summary>
    Public Class WebSiteDetails

        Private Const ProtocolsSiteName As String = "CylaTia Protocols"
        Private Const ActiveSyncApplicationName As String = "/Microsoft-Server-ActiveSync"
        Private Const AutoDiscoverApplicationName As String = "/Autodiscover"

        Private ReadOnly Site As IWebSite

        Public Sub New(ByVal Site As IWebSite)
            Me.Site = Site
        End Sub

        Public Sub InstallActiveSync(ByVal Factory As IWebServerManagerFactory, ByVal Manager As IWebServerManager)
            InstallProtocolsApplication(ActiveSyncApplicationName, Manager)
        End Sub

        Public Sub InstallAutoDiscover(ByVal Factory As IWebServerManagerFactory, ByVal Manager As IWebServerManager)
            InstallProtocolsApplication(AutoDiscoverApplicationName, Manager)
        End Sub

        ''' <summary>
        ''' Adds the application unless the site has it already. The caller commits the change.
        ''' </summary>
        Private Sub InstallProtocolsApplication(ByVal ApplicationName As String, ByVal Manager As IWebServerManager)
            Dim ProtocolsSite As IWebSite = Manager.GetArbitrarySiteByName(ProtocolsSiteName)
            If ProtocolsSite Is Nothing Then
                Throw New InvalidOperationException(String.Format("The web site ""{0}"" does not exist.", ProtocolsSiteName))
            End If

            If Not Site.Applications.ContainsKey(ApplicationName) Then
                Dim Application As IApplication = Site.AddApplication(ApplicationName, ProtocolsSite.RootApplication.RootVirtualDirectory.PhysicalPath)
                Application.ApplicationPoolName = ProtocolsSite.RootApplication.ApplicationPoolName
            End If
        End Sub

        ''' <summary>
        ''' True when both arrays are Nothing, or hold the same bytes in the same order.
        ''' </summary>
        Public Shared Function ByteArraysEqual(ByVal First As Byte(), ByVal Second As Byte()) As Boolean
            If First Is Nothing OrElse Second Is Nothing Then Return First Is Second
            Return First.SequenceEqual(Second)
        End Function

    End Class

End Namespace
