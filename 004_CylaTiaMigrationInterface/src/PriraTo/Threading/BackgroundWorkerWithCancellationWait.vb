Imports System.ComponentModel
Imports System.Threading

Namespace Global.PriraTo.Threading

    ''' <summary>
    ''' A BackgroundWorker that can be cancelled and waited for. The wait ends when DoWork returns,
    ''' not when RunWorkerCompleted is raised, so it does not block on the thread that receives it.
    ''' </summary>
    Public Class BackgroundWorkerWithCancellationWait
        Inherits BackgroundWorker

        Private ReadOnly WorkFinished As New ManualResetEvent(True)

        Public Sub New()
            WorkerReportsProgress = True
            WorkerSupportsCancellation = True
        End Sub

        Protected Overrides Sub OnDoWork(ByVal e As DoWorkEventArgs)
            WorkFinished.Reset()
            Try
                MyBase.OnDoWork(e)
            Finally
                WorkFinished.Set()
            End Try
        End Sub

        ''' <summary>
        ''' Returns at once when the worker is idle.
        ''' </summary>
        Public Sub CancelAndWait()
            If IsBusy Then
                CancelAsync()
                WorkFinished.WaitOne()
            End If
        End Sub

    End Class

End Namespace
