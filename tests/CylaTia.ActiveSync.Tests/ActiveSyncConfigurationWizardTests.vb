Imports System.Windows.Forms
Imports CylaTia.Administration.ActiveSync.ConfigurationWizard
Imports CylaTia.Forms
Imports Xunit

''' <summary>
''' Needs a display: run under xvfb-run.
''' </summary>
Public Class ActiveSyncConfigurationWizardTests

    ''' <summary>
    ''' Opens the wizard as its host does. Its first page analyses the environment in the
    ''' background; when that ends, the wizard moves on by itself, and the prerequisites page
    ''' lists the DNS environment exactly when the analysis found DNS unmanageable.
    ''' </summary>
    <Fact>
    Public Sub OpeningTheWizardRunsTheEnvironmentAnalysisAndMovesOn()
        Using Wizard As New ActiveSyncConfigurationWizard()
            Wizard.Show()
            Dim Analysis As WizardPage = CurrentPage(Wizard)
            Assert.IsType(Of EnvironmentAnalysis)(Analysis)

            Dim Deadline As DateTime = DateTime.Now.AddSeconds(60)
            While CurrentPage(Wizard) Is Analysis AndAlso DateTime.Now < Deadline
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While

            Assert.False(Analysis.IsCurrentlyRelevant())
            Dim NextPage As WizardPage = CurrentPage(Wizard)
            Dim DnsListed As Boolean = False
            If TypeOf NextPage Is EnvironmentPrerequisitesVerification Then
                Dim Missing As ListView = NextPage.Controls.Find("MissingPrerequisitesList", True)(0)
                DnsListed = Missing.Items.Cast(Of ListViewItem).Any(Function(i) i.Text = "Configurable DNS Environment")
            Else
                Assert.IsType(Of DomainSelection)(NextPage)
            End If
            Assert.Equal(Not Wizard.Config.CanMangeDns, DnsListed)
        End Using
    End Sub

    Private Shared Function CurrentPage(ByVal Parent As Control) As WizardPage
        For Each Child As Control In Parent.Controls
            If TypeOf Child Is WizardPage Then Return Child
            Dim Found As WizardPage = CurrentPage(Child)
            If Found IsNot Nothing Then Return Found
        Next
        Return Nothing
    End Function

End Class
