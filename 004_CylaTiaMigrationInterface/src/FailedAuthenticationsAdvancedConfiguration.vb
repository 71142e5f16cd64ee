''' <summary>
''' Wizard page for the two options of FailedAuthenticationsMigrationSource. OnPageShown loads them
''' and OnPageAdvance writes them back.
''' </summary>
Public Class FailedAuthenticationsAdvancedConfiguration
    Inherits CylaTia.Forms.WizardPage

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Advanced Settings"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Configure advanced migration options."
        End Get
    End Property

    Public Overrides ReadOnly Property Position() As CylaTia.Forms.WizardPagePosition
        Get
            Return CylaTia.Forms.WizardPagePosition.Discovery
        End Get
    End Property

    Public Overrides Sub OnPageShown()
        ImmediatelyQueueExistingMailboxesCheckBox.Checked = FailedAuthenticationsSource.ImmediatelyQueueExistingMailboxes
        OmitPostofficeInUsernamesCheckBox.Checked = FailedAuthenticationsSource.OmitPostofficeInUsernames
        ' Omitting the postoffice only affects mailboxes queued right away, so the option is
        ' editable only while queuing is ticked. The CheckedChanged handler keeps this in step
        ' afterwards.
        OmitPostofficeInUsernamesCheckBox.Enabled = ImmediatelyQueueExistingMailboxesCheckBox.Checked
    End Sub

    Public Overrides Sub OnPageAdvance()
        ' Values reach the source only when the page advances.
        FailedAuthenticationsSource.ImmediatelyQueueExistingMailboxes = ImmediatelyQueueExistingMailboxesCheckBox.Checked
        FailedAuthenticationsSource.OmitPostofficeInUsernames = OmitPostofficeInUsernamesCheckBox.Checked
    End Sub

    Private ReadOnly Property Data() As MigrationWizardData
        Get
            Return Me.Wizard.Context
        End Get
    End Property

    ''' <summary>
    ''' Assumes the wizard's source is a FailedAuthenticationsMigrationSource, as
    ''' GenericServerMigrationWizard supplies.
    ''' </summary>
    Private ReadOnly Property FailedAuthenticationsSource() As FailedAuthenticationsMigrationSource
        Get
            Return Data.WizardSource.Source
        End Get
    End Property

    Private Sub ImmediatelyQueueExistingMailboxesChebkxo_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ImmediatelyQueueExistingMailboxesCheckBox.CheckedChanged
        OmitPostofficeInUsernamesCheckBox.Enabled = ImmediatelyQueueExistingMailboxesCheckBox.Checked
    End Sub
End Class
