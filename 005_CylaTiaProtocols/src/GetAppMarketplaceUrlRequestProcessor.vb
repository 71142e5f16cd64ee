' Answers the GetAppMarketplaceUrl SOAP operation with an error instead of a URL. ParseRequest
' reads nothing from the request. Execute builds the response object and marks it
' ErrorInvalidOperation. WriteResponse then wraps WriteResult's output in the SOAP envelope,
' header and body. Execute must run before WriteResponse, because WriteResult reads Response.
Imports CylaTia.Protocols.ItemSharing
Imports CylaTia.Administration
Imports CylaTia.Protocols.EWS
Imports System.Xml
Public Class GetAppMarketplaceUrlRequestProcessor
    Inherits SOAPRequestProcessor

    Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    Public Request As EWS.GetAppMarketplaceUrlType = Nothing
    Public Response As EWS.GetAppMarketplaceUrlResponseMessageType = Nothing

    Public Overrides Function ParseRequest() As Boolean
        Dim result As Boolean = True

        Return result
    End Function

    Public Overrides Function Execute() As Boolean
        Dim result As Boolean = True

        ' A fresh response object is created on every call, and the error text and code are then
        ' set on it.
        Response = New EWS.GetAppMarketplaceUrlResponseMessageType

        EWSUtility.SetErrorResponseMessage(Response, ResponseCodeType.ErrorInvalidOperation, "Command Not Implemented")


        Return result
    End Function

    Public Sub WriteResult(ByVal xmlWriter As XmlWriter)

        xmlWriter.WriteStartElement("m", "GetAppMarketplaceUrlResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
        ' Execute sets ErrorInvalidOperation, so output normally comes from the Else branch, which
        ' writes the error details.
        If (Response.ResponseCode = ResponseCodeType.NoError) Then

            xmlWriter.WriteAttributeString("ResponseClass", Response.ResponseClass.ToString)
            xmlWriter.WriteElementString("m", "ResponseCode", "http://schemas.microsoft.com/exchange/services/2006/messages", Response.ResponseCode.ToString)
            If (Not String.IsNullOrEmpty(Response.AppMarketplaceUrl)) Then
                xmlWriter.WriteElementString("AppMarketplaceUrl", "http://schemas.microsoft.com/exchange/services/2006/messages", Response.AppMarketplaceUrl)
            End If
            xmlWriter.WriteEndElement()


        Else
            EWSTypeWriter.WriteResponseMessageErrorDetails(xmlWriter, Response)
        End If

        xmlWriter.WriteEndElement()

    End Sub

    ''' <summary>
    ''' The envelope, header and body start must be written in this order, before the result element
    ''' and before the body is closed.
    ''' </summary>
    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        Dim result As Boolean = True

        result = True
        SOAPRequestProcessor.WriteEnvelopeStart(xmlWriter)
        SOAPRequestProcessor.WriteHeader(xmlWriter)
        SOAPRequestProcessor.WriteBodyStart(xmlWriter, True, True)

        WriteResult(xmlWriter)

        SOAPRequestProcessor.WriteBodyEnd(xmlWriter)

        Return result
    End Function
End Class
