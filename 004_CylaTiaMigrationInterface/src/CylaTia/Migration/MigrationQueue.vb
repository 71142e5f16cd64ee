Namespace Global.CylaTia.Migration

    ''' <summary>
    ''' The mailboxes waiting for their content to be migrated. The host (the Migration Centre)
    ''' owns the queue and watches it; ApplyMigrationModelWorker fills it from another thread.
    ''' </summary>
    Public Class MigrationQueue

        Private ReadOnly Queue As New List(Of Model.Mailbox)

        Public Sub Enqueue(ByVal Mailbox As Model.Mailbox)
            SyncLock Queue
                Queue.Add(Mailbox)
            End SyncLock
        End Sub

        ''' <summary>
        ''' A copy of the queue at the time of the call, oldest first.
        ''' </summary>
        Public ReadOnly Property Mailboxes As List(Of Model.Mailbox)
            Get
                SyncLock Queue
                    Return New List(Of Model.Mailbox)(Queue)
                End SyncLock
            End Get
        End Property

    End Class

End Namespace
