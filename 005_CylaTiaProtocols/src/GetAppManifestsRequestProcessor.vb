' Answers a GetAppManifests call with a success response that lists no apps. ParseRequest reads
' nothing from the request, Execute sets a NoError response with no items, and WriteResult writes
' it inside the SOAP body that WriteResponse opens and closes.
Imports System.Xml
Public Class GetAppManifestsRequestProcessor
    Inherits SOAPRequestProcessor

    Public Request As EWS.GetAppManifestsType = Nothing
    Public Response As EWS.GetAppManifestsResponseType = Nothing

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    Public Overrides Function ParseRequest() As Boolean
        Dim bRet As Boolean = True

        Return bRet
    End Function

    ''' <summary>
    ''' WriteResult reads Response, so Execute has to run before any writing.
    ''' </summary>
    Public Overrides Function Execute() As Boolean
        Dim bRet As Boolean = True

        Response = New EWS.GetAppManifestsResponseType
        Response.ResponseCode = EWS.ResponseCodeType.NoError
        Response.ResponseClass = EWS.ResponseClassType.Success
        Response.Item = Nothing

        Return bRet
    End Function

    Public Sub WriteResult(ByVal xmlWriter As System.Xml.XmlWriter)
        Const MethodName As String = "GetAppManifests"
        xmlWriter.WriteStartElement("m", MethodName & "Response", "http://schemas.microsoft.com/exchange/services/2006/messages")

        If Response.ResponseCode = EWS.ResponseCodeType.NoError Then
            xmlWriter.WriteAttributeString("ResponseClass", Response.ResponseClass.ToString)
            xmlWriter.WriteElementString("m", "ResponseCode", "http://schemas.microsoft.com/exchange/services/2006/messages", Response.ResponseCode.ToString)
            ' The Apps element is opened and closed whatever Item holds, so an empty Apps element
            ' is written when Item is Nothing.
            xmlWriter.WriteStartElement("m", "Apps", "http://schemas.microsoft.com/exchange/services/2006/messages")
            If Response.Item IsNot Nothing Then
                For Each oItemType As Object In Response.Item

                Next
            End If
            xmlWriter.WriteEndElement()
        Else
            ' Any code other than NoError is written as error details in place of the ResponseCode
            ' and Apps elements.
            EWSTypeWriter.WriteResponseMessageErrorDetails(xmlWriter, Response)
        End If
        xmlWriter.WriteEndElement()
    End Sub

    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        Dim bRet As Boolean = True

        bRet = True

        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)

        WriteResult(xmlWriter)

        WriteBodyEnd(xmlWriter)

        Return bRet
    End Function

End Class
