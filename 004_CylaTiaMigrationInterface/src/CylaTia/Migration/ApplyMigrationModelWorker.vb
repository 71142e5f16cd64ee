Imports System.ComponentModel

Namespace Global.CylaTia.Migration

    ''' <summary>
    ''' Queues every mailbox of a migration model for content migration, reporting progress as
    ''' a percentage of the mailboxes.
    ''' </summary>
    Public Class ApplyMigrationModelWorker
        Inherits PriraTo.Threading.BackgroundWorkerWithCancellationWait

        Private ReadOnly MigrationModel As Model.MigrationModel
        Private ReadOnly Queue As MigrationQueue

        Public Sub New(ByVal MigrationModel As Model.MigrationModel, ByVal Queue As MigrationQueue)
            Me.MigrationModel = MigrationModel
            Me.Queue = Queue
        End Sub

        Private Sub ApplyModel(ByVal Sender As Object, ByVal e As DoWorkEventArgs) Handles Me.DoWork
            Dim Mailboxes = MigrationModel.Postoffices.SelectMany(Function(P) P.Mailboxes).ToList()

            For Index = 0 To Mailboxes.Count - 1
                If CancellationPending Then
                    e.Cancel = True
                    Return
                End If
                Queue.Enqueue(Mailboxes(Index))
                ReportProgress((Index + 1) * 100 \ Mailboxes.Count)
            Next
        End Sub

    End Class

End Namespace
