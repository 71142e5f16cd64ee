' Wizard page that offers to host AutoDiscover on a site whose SSL binding covers all unassigned
' IP addresses. IsCurrentlyRelevant fills the site list and shows the page only when AutoDiscover
' is being configured and at least one such site exists. ValidatePage checks the Yes/No choice and
' the selection. OnPageAdvance then writes the result into Config, reading the chosen site's HTTPS
' binding for its IP address and certificate. The radio buttons enable or disable the list.
Imports CylaTia.Forms
Imports CylaTia.Administration.Web.Servers

''' <summary>
''' Prompts the user to activate AutoDiscover on one of the detected sites SSL bindings.
''' On the all IP sites.
''' </summary>
Public Class ResolveSitesWithSSLBindingsOnAllInterfaces
    Inherits ActiveSyncConfigurationWizardPage

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "SSL Bindings On All IPs"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Detected SSL bindings for all unassigned IP addresses."
        End Get
    End Property

    Public Overrides ReadOnly Property Position() As WizardPagePosition
        Get
            Return WizardPagePosition.Middle
        End Get
    End Property

    Protected Overrides Function ValidatePage() As Boolean
        ' Passes when No is chosen, the list is empty, or exactly one site is selected; Yes with
        ' nothing selected fails.
        Dim valid As Boolean = NoRadioButton.Checked OrElse SitesList.Items.Count = 0 OrElse SitesList.SelectedItems.Count = 1

        If Not valid Then
            ProvideErrorFeedback(SitesList, "You must select the site on which you wish to install AutoDiscover before you can continue.")
        End If

        'The user has selected the default site, however the default site cannot be used.
        If YesRadioButton.Checked AndAlso SitesList.SelectedItems.Count = 1 AndAlso SitesList.SelectedItems(0).Text.StartsWith("CylaTia ") Then
            ' This check runs even after the first one failed, so feedback can be given twice.
            valid = False
            ProvideErrorFeedback(SitesList, "This site cannot be used for AutoDiscover. " & _
                                            "You must select a different site from this list, " & _
                                            "or choose the ""No"" option, and release the bindings for these sites.")
        End If

        Return valid
    End Function

    Public Overrides Function IsCurrentlyRelevant() As Boolean
        ' The list is reloaded each time relevance is queried, so it reflects the current server
        ' state.
        If Config.ConfigureAutoDiscover Then
            'Load the list of servers and their endpoints.
            ActiveSyncConfiguration.LoadListOfSitesWithAllIPSslBindings(SitesList, Wizard, False)

            Return SitesList.Items.Count > 0

        End If

        Return False
    End Function

    Public Overrides Sub OnPageAdvance()
        If SitesList.Items.Count > 0 Then
            If YesRadioButton.Checked Then
                ' The item Tag holds the site id; ValidatePage requires exactly one selection when
                ' Yes is checked and the list is not empty.
                Config.SelectedAutoDiscoverSiteId = CStr(SitesList.SelectedItems(0).Tag)
                Config.AutoDiscoverDeploymentMode = AutoDiscoverDeploymentMode.SslBindingOnAllInterfacesSite
                Config.InstallAutoDiscoverApplication = True
                Config.CreateAutoDiscoverBinding = True

                ' An A and an SRV record are required for this mode, but not a CNAME.
                Config.AutoDiscoverDnsARecordRequired = True
                Config.AutoDiscoverDnsSrvRecordRequired = True
                Config.AutoDiscoverDnsCnameRecordRequired = False

                Using manager As IWebServerManager = Config.ServerManagerFactory.InstantiateManager

                    Dim site As IWebSite = Nothing
                    ' If the id is no longer among the manager's sites, the binding IP and
                    ' certificate fields keep their previous values.
                    If manager.Sites.TryGetValue(Config.SelectedAutoDiscoverSiteId, site) Then

                        'Get the IP address and cert from the site's SSL binding.
                        Dim sslBinding As IBinding = site.GetHttpBinding("https", 0, "", "")

                        Config.AutoDiscoverBindingIP = sslBinding.IPAddress
                        Config.AutoDiscoverCertificateHash = sslBinding.CertificateHash
                        Config.AutoDiscoverCertificateStoreName = sslBinding.CertificateStoreName
                    End If

                End Using
            Else
                ' When the list is empty, neither branch runs and the deployment mode is left
                ' unchanged.
                Config.AutoDiscoverDeploymentMode = AutoDiscoverDeploymentMode.NotSelected
            End If
        End If
    End Sub

    Private Sub UpdateControlsState()
        ' Both radio handlers call this, so the list is selectable only while Yes is checked.
        SitesList.Enabled = YesRadioButton.Checked
    End Sub

    Private Sub YesRadioButton_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles YesRadioButton.CheckedChanged
        UpdateControlsState()
    End Sub

    Private Sub NoRadioButton_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NoRadioButton.CheckedChanged
        UpdateControlsState()
    End Sub

End Class
