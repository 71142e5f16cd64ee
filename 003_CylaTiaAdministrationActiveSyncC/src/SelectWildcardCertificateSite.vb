' Offers a wizard page where the user may reuse an existing web site whose binding has a wildcard
' certificate for AutoDiscover. When the wizard checks whether the page applies, it rebuilds the
' site list and shows the page only if some site qualifies. Each list item keeps its site
' identifier in Tag. On advance, Yes records that identifier, sets the wildcard deployment mode
' and copies the binding's IP and certificate details into Config, while No resets the mode to
' NotSelected.
Imports CylaTia.Administration.Web.Servers
Imports CylaTia.Forms

Public Class SelectWildcardCertificateSite
    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Wildcard Certificate"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Do you want to use an existing site with a wildcard certificate binding for this domain?"
        End Get
    End Property

    Public Overrides ReadOnly Property Position() As WizardPagePosition
        Get
            Return WizardPagePosition.Middle
        End Get
    End Property

    Protected Overrides Function ValidatePage() As Boolean
        ' Passes when the user declines, when there is nothing to pick, or when exactly one site
        ' is chosen; OnPageAdvance relies on the last case when it reads SelectedItems(0).
        Dim Result As Boolean = NoRadioButton.Checked OrElse SitesList.Items.Count = 0 OrElse SitesList.SelectedItems.Count = 1

        If Not Result Then
            ProvideErrorFeedback(SitesList, "You must select the site which you wish to use for AutoDiscover before you can continue.")
        End If

        Return Result
    End Function

    Public Overrides Function IsCurrentlyRelevant() As Boolean
        ' The comparison admits WildcardCertificateSite and every mode declared after it
        ' (EligibleSslSite, CylaTiaProtocolsSite, NotSelected), but not
        ' SslBindingOnAllInterfacesSite, which comes first in the enum.
        Dim Result As Boolean = Config.ConfigureAutoDiscover AndAlso Config.AutoDiscoverDeploymentMode >= AutoDiscoverDeploymentMode.WildcardCertificateSite

        If Result Then
            ' The list is rebuilt on each relevance check so it shows the server's current sites
            ' instead of piling up duplicates.
            SitesList.Items.Clear()

            Using SiteManager As IWebServerManager = Config.ServerManagerFactory.InstantiateManager()
                Dim WildcardSites As List(Of IWebSite) = Config.GetSitesWithWildcardCertificateBinding(SiteManager)

                For Each Site As IWebSite In WildcardSites
                    With SitesList.Items.Add(Site.Name)
                        .Tag = Site.Identifier
                    End With
                Next
            End Using

            Result = SitesList.Items.Count > 0
        End If

        Return Result
    End Function

    Public Overrides Sub OnPageAdvance()
        ' With an empty list Config is left untouched, whichever radio button is checked.
        If SitesList.Items.Count > 0 Then
            If YesRadioButton.Checked Then
                Config.SelectedAutoDiscoverSiteId = SitesList.SelectedItems(0).Tag
                Config.AutoDiscoverDeploymentMode = AutoDiscoverDeploymentMode.WildcardCertificateSite
                Config.InstallAutoDiscoverApplication = True
                Config.CreateAutoDiscoverBinding = True
                Config.AutoDiscoverDnsARecordRequired = True
                Config.AutoDiscoverDnsSrvRecordRequired = True
                Config.AutoDiscoverDnsCnameRecordRequired = False

                Using SiteManager As IWebServerManager = Config.ServerManagerFactory.InstantiateManager()
                    Dim SelectedSite As IWebSite = Nothing

                    ' The identifier is looked up again through a fresh manager; if the site is no
                    ' longer found, the binding IP and certificate values are not copied.
                    If SiteManager.Sites.TryGetValue(Config.SelectedAutoDiscoverSiteId, SelectedSite) Then
                        Dim Binding As IBinding = Config.FindWildcardCertificateBinding(SelectedSite)

                        Config.AutoDiscoverBindingIP = Binding.IPAddress
                        Config.AutoDiscoverCertificateHash = Binding.CertificateHash
                        Config.AutoDiscoverCertificateStoreName = Binding.CertificateStoreName
                    End If
                End Using
            Else
                Config.AutoDiscoverDeploymentMode = AutoDiscoverDeploymentMode.NotSelected
            End If
        End If
    End Sub

    Private Sub UpdateControlsState()
        SitesList.Enabled = YesRadioButton.Checked
    End Sub

    Private Sub YesRadioButton_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles YesRadioButton.CheckedChanged
        UpdateControlsState()
    End Sub

    Private Sub NoRadioButton_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NoRadioButton.CheckedChanged
        UpdateControlsState()
    End Sub
End Class
