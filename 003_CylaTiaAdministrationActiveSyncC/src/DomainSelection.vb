' Wizard page that lists the domains found by enumerating Domain, marks those already set up for
' AutoDiscover or ActiveSync, and records the chosen domain in Config. ValidatePage requires
' exactly one selection, which OnPageAdvance relies on when it passes that item's text to
' SelectDomain. When the domain is already configured for both, SelectDomain replaces all later
' wizard pages with a single closing message page.
Imports System.Windows.Forms
Imports CylaTia.Forms
Imports CylaTia.Administration.Web.Servers

Public Class DomainSelection

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Select Domain"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Which domain do you wish to configure for ActiveSync?"
        End Get
    End Property

    Public Overrides ReadOnly Property Position() As CylaTia.Forms.WizardPagePosition
        Get
            Return WizardPagePosition.Last
        End Get
    End Property

    Protected Overrides Function ValidatePage() As Boolean
        ' Zero selected items fail validation here, and OnPageAdvance reads SelectedItems(0) on
        ' the assumption that exactly one is selected.
        Dim Valid As Boolean = DomainsList.SelectedItems.Count = 1

        If Not Valid Then
            ProvideErrorFeedback(DomainsList, "You must select the domain to configure before you can continue.")
        End If

        Return Valid
    End Function

    Public Overrides Sub OnPageShown()
        LoadDomainsList()
    End Sub

    Public Overrides Sub OnPageAdvance()
        SelectDomain(DomainsList.SelectedItems(0).Text, Config, Wizard)
    End Sub

    ''' <summary>
    ''' Shared, so it works only from its arguments. DomainName is stored on Config before the
    ''' configuration checks run.
    ''' </summary>
    Public Shared Sub SelectDomain(ByVal DomainName As String, ByVal Config As ActiveSyncConfiguration, ByVal Wizard As ActiveSyncConfigurationWizard)
        Config.DomainName = DomainName

        Using ServerManager As IWebServerManager = Config.ServerManagerFactory.InstantiateManager()
            If Config.IsDomainAlreadyConfiguredForAutoDiscover(ServerManager) AndAlso Config.IsDomainAlreadyConfiguredForActiveSync Then
                Dim AlreadyConfigured As New WizardMessagePage("Already Configured", "ActiveSync and AutoDiscover are already set up for this domain.", "This domain has already been set up for ActiveSync and AutoDiscover. No further configuration is necessary.", CylaTia.Forms.WizardPagePosition.Last, False)
                AlreadyConfigured.Size = New System.Drawing.Size(400, 300)
                ' Later pages are removed before the message page is appended, so the message page
                ' becomes the wizard's next and last page.
                Wizard.RemoveAllSubsequentPages()
                Wizard.AppendPage(AlreadyConfigured)
            End If
        End Using
    End Sub

    Private Sub LoadDomainsList()
        ' Fetched on every showing, but rows are added only while the list is empty. Repeat
        ' showings therefore add no duplicate rows and keep the status columns from the first
        ' load.
        Dim AlreadyConfiguredForAutoDiscover As Dictionary(Of String, String) = Config.GetDomainsAlreadyConfiguredForAutoDiscover
        If DomainsList.Items.Count = 0 Then
            Dim Domains As New Domain

            Domains.Host = ""
            Domains.SetHost()
            Domains.AccountName = ""
            Domains.DomainName = ""
            Domains.Status = -1
            Domains.DomainRedirectionStatus = -1
            Domains.DomainRedirectionHosts = ""
            Domains.RetainMode = -1
            Domains.PollForMessages = -1
            Domains.UpStreamHost = ""
            Domains.PollInterval = -1
            Domains.AliasMode = -1
            Domains.AliasName = ""

            ' Rows keep being added while FindNextDomain returns 1. If FindFirstDomain does not
            ' return 1, no rows are added.
            If Domains.FindFirstDomain() = 1 Then
                Do
                    Dim Item As ListViewItem = DomainsList.Items.Add(Domains.DomainName)
                    Item.SubItems.Add(If(AlreadyConfiguredForAutoDiscover.ContainsKey(Domains.DomainName), "Already Configured", String.Empty))
                    Item.SubItems.Add(If(ActiveSyncConfiguration.IsDomainAlreadyConfiguredForActiveSync(Domains.DomainName), "Already Configured", String.Empty))
                    ' Before each FindNextDomain call, this resets the same fields that were set
                    ' before FindFirstDomain. Host is set only once.
                    Domains.AccountName = ""
                    Domains.DomainName = ""
                    Domains.Status = -1
                    Domains.DomainRedirectionStatus = -1
                    Domains.DomainRedirectionHosts = ""
                    Domains.RetainMode = -1
                    Domains.PollForMessages = -1
                    Domains.UpStreamHost = ""
                    Domains.PollInterval = -1
                    Domains.AliasMode = -1
                    Domains.AliasName = ""
                Loop While Domains.FindNextDomain() = 1
            End If
        End If

        ' Each showing selects the first row, so validation passes by default whenever at least
        ' one domain is listed.
        If DomainsList.Items.Count > 0 Then
            DomainsList.Items(0).Selected = True
        End If
    End Sub

End Class
