' First wizard page, which runs an EnvironmentAnalyser in the background when shown and signals
' that it is ready to advance once the analyser completes.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports CylaTia.Forms

Public Class EnvironmentAnalysis

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Analysing Environment"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Please wait while your environment is analysed..."
        End Get
    End Property

    Public Overrides ReadOnly Property Position() As CylaTia.Forms.WizardPagePosition
        Get
            Return WizardPagePosition.First
        End Get
    End Property

    Public Overrides ReadOnly Property AdvancesAutomatically() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function IsCurrentlyRelevant() As Boolean
        ' After the analysis has completed, the page reports itself as not relevant, so the wizard
        ' does not show it again or rerun the analysis.
        Return Not AnalysisCompleted
    End Function

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Analyser As EnvironmentAnalyser
    Private AnalysisCompleted As Boolean = False

    Public Overrides Sub OnPageShown()
        ' Each showing creates a fresh analyser bound to the current Config.
        Analyser = New EnvironmentAnalyser(Config)
        AddHandler Analyser.RunWorkerCompleted, AddressOf AnalysisComplete
        Analyser.RunWorkerAsync()
    End Sub

    Private Sub AnalysisComplete(ByVal Sender As Object, ByVal Args As RunWorkerCompletedEventArgs)
        RaiseReadyToAdvance()
        AnalysisCompleted = True
    End Sub

End Class
