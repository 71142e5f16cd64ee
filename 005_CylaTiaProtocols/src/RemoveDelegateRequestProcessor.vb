' Handles a request to remove delegates: ParseRequest reads the mailbox and user ids, Execute
' resolves each user id against the post office and withdraws that delegate's access to a fixed
' set of folders, and WriteResponse serialises the result. Each user id produces one response
' message, in request order. The overall response is marked successful even when some user ids
' could not be resolved.
Imports CylaTia.Protocols.EWSUtility
Imports System.Xml
Imports CylaTia.Protocols.EWS
Public Class RemoveDelegateRequestProcessor
    Inherits SOAPRequestProcessor
    Private Request As RemoveDelegateType
    Private Response As RemoveDelegateResponseMessageType
    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    Public Overrides Function ParseRequest() As Boolean
        ParseRequest = True
        Request = New RemoveDelegateType
        'Parse Request parameters
        For Each node As XmlElement In oRequest.xMethodNode.ChildNodes
            ' Element names are compared in lower case, so casing does not matter; unknown
            ' elements are ignored.
            Select Case node.LocalName.ToLower
                Case "mailbox" : TypeParser.Parse(node, Request.Mailbox, oRequest.nm)
                Case "userids" : TypeParser.Parse(node, Request.UserIds, oRequest.nm)
            End Select
        Next
    End Function

    Public Overrides Function Execute() As Boolean
        Execute = True
        Response = New RemoveDelegateResponseMessageType

        Dim allUserResponses As New List(Of DelegateUserResponseMessageType)
        For Each oUser As UserIdType In Request.UserIds
            ' A user id that GetUser cannot resolve returns Nothing and produces
            ' ErrorDelegateNoUser instead of any revocation.
            Dim user As EWSUser = CylaTiaUtility.ResourceUserAccess.GetUser(oUser, GetPostoffice())
            Dim userResponse As New DelegateUserResponseMessageType

            If user IsNot Nothing Then
                ' Success is recorded before revoking, and the revoke calls' results are not
                ' checked, so the message reports success whatever they do.
                SetSuccessResponseMessage(userResponse, Nothing)
                'We should revoke some access from the user now
                For Each items As String In {"Calendar", "Contacts", "Notes", "Journal", "Inbox", "Tasks"}
                    ' Each call passes the requesting user, the folder name and the delegate's
                    ' mailbox name.
                    CylaTiaUtility.ResourceUserAccess.RevokeAccess(oRequest.User, items, user.GetMailboxName())
                Next
            Else
                SetErrorResponseMessage(userResponse, ResponseCodeType.ErrorDelegateNoUser, Nothing)
            End If
            allUserResponses.Add(userResponse)
        Next
        Response.ResponseMessages = allUserResponses.ToArray()
        ' The outer response is set to success whatever the per-user outcomes were; failures show
        ' only in the individual messages.
        SetSuccessResponseMessage(Response, Nothing)
    End Function

    Public Sub WriteResult(ByVal xmlWriter As XmlWriter)
        xmlWriter.WriteStartElement("m", "RemoveDelegateResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
        EWSTypeWriter.WriteResponseMessageContent(xmlWriter, Response)
        ' When no user ids were given the ResponseMessages element is left out entirely, and only
        ' the outer response content is written.
        If Response.ResponseMessages IsNot Nothing AndAlso Response.ResponseMessages.Count > 0 Then
            xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")
            For Each oResponse As DelegateUserResponseMessageType In Response.ResponseMessages
                EWSTypeWriter.WriteType(xmlWriter, oResponse, "DelegateUserResponseMessageType")
            Next
            xmlWriter.WriteEndElement()
        End If

        xmlWriter.WriteEndElement() 'RemoveDelegateResponse
    End Sub

    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        WriteResponse = True
        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)
        WriteResult(xmlWriter)
        WriteBodyEnd(xmlWriter)
    End Function
End Class
