Imports CylaTia.Migration
Imports CylaTia.Forms
Imports CylaTia.Forms.Wizard

Public Class MigrationSourceSelection
    Inherits WizardPage

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Migration Source"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Where do you wish to migrate from?"
        End Get
    End Property

    Public Overrides ReadOnly Property Position() As CylaTia.Forms.WizardPagePosition
        Get
            Return WizardPagePosition.SourceSelection
        End Get
    End Property

    Protected Overrides Function ValidatePage() As Boolean
        Dim CanAdvance As Boolean

        CanAdvance = True

        If MigrationWizardList.SelectedWizard Is Nothing Then
            CanAdvance = False
            ProvideErrorFeedback(MigrationWizardList, "You must select a source from which to migrate before you can continue.")
        End If

        Return CanAdvance
    End Function


    ''' <remarks>Once this page is passed, we clear any added pages for the previously-selected source (if any)</remarks>
    Public Overrides Sub OnPageAdvance()

        ' We only want to re-insert the pages if the user selects a different source than previously selected.
        Dim ApplyNewDataSource As Boolean = True
        Dim NewDataSourceType As Type

        NewDataSourceType = MigrationWizardList.SelectedWizard

        ' We're only loading a new source if the user has selected something other than the previously-selected source.
        If Not (Data.WizardSource Is Nothing) Then
            ' The same source type means the pages already inserted and the current source object
            ' are kept.
            ApplyNewDataSource = Not (NewDataSourceType Is Data.WizardSource.GetType)

            If ApplyNewDataSource Then
                ' This must run before the source is replaced, because the count comes from the
                ' old source's pages.
                Wizard.RemovePages(Data.WizardSequenceInsertionPosition, Data.WizardSource.Pages.Count)
            End If
        End If

        If ApplyNewDataSource Then
            ' This needs a public parameterless constructor. If the type cannot be created,
            ' CreateInstance returns Nothing.
            ApplySourceSelection(Wizard, Data, CType(NewDataSourceType.Assembly.CreateInstance(NewDataSourceType.FullName), MigrationWizardSource))
        End If

    End Sub

    ''' <summary>
    ''' Shared so the source can be applied without this page. WizardSource must be set first
    ''' because InsertPages reads its pages.
    ''' </summary>
    Public Shared Sub ApplySourceSelection(ByVal Wizard As CylaTia.Forms.Wizard, ByVal Data As MigrationWizardData, ByVal Source As MigrationWizardSource)
        Data.WizardSource = Source
        Wizard.InsertPages(Data.WizardSequenceInsertionPosition, Data.WizardSource.Pages)
    End Sub

    Private ReadOnly Property Data() As MigrationWizardData
        Get
            Return CType(Wizard.Context, MigrationWizardData)
        End Get
    End Property

End Class
