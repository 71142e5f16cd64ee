' Wizard page that lets the user migrate either a whole server or a single postoffice chosen from
' a list fetched from the selected migration source. Showing the page starts an asynchronous fetch
' of postoffice names on the source's background worker. The completion handler fills the list,
' hides the loading sign and records which source was loaded, so later visits with the same source
' skip the fetch. Validation refuses to advance while the loading sign is still up, or when
' single-postoffice mode has no selection. Advancing writes the chosen scope and name into the
' wizard data shared through the wizard context.
Imports CylaTia.Migration
Imports CylaTia.Forms

Public Class MigrationScopeSelection
    Inherits WizardPage

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Migration Scope"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "What do you wish to migrate?"
        End Get
    End Property

    Public Overrides ReadOnly Property Position() As CylaTia.Forms.WizardPagePosition
        Get
            Return WizardPagePosition.Middle
        End Get
    End Property

    Protected Overrides Function ValidatePage() As Boolean
        Dim CanAdvance As Boolean

        CanAdvance = True

        ' The loading sign stays visible until a load succeeds, so this also blocks advancing
        ' after a cancelled or failed load; LoadFailure only changes the wording.
        If LoadingSign.Visible Then
            CanAdvance = False
            Dim FailureMessage As String = "The list of domains available for migration must be loaded, and you must select the domain you wish to migrate before you can continue."
            If LoadFailure Then FailureMessage = "This error prevents migration of a single domain (and may even prevent migration completely)."

            ProvideErrorFeedback(LoadingSign, FailureMessage)
        End If

        ' If we're migrating a single postoffice, ensure a postoffice is selected.
        If MigratePostofficeRadioButton.Checked And (SourcePostoffficesList.SelectedItem Is Nothing) Then
            CanAdvance = False
            ProvideErrorFeedback(SourcePostoffficesList, "You must select the domain to migrate before you can continue.")
        End If

        Return CanAdvance
    End Function

    Private Sub UpdateControlsStatus()
        SourcePostoffficesList.Enabled = MigratePostofficeRadioButton.Checked
        PostofficesLabel.Enabled = SourcePostoffficesList.Enabled
    End Sub

    Public Overrides Sub OnPageAdvance()
        ' Server scope applies whenever the postoffice option is unchecked, and the postoffice
        ' name is written only for the single-postoffice scope.
        Data.Scope = IIf(MigratePostofficeRadioButton.Checked, MigrationScope.Postoffice, MigrationScope.Server)
        If MigratePostofficeRadioButton.Checked Then Data.PostofficeName = SourcePostoffficesList.SelectedItem
    End Sub

    Public Overrides Sub OnPageShown()
        LoadPostofficesList()

        ' Change the explanation subtext to indicate either that they must choose a domain/postoffice
        ' from a pre-loaded list, or that they do not have any pre-loaded domains.
        If Data.WizardSource.Source.CanDiscoverDomains Then
            ProviderSpecificExplanationMessage.Text = "If you have pre-loaded a list of domains from your legacy system, you can select " & _
                "the domain below." & vbNewLine & vbNewLine & "Alternatively, you can choose to migrate all domains from the legacy server and " & _
                "domains/users will be created and migrated as users authenticate."

        End If

    End Sub

    Private LoadedPostofficesSource As MigrationSource
    Private Sub LoadPostofficesList()

        ' LoadedPostofficesSource is set only after a successful load, so a cancelled or failed
        ' load, or a newly chosen source, leads to a fresh fetch.
        If Data.WizardSource.Source Is LoadedPostofficesSource Then Return

        Dim SourceAlreadyBusy As Boolean = False

        ' If this source's earlier fetch is still running, for example when the page is shown
        ' again before it finished, it is cancelled and awaited before the list is reset and a new
        ' fetch begins.
        If Not (Data.WizardSource.Source Is Nothing) Then SourceAlreadyBusy = CType(Data.WizardSource.Source, System.ComponentModel.BackgroundWorker).IsBusy

        If SourceAlreadyBusy Then CType(Data.WizardSource.Source, PriraTo.Threading.BackgroundWorkerWithCancellationWait).CancelAndWait()

        LoadingSign.Visible = True
        PostofficesLabel.Visible = False
        SourcePostoffficesList.Visible = False
        SourcePostoffficesList.Items.Clear()

        ' The handler is attached for each fetch and detached when that fetch completes, so each
        ' completion is handled once.
        AddHandler CType(Data.WizardSource.Source, System.ComponentModel.BackgroundWorker).RunWorkerCompleted, _
            AddressOf HandleGetPostofficeNamesComplete

        Data.WizardSource.Source.GetPostofficeNamesAsync()
    End Sub

    Private Sub HandleGetPostofficeNamesComplete(ByVal Sender As Object, ByVal Args As System.ComponentModel.RunWorkerCompletedEventArgs)

        ' On cancel or error the loading sign stays visible with the message, which keeps
        ' ValidatePage blocking; LoadedPostofficesSource is left unchanged, so the next show
        ' retries.
        If Args.Cancelled Then
            LoadingSign.Text = "Operation cancelled."

        ElseIf Not (Args.Error Is Nothing) Then
            LoadingSign.Text = String.Format("Error loading the list of domains: {0}", Args.Error.Message)
            LoadFailure = True
        ElseIf Not (Args.Result Is Nothing) Then
            Dim DomainList As List(Of String) = Args.Result
            For Each DomainName As String In DomainList
                SourcePostoffficesList.Items.Add(DomainName)
            Next
            LoadingSign.Visible = False
            PostofficesLabel.Visible = True
            SourcePostoffficesList.Visible = True

            LoadedPostofficesSource = Data.WizardSource.Source
        End If

        RemoveHandler CType(Data.WizardSource.Source, System.ComponentModel.BackgroundWorker).RunWorkerCompleted, _
            AddressOf HandleGetPostofficeNamesComplete

    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' Each time OnLoad runs, the caption gains " - " followed by the source's display name.
        Wizard.Text = String.Format("{0} - {1}", Wizard.Text, Data.WizardSource.DisplayName)

        AddHandler Wizard.FormClosing, AddressOf HandleWizardClosing
    End Sub

    Private Sub HandleWizardClosing(ByVal Sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)
        If Not (Data.WizardSource.Source Is Nothing) Then
            ' Waits for any running fetch to cancel before the wizard closes.
            CType(Data.WizardSource.Source, PriraTo.Threading.BackgroundWorkerWithCancellationWait).CancelAndWait()
            Return
        End If
    End Sub

    ''' <summary>
    ''' Set when a fetch reports an error; it only alters the message in ValidatePage, and later
    ''' loads do not clear it.
    ''' </summary>
    Private LoadFailure As Boolean = False

    Private ReadOnly Property Data() As MigrationWizardData
        Get
            ' The wizard context carries the data shared by all pages, so scope, source and
            ' postoffice name pass between pages through it.
            Return CType(Wizard.Context, MigrationWizardData)
        End Get
    End Property

    Private Sub MigratePostofficeRadioButton_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MigratePostofficeRadioButton.CheckedChanged
        UpdateControlsStatus()
    End Sub

End Class
