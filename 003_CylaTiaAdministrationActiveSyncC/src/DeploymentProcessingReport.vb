' Final wizard page, with no way back, that starts the deployment work on Config and writes its
' progress messages and outcome into the Report text box. OnPageShown attaches the progress and
' completion handlers and then starts the worker. Progress lines are appended as they arrive, and
' the completion handler adds a success or failure summary.
Imports System.ComponentModel
Imports CylaTia.Forms

Public Class DeploymentProcessingReport

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Deploying ActiveSync"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property Position() As CylaTia.Forms.WizardPagePosition
        Get
            Return WizardPagePosition.Last
        End Get
    End Property

    Public Overrides ReadOnly Property AllowReverseNavigation() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Sub OnPageShown()
        ' Handlers are attached before RunWorkerAsync so that no early progress or completion
        ' event is missed.
        AddHandler Config.ProgressChanged, AddressOf HandleProgressUpdate
        AddHandler Config.RunWorkerCompleted, AddressOf HandleProcessingComplete
        Config.RunWorkerAsync()
    End Sub

    Private Sub HandleProgressUpdate(ByVal Sender As Object, ByVal Args As ProgressChangedEventArgs)
        ' A progress report whose UserState is Nothing, or whose text is empty, adds nothing to
        ' the report.
        Dim Message As String = If(Args.UserState Is Nothing, String.Empty, Args.UserState.ToString)
        If Not String.IsNullOrEmpty(Message) Then
            Report.Text &= Message & vbCrLf
        End If
    End Sub

    Private Sub HandleProcessingComplete(ByVal Sender As Object, ByVal Args As RunWorkerCompletedEventArgs)
        If Args.Error Is Nothing Then
            Report.Text &= vbCrLf & "Processing completed successfully. ActiveSync has been deployed and is ready for use."
        Else
            ' Trim drops surrounding whitespace, so an error message "Access denied " yields
            ' "Processing failed: Access denied."
            Report.Text &= vbCrLf & String.Format("Processing failed: {0}.", Args.Error.Message.Trim)
            Report.Text &= vbCrLf & vbCrLf & "ActiveSync could not be deployed automatically. Please follow the ActiveSync Deployment Guide to deploy ActiveSync."
        End If
    End Sub

End Class
