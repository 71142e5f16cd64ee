Namespace MailboxSearching
''' <summary>
''' Mailbox search index upkeep. No part of this program builds a search index (the webmail search
''' that would is not part of it), so there is never an index to remove and DeleteSearchIndex
''' reports success.
''' </summary>
Public Class MailboxSearch

    Public Shared Function DeleteSearchIndex(ByVal Postoffice As String, ByVal Mailbox As String) As Integer
        Return 1
    End Function

End Class
End Namespace
