Imports System.Xml
Imports CylaTia.Protocols.EWS

''' <summary>
''' Answers an operation that the service knows by name but does not carry out: the reply is
''' the operation's error response with ErrorInvalidOperation, saying it is not supported.
''' </summary>
Public Class EWSUnhandledRequest
    Inherits SOAPRequestProcessor

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    Public Overrides Function ParseRequest() As Boolean
        Return True
    End Function

    Public Overrides Function Execute() As Boolean
        EWSSOAPRequest.LogRequest("Unsupported operation: " & oRequest.sMethod, oRequest.User, oRequest.RequestId)
        Return True
    End Function

    Public Overrides Function WriteResponse(ByRef xmlWriter As XmlWriter) As Boolean
        WriteError(xmlWriter, ResponseCodeType.ErrorInvalidOperation, "The operation " & oRequest.sMethod & " is not supported", oRequest.sMethod)
        Return True
    End Function
End Class
