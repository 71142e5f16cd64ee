Imports System.ComponentModel
Imports System.Text

<DisplayName("Generic Internet Mail Server")> _
<Icon(SmallIconName:="SmallIcon.png", _
      LargeIconName:="LargeIcon.png")> _
<Description("Migrate from mail system via IMAP/DAV protocols.")> _
Public Class GenericServerMigrationWizard
    Inherits MigrationWizardSource

    ''' <summary>
    ''' One source instance serves the whole wizard. Options set on the advanced page therefore
    ''' reach model construction.
    ''' </summary>
    Private _Source As New FailedAuthenticationsMigrationSource

    Public Overrides ReadOnly Property Source() As MigrationSource
        Get
            Return _Source
        End Get
    End Property

    ''' <summary>
    ''' Each read builds a new list with a new page instance.
    ''' </summary>
    Public Overrides ReadOnly Property Pages() As System.Collections.Generic.List(Of CylaTia.Forms.WizardPage)
        Get
            Return New List(Of CylaTia.Forms.WizardPage)( _
                New CylaTia.Forms.WizardPage() _
                { _
                     New FailedAuthenticationsAdvancedConfiguration() _
                } _
            )
        End Get
    End Property

    Public Overrides ReadOnly Property ReportMessage() As String
        Get
            Dim MessageBuilder As New StringBuilder

            MessageBuilder.AppendLine("The migration from the mail server specified has been configured. As users authenticate, their passwords will be captured and their mailbox will be migrated.")
            MessageBuilder.AppendLine()
            MessageBuilder.AppendLine("The mailboxes will be queued for content migration, and can be monitored in the Migration Centre.")
            MessageBuilder.AppendLine()
            MessageBuilder.AppendLine("NOTE: Mailboxes may not begin to be queued for up to a minute.")

            Return MessageBuilder.ToString()
        End Get
    End Property

End Class
