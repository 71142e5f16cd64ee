Imports CylaTia.Forms
Imports CylaTia.Migration
Imports System.Text

''' <summary>
''' This is the last wizard page. It shows the source's own message when it has one, and
''' otherwise lists the migrated post office names, one per line.
''' </summary>
Public Class MigrationWizardReport

    Public Overrides ReadOnly Property Title As String
        Get
            Return "Migration Report"
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "The migration wizard has concluded."
        End Get
    End Property

    Public Overrides ReadOnly Property Position As WizardPagePosition
        Get
            Return WizardPagePosition.Last
        End Get
    End Property

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' A failing base OnLoad is ignored so the report below is still filled in.
        Try
            MyBase.OnLoad(e)
        Catch ex As Exception
        End Try

        ' Any failure here, such as a missing WizardSource, leaves the designer's default
        ' text.
        Try
            'The report pull the details back from the 
            'radio source of what was chosen to be migrated.
            If String.IsNullOrEmpty(Data.WizardSource.ReportMessage) = False Then
                ReportMessage.Text = Data.WizardSource.ReportMessage
                PostofficesReport.Visible = False
            Else

                'If the migration wizard didn't specify its own message then
                'default to stating which postoffices were migrated.
                If IsNothing(Data.Model.Postoffices) = False Then

                    Dim ReportBuilder As New StringBuilder

                    For Each P In Data.Model.Postoffices
                        ReportBuilder.AppendLine(P.Name)
                    Next

                    PostofficesReport.Text = ReportBuilder.ToString
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private ReadOnly Property Data As MigrationWizardData
        Get
            Return Wizard.Context
        End Get
    End Property

End Class
