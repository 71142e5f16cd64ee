''' <summary>
''' Holds a zero notification status constant and the native NotifyAllClients declaration for
''' notifying clients.
''' </summary>
Module modNotify

    Public Const NotificationStatus = 0
    Public Declare Function NotifyAllClients Lib "MEAINFY.DLL" (ByVal AccountName As String, ByVal Mailbox As String, ByVal sFolder As String, ByVal Protocol As String, ByVal Scope As Integer, ByVal Notification As String, ByVal cbNotification As Integer) As Integer
End Module
