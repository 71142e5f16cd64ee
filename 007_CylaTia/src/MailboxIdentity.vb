''' <summary>
''' Pairs a mailbox name with an identity name; MailboxIdentities stores one of these per mailbox,
''' keyed on Mailbox.
''' </summary>
Public Class MailboxIdentity
    Private _Mailbox As String
    Private _Identity As String

    Public Property Mailbox() As String
        Get
            Mailbox = _Mailbox
        End Get
        Set(ByVal Value As String)
            _Mailbox = Value
        End Set
    End Property

    Public Property Identity() As String
        Get
            Identity = _Identity
        End Get
        Set(ByVal Value As String)
            _Identity = Value
        End Set
    End Property
End Class
