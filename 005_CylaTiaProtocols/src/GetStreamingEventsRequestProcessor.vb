' Serves an EWS GetStreamingEvents request by holding the HTTP response open and streaming SOAP
' chunks for one subscription. The stream ends when the client disconnects, the connection timeout
' is used up, or another connection abandons the wait. ParseRequest fills Request from the method
' node. Execute then looks up the first subscription id in SubscriptionRegister and loops: each
' pass sends an interim OK keep-alive through WriteStreamingEventResponse, waits on the
' subscription's signal, and turns the wait result into a notification, an error or an exit.
' Execute reuses one response message object for every chunk, clearing its notification and error
' fields after each send. A found subscription always ends with a Closed message; an unknown id
' gets an error message followed by the same Closed message.
Imports System.Web
Imports System.Xml
Imports System.Text
Imports System.IO
Imports CylaTia.Protocols.EWS
Imports System.Collections.Generic
Imports CylaTia.Administration
Imports System.Threading


''' <summary>
''' Keeps the parsed request and the response being built as public fields; Execute reassigns
''' Response.ResponseMessages before each chunk it sends.
''' </summary>
Public Class GetStreamingEventsRequestProcessor
    Inherits SOAPRequestProcessor


    Sub New(ByVal oSOAPRequest As EWSSOAPRequest)

        MyBase.New(oSOAPRequest)

    End Sub
    ''' <summary>
    ''' Filled by ParseRequest; Execute reads only the first subscription id and ConnectionTimeout
    ''' from it.
    ''' </summary>
    Public Request As EWS.GetStreamingEventsType = Nothing
    ''' <summary>
    ''' Gets a fresh ResponseMessages array before every SendResponse call in Execute, so each
    ''' streamed chunk carries only that pass's messages.
    ''' </summary>
    Public Response As EWS.GetStreamingEventsResponseType = Nothing

    ''' <summary>
    ''' Walks the child elements of the method node by lowercased local name, so the case of element
    ''' names does not matter. Always returns True: unknown elements and multiple subscription ids
    ''' only raise assertions.
    ''' </summary>
    Public Overrides Function ParseRequest() As Boolean

        Dim bReturn As Boolean = True

        Request = New EWS.GetStreamingEventsType

        Dim node As XmlElement
        For Each node In oRequest.xMethodNode.ChildNodes
            Select Case node.LocalName.ToLower
                ' A bare SubscriptionId element, outside the SubscriptionIds wrapper, is accepted
                ' and wrapped into a one-element array.
                Case "subscriptionid"
                    ' Legacy Windows Live Mail 2011 bug
                    DoAssert("StreamingEvents: Parse Unusual case")
                    Dim ssubscriptionids As New List(Of String)
                    ssubscriptionids.Add(node.InnerText)
                    Request.SubscriptionIds = ssubscriptionids.ToArray
                Case "subscriptionids"
                    TypeParser.ParseSubstriptionIds(node, Request.SubscriptionIds, oRequest.nm)
                Case "connectiontimeout"
                    TypeParser.Parse(node, Request.ConnectionTimeout, oRequest.nm)
                Case Else
                    DoAssert("Warning: AssertTriggered")
            End Select

        Next

        ' Execute streams only the first id, so extra ids are flagged here rather than rejected.
        If Request.SubscriptionIds.Count > 1 Then
            DoAssert("Needs investigation")
        End If

        Return bReturn

    End Function

    ''' <summary>
    ''' Writes a GetStreamingEventsResponse element and its ResponseMessages wrapper for the given
    ''' response object; the interim keep-alive uses it. Returns False if any write throws.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As XmlWriter, ByVal oType As Protocols.EWS.GetStreamingEventsResponseType) As Boolean


        Dim bReturn As Boolean = True
        Try

            Dim sTypeName = "GetStreamingEvents"
            xmlWriter.WriteStartElement("m", sTypeName & "Response", "http://schemas.microsoft.com/exchange/services/2006/messages")

            xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")
            ' A response with no messages or no items still produces an empty ResponseMessages
            ' element.
            If Not oType.ResponseMessages Is Nothing Then

                If Not oType.ResponseMessages.Items Is Nothing Then

                    Dim localResponseMessage As GetStreamingEventsResponseMessageType
                    ' Items is typed as the base message type and each entry is converted to the
                    ' streaming message type by the loop variable; an entry of another type fails
                    ' that conversion, and the Catch turns this into a False return.
                    For Each localResponseMessage In oType.ResponseMessages.Items

                        EWSTypeWriter.WriteType(xmlWriter, localResponseMessage)

                    Next
                End If

            End If
            xmlWriter.WriteEndElement()
            xmlWriter.WriteEndElement() ' Response
        Catch ex As Exception
            bReturn = False

        End Try
        Return bReturn


    End Function

    ''' <summary>
    ''' Replaces StreamingResponse.ResponseMessages with exactly one streaming message built from
    ''' the arguments. When the caller passes Nothing it first creates the response object, which
    ''' the caller sees because the parameter is ByRef. The defaults give a NoError, Success, OK
    ''' message with empty text. Always returns True.
    ''' </summary>
    Public Function SetStreamingEventsResponse(ByRef StreamingResponse As EWS.GetStreamingEventsResponseType, _
               Optional ByVal ResponseCode As ResponseCodeType = ResponseCodeType.NoError, _
               Optional ByVal ResponseClass As ResponseClassType = ResponseClassType.Success, _
               Optional ByVal ConnectionStatus As ConnectionStatusType = Protocols.EWS.ConnectionStatusType.OK, _
               Optional ByVal MessageText As String = "") As Boolean

        Dim bReturn As Boolean = True

        If StreamingResponse Is Nothing Then
            StreamingResponse = New EWS.GetStreamingEventsResponseType()
        End If

        Dim responseMessageList As New System.Collections.Generic.List(Of Protocols.EWS.ResponseMessageType)
        Dim getStreamingEventsResponseItemsList As New System.Collections.Generic.List(Of Protocols.EWS.ItemsChoiceType4)
        Dim getStreamingEventsResponseMessage As New Protocols.EWS.GetStreamingEventsResponseMessageType

        getStreamingEventsResponseMessage.ResponseCode = ResponseCode
        ' The Specified flags mark the code and the connection status as present values, so they
        ' are not treated as left unset.
        getStreamingEventsResponseMessage.ResponseCodeSpecified = True

        getStreamingEventsResponseMessage.MessageText = MessageText

        getStreamingEventsResponseMessage.ResponseClass = ResponseClass

        getStreamingEventsResponseMessage.MessageXml = New Protocols.EWS.ResponseMessageTypeMessageXml
        getStreamingEventsResponseMessage.ConnectionStatus = ConnectionStatus
        getStreamingEventsResponseMessage.ConnectionStatusSpecified = True

        responseMessageList.Add(getStreamingEventsResponseMessage)
        ' ItemsElementName runs parallel to Items: entry i names the element that Items(i) is
        ' written as, so both arrays must keep the same length and order.
        getStreamingEventsResponseItemsList.Add(EWS.ItemsChoiceType4.GetStreamingEventsResponseMessage)

        StreamingResponse.ResponseMessages = New EWS.ArrayOfResponseMessagesType
        StreamingResponse.ResponseMessages.Items = responseMessageList.ToArray
        StreamingResponse.ResponseMessages.ItemsElementName = getStreamingEventsResponseItemsList.ToArray
        Return bReturn
    End Function
    ''' <summary>
    ''' Writes one complete SOAP keep-alive to xmlWriter: envelope and header, then a body holding a
    ''' single NoError, Success, OK streaming message with empty text. Returns True whatever
    ''' WriteType reports.
    ''' </summary>
    Public Function InterimNotification(ByRef xmlWriter As XmlWriter) As Boolean

        Dim bReturn As Boolean = True

        SOAPRequestProcessor.WriteEnvelopeStart(xmlWriter)
        SOAPRequestProcessor.WriteHeader(xmlWriter)

        SOAPRequestProcessor.WriteBodyStart(xmlWriter, True, True)

        Dim localResponse As New EWS.GetStreamingEventsResponseType
        Dim MessageText As String = String.Empty

        SetStreamingEventsResponse(localResponse, EWS.ResponseCodeType.NoError, EWS.ResponseClassType.Success, _
                        EWS.ConnectionStatusType.OK, MessageText)
        WriteType(xmlWriter, localResponse)

        SOAPRequestProcessor.WriteBodyEnd(xmlWriter)

        Return bReturn

    End Function


    ''' <summary>
    ''' Sends the interim keep-alive as one chunk on the live HTTP response. The XML is rendered
    ''' into a memory buffer, read back as text, padded, and written as UTF-8 bytes. Returns False
    ''' only when reading or writing the buffered text throws; any other exception is swallowed by
    ''' the outer Try and leaves True.
    ''' </summary>
    Public Function WriteStreamingEventResponse() As Boolean
        Dim bReturn = True

        Try

            ' Headers are set on every call, including each repeat from a pass of Execute's loop.
            SetResponseHeaders(oRequest.oContext.Response)

            Using stringStream = New MemoryStream()
                Dim settings As New XmlWriterSettings()
                settings.NewLineChars = "&#xD;" + ControlChars.Lf
                settings.OmitXmlDeclaration = True
                settings.Encoding = Encoding.UTF8
                ' With character checking off, text that is not valid XML is written out instead
                ' of raising an error.
                settings.CheckCharacters = False
                Dim result As Boolean = False
                ' The writer is disposed before the buffer is read, which flushes its pending
                ' output into stringStream; reading inside this Using block could see a partial
                ' document.
                Using writer = XmlWriter.Create(stringStream, settings)
                    result = InterimNotification(writer)

                End Using

                If result Then
                    EWSSOAPRequest.LogDebug("Sending Interim Streamed Notification", oRequest.User, oRequest.RequestId, Nothing)

                    ' Writing left the position at the end of the buffer; without rewinding,
                    ' ReadToEnd would return an empty string and no chunk would be sent.
                    stringStream.Seek(0, SeekOrigin.Begin)
                    Using reader = New StreamReader(stringStream)
                        Try
                            Dim s = reader.ReadToEnd()
                            If Not String.IsNullOrEmpty(s) Then
                                ' The EWS protocol need to have the responses terminated with two spaces
                                ' Otherwise the client assumes the packet is incomplete
                                ' Not a problem with the linux clients, but the msft client fails to process immediatelly, but is happy to wait for the next chunck
                                s = s + "  "
                                ' The bytes go straight to the response; once Execute has turned
                                ' BufferOutput off, they reach the client without waiting for the
                                ' request to finish.
                                oRequest.oContext.Response.BinaryWrite(Encoding.UTF8.GetBytes(s))
                                EWSSOAPRequest.LogSend(s, oRequest.User, oRequest.RequestId, Nothing, EWSConfig.TruncationPoint.Value())

                            End If
                        Catch ex As Exception
                            bReturn = False
                            ' Ignore any errors here this is for interim responses
                        End Try
                    End Using


                End If
            End Using


        Catch ex As Exception
        End Try
        Return bReturn


    End Function
    ''' <summary>
    ''' Runs the streaming session for the first requested subscription and returns True on every
    ''' path. For a known subscription it loops, with one wait of about 30 s per pass, until the
    ''' client disconnects, the wait is abandoned, an unexpected state comes back, or the connection
    ''' timeout is used up; it then sends a Closed message. An unknown id gets
    ''' ErrorSubscriptionNotFound and the same Closed message. Every message is sent at once through
    ''' SendResponse, and bSendResponse is cleared at the end.
    ''' </summary>
    Public Overrides Function Execute() As Boolean

        ' Result of the latest wait. A pass that skips the wait keeps the previous pass's value,
        ' and that value decides how the loop ends once the timeout is used up.
        Dim State As SubscriptionRegister.Subscription.WaitState = Nothing

        Dim bReturn As Boolean = True
        Response = New EWS.GetStreamingEventsResponseType

        ' Collects event objects and their element-name choices in two parallel lists that feed
        ' one NotificationType.
        Dim notifications As GetEventsRequestProcessor.Notifications = Nothing
        ' This single object is reused for every chunk, so fields set for one chunk are cleared
        ' after sending to keep them out of the next.
        Dim STreamingResponseMessage As EWS.GetStreamingEventsResponseMessageType


        Dim osubscription As SubscriptionRegister.Subscription = Nothing

        Dim responseMessageList As New System.Collections.Generic.List(Of Protocols.EWS.ResponseMessageType)

        ' Outcome code that is written onto the reused message once the session is over.
        Dim responseCode = Protocols.EWS.ResponseCodeType.NoError

        Dim SubscriptionRequestType = Me.Request



        notifications = New GetEventsRequestProcessor.Notifications
        STreamingResponseMessage = New EWS.GetStreamingEventsResponseMessageType

        STreamingResponseMessage.ResponseCode = Protocols.EWS.ResponseCodeType.NoError

        Dim bSingleResponse As Boolean = False

        ' Only the first id is served; ParseRequest has already flagged requests that name more
        ' than one.
        If SubscriptionRequestType.SubscriptionIds.Count > 0 Then

            ' Fix up which subscripts
            Dim sSubscriptionId As String = SubscriptionRequestType.SubscriptionIds(0)

            Dim ssDebug = "Current Subscriptions: " + SubscriptionRegister.Subscriptions.GetSubscriptionList()
            EWSSOAPRequest.LogDebug(ssDebug, oRequest.User, oRequest.RequestId, Nothing)


            ' GetSubscription fills osubscription through its second argument; a False result
            ' leads to the not-found reply in the Else branch.
            If SubscriptionRegister.Subscriptions.GetSubscription(sSubscriptionId, osubscription) Then

                ' A listener already waiting on this subscription has its wait abandoned first,
                ' when stream completion is enabled in config. The Abandoned branch below is where
                ' a listener in that state replies with ErrorNewEventStreamConnectionOpened.
                If (Not osubscription.oSignalEvent Is Nothing AndAlso EWSConfig.UseStreamCompletion.Value() <> 0) Then

                    ' We need to issue a completion signal
                    osubscription.AbandonWait(True)
                    EWSSOAPRequest.LogDebug("Signaling any existing listeners to complete", oRequest.User, oRequest.RequestId, Nothing)

                End If

                ' Despite the name, True means keep looping; branches set it to False to end the
                ' stream.
                Dim bExitLoop As Boolean = True

                STreamingResponseMessage.ConnectionStatusSpecified = True
                STreamingResponseMessage.ConnectionStatus = Protocols.EWS.ConnectionStatusType.OK

                STreamingResponseMessage.ResponseClass = Protocols.EWS.ResponseClassType.Success

                Dim counter As Integer = 0

                ' ConnectionTimeout is counted in minutes: counter advances in seconds and is
                ' compared with ConnectionTimeout * 60. A missing or non-positive value becomes 30
                ' minutes, which is 1800 s.
                If SubscriptionRequestType.ConnectionTimeout <= 0 Then
                    SubscriptionRequestType.ConnectionTimeout = 30
                End If

                ' The loop ends as soon as the client disconnects or a branch clears bExitLoop;
                ' both operands are evaluated because And does not short-circuit.
                While (oRequest.oContext.Response.IsClientConnected() And bExitLoop)

                    EWSSOAPRequest.LogDebug("Looping until connection is closed", oRequest.User, oRequest.RequestId, Nothing)

                    ' Times the real length of this pass's wait, for logging and for the throttle
                    ' on abandoned waits.
                    Dim sw = New Stopwatch
                    sw.Start()
                    ' Wait to signalled
                    STreamingResponseMessage.ResponseClass = Protocols.EWS.ResponseClassType.Success

                    If Not osubscription.oSignalEvent Is Nothing Then
                        ' With the default 30 minutes and 30 s waits, counter takes the values 0,
                        ' 30, … 1770, which allows 60 waits; at 1800 the Else marks the connection
                        ' as timed out and no wait happens.
                        If counter < (SubscriptionRequestType.ConnectionTimeout * 60) Then

                            ' Wait until either the win32 connection is closed (most probable  by test) or
                            ' we have a win32 WaitForEvent
                            ' If the connection is closed IsClientConnected will return false and exit this loop
                            ' Otherwise we may get a win32 signal in which case some objects can be enumerated

                            Dim sLogMessage As String = "[" & osubscription.SubscriptionId & IIf(String.IsNullOrEmpty(osubscription.ClientId), "", ":" + osubscription.ClientId) & "] Waiting for event signal (timeout [ms]=" & osubscription.WaitTimeoutInMilliSeconds & ")"

                            EWSSOAPRequest.LogDebug(sLogMessage, oRequest.User, oRequest.RequestId, Nothing)

                            EWSSOAPRequest.LogActivity(sLogMessage, Nothing, "", Nothing, 5)

                            ' Buffering is switched off before the first write so each chunk
                            ' reaches the client as it is written rather than at the end of the
                            ' request.
                            oRequest.oContext.Response.BufferOutput = False


                            ' A keep-alive with ConnectionStatus OK goes out before every wait;
                            ' its return value is not checked.
                            WriteStreamingEventResponse()

                            ' Fixed at 30 s here, and the same 30 s is later added to counter.
                            osubscription.WaitTimeoutInMilliSeconds = 30000
                            State = osubscription.WaitForEvent()

                            EWSSOAPRequest.LogActivity("Waiting Completed: " & State, Nothing, "", Nothing, 5)

                            EWSSOAPRequest.LogDebug("Waiting Completed: " & State, oRequest.User, oRequest.RequestId, Nothing)

                        Else
                            ' Time out the connection
                            bSingleResponse = True

                        End If

                        ' WaitState.Abandoned indicates another connection was made on this subscription
                        ' TimeOut is set via time to fail safe with a timeout in the requests
                        ' In that case then a polling exception will be made and no further requests
                        ' Will be possible again. So we want to just issue an abandoned notice to let the client restart

                    Else
                        ' This case will never exit,
                        ' if we had put a flag from the first request that we would not arm the wait depending if the request did not immediately return data

                        EWSSOAPRequest.LogDebug("Logic Error - this will cause looping since we were requested to wait and are returning no responses immediately", oRequest.User, oRequest.RequestId, Nothing)
                        ' With no signal event no wait happens, so the pass goes straight to the 1
                        ' s sleep and repeats for as long as the client stays connected.
                        DoAssert("Logic Error - this will cause looping since we were requested to wait and are returning no responses immediately")

                    End If
                    sw.Stop()

                    ' Adds the nominal wait length in seconds, not sw's measured time, so a signal
                    ' after 2 s still uses up 30 s of the connection timeout. The division with /
                    ' yields a Double, which is converted back to Integer.
                    counter += (osubscription.WaitTimeoutInMilliSeconds / 1000)

                    ' Only action if its a signal
                    With STreamingResponseMessage
                        Dim msg = "Event completed: " & "After=" & sw.ElapsedMilliseconds & " (ms), Queue Length = " & osubscription.EventQueue.Count
                        EWSSOAPRequest.LogDebug(msg, oRequest.User, oRequest.RequestId, Nothing)

                        EWSSOAPRequest.LogActivity(msg, Nothing, "", Nothing, 5)

                        ' Once the timeout is used up, bSingleResponse blocks this branch and
                        ' State still holds the last real wait result: a TimeOut value leaves
                        ' through the timeout branch, and a Signalled value falls through to the
                        ' final Else. Both end the loop.
                        If (Not bSingleResponse And State = SubscriptionRegister.Subscription.WaitState.Signalled) Then

                            .ResponseClass = Protocols.EWS.ResponseClassType.Success

                            ' Drains every queued event into notifications; Dequeue removes each
                            ' one from the subscription's queue.
                            While osubscription.EventQueue.Any()

                                Dim osignalledmessages = osubscription.EventQueue.Dequeue()
                                notifications.Add(osignalledmessages.oEvent)

                            End While

                            ' A signal that finds the queue empty still yields a status event, so
                            ' the wake-up produces a notification for the client.
                            If notifications.Count() = 0 Then
                                notifications.Add(GetEventsRequestProcessor.GetStatusEvent(osubscription).oEvent)
                            End If

                            EWSSOAPRequest.LogActivity("Notification Instances: Id=" & osubscription.SubscriptionId & ", Clientid=" & osubscription.ClientId & ", Count=" & notifications.Count(), Nothing, "", Nothing, 5)


                        ElseIf (State = SubscriptionRegister.Subscription.WaitState.Abandoned) Then
                            EWSSOAPRequest.LogDebug("Subscription Abanonded: Id=" & osubscription.SubscriptionId & " was abandoned. Count=" & osubscription.EventQueue.Count, oRequest.User, oRequest.RequestId, Nothing)

                            ' An abandonment within 5 s of starting the wait holds the reply back
                            ' 2 s; for example, a wait abandoned after 1.2 s is answered at about
                            ' 3.2 s.
                            If sw.ElapsedMilliseconds < 5000 Then
                                EWSSOAPRequest.LogDebug("Throttling response by 2 seconds to avoid recursive calling", oRequest.User, oRequest.RequestId, Nothing)
                                Thread.Sleep(2000)
                            End If

                            .ResponseClass = Protocols.EWS.ResponseClassType.Error
                            responseCode = EWS.ResponseCodeType.ErrorNewEventStreamConnectionOpened
                            .ResponseCodeSpecified = True
                            .ResponseCode = responseCode
                            .DescriptiveLinkKey = 0
                            .MessageText = "Another connection was opened against this subscription."
                            .ErrorSubscriptionIds = New String() {sSubscriptionId}
                            ' Add a status

                            STreamingResponseMessage.ResponseClass = Protocols.EWS.ResponseClassType.Error

                            ' ConnectionStatusSpecified is cleared, so the status value set next
                            ' is not marked as present in this error message.
                            STreamingResponseMessage.ConnectionStatusSpecified = False
                            STreamingResponseMessage.ConnectionStatus = EWS.ConnectionStatusType.OK

                            responseMessageList.Add(STreamingResponseMessage)
                            Me.Response.ResponseMessages = New EWS.ArrayOfResponseMessagesType
                            Me.Response.ResponseMessages.Items = responseMessageList.ToArray
                            SendResponse(oRequest.oContext.Response, True)
                            responseMessageList.Clear()

                            ' These are cleared after sending so the reused message does not carry
                            ' the error ids into the Closed message sent after the loop.
                            STreamingResponseMessage.ErrorSubscriptionIds = Nothing
                            STreamingResponseMessage.Notifications = Nothing

                            ' Exit due to an abandoned message
                            bExitLoop = False
                        ElseIf (State = SubscriptionRegister.Subscription.WaitState.AlternateTimeOut Or State = SubscriptionRegister.Subscription.WaitState.TimeOut) Then

                            ' A timeout ends the loop only after the connection timeout is used
                            ' up; otherwise the next pass waits again.
                            If (bSingleResponse) Then
                                ' Underlying socket has been closed
                                bExitLoop = False
                            Else
                                ' The win32.WaitforInfinite returns this state and it requires a loop to be entered.
                                ' Subsequetn calls should result in sWaitState = Abandoned
                                bExitLoop = True

                            End If

                        Else
                            ' Any other wait state ends the stream.
                            bExitLoop = False


                        End If

                    End With

                    ' Notifications gathered on a signal are wrapped into one NotificationType for
                    ' the subscription and sent as a chunk of their own.
                    If Not notifications Is Nothing AndAlso Not osubscription Is Nothing Then
                        If notifications.Count() > 0 Then


                            Dim notification = New EWS.NotificationType

                            Dim notifications1 = New List(Of EWS.NotificationType)
                            notification.SubscriptionId = osubscription.SubscriptionId
                            notification.PreviousWatermark = String.Empty
                            notification.MoreEventsSpecified = False
                            notification.MoreEvents = False

                            ' EventTypeList and EventsList are parallel, so position i of
                            ' ItemsElementName names the element written for Items(i).
                            notification.ItemsElementName = notifications.EventTypeList.ToArray
                            notification.Items = notifications.EventsList.ToArray


                            notifications1.Add(notification)
                            STreamingResponseMessage.Notifications = notifications1.ToArray
                            STreamingResponseMessage.ResponseClass = Protocols.EWS.ResponseClassType.Success
                            STreamingResponseMessage.ConnectionStatusSpecified = False
                            STreamingResponseMessage.ConnectionStatus = Protocols.EWS.ConnectionStatusType.OK


                            responseMessageList.Add(STreamingResponseMessage)
                            Me.Response.ResponseMessages = New EWS.ArrayOfResponseMessagesType
                            Me.Response.ResponseMessages.Items = responseMessageList.ToArray
                            SendResponse(oRequest.oContext.Response, True)
                            notifications1.Clear()
                            responseMessageList.Clear()
                            STreamingResponseMessage.ErrorSubscriptionIds = Nothing
                            STreamingResponseMessage.Notifications = Nothing

                        Else
                            STreamingResponseMessage.Notifications = Nothing
                        End If
                    End If
                    ' Every pass ends with a 1 s pause, so it lasts at least 1 s, and about 31 s
                    ' when the wait runs its full 30 s.
                    Thread.Sleep(1000)
                End While


                Dim bExitRequesting = False
                ' Client is no longer waiting, close it gently
                STreamingResponseMessage.ResponseClass = EWS.ResponseClassType.Success
                STreamingResponseMessage.ResponseCode = EWS.ResponseCodeType.NoError
                STreamingResponseMessage.ConnectionStatusSpecified = True
                STreamingResponseMessage.ConnectionStatus = EWS.ConnectionStatusType.Closed
                STreamingResponseMessage.MessageText = "Connection Closed"
                STreamingResponseMessage.ErrorSubscriptionIds = Nothing


                ' The Closed message is sent whatever ended the loop, including a client that has
                ' already disconnected.
                responseMessageList.Add(STreamingResponseMessage)
                Response.ResponseMessages = New EWS.ArrayOfResponseMessagesType
                Response.ResponseMessages.Items = responseMessageList.ToArray

                SendResponse(oRequest.oContext.Response, True)
                ' Cleared once the final chunk has been written here.
                Me.bSendResponse = False

            Else
                ' For an unknown id the reply is delayed 2 s before any headers or data go out.
                Thread.Sleep(2000)
                SetResponseHeaders(oRequest.oContext.Response)

                STreamingResponseMessage.ConnectionStatusSpecified = True
                STreamingResponseMessage.ConnectionStatus = EWS.ConnectionStatusType.OK

                STreamingResponseMessage.ResponseCodeSpecified = True
                STreamingResponseMessage.ResponseCode = EWS.ResponseCodeType.ErrorSubscriptionNotFound ' Its either this or a lost response
                STreamingResponseMessage.MessageText = "The specified subscription was not found."

                ' The list holds a reference to this same message object, so the ResponseClass and
                ' ErrorSubscriptionIds set just below still appear when SendResponse writes it.
                responseMessageList.Add(STreamingResponseMessage)
                Response.ResponseMessages = New EWS.ArrayOfResponseMessagesType
                Response.ResponseMessages.Items = responseMessageList.ToArray

                STreamingResponseMessage.ResponseClass = Protocols.EWS.ResponseClassType.Error
                STreamingResponseMessage.ErrorSubscriptionIds = New String() {sSubscriptionId}

                ' This is the only SendResponse call in the method that passes False; a single
                ' space is then written straight to the output before the Closed message.
                SendResponse(oRequest.oContext.Response, False)
                responseCode = Protocols.EWS.ResponseCodeType.ErrorSubscriptionNotFound

                oRequest.oContext.Response.BinaryWrite(Encoding.UTF8.GetBytes(" "))
                responseMessageList.Clear()

                ' The same object is reset to Success, NoError and Closed for the final message,
                ' with the error ids cleared so they are not written again.
                STreamingResponseMessage.ResponseClass = EWS.ResponseClassType.Success
                STreamingResponseMessage.ResponseCode = EWS.ResponseCodeType.NoError
                STreamingResponseMessage.ConnectionStatusSpecified = True
                STreamingResponseMessage.ConnectionStatus = EWS.ConnectionStatusType.Closed
                STreamingResponseMessage.MessageText = "Connection Closed"
                STreamingResponseMessage.ErrorSubscriptionIds = Nothing

                responseMessageList.Add(STreamingResponseMessage)
                Response.ResponseMessages = New EWS.ArrayOfResponseMessagesType
                Response.ResponseMessages.Items = responseMessageList.ToArray

                SendResponse(oRequest.oContext.Response, True)


                Me.bSendResponse = False

            End If
        Else
            ' With an empty id list nothing is sent from here, and Execute still returns True.
            DoAssert("Protocol Error")
        End If
        ' Records the session's outcome on the reused message after every chunk has gone out:
        ' NoError, ErrorNewEventStreamConnectionOpened or ErrorSubscriptionNotFound.
        STreamingResponseMessage.ResponseCodeSpecified = True
        STreamingResponseMessage.ResponseCode = responseCode

        Return bReturn
    End Function


    ''' <summary>
    ''' Writes Me.Response inside GetStreamingEventsResponse and ResponseMessages elements, with the
    ''' same layout as the shared WriteType but without its exception handling; an empty response
    ''' still yields both elements.
    ''' </summary>
    Public Sub WriteResult(ByVal xmlWriter As XmlWriter)

        xmlWriter.WriteStartElement("m", "GetStreamingEventsResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")

        xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")

        If Not Me.Response.ResponseMessages Is Nothing Then

            If Not Me.Response.ResponseMessages.Items Is Nothing Then

                Dim bodyResponseMessage As GetStreamingEventsResponseMessageType
                For Each bodyResponseMessage In Me.Response.ResponseMessages.Items

                    EWSTypeWriter.WriteType(xmlWriter, bodyResponseMessage)

                Next

            End If

        End If


        xmlWriter.WriteEndElement() ' ResponseMessages
        xmlWriter.WriteEndElement() ' Response


    End Sub


    ''' <summary>
    ''' Writes one streaming response message. A NoError code writes the ResponseClass attribute,
    ''' ResponseCode, MessageText when it is not empty, and the notifications; any other code writes
    ''' the error details and the ErrorSubscriptionIds list. ConnectionStatus is not written by this
    ''' method.
    ''' </summary>
    Public Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal eventsResponseMessage As GetStreamingEventsResponseMessageType)

        Dim sTypeName As String = "GetStreamingEventsResponseMessage"

        xmlWriter.WriteStartElement("m", sTypeName, "http://schemas.microsoft.com/exchange/services/2006/messages")

        If eventsResponseMessage.ResponseCode = ResponseCodeType.NoError Then

            xmlWriter.WriteAttributeString("ResponseClass", eventsResponseMessage.ResponseClass.ToString())
            xmlWriter.WriteElementString("m", "ResponseCode", "http://schemas.microsoft.com/exchange/services/2006/messages", eventsResponseMessage.ResponseCode.ToString())

            If Not String.IsNullOrEmpty(eventsResponseMessage.MessageText) Then
                xmlWriter.WriteElementString("m", "MessageText", "http://schemas.microsoft.com/exchange/services/2006/messages", eventsResponseMessage.MessageText.ToString())
            End If

            If Not eventsResponseMessage.Notifications Is Nothing Then

                EWSTypeWriter.WriteType(xmlWriter, eventsResponseMessage.Notifications)


            End If
        Else

            EWSTypeWriter.WriteResponseMessageErrorDetails(xmlWriter, eventsResponseMessage)
            ' Each id becomes an m:SubscriptionId child of a single ErrorSubscriptionIds element.
            If (Not eventsResponseMessage.ErrorSubscriptionIds Is Nothing) Then
                xmlWriter.WriteStartElement("m", "ErrorSubscriptionIds", "http://schemas.microsoft.com/exchange/services/2006/messages")
                Dim ssubscriptionId As String
                For Each ssubscriptionId In eventsResponseMessage.ErrorSubscriptionIds

                    xmlWriter.WriteElementString("m", "SubscriptionId", "http://schemas.microsoft.com/exchange/services/2006/messages", ssubscriptionId)
                Next
                xmlWriter.WriteEndElement()
            End If

        End If

        xmlWriter.WriteEndElement() ' GetStreamingEventsResponseMessage

    End Sub

    ''' <summary>
    ''' Wraps WriteResult in the full SOAP envelope, header and body for Me.Response; always returns
    ''' True.
    ''' </summary>
    Public Overrides Function WriteResponse(ByRef xmlWriter As XmlWriter) As Boolean
        Dim bReturn As Boolean = True

        SOAPRequestProcessor.WriteEnvelopeStart(xmlWriter)
        SOAPRequestProcessor.WriteHeader(xmlWriter)

        SOAPRequestProcessor.WriteBodyStart(xmlWriter, True, True)

        WriteResult(xmlWriter)

        SOAPRequestProcessor.WriteBodyEnd(xmlWriter)

        Return bReturn

    End Function


End Class
