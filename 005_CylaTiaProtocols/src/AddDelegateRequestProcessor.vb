Imports CylaTia.Protocols.EWSUtility
Imports System.Xml
Imports CylaTia.Protocols.EWS

''' <summary>
''' Handles AddDelegate: each delegate user is given the folder permissions the request names
''' on the requesting user's mailbox.
''' </summary>
Public Class AddDelegateRequestProcessor
    Inherits SOAPRequestProcessor
    Private Request As AddDelegateType
    Private Response As AddDelegateResponseMessageType

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    Public Overrides Function ParseRequest() As Boolean
        ParseRequest = True
        Request = New AddDelegateType
        For Each node As XmlElement In oRequest.xMethodNode.ChildNodes
            Select Case node.LocalName.ToLower
                Case "mailbox" : TypeParser.Parse(node, Request.Mailbox, oRequest.nm)
                Case "delegateusers" : TypeParser.Parse(node, Request.DelegateUsers, oRequest.nm)
            End Select
        Next
    End Function

    Public Overrides Function Execute() As Boolean
        Execute = True
        Response = New AddDelegateResponseMessageType
        Response.ResponseMessages = ApplyDelegates(oRequest.User, Request.DelegateUsers, GetPostoffice())
        SetSuccessResponseMessage(Response, Nothing)
    End Function

    ''' <summary>
    ''' One response per delegate user, in request order; a user that cannot be resolved gets
    ''' ErrorDelegateNoUser and does not stop the others.
    ''' </summary>
    Public Shared Function ApplyDelegates(ByVal Owner As EWSUser, ByVal DelegateUsers() As DelegateUserType, ByVal sPostoffice As String) As DelegateUserResponseMessageType()
        Dim allUserResponses As New List(Of DelegateUserResponseMessageType)
        If DelegateUsers Is Nothing Then Return allUserResponses.ToArray()

        For Each oDelegate As DelegateUserType In DelegateUsers
            Dim user As EWSUser = Nothing
            If oDelegate.UserId IsNot Nothing Then user = CylaTiaUtility.ResourceUserAccess.GetUser(oDelegate.UserId, sPostoffice)
            Dim userResponse As New DelegateUserResponseMessageType

            If user IsNot Nothing Then
                If oDelegate.DelegatePermissions IsNot Nothing Then
                    CylaTiaUtility.ResourceUserAccess.ApplyUserAccess(oDelegate, Owner, user.GetMailboxName())
                End If
                userResponse.DelegateUser = oDelegate
                SetSuccessResponseMessage(userResponse, Nothing)
            Else
                SetErrorResponseMessage(userResponse, ResponseCodeType.ErrorDelegateNoUser, Nothing)
            End If
            allUserResponses.Add(userResponse)
        Next
        Return allUserResponses.ToArray()
    End Function

    Public Shared Sub WriteDelegateResult(ByVal xmlWriter As XmlWriter, ByVal sElementName As String, ByVal Response As BaseDelegateResponseMessageType)
        xmlWriter.WriteStartElement("m", sElementName, EWS_MSG_NAMESPACE)
        EWSTypeWriter.WriteResponseMessageContent(xmlWriter, Response)
        If Response.ResponseMessages IsNot Nothing AndAlso Response.ResponseMessages.Count > 0 Then
            xmlWriter.WriteStartElement("ResponseMessages", EWS_MSG_NAMESPACE)
            For Each oResponse As DelegateUserResponseMessageType In Response.ResponseMessages
                EWSTypeWriter.WriteType(xmlWriter, oResponse, "DelegateUserResponseMessageType")
            Next
            xmlWriter.WriteEndElement()
        End If
        xmlWriter.WriteEndElement()
    End Sub

    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        WriteResponse = True
        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)
        WriteDelegateResult(xmlWriter, "AddDelegateResponse", Response)
        WriteBodyEnd(xmlWriter)
    End Function
End Class
