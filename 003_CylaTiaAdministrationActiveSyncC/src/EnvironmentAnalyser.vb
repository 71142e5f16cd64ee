' BackgroundWorker whose only work is reading Config.CanMangeDns on the worker thread and
' returning that value as the result.
Imports System.ComponentModel

Public Class EnvironmentAnalyser
    Inherits BackgroundWorker

    Protected Overrides Sub OnDoWork(ByVal e As System.ComponentModel.DoWorkEventArgs)
        e.Result = Config.CanMangeDns
    End Sub

    Private _Config As ActiveSyncConfiguration

    Private ReadOnly Property Config() As ActiveSyncConfiguration
        Get
            Return _Config
        End Get
    End Property

    Public Sub New(ByVal Config As ActiveSyncConfiguration)
        _Config = Config
    End Sub

End Class
