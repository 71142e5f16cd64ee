Namespace MailboxContact

    Partial Public Class ContactsEx

        ''' <summary>GroupMode values: 0 lists contacts only; any other value adds the contact groups.</summary>
        Public Enum contactGroupMode
            ContactsOnly = 0
        End Enum

    End Class

End Namespace
