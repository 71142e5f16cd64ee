Namespace Global.CylaTia.Migration.Model

    Public Class Postoffice

        Public ReadOnly Property Name As String
        Public ReadOnly Property Mailboxes As New List(Of Mailbox)

        Public Sub New(ByVal Name As String)
            _Name = Name
        End Sub

        ''' <summary>
        ''' The mailbox logs in to the origin server as mailbox@postoffice unless its Username is
        ''' changed.
        ''' </summary>
        Public Function AddMailbox(ByVal Name As String, ByVal Password As String) As Mailbox
            Dim NewMailbox As New Mailbox(Me, Name, Password)
            Mailboxes.Add(NewMailbox)
            Return NewMailbox
        End Function

    End Class

End Namespace
