''' <summary>
''' Blocks the wizard while any web site binds SSL to all IP addresses, so that an address can be
''' freed for AutoDiscover. IsCurrentlyRelevant and ValidatePage both reload SitesList through
''' ActiveSyncConfiguration.LoadListOfSitesWithAllIPSslBindings. Because of this, bindings corrected
''' in the web server tool while the page is open are picked up when the user tries to advance. The
''' page appears only when that list is not empty. It lets the user continue only once the list
''' becomes empty.
''' </summary>
Public Class ReleaseSslBindingsFromAllIPAddresses
    Inherits ActiveSyncConfigurationWizardPage

#Region "Page Meta Definitions"

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Release IP Address"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Make an IP address available for AutoDiscover."
        End Get
    End Property

    Public Overrides ReadOnly Property Position() As CylaTia.Forms.WizardPagePosition
        Get
            Return Forms.WizardPagePosition.DomainLevelConfiguration
        End Get
    End Property

#End Region

#Region "Page Content Handling"

    Protected Overrides Function ValidatePage() As Boolean
        ActiveSyncConfiguration.LoadListOfSitesWithAllIPSslBindings(SitesList, Me.Wizard, True)

        Dim result As Boolean = SitesList.Items.Count() = 0

        If Not result Then
            ProvideErrorFeedback(SitesList, "You must correct the bindings on these sites in your web server management application before you can continue.")
        End If

        Return result
    End Function

    Public Overrides Function IsCurrentlyRelevant() As Boolean
        ' Only deployment modes ordered after SslBindingOnAllInterfacesSite need this, and the page shows only if some
        ' site binds SSL to all addresses.
        Dim result As Boolean = Config.ConfigureAutoDiscover AndAlso Config.AutoDiscoverDeploymentMode > AutoDiscoverDeploymentMode.SslBindingOnAllInterfacesSite

        If result Then
            ActiveSyncConfiguration.LoadListOfSitesWithAllIPSslBindings(SitesList, Me.Wizard, True)

            result = SitesList.Items.Count() > 0
        End If

        Return result
    End Function

#End Region

End Class
