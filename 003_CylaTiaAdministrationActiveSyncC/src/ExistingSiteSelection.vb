' Lets the user either host ActiveSync on an existing eligible web site or decline, and records
' that choice in the shared Config. Each time the wizard checks whether the page applies,
' IsCurrentlyRelevant calls RefreshSitesList to rebuild the list. RefreshSitesList gets a server
' manager from the factory, reads each site's HTTPS certificate to find a secure host name, and
' applies the secure-only filter. UpdateControlsState ties the list and the filter checkbox to the
' Yes button. ValidatePage and OnPageAdvance then check the selection and save it.
Imports CylaTia.Administration.Web.Servers
Public Class ExistingSiteSelection
    Inherits ActiveSyncConfigurationWizardPage

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Existing Site Selection"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Do you wish to use an existing site for ActiveSync?"
        End Get
    End Property

    Public Overrides ReadOnly Property Position() As CylaTia.Forms.WizardPagePosition
        Get
            Return Forms.WizardPagePosition.DomainLevelConfiguration
        End Get
    End Property

#Region "Sites List - Subitem IDs"

    Private ApplicableSitesExist As Boolean = False
    Private EligibleSecureSitesExist As Boolean = False

#End Region

    Public Overrides Function IsCurrentlyRelevant() As Boolean
        Dim result As Boolean = Config.ConfigureActiveSync
        If result Then
            result = RefreshSitesList()

            ' An empty list forces No, which also disables the list through the radio handler, so
            ' ValidatePage can pass with nothing selected.
            If SitesList.Items.Count = 0 Then
                NoRadioButton.Checked = True
            End If
        End If
        Return result
    End Function

    Protected Overrides Function ValidatePage() As Boolean
        ' ApplicableSitesExist counts sites before the secure-only filter. If that filter hides
        ' every site while Yes is checked, validation still fails until the user selects a row.
        Dim result As Boolean = NoRadioButton.Checked OrElse Not ApplicableSitesExist OrElse SitesList.SelectedItems.Count = 1

        If Not result Then
            ProvideErrorFeedback(SitesList, "You must select the site to use for ActiveSync before you can continue.")
        End If

        Return result
    End Function

    Public Overrides Sub OnPageAdvance()
        ' Config changes only when exactly one row is selected. Choosing No with a row selected
        ' clears the site id and requests a new binding instead of installing the application.
        If SitesList.SelectedItems.Count = 1 Then
            Config.SelectedActiveSyncSiteId = If(YesRadioButton.Checked, SitesList.SelectedItems(0).Tag, String.Empty)
            Config.InstallActiveSyncApplication = YesRadioButton.Checked
            Config.CreateActiveSyncBinding = Not YesRadioButton.Checked
        End If
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' Each toggle rebuilds the list from the server, which drops the current selection.
        AddHandler ShowOnlySecureSitesCheckBox.CheckedChanged, AddressOf ShowOnlySecureSitesCheckBox_CheckedChanged
    End Sub


    ''' <summary>
    ''' Returns whether any eligible site exists, whatever the filter shows, and resets both flags
    ''' used by ValidatePage and UpdateControlsState.
    ''' </summary>
    Private Function RefreshSitesList() As Boolean
        SitesList.Items.Clear()
        EligibleSecureSitesExist = False

        Dim result As Boolean
        Using webServerManager As IWebServerManager = Config.ServerManagerFactory.InstantiateManager
            Dim sites As Generic.List(Of IWebSite) = Config.GetEligibleActiveSyncSites(webServerManager, False)

            ApplicableSitesExist = sites.Count > 0
            result = ApplicableSitesExist

            For Each site As IWebsite In sites
                Dim sslBinding As IBinding = site.GetArbitraryHttpsBinding
                Dim secureHost As String = String.Empty
                If sslBinding IsNot Nothing Then
                    ' If the certificate cannot be read, secureHost stays empty, so the site
                    ' counts as not secure.
                    Try
                        Dim certificate As Security.Cryptography.X509Certificates.X509Certificate2 = Config.GetCertificateFromBinding(sslBinding)
                        secureHost = ActiveSyncConfiguration.GetSecureHostFromCertificate(certificate)
                        EligibleSecureSitesExist = True
                    Catch ex As Exception
                        'Certificate cannot be extracted!
                    End Try
                End If

                ' For example, a site without a readable HTTPS certificate is listed with only its
                ' name when the checkbox is clear, and omitted when it is checked.
                If (Not ShowOnlySecureSitesCheckBox.Checked) OrElse Not String.IsNullOrEmpty(secureHost) Then
                    Dim item As ListViewItem = SitesList.Items.Add(site.Name)
                    item.Tag = site.Identifier

                    If Not String.IsNullOrEmpty(secureHost) Then
                        item.SubItems.Add(secureHost)
                    End If
                End If
            Next
        End Using

        UpdateControlsState()

        Return result
    End Function

    Private Sub UpdateControlsState()
        ShowOnlySecureSitesCheckBox.Enabled = YesRadioButton.Checked
        SitesList.Enabled = YesRadioButton.Checked

        ' The warning reflects every eligible site, including those the filter currently hides.
        NoSecureSitesWarning.Visible = Not EligibleSecureSitesExist
    End Sub

#Region "Control Event Handlers"

    Private Sub ShowOnlySecureSitesCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        RefreshSitesList()
    End Sub

    Private Sub YesRadioButton_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles YesRadioButton.CheckedChanged
        UpdateControlsState()
    End Sub

    Private Sub NoRadioButton_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NoRadioButton.CheckedChanged
        UpdateControlsState()
    End Sub

#End Region
End Class
