' Serves a pull-notification poll. ParseRequest reads the subscription ID and watermark, Execute
' looks the subscription up in the shared SubscriptionRegister and drains its event queue into a
' Notifications pair of lists, and WriteResult serializes the single response message. Events
' returned in one poll share a freshly generated GUID watermark, and an empty queue yields a
' status event instead. PurgeSubscriptions runs after every poll, and WriteResult clears
' Response.ResponseMessages, so it writes once per Execute.
Imports System.Xml
Imports CylaTia.Protocols.EWS
Imports CylaTia.Protocols.CylaTiaUtility
Imports System.Web

Public Class GetEventsRequestProcessor
    Inherits SOAPRequestProcessor

#Region " Request Types "
    Public Request As GetEventsType = Nothing

#End Region

#Region " Response Types "

    Public Response As GetEventsResponseType = Nothing

#End Region


    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    Public Overrides Function ParseRequest() As Boolean
        Dim bRC As Boolean = True

        Request = New GetEventsType

        ' Child names are matched case-insensitively; an unexpected child only raises a DoAssert
        ' warning, and parsing still returns True.
        For Each xNodeItem As XmlElement In oRequest.xMethodNode.ChildNodes

            Select Case xNodeItem.LocalName.ToLower
                Case "subscriptionid" : Request.SubscriptionId = xNodeItem.InnerText
                Case "watermark" : Request.Watermark = xNodeItem.InnerText

                Case Else
                    DoAssert("Warning: GetEvents Parse Error")
            End Select

        Next

        Return bRC
    End Function

    Public Overrides Function Execute() As Boolean
        Dim bRC As Boolean = True

        Dim Subscription As SubscriptionRegister.Subscription = Nothing

        ' Response
        Dim responseMessages As New List(Of ResponseMessageType)

        Dim errorCode As ResponseCodeType = ResponseCodeType.NoError
        Dim errorMessage As String = String.Empty


        Response = New GetEventsResponseType

        Dim EventList As New Notifications

        Dim getEventsResponse As New GetEventsResponseMessageType
        ' Starts as NoError so the success path needs nothing further; on a failed lookup
        ' errorCode is passed to SetErrorResponseMessage instead.
        getEventsResponse.ResponseCode = ResponseCodeType.NoError

        ' validate subscription id and get the subscription
        If SubscriptionRegister.Subscriptions.GetSubscription(Request.SubscriptionId, Subscription) Then

            With getEventsResponse
                .ResponseClass = ResponseClassType.Success
                .Notification = New NotificationType
                .Notification.SubscriptionId = Subscription.SubscriptionId
                ' Captures the stored watermark before this poll changes it; on a first poll it is
                ' still null or empty.
                .Notification.PreviousWatermark = Subscription.Watermark
                ' Only the Specified flag is set; MoreEvents itself is not assigned here.
                .Notification.MoreEventsSpecified = True


                ' generate a new watermark
                Dim watermark As String = Guid.NewGuid().ToString()
                If String.IsNullOrEmpty(Subscription.Watermark) Then
                    ' assumes first call
                    Subscription.Watermark = watermark
                End If

                Dim eventItem As SubscriptionRegister.MailboxEventItem
                ' Drains the whole queue, so a queued event is handed out by one poll only.
                While (Subscription.EventQueue.Count > 0)
                    eventItem = Subscription.EventQueue.Dequeue()
                    eventItem.oEvent.NotificationData.Watermark = watermark
                    EventList.Add(eventItem.oEvent)
                End While


                If EventList.Count = 0 Then
                    ' comply with protocol
                    ' According to protocol, if a subscription is created, but no notification event has happened
                    ' a GetEvent Request should return a Status Event until a notification event has occured.
                    Dim statusEvent As SubscriptionRegister.MailboxEventItem = GetStatusEvent(Subscription)
                    ' Overwrites the watermark GetStatusEvent copied from the subscription, so the
                    ' status event carries the value the client already had while the stored
                    ' watermark does not advance.
                    statusEvent.oEvent.NotificationData.Watermark = getEventsResponse.Notification.PreviousWatermark
                    EventList.Add(statusEvent.oEvent)
                Else
                    Subscription.Watermark = watermark
                End If

            End With

        Else
            ' if the subscription is invalid then generate an error
            errorCode = ResponseCodeType.ErrorSubscriptionNotFound
            errorMessage = "The specified subscription was not found"
        End If

        If errorCode <> ResponseCodeType.NoError Then
            EWSUtility.SetErrorResponseMessage(getEventsResponse, errorCode, errorMessage)
        Else
            EWSUtility.SetSuccessResponseMessage(getEventsResponse, Nothing)
        End If

        ' Notification is created only on the success path, so an error reply carries no event
        ' items.
        If getEventsResponse.Notification IsNot Nothing Then
            ' Items and ItemsElementName are parallel arrays: the element name at index i says
            ' which event element Items(i) is written as.
            getEventsResponse.Notification.Items = EventList.EventsList.ToArray
            getEventsResponse.Notification.ItemsElementName = EventList.EventTypeList.ToArray
        End If

        ' set the response message
        responseMessages.Add(getEventsResponse)

        Response.ResponseMessages = New ArrayOfResponseMessagesType
        Response.ResponseMessages.Items = responseMessages.ToArray()

        ' Runs after every poll, whether or not the subscription was found.
        SubscriptionRegister.Subscriptions.PurgeSubscriptions(False)

        Return bRC
    End Function


    ''' <summary>
    ''' Builds a StatusEvent carrying the subscription's current watermark without touching its
    ''' queue; Execute overwrites that watermark afterwards.
    ''' </summary>
    Public Shared Function GetStatusEvent(ByVal subscription As SubscriptionRegister.Subscription) As SubscriptionRegister.MailboxEventItem
        Dim oStatusItem As New Notification
        oStatusItem.NotificationData = New BaseNotificationEventType
        oStatusItem.NotificationData.Watermark = subscription.Watermark
        oStatusItem.NotificationType = ItemsChoiceType.StatusEvent

        Dim oEventItem As New SubscriptionRegister.MailboxEventItem(oStatusItem)
        Return oEventItem
    End Function


    Public Class Notification
        Public NotificationType As ItemsChoiceType
        Public NotificationData As BaseNotificationEventType
    End Class
    ''' <summary>
    ''' Keeps two lists aligned by index: Add appends to both, and Count reads the type list.
    ''' </summary>
    Public Class Notifications
        Public EventTypeList As New List(Of ItemsChoiceType)
        Public EventsList As New List(Of BaseNotificationEventType)

        Public Sub Add(ByVal notification As Notification)
            Add(notification.NotificationType, notification.NotificationData)
        End Sub

        Public Sub Add(ByVal oType As ItemsChoiceType, ByVal notificationEvent As BaseNotificationEventType)
            EventTypeList.Add(oType)
            EventsList.Add(notificationEvent)
        End Sub

        Public Function Count() As Integer
            Dim lCount As Integer = 0

            lCount = EventTypeList.Count

            Return lCount
        End Function
    End Class

    ''' <summary>
    ''' A NoError code writes ResponseClass, ResponseCode and the notification; any other code
    ''' writes only the error details.
    ''' </summary>
    Public Overloads Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal eventsResponseMessage As GetEventsResponseMessageType)

        Dim responseTypeName As String = "GetEventsResponseMessage"


        'Write start
        xmlWriter.WriteStartElement("m", responseTypeName, "http://schemas.microsoft.com/exchange/services/2006/messages")

        If eventsResponseMessage.ResponseCode = ResponseCodeType.NoError Then
            ' Write attributes
            xmlWriter.WriteAttributeString("ResponseClass", eventsResponseMessage.ResponseClass.ToString)

            ' Write event specific elements
            xmlWriter.WriteElementString("m", "ResponseCode", "http://schemas.microsoft.com/exchange/services/2006/messages", eventsResponseMessage.ResponseCode.ToString)

            EWSTypeWriter.WriteType(xmlWriter, eventsResponseMessage.Notification)
        Else
            'Write error details
            EWSTypeWriter.WriteResponseMessageErrorDetails(xmlWriter, eventsResponseMessage)
        End If


        'Write end
        xmlWriter.WriteEndElement()

    End Sub

    Public Sub WriteResult(ByVal xmlWriter As XmlWriter)

        xmlWriter.WriteStartElement("m", "GetEventsResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")

        xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")
        ' Each item is cast to GetEventsResponseMessageType, the only type Execute adds.
        For Each message As GetEventsResponseMessageType In Response.ResponseMessages.Items
            WriteType(xmlWriter, message)
        Next

        xmlWriter.WriteEndElement()

        xmlWriter.WriteEndElement()

        ' Cleared after writing, so a second WriteResult without another Execute finds
        ' ResponseMessages Nothing.
        Response.ResponseMessages = Nothing
    End Sub

    ''' <summary>
    ''' Opens the envelope, header and body before WriteResult and closes the body after it.
    ''' </summary>
    Public Overrides Function WriteResponse(ByRef xmlWriter As XmlWriter) As Boolean
        Dim bRC As Boolean = True

        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)

        WriteResult(xmlWriter)

        WriteBodyEnd(xmlWriter)

        Return bRC
    End Function

End Class
