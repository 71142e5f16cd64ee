Imports CylaTia.Protocols.EWSUtility
Imports System.Xml
Imports CylaTia.Protocols.EWS

''' <summary>
''' Handles UpdateDelegate: the folder permissions of each named delegate are set again as the
''' request gives them; folders whose level is not given keep their sharing.
''' </summary>
Public Class UpdateDelegateRequestProcessor
    Inherits SOAPRequestProcessor
    Private Request As UpdateDelegateType
    Private Response As UpdateDelegateResponseMessageType

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    Public Overrides Function ParseRequest() As Boolean
        ParseRequest = True
        Request = New UpdateDelegateType
        For Each node As XmlElement In oRequest.xMethodNode.ChildNodes
            Select Case node.LocalName.ToLower
                Case "mailbox" : TypeParser.Parse(node, Request.Mailbox, oRequest.nm)
                Case "delegateusers" : TypeParser.Parse(node, Request.DelegateUsers, oRequest.nm)
            End Select
        Next
    End Function

    Public Overrides Function Execute() As Boolean
        Execute = True
        Response = New UpdateDelegateResponseMessageType
        Response.ResponseMessages = AddDelegateRequestProcessor.ApplyDelegates(oRequest.User, Request.DelegateUsers, GetPostoffice())
        SetSuccessResponseMessage(Response, Nothing)
    End Function

    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        WriteResponse = True
        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)
        AddDelegateRequestProcessor.WriteDelegateResult(xmlWriter, "UpdateDelegateResponse", Response)
        WriteBodyEnd(xmlWriter)
    End Function
End Class
