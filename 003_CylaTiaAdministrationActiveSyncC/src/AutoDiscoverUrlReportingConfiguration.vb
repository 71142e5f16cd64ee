' Edits the URL that AutoDiscover reports for ActiveSync, built from an SSL flag, a port and a
' host. OnLoad copies the current values from the configuration into the controls. Each control
' change redraws a live preview through UpdateControls. On advance, values are written back only
' if something differs, and ModifyActiveSyncAutoDiscoverCustomConfiguration records whether they
' did. The page is relevant only when ActiveSync is being configured.
Partial Public Class AutoDiscoverUrlReportingConfiguration

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "AutoDiscover URL Reporting Configuration"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "How should AutoDiscover report the URL for ActiveSync?"
        End Get
    End Property

    Public Overrides ReadOnly Property Position() As Forms.WizardPagePosition
        Get
            Return Forms.WizardPagePosition._Large_Center
        End Get
    End Property

    Public Overrides Function IsCurrentlyRelevant() As Boolean
        Return Me.Config.ConfigureActiveSync
    End Function

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ReportSsl.Checked = Config.ActiveSyncAutoDiscoverCustomConfiguration.UseSSL
        PortInput.Value = Config.ActiveSyncAutoDiscoverCustomConfiguration.Port
        HostInput.Text = Config.ActiveSyncAutoDiscoverCustomConfiguration.Host

        ' Draws the preview once from the loaded values so it is correct before the user changes
        ' anything.
        UpdateControls()
    End Sub

    Public Overrides Sub OnPageShown()
        ReportedUrlLabel.Text = String.Format("AutoDiscover will report the following URL for user@{0}:", Config.DomainName)
    End Sub

    Protected Overrides Function ValidatePage() As Boolean
        ' Only the host is validated; an empty host would produce a URL with no server.
        Dim retVal As Boolean = Not (String.IsNullOrEmpty(HostInput.Text))

        If (Not retVal) Then
            ProvideErrorFeedback(HostInput, "You must enter the host to report in the ActiveSync URL before you can continue.")
        End If

        Return retVal
    End Function

    Public Overrides Sub OnPageAdvance()
        ' The flag is set when any of the three values differs from the stored ones; if all are
        ' unchanged it stays False and the configuration is left untouched.
        Config.ModifyActiveSyncAutoDiscoverCustomConfiguration = Not _
            (ReportSsl.Checked = Config.ActiveSyncAutoDiscoverCustomConfiguration.UseSSL AndAlso _
                Me.PortInput.Value = Me.Config.ActiveSyncAutoDiscoverCustomConfiguration.Port AndAlso _
                Me.HostInput.Text = Me.Config.ActiveSyncAutoDiscoverCustomConfiguration.Host)

        If (Config.ModifyActiveSyncAutoDiscoverCustomConfiguration) Then
            Config.ActiveSyncAutoDiscoverCustomConfiguration.UseSSL = ReportSsl.Checked
            Config.ActiveSyncAutoDiscoverCustomConfiguration.Port = Me.PortInput.Value
            Config.ActiveSyncAutoDiscoverCustomConfiguration.Host = Me.HostInput.Text
        End If
    End Sub

    Private Sub UpdateControls()
        Dim portSuffix As String = String.Empty
        If (PortInput.Value <> IIf(ReportSsl.Checked, 443, 80)) Then
            portSuffix = String.Format(":{0}", PortInput.Value)
        End If

        ReportedUrl.Text = String.Format("http{0}://{1}{2}/Microsoft-Server-ActiveSync", _
            IIf(ReportSsl.Checked, "s", ""), HostInput.Text, portSuffix)
    End Sub

    Private Sub HostInput_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HostInput.TextChanged
        UpdateControls()
    End Sub

    Private Sub ReportSsl_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReportSsl.CheckedChanged
        ' Toggling SSL swaps the port only if it held the other scheme's default: checking SSL
        ' turns 80 into 443, and unchecking turns 443 into 80. A custom port such as 8080 is kept.
        If (Me.PortInput.Value = IIf(Me.ReportSsl.Checked, 80, 443)) Then
            Me.PortInput.Value = IIf(Me.ReportSsl.Checked, 443, 80)
        End If

        UpdateControls()
    End Sub

    Private Sub PortInput_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PortInput.ValueChanged
        UpdateControls()
    End Sub

End Class
