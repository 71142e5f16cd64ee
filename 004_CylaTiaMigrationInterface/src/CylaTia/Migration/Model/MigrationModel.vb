Namespace Global.CylaTia.Migration.Model

    ''' <summary>
    ''' What a migration source found on the origin server: the postoffices and their mailboxes.
    ''' </summary>
    Public Class MigrationModel

        Public ReadOnly Property Postoffices As New List(Of Postoffice)

    End Class

End Namespace
