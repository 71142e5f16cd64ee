Imports System.ComponentModel
Imports PriraTo.Threading

''' <summary>
''' Runs two background steps in turn: analysing the origin server into a model, then applying that
''' model to the migration queue. Advances itself when both succeed.
''' </summary>
Public Class MigrationProgress
    Inherits CylaTia.Forms.WizardPage

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Migration Progress"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Please wait while the migration is performed..."
        End Get
    End Property

    Public Overrides ReadOnly Property Position() As CylaTia.Forms.WizardPagePosition
        Get
            Return CylaTia.Forms.WizardPagePosition.Inner
        End Get
    End Property

    Private ActiveWorker As BackgroundWorkerWithCancellationWait

    ''' <summary>
    ''' True only until AutomaticallyAdvance marks the migration complete.
    ''' </summary>
    Public Overrides ReadOnly Property AdvancesAutomatically() As Boolean
        Get
            Return Not Data.MigrationComplete
        End Get
    End Property

    Public Overrides ReadOnly Property AllowReverseNavigation() As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        ' On closing, the active worker is cancelled and awaited, so no step keeps running after
        ' the wizard closes.
        AddHandler Wizard.FormClosing, AddressOf HandleWizardClosing

        OperationProgress.Value = 0
        OperationDescription.Text = "Applying migration strategy selection..."

        ' The strategy settings are saved before analysis, so they persist even if analysis fails.
        Data.MailboxMigrationStrategy.Enabled = True
        Data.MailboxMigrationStrategy.SourceDescription = Data.WizardSource.DisplayName
        Data.MailboxMigrationStrategy.Serialise()

        OperationDescription.Text = "Analysing origin server..."

        AddHandler Data.WizardSource.Source.ProgressChanged, AddressOf HandleProgressUpdate
        AddHandler Data.WizardSource.Source.RunWorkerCompleted, AddressOf HandleModelConstructionComplete
        ' Set before starting so that closing can cancel the analysis.
        ActiveWorker = Data.WizardSource.Source
        Select Case Data.Scope
            Case CylaTia.Migration.[Interface].MigrationScope.Server
                Data.WizardSource.Source.ConstructModelAsync()
            Case CylaTia.Migration.[Interface].MigrationScope.Postoffice
                Data.WizardSource.Source.ConstructModelOfPostofficeAsync(Data.PostofficeName)
        End Select
    End Sub

    Private Sub HandleProgressUpdate(ByVal Sender As Object, ByVal Args As ProgressChangedEventArgs)
        ' ProgressBar accepts only values within its range, which is 0 to 100 by default.
        OperationProgress.Value = Args.ProgressPercentage
    End Sub

    Private ReadOnly Property Data() As MigrationWizardData
        Get
            Return Me.Wizard.Context
        End Get
    End Property

    Private Sub HandleModelConstructionComplete(ByVal Sender As Object, ByVal Args As RunWorkerCompletedEventArgs)
        ' On failure the page stays where it is. The message is shown, and the full exception goes
        ' to the event log.
        If Args.Error IsNot Nothing Then
            OperationDescription.Text = String.Format("Failure analysing origin server: {0}", Args.Error.Message)

            EventLog.WriteEntry("CylaTia Migration Centre", String.Format("Failure analysing origin server: {0}", Args.Error.ToString()))

            Return
        ElseIf Not Args.Cancelled Then
            Me.Data.Model = Args.Result
            ' A Nothing model means there is nothing to apply.
            If Me.Data.Model Is Nothing Then
                AutomaticallyAdvance()
            Else
                OperationDescription.Text = "Migrating to CylaTia..."

                OperationProgress.Value = 0

                Dim ApplyMigrationModelWorker As New ApplyMigrationModelWorker(Me.Data.Model, Me.Data.MigrationQueue)
                AddHandler ApplyMigrationModelWorker.ProgressChanged, AddressOf HandleProgressUpdate
                AddHandler ApplyMigrationModelWorker.RunWorkerCompleted, AddressOf HandleModelApplicationComplete
                ' Switching the active worker lets closing cancel the apply step instead.
                ActiveWorker = ApplyMigrationModelWorker

                ApplyMigrationModelWorker.RunWorkerAsync()
                Return
            End If
        End If
    End Sub

    Private Sub HandleModelApplicationComplete(ByVal Sender As Object, ByVal Args As RunWorkerCompletedEventArgs)
        ' Only a clean finish advances. Errors and cancellation leave the page.
        If Not Args.Cancelled And Args.Error Is Nothing Then
            AutomaticallyAdvance()
        End If
    End Sub

    Private Sub HandleWizardClosing(ByVal Sender As Object, ByVal e As FormClosingEventArgs)
        If ActiveWorker IsNot Nothing Then
            ActiveWorker.CancelAndWait()
        End If
    End Sub

    Private Sub AutomaticallyAdvance()
        Me.Data.MigrationComplete = True
        RaiseReadyToAdvance()
    End Sub
End Class
