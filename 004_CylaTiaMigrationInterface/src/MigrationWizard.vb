''' <summary>
''' Builds the migration wizard from a fixed sequence of pages: source, scope, strategy, progress
''' and report. All pages share one MigrationWizardData that holds the queue. When a source is
''' supplied in advance, that source is applied at once and the source-selection page is dropped.
''' </summary>
Public Class MigrationWizard
    Inherits Forms.Wizard

    Public Sub New(MigrationQueue As MigrationQueue, Optional PreSelectedWizard As MigrationWizardSource = Nothing)

        MyBase.New("Migration Wizard",
                   (New Forms.WizardPage() {
                       New MigrationSourceSelection(),
                        New MigrationScopeSelection(),
                        New MigrationStrategyConfiguration,
                        New MigrationProgress,
                        New MigrationWizardReport
                        }).ToList)

        Dim Data As New MigrationWizardData(MigrationQueue)

        ' Applies the preselected source before Context is set, so the data object is passed in
        ' explicitly. The first page is then removed, because its choice has already been made.
        If PreSelectedWizard IsNot Nothing Then
            MigrationSourceSelection.ApplySourceSelection(Me,
                                                          Data,
                                                          PreSelectedWizard)

            RemovePage(0)
        End If

        ' The pages read this object through Wizard.Context.
        Context = Data

        ShowProgress = False
        AllowResize = False

        ' The resource name is resolved relative to this type's namespace. When the resource is
        ' absent, the stream is Nothing and the default icon or image is kept.
        Using Stream = Me.GetType.Assembly.GetManifestResourceStream(Me.GetType, "WizardFormIcon.ico")
            If Stream IsNot Nothing Then
                Me.Icon = New Icon(Stream)
            End If
        End Using

        Using Stream = Me.GetType.Assembly.GetManifestResourceStream(Me.GetType, "WizardSplashImage.jpg")
            If Stream IsNot Nothing Then
                Me.Image = System.Drawing.Image.FromStream(Stream)
            End If
        End Using

    End Sub

End Class
