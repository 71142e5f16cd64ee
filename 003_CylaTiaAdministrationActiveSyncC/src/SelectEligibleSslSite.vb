' Wizard page that offers IIS sites that already have a usable SSL binding as hosts for
' AutoDiscover, and records the user's choice in the shared Config object. IsCurrentlyRelevant
' rebuilds the site list whenever the wizard asks. Each row gets the certificate host and a
' Recommended or Warning status, and the page is skipped when no site can be listed. The Yes/No
' radio buttons and the list selection control which controls are enabled, and rows with warnings
' can be explained in a dialog. ValidatePage requires a single selected site when sites exist and
' No is not chosen, and OnPageAdvance relies on this when it reads the first selected item and
' copies that site's certificate store and hash.
Imports CylaTia.Forms

Public Class SelectEligibleSslSite
    Inherits ActiveSyncConfigurationWizardPage


    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Eligible SSL Sites"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Do you want to use an existing eligible site?"
        End Get
    End Property

    Public Overrides ReadOnly Property Position() As WizardPagePosition
        Get
            Return WizardPagePosition.Inner
        End Get
    End Property

    Protected Overrides Function ValidatePage() As Boolean
        ' Passes when No is checked, when the list is empty, or when exactly one row is selected.
        ' So with Yes checked and three sites listed, zero selections fail.
        Dim isValid As Boolean = NoRadioButton.Checked OrElse (SitesList.Items.Count = 0 OrElse SitesList.SelectedItems.Count = 1)
        If Not isValid Then
            ProvideErrorFeedback(SitesList, "You must select the site which you wish to use for AutoDiscover before you can continue.")
        End If
        Return isValid
    End Function

    Public Overrides Function IsCurrentlyRelevant() As Boolean
        ' Uses an ordering comparison, so any deployment mode at or after EligibleSslSite in the
        ' enum's order makes the page a candidate.
        Dim isRelevant = Config.ConfigureAutoDiscover AndAlso Config.AutoDiscoverDeploymentMode >= AutoDiscoverDeploymentMode.EligibleSslSite
        If isRelevant Then
            ' Clearing first means revisiting the page rebuilds the rows instead of duplicating
            ' them. The image list below is created only once and reused.
            SitesList.Items.Clear()
            If SitesList.SmallImageList Is Nothing Then
                SitesList.SmallImageList = New ImageList()
                SitesList.SmallImageList.ColorDepth = ColorDepth.Depth32Bit
                SitesList.SmallImageList.Images.Add("Recommended", Icons.LoadImage(Me.GetType().Assembly, "Recommended.png", "CylaTia.Administration.ActiveSync.ConfigurationWizard"))
                SitesList.SmallImageList.Images.Add("Warning", Icons.LoadImage(Me.GetType().Assembly, "Warning.png", "CylaTia.Administration.ActiveSync.ConfigurationWizard"))
            End If
            Using sman = Config.ServerManagerFactory.InstantiateManager()
                Dim eligibleSslSites = Config.GetEligibleSslSites(sman)
                For Each iisSite In eligibleSslSites
                    ' A site whose binding, certificate or host lookup throws is left out of the
                    ' list. The remaining sites are still added.
                    Try
                        Dim sslBinding = Config.FindEligibleSslBinding(iisSite)
                        Dim certificate = Config.GetCertificateFromBinding(sslBinding)
                        Dim certHost = ActiveSyncConfiguration.GetSecureHostFromCertificate(certificate)
                        ' A certificate counts as valid only if it is not self-issued (issuer
                        ' differs from subject) and Verify succeeds.
                        Dim certValid = Not certificate.Issuer = certificate.Subject AndAlso certificate.Verify()
                        ' For domain example.com, the subject must contain "*.example.com" or
                        ' "autodiscover.example.com".
                        Dim matchesMeConditions = certificate.Subject.Contains(String.Format("*.{0}", Config.DomainName)) OrElse certificate.Subject.Contains(String.Format("autodiscover.{0}", Config.DomainName))
                        Dim information As String = "Recommended"
                        Dim iconKey As String = "Recommended"
                        ' An invalid certificate takes precedence over a domain mismatch, so each
                        ' row shows only one message and icon.
                        If Not certValid Then
                            information = "Certificate is not valid"
                            iconKey = "Warning"
                        ElseIf Not matchesMeConditions Then
                            information = String.Format("DNS CNAME record required (because certificate does not match for domain {0})", Config.DomainName)
                            iconKey = "Warning"
                        End If

                        Dim listItem = SitesList.Items.Add(iisSite.Name)
                        ' The Tag keeps the site identifier, which OnPageAdvance stores and later
                        ' uses to find the site again.
                        listItem.Tag = iisSite.Identifier
                        listItem.ImageKey = iconKey
                        listItem.SubItems.Add(certHost)
                        listItem.SubItems.Add(information)
                    Catch ex As Exception
                    End Try
                Next
            End Using

            ' If every eligible site failed or none existed, the page reports itself irrelevant
            ' and is skipped.
            isRelevant = SitesList.Items.Count > 0
        End If
        Return isRelevant
    End Function


    Private Sub ShowWarningDetails()
        If SitesList.SelectedItems.Count > 0 Then
            Dim selectedItem = SitesList.SelectedItems(0)
            If selectedItem.ImageKey = "Warning" Then
                Dim warningDetails = New System.Text.StringBuilder()
                ' The first sub-item of a ListView row is its own text, so the dialog lists the
                ' site name, the certificate host and the status message, each followed by a blank
                ' line.
                For Each item As ListViewItem.ListViewSubItem In selectedItem.SubItems
                    warningDetails.AppendLine(item.Text)
                    warningDetails.AppendLine()
                Next
                warningDetails.AppendLine("If you use this site for AutoDiscover, clients will receive warnings about the invalid certificate when attempting to connect, and some devices will be unable to connect.")
                Dim dialog As New TextMessageDialog("Certificate Warning Details", warningDetails.ToString(), New Size(400, 300), True)
                dialog.ShowDialog()
            End If
        End If
    End Sub

    Public Overrides Sub OnPageShown()
        SelectSiteInstructions.Text = String.Format("Select a site to serve AutoDiscover for {0} from the list below.", Config.DomainName)
        AlternativeExplanation.Text = String.Format("This will involve configuring SSL for this domain under your web server. An IP address that has not been assigned to an SSL binding is required, as well as an SSL certificate for autodiscover.{0}, or a wildcard certification for {0}.", Config.DomainName)
    End Sub

    Public Overrides Sub OnPageAdvance()
        ' Nothing is written when the list is empty. In practice the page is then skipped because
        ' IsCurrentlyRelevant returned False.
        If SitesList.Items.Count > 0 Then
            ' With Yes checked, ValidatePage has ensured that exactly one row is selected, so
            ' SelectedItems(0) exists here.
            Config.SelectedAutoDiscoverSiteId = CStr(If(YesRadioButton.Checked, SitesList.SelectedItems(0).Tag, String.Empty))
            Config.InstallAutoDiscoverApplication = YesRadioButton.Checked
            Config.CreateAutoDiscoverBinding = NoRadioButton.Checked    'hands-off config requires that we create a binding for the user.
            Config.AutoDiscoverDnsARecordRequired = NoRadioButton.Checked  'hands-off config requires that the user configures DNS.
            Config.AutoDiscoverDnsSrvRecordRequired = YesRadioButton.Checked  'if we use an existing site, we still need to set up dns
            Config.AutoDiscoverDnsCnameRecordRequired = YesRadioButton.Checked  'if we use an existing site, we still need to set up dns
            If YesRadioButton.Checked Then
                Config.AutoDiscoverDeploymentMode = AutoDiscoverDeploymentMode.EligibleSslSite
                Using sman = Config.ServerManagerFactory.InstantiateManager()
                    Dim selectedSite As Web.Servers.IWebSite = Nothing
                    ' The site is looked up again by the stored identifier. If it is no longer
                    ' present, the certificate settings keep their earlier values.
                    If sman.Sites.TryGetValue(Config.SelectedAutoDiscoverSiteId, selectedSite) Then
                        Dim sslBinding = Config.FindEligibleSslBinding(selectedSite)
                        If sslBinding IsNot Nothing Then
                            Config.AutoDiscoverCertificateStoreName = sslBinding.CertificateStoreName
                            Config.AutoDiscoverCertificateHash = sslBinding.CertificateHash
                        End If
                    End If
                End Using
            Else
                Config.AutoDiscoverDeploymentMode = AutoDiscoverDeploymentMode.NotSelected
            End If
        End If
    End Sub

    Private Sub UpdateControlsState()
        SitesList.Enabled = YesRadioButton.Checked
        ' The details button is enabled only when the selected row carries the Warning icon, which
        ' matches the check in ShowWarningDetails.
        ShowWarningDetailsButton.Enabled = SitesList.SelectedItems.Count > 0 AndAlso SitesList.SelectedItems(0).ImageKey = "Warning"
    End Sub

    Private Sub YesRadioButton_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles YesRadioButton.CheckedChanged
        UpdateControlsState()
    End Sub

    Private Sub NoRadioButton_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles NoRadioButton.CheckedChanged
        UpdateControlsState()
    End Sub

    ''' <summary>
    ''' Activating a row (for example by double-clicking it) opens the details dialog only for rows
    ''' with warnings. Activating a Recommended row does nothing.
    ''' </summary>
    Private Sub SitesList_ItemActivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles SitesList.ItemActivate
        ShowWarningDetails()
    End Sub

    Private Sub ShowWarningDetailsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShowWarningDetailsButton.Click
        ShowWarningDetails()
    End Sub

    Private Sub SitesList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SitesList.SelectedIndexChanged
        UpdateControlsState()
    End Sub
End Class
