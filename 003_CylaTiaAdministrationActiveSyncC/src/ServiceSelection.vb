' Opens the wizard by letting the user choose whether to configure ActiveSync, AutoDiscover or
' both for the domain. When the page is shown, each service that Config reports as already
' configured has its check box cleared and disabled, with an explanatory label, so advancing
' writes False for it. The chosen flags are then stored in Config, where later pages such as the
' wildcard certificate page read ConfigureAutoDiscover.
Imports CylaTia.Forms

Public Class ServiceSelection
    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Select Services"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Which services do you wish to configure for this domain?"
        End Get
    End Property

    Public Overrides ReadOnly Property Position() As WizardPagePosition
        Get
            Return WizardPagePosition.Start
        End Get
    End Property

    Protected Overrides Function ValidatePage() As Boolean
        Dim Result As Boolean = ConfigureActiveSyncCheckBox.Checked OrElse ConfigureAutoDiscoverCheckBox.Checked

        If Not Result Then
            Dim ErrorMessage As String = "You must select at least one service to configure before you can continue."

            ' Both check boxes get the same error because the rule concerns the pair, not either
            ' box alone.
            ProvideErrorFeedback(ConfigureActiveSyncCheckBox, ErrorMessage)
            ProvideErrorFeedback(ConfigureAutoDiscoverCheckBox, ErrorMessage)
        End If

        Return Result
    End Function

    Public Overrides Sub OnPageShown()
        ConfigureActiveSyncCheckBox.Enabled = Not Config.IsDomainAlreadyConfiguredForActiveSync()

        If Not ConfigureActiveSyncCheckBox.Enabled Then
            ' Clearing the box matters because OnPageAdvance copies Checked straight into Config,
            ' so a disabled but checked box would still request the service.
            ConfigureActiveSyncCheckBox.Checked = False
        End If

        ActiveSyncExplanation.Text = IIf(ConfigureActiveSyncCheckBox.Enabled, _
            "This option will configure the ActiveSync service for this domain.", _
            "ActiveSync has already been configured for this domain.")

        ConfigureAutoDiscoverCheckBox.Enabled = Not Config.IsDomainAlreadyConfiguredForAutoDiscover()

        If Not ConfigureAutoDiscoverCheckBox.Enabled Then
            ConfigureAutoDiscoverCheckBox.Checked = False
        End If

        AutoDiscoverExplanation.Text = IIf(ConfigureAutoDiscoverCheckBox.Enabled, _
            "This option will configure the AutoDiscover service for this domain.", _
            "AutoDiscover has already been configured for this domain.")
    End Sub

    Public Overrides Sub OnPageAdvance()
        Config.ConfigureActiveSync = ConfigureActiveSyncCheckBox.Checked
        Config.ConfigureAutoDiscover = ConfigureAutoDiscoverCheckBox.Checked
    End Sub
End Class
