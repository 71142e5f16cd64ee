' Wraps Exchange Web Services operations for conversations, people search, tags, personas and
' inbox rules as SOAP calls on the ExchangeServiceBinding client, and offers each one in three
' calling styles. The blocking method sends the request through Invoke and casts the first result.
' The Begin/End pair splits that same call across an IAsyncResult. The Async overloads start
' InvokeAsync and later raise a Completed event through a private relay method. Every call sends
' header values read from instance members and writes the server's version header back onto the
' instance, so all calls made on one client share that state.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace EWS
    
    Partial Public Class ExchangeServiceBinding
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each SoapHeaderAttribute names an instance member. RequestServerVersionValue and
        ''' ExchangeImpersonation are sent with the request, while ServerVersionInfoValue is marked
        ''' Out, so the framework fills it from the response envelope and overwrites whatever an
        ''' earlier call left there. Literal use with the Bare parameter style places the
        ''' FindConversation element itself directly in the SOAP body, with no wrapper element. The
        ''' action URI is sent as the SOAPAction header.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/FindConversation", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function FindConversation(<System.Xml.Serialization.XmlElementAttribute("FindConversation", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal FindConversation1 As FindConversationType) As <System.Xml.Serialization.XmlElementAttribute("FindConversationResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> FindConversationResponseMessageType
            ' Invoke serializes the request, posts it to the client's Url and blocks until the
            ' reply has been parsed. A SOAP fault or a transport failure surfaces here as an
            ' exception, not as a return value.
            Dim results() As Object = Me.Invoke("FindConversation", New Object() {FindConversation1})
            ' With a single bare return element, the results array holds only the deserialized
            ' response, at index 0.
            Return CType(results(0),FindConversationResponseMessageType)
        End Function

        ''' <summary>
        ''' This is the classic Begin/End pattern. The returned IAsyncResult is the handle that must
        ''' later be passed to EndFindConversation on this same client.
        ''' </summary>
        Public Function BeginFindConversation(ByVal FindConversation1 As FindConversationType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Returns as soon as the request is started. The callback runs when the reply arrives,
            ' and asyncState comes back on the IAsyncResult so the caller can match the reply to
            ' its request.
            Return Me.BeginInvoke("FindConversation", New Object() {FindConversation1}, callback, asyncState)
        End Function

        Public Function EndFindConversation(ByVal asyncResult As System.IAsyncResult) As FindConversationResponseMessageType
            ' EndInvoke waits if the call is still running. It then returns the parsed reply, or
            ' rethrows any fault or error that was captured while the call was in flight.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),FindConversationResponseMessageType)
        End Function

        ''' <summary>
        ''' This convenience overload forwards to the next one with no user state, so the completed
        ''' event cannot tell concurrent FindConversation calls apart.
        ''' </summary>
        Public Overloads Sub FindConversationAsync(ByVal FindConversation1 As FindConversationType)
            Me.FindConversationAsync(FindConversation1, Nothing)
        End Sub

        ''' <summary>
        ''' Event-based form: the result arrives through the FindConversationCompleted event instead
        ''' of a return value, and userState is handed back in the event args.
        ''' </summary>
        Public Overloads Sub FindConversationAsync(ByVal FindConversation1 As FindConversationType, ByVal userState As Object)
            ' The relay delegate is created on first use and then cached in the field, so later
            ' calls reuse the same delegate instead of allocating a new one.
            If (Me.FindConversationOperationCompleted Is Nothing) Then
                Me.FindConversationOperationCompleted = AddressOf Me.OnFindConversationOperationCompleted
            End If
            ' InvokeAsync returns immediately. When the reply, an error or a cancellation arrives,
            ' the base class calls the cached delegate with an InvokeCompletedEventArgs, posted to
            ' the synchronization context that was current at call time (for example a UI thread).
            Me.InvokeAsync("FindConversation", New Object() {FindConversation1}, Me.FindConversationOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Turns the base class's generic completion args into the operation-specific event args
        ''' and raises the public event.
        ''' </summary>
        Private Sub OnFindConversationOperationCompleted(ByVal arg As Object)
            ' FindConversationCompletedEvent is the backing delegate that Visual Basic generates
            ' for the FindConversationCompleted event. When no handler is attached, the result,
            ' including any error, is discarded without notice.
            If (Not (Me.FindConversationCompletedEvent) Is Nothing) Then
                ' On the InvokeAsync path, arg is an InvokeCompletedEventArgs, so this cast holds
                ' there.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are copied through unchanged. A handler
                ' should test Error and Cancelled before reading Results, because a failed or
                ' cancelled call has no reply to read.
                RaiseEvent FindConversationCompleted(Me, New FindConversationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Uses the same three headers as FindConversation, listed in a different attribute order,
        ''' which has no effect. The reply type here is ApplyConversationActionResponseType rather
        ''' than a ResponseMessageType.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/ApplyConversationAction", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function ApplyConversationAction(<System.Xml.Serialization.XmlElementAttribute("ApplyConversationAction", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal ApplyConversationAction1 As ApplyConversationActionType) As <System.Xml.Serialization.XmlElementAttribute("ApplyConversationActionResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ApplyConversationActionResponseType
            ' Holds the calling thread for the whole network round trip. The Begin/End or Async
            ' forms keep a UI thread responsive.
            Dim results() As Object = Me.Invoke("ApplyConversationAction", New Object() {ApplyConversationAction1})
            Return CType(results(0),ApplyConversationActionResponseType)
        End Function

        ''' <summary>
        ''' Begin and End split the same exchange that ApplyConversationAction performs in one
        ''' blocking call.
        ''' </summary>
        Public Function BeginApplyConversationAction(ByVal ApplyConversationAction1 As ApplyConversationActionType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The callback given here typically runs on a thread-pool thread rather than the
            ' caller's thread, so it should not touch UI controls directly.
            Return Me.BeginInvoke("ApplyConversationAction", New Object() {ApplyConversationAction1}, callback, asyncState)
        End Function

        Public Function EndApplyConversationAction(ByVal asyncResult As System.IAsyncResult) As ApplyConversationActionResponseType
            ' Each Begin should be paired with exactly one End on the same client, using the
            ' IAsyncResult that Begin returned.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ApplyConversationActionResponseType)
        End Function

        ''' <summary>
        ''' Shorthand overload that starts the call with a Nothing user state.
        ''' </summary>
        Public Overloads Sub ApplyConversationActionAsync(ByVal ApplyConversationAction1 As ApplyConversationActionType)
            Me.ApplyConversationActionAsync(ApplyConversationAction1, Nothing)
        End Sub

        Public Overloads Sub ApplyConversationActionAsync(ByVal ApplyConversationAction1 As ApplyConversationActionType, ByVal userState As Object)
            ' The Nothing test means the AddressOf delegate is built only on the first
            ' asynchronous ApplyConversationAction call made on this client.
            If (Me.ApplyConversationActionOperationCompleted Is Nothing) Then
                Me.ApplyConversationActionOperationCompleted = AddressOf Me.OnApplyConversationActionOperationCompleted
            End If
            ' Passing the cached field, rather than a fresh AddressOf, gives InvokeAsync the same
            ' callback every time for this operation.
            Me.InvokeAsync("ApplyConversationAction", New Object() {ApplyConversationAction1}, Me.ApplyConversationActionOperationCompleted, userState)
        End Sub

        Private Sub OnApplyConversationActionOperationCompleted(ByVal arg As Object)
            ' With no subscriber attached, the completion, including any fault, goes nowhere.
            If (Not (Me.ApplyConversationActionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the raw completion data in ApplyConversationActionCompletedEventArgs so
                ' that handlers receive a type specific to this operation.
                RaiseEvent ApplyConversationActionCompleted(Me, New ApplyConversationActionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The request and reply are bound to the GetConversationItems and
        ''' GetConversationItemsResponse elements in the messages namespace. The server's version
        ''' info is captured into ServerVersionInfoValue after the reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetConversationItems", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function GetConversationItems(<System.Xml.Serialization.XmlElementAttribute("GetConversationItems", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetConversationItems1 As GetConversationItemsType) As <System.Xml.Serialization.XmlElementAttribute("GetConversationItemsResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetConversationItemsResponseType
            ' The method name passed to Invoke must match this method, because the framework uses
            ' it to find the SOAP attributes declared above.
            Dim results() As Object = Me.Invoke("GetConversationItems", New Object() {GetConversationItems1})
            ' The cast assumes the serializer produced GetConversationItemsResponseType, which is
            ' the element type declared on the return value.
            Return CType(results(0),GetConversationItemsResponseType)
        End Function

        Public Function BeginGetConversationItems(ByVal GetConversationItems1 As GetConversationItemsType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Uses the same request array shape as the blocking call: a single element holding the
            ' request object.
            Return Me.BeginInvoke("GetConversationItems", New Object() {GetConversationItems1}, callback, asyncState)
        End Function

        Public Function EndGetConversationItems(ByVal asyncResult As System.IAsyncResult) As GetConversationItemsResponseType
            ' Blocks until completion if the operation has not finished yet. Calling it from
            ' inside the callback returns without waiting.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetConversationItemsResponseType)
        End Function

        ''' <summary>
        ''' Convenience overload with no user state.
        ''' </summary>
        Public Overloads Sub GetConversationItemsAsync(ByVal GetConversationItems1 As GetConversationItemsType)
            Me.GetConversationItemsAsync(GetConversationItems1, Nothing)
        End Sub

        Public Overloads Sub GetConversationItemsAsync(ByVal GetConversationItems1 As GetConversationItemsType, ByVal userState As Object)
            ' The cached completion delegate is shared by every GetConversationItemsAsync call on
            ' this client.
            If (Me.GetConversationItemsOperationCompleted Is Nothing) Then
                Me.GetConversationItemsOperationCompleted = AddressOf Me.OnGetConversationItemsOperationCompleted
            End If
            ' The reply is delivered later through OnGetConversationItemsOperationCompleted, not
            ' returned from this sub.
            Me.InvokeAsync("GetConversationItems", New Object() {GetConversationItems1}, Me.GetConversationItemsOperationCompleted, userState)
        End Sub

        Private Sub OnGetConversationItemsOperationCompleted(ByVal arg As Object)
            ' The event is raised only when at least one handler is subscribed.
            If (Not (Me.GetConversationItemsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event args carry the raw Results array along with the error, cancellation
                ' flag and the caller's userState.
                RaiseEvent GetConversationItemsCompleted(Me, New GetConversationItemsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Same headers as the conversation operations, so impersonation and the requested server
        ''' version also apply to people searches.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/FindPeople", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue")>  _
        Public Function FindPeople(<System.Xml.Serialization.XmlElementAttribute("FindPeople", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal FindPeople1 As FindPeopleType) As <System.Xml.Serialization.XmlElementAttribute("FindPeopleResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> FindPeopleResponseMessageType
            ' Sends FindPeople1 as the body element named FindPeople and waits for
            ' FindPeopleResponse.
            Dim results() As Object = Me.Invoke("FindPeople", New Object() {FindPeople1})
            ' Index 0 is the only result, because bare style returns a single body element.
            Return CType(results(0),FindPeopleResponseMessageType)
        End Function

        Public Function BeginFindPeople(ByVal FindPeople1 As FindPeopleType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begin starts the HTTP request and returns without waiting for it. Any failure is
            ' reported later, when EndFindPeople is called.
            Return Me.BeginInvoke("FindPeople", New Object() {FindPeople1}, callback, asyncState)
        End Function

        Public Function EndFindPeople(ByVal asyncResult As System.IAsyncResult) As FindPeopleResponseMessageType
            ' Any exception raised during the asynchronous call is thrown here, on the thread that
            ' calls End.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),FindPeopleResponseMessageType)
        End Function

        ''' <summary>
        ''' Shorthand overload that starts the call with a Nothing user state.
        ''' </summary>
        Public Overloads Sub FindPeopleAsync(ByVal FindPeople1 As FindPeopleType)
            Me.FindPeopleAsync(FindPeople1, Nothing)
        End Sub

        Public Overloads Sub FindPeopleAsync(ByVal FindPeople1 As FindPeopleType, ByVal userState As Object)
            ' The delegate is created lazily here and kept for later calls.
            If (Me.FindPeopleOperationCompleted Is Nothing) Then
                Me.FindPeopleOperationCompleted = AddressOf Me.OnFindPeopleOperationCompleted
            End If
            ' Completion is posted back through the synchronization context that was current when
            ' this call started.
            Me.InvokeAsync("FindPeople", New Object() {FindPeople1}, Me.FindPeopleOperationCompleted, userState)
        End Sub

        Private Sub OnFindPeopleOperationCompleted(ByVal arg As Object)
            ' This test relies on the event's generated backing field being Nothing when no
            ' handler has been added.
            If (Not (Me.FindPeopleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Copies the completion data into FindPeopleCompletedEventArgs and raises the
                ' event with this client as the sender.
                RaiseEvent FindPeopleCompleted(Me, New FindPeopleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' FindTags sends RequestServerVersionValue and ExchangeImpersonation and reads back
        ''' ServerVersionInfoValue. Attribute order does not change which headers are sent.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/FindTags", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function FindTags(<System.Xml.Serialization.XmlElementAttribute("FindTags", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal FindTags1 As FindTagsType) As <System.Xml.Serialization.XmlElementAttribute("FindTagsResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> FindTagsResponseMessageType
            ' Runs synchronously. The client's Timeout setting, inherited from the base class,
            ' bounds how long this call can block.
            Dim results() As Object = Me.Invoke("FindTags", New Object() {FindTags1})
            ' The result is cast to FindTagsResponseMessageType, the element type declared for
            ' FindTagsResponse.
            Return CType(results(0),FindTagsResponseMessageType)
        End Function

        Public Function BeginFindTags(ByVal FindTags1 As FindTagsType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the non-blocking variant of FindTags. The asyncState value is returned
            ' untouched on the IAsyncResult.
            Return Me.BeginInvoke("FindTags", New Object() {FindTags1}, callback, asyncState)
        End Function

        Public Function EndFindTags(ByVal asyncResult As System.IAsyncResult) As FindTagsResponseMessageType
            ' Completes a call started by BeginFindTags and returns the typed reply.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),FindTagsResponseMessageType)
        End Function

        ''' <summary>
        ''' Forwards to the two-argument overload with no user state.
        ''' </summary>
        Public Overloads Sub FindTagsAsync(ByVal FindTags1 As FindTagsType)
            Me.FindTagsAsync(FindTags1, Nothing)
        End Sub

        Public Overloads Sub FindTagsAsync(ByVal FindTags1 As FindTagsType, ByVal userState As Object)
            ' The relay is created once per client and reused for every later FindTagsAsync call.
            If (Me.FindTagsOperationCompleted Is Nothing) Then
                Me.FindTagsOperationCompleted = AddressOf Me.OnFindTagsOperationCompleted
            End If
            ' The request array always holds exactly one element, the FindTagsType body.
            Me.InvokeAsync("FindTags", New Object() {FindTags1}, Me.FindTagsOperationCompleted, userState)
        End Sub

        Private Sub OnFindTagsOperationCompleted(ByVal arg As Object)
            ' No event is raised when nobody is listening.
            If (Not (Me.FindTagsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The Cancelled flag and UserState are passed through as received, so a handler
                ' can tell which call ended and how.
                RaiseEvent FindTagsCompleted(Me, New FindTagsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The AddTag request goes out as the bare AddTag element. The reply carries the server
        ''' version header, which is stored in ServerVersionInfoValue.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/AddTag", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue")>  _
        Public Function AddTag(<System.Xml.Serialization.XmlElementAttribute("AddTag", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal AddTag1 As AddTagType) As <System.Xml.Serialization.XmlElementAttribute("AddTagResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> AddTagResponseMessageType
            ' Blocks until the server answers. Failures are thrown rather than returned.
            Dim results() As Object = Me.Invoke("AddTag", New Object() {AddTag1})
            ' Only one result comes back, so index 0 is the reply.
            Return CType(results(0),AddTagResponseMessageType)
        End Function

        Public Function BeginAddTag(ByVal AddTag1 As AddTagType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begin form of AddTag. Its result must be completed with EndAddTag.
            Return Me.BeginInvoke("AddTag", New Object() {AddTag1}, callback, asyncState)
        End Function

        Public Function EndAddTag(ByVal asyncResult As System.IAsyncResult) As AddTagResponseMessageType
            ' Raises any stored exception, otherwise returns the reply from the result array.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),AddTagResponseMessageType)
        End Function

        ''' <summary>
        ''' Shorthand overload that starts the call with a Nothing user state.
        ''' </summary>
        Public Overloads Sub AddTagAsync(ByVal AddTag1 As AddTagType)
            Me.AddTagAsync(AddTag1, Nothing)
        End Sub

        Public Overloads Sub AddTagAsync(ByVal AddTag1 As AddTagType, ByVal userState As Object)
            ' The Nothing check avoids building a new delegate on every AddTagAsync call.
            If (Me.AddTagOperationCompleted Is Nothing) Then
                Me.AddTagOperationCompleted = AddressOf Me.OnAddTagOperationCompleted
            End If
            ' InvokeAsync takes the operation name, the arguments, the completion callback and the
            ' caller's user state, in that order.
            Me.InvokeAsync("AddTag", New Object() {AddTag1}, Me.AddTagOperationCompleted, userState)
        End Sub

        Private Sub OnAddTagOperationCompleted(ByVal arg As Object)
            ' The event is raised only when a handler exists.
            If (Not (Me.AddTagCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The sender is this client, and the args wrap the completion data for AddTag.
                RaiseEvent AddTagCompleted(Me, New AddTagCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Same headers as the other tag operations. The action URI ends in HideTag, which selects
        ''' the operation on the server.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/HideTag", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function HideTag(<System.Xml.Serialization.XmlElementAttribute("HideTag", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal HideTag1 As HideTagType) As <System.Xml.Serialization.XmlElementAttribute("HideTagResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> HideTagResponseMessageType
            ' Synchronous HideTag call that serializes HideTag1 as the body.
            Dim results() As Object = Me.Invoke("HideTag", New Object() {HideTag1})
            ' The response is deserialized from the HideTagResponse element.
            Return CType(results(0),HideTagResponseMessageType)
        End Function

        Public Function BeginHideTag(ByVal HideTag1 As HideTagType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts HideTag without blocking the caller.
            Return Me.BeginInvoke("HideTag", New Object() {HideTag1}, callback, asyncState)
        End Function

        Public Function EndHideTag(ByVal asyncResult As System.IAsyncResult) As HideTagResponseMessageType
            ' Finishes the call and returns the HideTagResponseMessageType reply.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),HideTagResponseMessageType)
        End Function

        ''' <summary>
        ''' Shorthand overload that starts the call with a Nothing user state.
        ''' </summary>
        Public Overloads Sub HideTagAsync(ByVal HideTag1 As HideTagType)
            Me.HideTagAsync(HideTag1, Nothing)
        End Sub

        Public Overloads Sub HideTagAsync(ByVal HideTag1 As HideTagType, ByVal userState As Object)
            ' The first HideTagAsync call on a client creates the completion delegate, and every
            ' later call reuses it.
            If (Me.HideTagOperationCompleted Is Nothing) Then
                Me.HideTagOperationCompleted = AddressOf Me.OnHideTagOperationCompleted
            End If
            ' Returns at once. The outcome arrives through HideTagCompleted.
            Me.InvokeAsync("HideTag", New Object() {HideTag1}, Me.HideTagOperationCompleted, userState)
        End Sub

        Private Sub OnHideTagOperationCompleted(ByVal arg As Object)
            ' Skips the work when no code has subscribed to HideTagCompleted.
            If (Not (Me.HideTagCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Converts the generic InvokeCompletedEventArgs into HideTagCompletedEventArgs
                ' before raising the event.
                RaiseEvent HideTagCompleted(Me, New HideTagCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Unlike the other operations here, the return element is named GetPersonaResponseMessage
        ''' rather than GetPersonaResponse. The serializer matches that exact name when reading the
        ''' reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetPersona", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function GetPersona(<System.Xml.Serialization.XmlElementAttribute("GetPersona", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetPersona1 As GetPersonaType) As <System.Xml.Serialization.XmlElementAttribute("GetPersonaResponseMessage", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetPersonaResponseMessageType
            ' Sends the GetPersona request and blocks until the reply is parsed.
            Dim results() As Object = Me.Invoke("GetPersona", New Object() {GetPersona1})
            ' Casts the single result to GetPersonaResponseMessageType.
            Return CType(results(0),GetPersonaResponseMessageType)
        End Function

        Public Function BeginGetPersona(ByVal GetPersona1 As GetPersonaType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts GetPersona without waiting for the reply.
            Return Me.BeginInvoke("GetPersona", New Object() {GetPersona1}, callback, asyncState)
        End Function

        Public Function EndGetPersona(ByVal asyncResult As System.IAsyncResult) As GetPersonaResponseMessageType
            ' Completes a BeginGetPersona call and rethrows any failure it captured.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetPersonaResponseMessageType)
        End Function

        ''' <summary>
        ''' Shorthand overload that starts the call with a Nothing user state.
        ''' </summary>
        Public Overloads Sub GetPersonaAsync(ByVal GetPersona1 As GetPersonaType)
            Me.GetPersonaAsync(GetPersona1, Nothing)
        End Sub

        Public Overloads Sub GetPersonaAsync(ByVal GetPersona1 As GetPersonaType, ByVal userState As Object)
            ' The relay delegate is cached after its first creation.
            If (Me.GetPersonaOperationCompleted Is Nothing) Then
                Me.GetPersonaOperationCompleted = AddressOf Me.OnGetPersonaOperationCompleted
            End If
            ' The completion callback is the cached OnGetPersonaOperationCompleted delegate.
            Me.InvokeAsync("GetPersona", New Object() {GetPersona1}, Me.GetPersonaOperationCompleted, userState)
        End Sub

        Private Sub OnGetPersonaOperationCompleted(ByVal arg As Object)
            ' The result is dropped when GetPersonaCompleted has no subscribers.
            If (Not (Me.GetPersonaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event args carry the raw results plus the error, cancellation and userState
                ' values.
                RaiseEvent GetPersonaCompleted(Me, New GetPersonaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' GetInboxRules sends two more input headers than the other operations in this group:
        ''' TimeZoneContext and MailboxCulture. Whatever those members hold when the call is made
        ''' goes out with the request. The request parameter is GetInboxRulesRequestType.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetInboxRules", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("TimeZoneContext"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function GetInboxRules(<System.Xml.Serialization.XmlElementAttribute("GetInboxRules", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetInboxRules1 As GetInboxRulesRequestType) As <System.Xml.Serialization.XmlElementAttribute("GetInboxRulesResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetInboxRulesResponseType
            ' Blocks while the server returns the rule list for the mailbox. The extra headers are
            ' written along with the others.
            Dim results() As Object = Me.Invoke("GetInboxRules", New Object() {GetInboxRules1})
            ' The reply type is GetInboxRulesResponseType, bound to the GetInboxRulesResponse
            ' element.
            Return CType(results(0),GetInboxRulesResponseType)
        End Function

        Public Function BeginGetInboxRules(ByVal GetInboxRules1 As GetInboxRulesRequestType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The Begin form sends the same five input headers as the blocking call.
            Return Me.BeginInvoke("GetInboxRules", New Object() {GetInboxRules1}, callback, asyncState)
        End Function

        Public Function EndGetInboxRules(ByVal asyncResult As System.IAsyncResult) As GetInboxRulesResponseType
            ' Returns the reply for a call started by BeginGetInboxRules.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetInboxRulesResponseType)
        End Function

        ''' <summary>
        ''' Shorthand overload that starts the call with a Nothing user state.
        ''' </summary>
        Public Overloads Sub GetInboxRulesAsync(ByVal GetInboxRules1 As GetInboxRulesRequestType)
            Me.GetInboxRulesAsync(GetInboxRules1, Nothing)
        End Sub

        Public Overloads Sub GetInboxRulesAsync(ByVal GetInboxRules1 As GetInboxRulesRequestType, ByVal userState As Object)
            ' As with every operation in this class, the completion delegate is created once and
            ' then reused.
            If (Me.GetInboxRulesOperationCompleted Is Nothing) Then
                Me.GetInboxRulesOperationCompleted = AddressOf Me.OnGetInboxRulesOperationCompleted
            End If
            ' Starts the request. The result comes back later through GetInboxRulesCompleted.
            Me.InvokeAsync("GetInboxRules", New Object() {GetInboxRules1}, Me.GetInboxRulesOperationCompleted, userState)
        End Sub

        Private Sub OnGetInboxRulesOperationCompleted(ByVal arg As Object)
            ' Raises the event only when a handler is attached. Otherwise the reply and any error
            ' are discarded.
            If (Not (Me.GetInboxRulesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the completion data in GetInboxRulesCompletedEventArgs, with this client
                ' as the sender.
                RaiseEvent GetInboxRulesCompleted(Me, New GetInboxRulesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

    End Class

End Namespace
