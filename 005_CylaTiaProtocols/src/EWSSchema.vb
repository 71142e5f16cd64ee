''' <summary>
''' XML namespaces of the EWS schema, written on the elements of every reply.
''' </summary>
Public Class EWSSchema
    Public Const Types As String = EWSSOAPRequest.nsTypeURI
    Public Const Messages As String = EWSSOAPRequest.nsMessagesURI
End Class

Public Class EWSConst
    Public Class Namespaces
        Public Const Types As String = EWSSchema.Types
        Public Const Messages As String = EWSSchema.Messages
    End Class
End Class
