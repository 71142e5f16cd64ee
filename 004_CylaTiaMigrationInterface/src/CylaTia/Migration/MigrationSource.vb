Imports System.ComponentModel

Namespace Global.CylaTia.Migration

    ''' <summary>
    ''' Reads the origin server for the migration wizard. Each ...Async call runs one job on this
    ''' worker; RunWorkerCompleted carries its result: a List(Of String) of postoffice names, or a
    ''' Model.MigrationModel (Nothing when no postoffice gave a model).
    ''' </summary>
    Public MustInherit Class MigrationSource
        Inherits PriraTo.Threading.BackgroundWorkerWithCancellationWait

        Private ProgressTotal As Integer
        Private ProgressDone As Integer

        ''' <summary>
        ''' Nothing places no restriction on the strategies offered.
        ''' </summary>
        Public Overridable ReadOnly Property AvailableMigrationStrategies As List(Of Type)
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property DefaultMigrationStrategy As Type
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property CanDiscoverDomains As Boolean
            Get
                Return False
            End Get
        End Property

        Public MustOverride Function GetPostofficeNames() As List(Of String)
        Protected MustOverride Function ConstructPostofficeModel(ByVal PostofficeName As String) As Model.Postoffice
        Protected MustOverride Function CountMailboxesInPostoffice(ByVal PostofficeName As String) As Integer

        Public Sub GetPostofficeNamesAsync()
            RunWorkerAsync(New Func(Of Object)(AddressOf GetPostofficeNames))
        End Sub

        Public Sub ConstructModelAsync()
            RunWorkerAsync(New Func(Of Object)(Function() ConstructModel(GetPostofficeNames())))
        End Sub

        Public Sub ConstructModelOfPostofficeAsync(ByVal PostofficeName As String)
            RunWorkerAsync(New Func(Of Object)(Function() ConstructModel(New List(Of String) From {PostofficeName})))
        End Sub

        Private Sub RunJob(ByVal Sender As Object, ByVal e As DoWorkEventArgs) Handles Me.DoWork
            e.Result = CType(e.Argument, Func(Of Object))()
            If CancellationPending Then e.Cancel = True
        End Sub

        ''' <summary>
        ''' Progress runs over the mailboxes of all the postoffices named, counted first.
        ''' </summary>
        Private Function ConstructModel(ByVal PostofficeNames As List(Of String)) As Model.MigrationModel
            Dim MigrationModel As Model.MigrationModel = Nothing

            ProgressDone = 0
            ProgressTotal = 0
            For Each PostofficeName In PostofficeNames
                If CancellationPending Then Return Nothing
                ProgressTotal += CountMailboxesInPostoffice(PostofficeName)
            Next

            For Each PostofficeName In PostofficeNames
                If CancellationPending Then Return Nothing
                Dim Postoffice = ConstructPostofficeModel(PostofficeName)
                If Postoffice IsNot Nothing Then
                    If MigrationModel Is Nothing Then MigrationModel = New Model.MigrationModel
                    MigrationModel.Postoffices.Add(Postoffice)
                End If
            Next

            Return MigrationModel
        End Function

        Protected Sub IncrementProgress(ByVal UserState As Object)
            ProgressDone += 1
            If ProgressTotal > 0 Then ReportProgress(Math.Min(100, ProgressDone * 100 \ ProgressTotal), UserState)
        End Sub

    End Class

End Namespace
