''' <summary>
''' Final wizard page, marked with the Completed position, that shows the configuration's deployment
''' summary. The summary is rebuilt on every display, so it reflects the choices made on earlier
''' pages.
''' </summary>
Public Class ConfigurationConfirmation
    Inherits ActiveSyncConfigurationWizardPage

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Ready To Deploy"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Please review and confirm the deployment actions."
        End Get
    End Property

    Public Overrides ReadOnly Property Position() As Global.CylaTia.Forms.WizardPagePosition
        Get
            Return Global.CylaTia.Forms.WizardPagePosition.Completed
        End Get
    End Property

    Public Overrides Sub OnPageShown()
        DeploymentActionsDisplay.Text = Config.GetConfigurationSummary()
    End Sub

End Class
