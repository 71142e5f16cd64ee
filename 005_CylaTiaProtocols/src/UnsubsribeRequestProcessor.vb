Imports System.Xml
Imports CylaTia.Protocols.EWS

''' <summary>
''' Handles Unsubscribe: the subscription is dropped from the register and from its mailbox;
''' the mailbox's native registration is released with its last subscription.
''' </summary>
Public Class UnsubsribeRequestProcessor
    Inherits SOAPRequestProcessor

    Public Request As UnsubscribeType = Nothing
    Public Response As UnsubscribeResponseType = Nothing

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    Public Overrides Function ParseRequest() As Boolean
        Request = New UnsubscribeType
        For Each Element As XmlElement In oRequest.xMethodNode.ChildNodes
            If Element.LocalName.ToLower() = "subscriptionid" Then Request.SubscriptionId = Element.InnerText
        Next
        Return True
    End Function

    Public Overrides Function Execute() As Boolean
        Response = New UnsubscribeResponseType
        Response.ResponseMessages = New ArrayOfResponseMessagesType
        Dim ResponseMessage As New ResponseMessageType

        If Not String.IsNullOrEmpty(Request.SubscriptionId) AndAlso SubscriptionRegister.Subscriptions.RemoveSubscription(Request.SubscriptionId) Then
            Dim oMailbox As EWSMailbox = EWSOrganizationCollection.GetMailbox(EWSData.Organizations, Me.GetPostoffice, Me.GetMailbox, False)
            If Not oMailbox Is Nothing Then
                oMailbox.Subscriptions.Remove(Request.SubscriptionId)
                If oMailbox.Subscriptions.Count = 0 Then
                    SubsribeRequestProcessor.DeregisterSubscriber(Me.GetMailbox, Me.GetPostoffice, EWSConfig.GetSubscriptionInstance, 0)
                End If
            End If
            EWSUtility.SetSuccessResponseMessage(ResponseMessage, Nothing)
        Else
            EWSUtility.SetErrorResponseMessage(ResponseMessage, ResponseCodeType.ErrorSubscriptionNotFound, Nothing)
        End If

        Response.ResponseMessages.Items = New ResponseMessageType() {ResponseMessage}
        Response.ResponseMessages.ItemsElementName = New ItemsChoiceType4() {ItemsChoiceType4.UnsubscribeResponseMessage}
        Return True
    End Function

    Public Overrides Function WriteResponse(ByRef xmlWriter As XmlWriter) As Boolean
        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)

        xmlWriter.WriteStartElement("m", "UnsubscribeResponse", EWSSchema.Messages)
        xmlWriter.WriteStartElement("ResponseMessages", EWSSchema.Messages)
        Dim ResponseMessage As ResponseMessageType = Response.ResponseMessages.Items(0)
        xmlWriter.WriteStartElement("m", "UnsubscribeResponseMessage", EWSSchema.Messages)
        If ResponseMessage.ResponseClass = ResponseClassType.Success Then
            EWSTypeWriter.WriteResponseMessageContent(xmlWriter, ResponseMessage)
        Else
            EWSTypeWriter.WriteResponseMessageErrorDetails(xmlWriter, ResponseMessage)
        End If
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()

        WriteBodyEnd(xmlWriter)
        Return True
    End Function
End Class
