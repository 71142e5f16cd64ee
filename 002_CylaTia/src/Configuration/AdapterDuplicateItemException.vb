Namespace Configuration
    ''' <summary>
    ''' The exception that is thrown when a request to a provider to create or rename an item returns a success, but no duplicate key constraint exists. 
    ''' Ideally, this exception should only occur when dealing with a legacy provider/scripting interpreters, and is not thrown by the definitive version of the provider.
    ''' </summary>
    Public Class AdapterDuplicateItemException
        Inherits System.Exception
        ''' <summary>
        ''' Raised when a create or rename reports success although no duplicate key constraint
        ''' exists. Use the inner overload to wrap the underlying error.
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
