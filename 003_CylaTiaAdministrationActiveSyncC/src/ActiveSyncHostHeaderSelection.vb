' Asks for the ActiveSync host name, showing ".domain" after the input so only the subdomain is
' typed. It is relevant only when ActiveSync is being configured. If no site has been chosen yet,
' it selects the protocols site as a side effect; otherwise it shows only when the protocols site
' is the chosen one. Advancing stores the subdomain and clears the ActiveSync binding IP.
Partial Public Class ActiveSyncHostHeaderSelection

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "ActiveSync Host"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "What host do you wish to use for ActiveSync?"
        End Get
    End Property

    Public Overrides ReadOnly Property Position() As Forms.WizardPagePosition
        Get
            Return Forms.WizardPagePosition._Center
        End Get
    End Property

    Public Overrides Function IsCurrentlyRelevant() As Boolean
        Dim retVal As Boolean = Config.ConfigureActiveSync

        If (retVal) Then
            If (String.IsNullOrEmpty(Config.SelectedActiveSyncSiteId)) Then
                retVal = True
                Config.SelectProtocolsSiteForActiveSync()
            Else
                retVal = Config.ProtocolsSiteIsSelectedForActiveSync
            End If
        End If

        Return retVal
    End Function

    Public Overrides Sub OnPageShown()
        DomainNameLabel.Text = String.Format(".{0}", Config.DomainName)
    End Sub

    Public Overrides Sub OnPageAdvance()
        Config.ActiveSyncSubDomainName = HostNameInput.Text
        Config.ActiveSyncBindingIP = ""
    End Sub

End Class
