' Runs a multi-page wizard that collects ActiveSync and AutoDiscover settings into one shared
' ActiveSyncConfiguration. The wizard creates that object lazily and installs it as its Context,
' and each page reads it back through the ActiveSyncConfigurationWizardPage base class. Pages run
' in the fixed order given to the base constructor. When a domain is passed in, the wizard removes
' the domain-choice page and applies the domain up front. Two prerequisites test the
' configuration: one requires an existing protocols web site and cannot be ignored, and the other
' checks whether DNS can be managed and can be ignored.
Imports CylaTia.Administration.Web.Servers
Imports CylaTia.Installation

Public Class ActiveSyncConfigurationWizard
    Inherits Forms.Wizard

    ''' <summary>
    ''' When DomainName is non-empty, the title gets a bracketed suffix, so "example.com" gives
    ''' "ActiveSync Configuration Wizard (example.com)"; an empty or missing name leaves the bare
    ''' title.
    ''' </summary>
    Public Sub New(Optional ByVal DomainName As String = "")
        MyBase.New(String.Format("ActiveSync Configuration Wizard{0}", IIf(String.IsNullOrEmpty(DomainName), String.Empty, String.Concat(" (", DomainName, ")"))), _
            New Forms.WizardPage() {
                New EnvironmentAnalysis(), _
                New EnvironmentPrerequisitesVerification(), _
                New DomainSelection(), _
                New ServiceSelection(), _
                New ResolveSitesWithSSLBindingsOnAllInterfaces(), _
                New ReleaseSslBindingsFromAllIPAddresses(), _
                New SelectWildcardCertificateSite(), _
                New SelectEligibleSslSite(), _
                New SelectIPAddress(), _
                New SelectSslCertificate(), _
                New AutoDiscoverUrlReportingConfiguration(), _
                New ExistingSiteSelection(), _
                New ActiveSyncHostHeaderSelection(), _
                New ConfigureDnsARecord(), _
                New ConfigureDnsSrvAndCnameRecords(), _
                New ConfigurationConfirmation(), _
                New DeploymentProcessingReport()
            })

        Me.ShowProgress = False
        ' Reading Config here creates the shared instance, and storing it as Context is what lets
        ' every page's Config property reach the same object.
        Me.Context = Me.Config

        If (Not String.IsNullOrEmpty(DomainName)) Then
            ' Index 2 is DomainSelection in the page array above (zero-based, after
            ' EnvironmentAnalysis and the prerequisites page), so reordering that array changes
            ' which page this drops.
            Me.RemovePage(2)
            ' Applies the supplied domain to the configuration in place of the removed page.
            DomainSelection.SelectDomain(DomainName, Config, Me)
        End If

        Dim asm As System.Reflection.Assembly = Me.GetType().Assembly
        Me.Icon = CylaTia.Forms.Icons.LoadIcon(asm, "ActiveSyncWizard.ico", GetType(ActiveSyncConfigurationWizard).Namespace)
    End Sub

    ''' <summary>
    ''' Created on first access and then reused, so the wizard and all its pages share one
    ''' configuration for its lifetime.
    ''' </summary>
    Public ReadOnly Property Config() As ActiveSyncConfiguration
        Get
            If (_Config Is Nothing) Then
                _Config = New ActiveSyncConfiguration()
            End If

            Return _Config
        End Get
    End Property
    Private _Config As ActiveSyncConfiguration

End Class

Public Class ActiveSyncConfigurationWizardPage
    Inherits Forms.WizardPage

    ''' <summary>
    ''' Returns the wizard's Context, which ActiveSyncConfigurationWizard sets to its Config, so
    ''' pages see the same instance the wizard holds.
    ''' </summary>
    Protected ReadOnly Property Config() As ActiveSyncConfiguration
        Get
            Return Wizard.Context
        End Get
    End Property

End Class

Public Class CompatibleCylaTiaVersionPrerequisite
    Inherits EnvironmentPrerequisite

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Compatible CylaTia Version"
        End Get
    End Property

    Public Overrides ReadOnly Property Ignorable() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Implications() As String
        Get
            Return "A compatible version of CylaTia that supports ActiveSync and AutoDiscover was not detected (the CylaTia Protocols web site does not exist). You must first install a compatible version of CylaTia."
        End Get
    End Property

    ''' <summary>
    ''' With no ServerManagerFactory there is nothing to query and the check passes; otherwise it
    ''' passes only if a site named "CylaTia Protocols" exists. The manager is disposed by the Using
    ''' block.
    ''' </summary>
    Public Overrides Function Verify() As Boolean
        Dim retVal As Boolean = True

        If (Config.ServerManagerFactory IsNot Nothing) Then
            Using iwsm As IWebServerManager = Config.ServerManagerFactory.InstantiateManager()
                retVal = iwsm.GetArbitrarySiteByName("CylaTia Protocols") IsNot Nothing
            End Using
        End If

        Return retVal
    End Function

    Public Sub New(ByVal Config As ActiveSyncConfiguration)
        MyBase.New(Config)
    End Sub

End Class

Public Class ConfigurableDnsPrerequisite
    Inherits EnvironmentPrerequisite

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Configurable DNS Environment"
        End Get
    End Property

    Public Overrides ReadOnly Property Ignorable() As Boolean
        Get
            ' Ignorable because, per the implications text, the wizard falls back to giving manual
            ' DNS instructions.
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property Implications() As String
        Get
            Return "This wizard can guide you through the process of configuring ActiveSync and AutoDiscover, but cannot automatically configure your DNS environment. It will instead provide you with instructions to make the changes yourself."
        End Get
    End Property

    Public Overrides Function Verify() As Boolean
        Return Config.CanMangeDns
    End Function

    Public Sub New(ByVal Config As ActiveSyncConfiguration)
        MyBase.New(Config)
    End Sub

End Class
