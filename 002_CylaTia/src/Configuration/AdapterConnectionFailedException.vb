Namespace Configuration
    ''' <summary>
    ''' Exception raised when trying to connect/run commands against a provider, and it fails.
    ''' </summary>
    Public Class AdapterConnectionFailedException
        Inherits System.Exception
        ''' <summary>
        ''' Raised when connecting to or running a command against a provider fails. Use the inner
        ''' overload to keep the cause.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(ByVal message As String, ByVal inner As System.Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

End Namespace
