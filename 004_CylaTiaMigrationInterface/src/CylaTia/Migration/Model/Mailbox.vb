Namespace Global.CylaTia.Migration.Model

    Public Class Mailbox

        Public ReadOnly Property Name As String
        Public Property Username As String
        Public Property Password As String

        Public Sub New(ByVal Postoffice As Postoffice, ByVal Name As String, ByVal Password As String)
            _Name = Name
            Me.Password = Password
            Username = String.Format("{0}@{1}", Name, Postoffice.Name)
        End Sub

    End Class

End Namespace
