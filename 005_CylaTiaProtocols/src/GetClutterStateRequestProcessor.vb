' Answers the EWS GetClutterState operation. ParseRequest reads nothing from the request. Execute
' creates a GetClutterStateResponseType without setting any of its fields, and WriteResponse wraps
' WriteResult in the SOAP envelope, header and body.
Imports CylaTia.Protocols.EWSUtility
Imports System.Xml
Imports CylaTia.Protocols.EWS

Public Class GetClutterStateRequestProcessor
  Inherits SOAPRequestProcessor

  Public Response As GetClutterStateResponseType = Nothing

  Public Sub New(oSOAPRequest As EWSSOAPRequest)
    MyBase.New(oSOAPRequest)
  End Sub
  Public Overrides Function ParseRequest() As Boolean
    Dim success As Boolean = True

    Return success
  End Function
  Public Overrides Function Execute() As Boolean
    Response = New GetClutterStateResponseType

    Dim success As Boolean = True

    Return success
  End Function

  Public Sub WriteResult(xmlWriter As System.Xml.XmlWriter)
    ' On NoError, writes ResponseClass as an attribute of the element already open on the writer,
    ' then ResponseCode, then ClutterInfo through XmlSerializer if it is set. Any other code goes
    ' to the shared error-details writer.
    If Response.ResponseCode = ResponseCodeType.NoError Then
      xmlWriter.WriteAttributeString("ResponseClass", Response.ResponseClass.ToString)
      xmlWriter.WriteElementString("m", "ResponseCode", "http://schemas.microsoft.com/exchange/services/2006/messages", Response.ResponseCode.ToString)

      If Response.ClutterInfo IsNot Nothing Then
        Dim s As New Serialization.XmlSerializer(GetType(ClutterInfoType))
        s.Serialize(xmlWriter, Response.ClutterInfo)
      End If
    Else
      EWSTypeWriter.WriteResponseMessageErrorDetails(xmlWriter, Response)
    End If

  End Sub
  Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
    Dim success As Boolean = True

    WriteEnvelopeStart(xmlWriter)
    WriteHeader(xmlWriter)
    WriteBodyStart(xmlWriter, True, True)

    WriteResult(xmlWriter)

    WriteBodyEnd(xmlWriter)

    Return success
  End Function

End Class
