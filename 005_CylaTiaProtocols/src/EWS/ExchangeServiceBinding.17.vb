' Client proxy calls for eight SOAP operations: the GetMeetingInstance, DeleteMeetingInstance,
' UpdateMeetingInstance and CreateMeetingInstance operations, plus four search operations
' (StartSearchSession, GetSearchSuggestions, DeleteSearchSuggestion and ExecuteSearch), and the
' completion handler for FindMeetingSpaceByJoinUrl. Each operation is exposed in three calling
' styles, all funnelled through the base SoapHttpClientProtocol. The blocking call uses Invoke.
' The Begin/End pair uses the IAsyncResult pattern. The Async overloads raise a Completed event
' through a private On...OperationCompleted handler. Every style passes the same one-element
' parameter array under the same operation name, so the attributes on the blocking method govern
' how all three styles serialize the request and response.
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
        ''' Callback that the base class invokes when an InvokeAsync call for
        ''' FindMeetingSpaceByJoinUrl finishes; in the event-based async pattern this runs on the
        ''' synchronization context captured when the call was started, so handlers subscribed from
        ''' a UI thread are raised back on that thread.
        ''' </summary>
        Private Sub OnFindMeetingSpaceByJoinUrlOperationCompleted(ByVal arg As Object)
            ' FindMeetingSpaceByJoinUrlCompletedEvent is the hidden backing delegate Visual Basic
            ' creates for the event; testing it for Nothing means a finished call with no
            ' subscribers is dropped silently, including any error it carried.
            If (Not (Me.FindMeetingSpaceByJoinUrlCompletedEvent) Is Nothing) Then
                ' The base class hands over its completion data as Object, so it is cast back to
                ' InvokeCompletedEventArgs; any other argument type would throw
                ' InvalidCastException here.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are copied unchanged into the
                ' operation-specific args, so a subscriber sees the caller's userState and must
                ' check Error and Cancelled itself before reading a result.
                RaiseEvent FindMeetingSpaceByJoinUrlCompleted(Me, New FindMeetingSpaceByJoinUrlCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetMeetingIns"& _ 
            "tanceRequest", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole")>  _
        Public Function GetMeetingInstance(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
                        ByVal GetMeetingInstanceRequest As GetMeetingInstanceRequestType) As <System.Xml.Serialization.XmlElementAttribute("GetMeetingInstanceResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetMeetingInstanceResponseMessageType
            ' Invoke blocks until the response arrives. The name "GetMeetingInstance" must match
            ' this method's name, because the base class looks up the method by that name to find
            ' the SOAP action, the Bare literal body style and the headers declared above.
            ' RequestServerVersionValue and ManagementRole are sent from the members of those
            ' names, and the ServerVersionInfoValue member is filled from the response. A SOAP
            ' fault or transport failure surfaces here as an exception rather than as a return
            ' value.
            Dim results() As Object = Me.Invoke("GetMeetingInstance", New Object() {GetMeetingInstanceRequest})
            ' With Bare style the response body carries a single element, so the return value is
            ' at index 0; CType of a Nothing result yields Nothing rather than throwing.
            Return CType(results(0),GetMeetingInstanceResponseMessageType)
        End Function

        '''<remarks/>
        Public Function BeginGetMeetingInstance(ByVal GetMeetingInstanceRequest As GetMeetingInstanceRequestType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the same exchange without blocking; callback fires when the response is ready
            ' and asyncState is exposed on the returned IAsyncResult, and the call must later be
            ' finished with EndGetMeetingInstance on this same instance.
            Return Me.BeginInvoke("GetMeetingInstance", New Object() {GetMeetingInstanceRequest}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Function EndGetMeetingInstance(ByVal asyncResult As System.IAsyncResult) As GetMeetingInstanceResponseMessageType
            ' EndInvoke waits if the call is still running and rethrows any failure that occurred
            ' in the background, so errors from BeginGetMeetingInstance appear only at this point.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetMeetingInstanceResponseMessageType)
        End Function

        '''<remarks/>
        Public Overloads Sub GetMeetingInstanceAsync(ByVal GetMeetingInstanceRequest As GetMeetingInstanceRequestType)
            ' Convenience overload; passing Nothing as userState means the Completed handler
            ' cannot tell concurrent calls apart, and CancelAsync has no distinct object to
            ' target.
            Me.GetMeetingInstanceAsync(GetMeetingInstanceRequest, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub GetMeetingInstanceAsync(ByVal GetMeetingInstanceRequest As GetMeetingInstanceRequestType, ByVal userState As Object)
            ' The completion delegate is created on first use and kept in this field, so every
            ' later async call of this operation reuses one SendOrPostCallback instead of
            ' allocating a new one.
            If (Me.GetMeetingInstanceOperationCompleted Is Nothing) Then
                Me.GetMeetingInstanceOperationCompleted = AddressOf Me.OnGetMeetingInstanceOperationCompleted
            End If
            ' InvokeAsync returns at once; when the exchange ends, the base class calls the cached
            ' delegate with an InvokeCompletedEventArgs. userState is the object later passed to
            ' CancelAsync to cancel this specific call.
            Me.InvokeAsync("GetMeetingInstance", New Object() {GetMeetingInstanceRequest}, Me.GetMeetingInstanceOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Same completion path as the other handlers, raising GetMeetingInstanceCompleted; it does
        ''' nothing when no one has subscribed.
        ''' </summary>
        Private Sub OnGetMeetingInstanceOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetMeetingInstanceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' GetMeetingInstanceCompletedEventArgs receives the raw Results array, so the
                ' typed response is whatever sits in Results at index 0, mirroring the cast in the
                ' blocking call.
                RaiseEvent GetMeetingInstanceCompleted(Me, New GetMeetingInstanceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/DeleteMeetingIns"& _ 
            "tanceRequest", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole")>  _
        Public Function DeleteMeetingInstance(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
                        ByVal DeleteMeetingInstanceRequest As DeleteMeetingInstanceRequestType) As <System.Xml.Serialization.XmlElementAttribute("DeleteMeetingInstanceResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> DeleteMeetingInstanceResponseMessageType
            ' Delete request; the body element is named after the parameter,
            ' DeleteMeetingInstanceRequest, because the XmlElementAttribute on the parameter gives
            ' only a namespace. Renaming the parameter would therefore change the XML element sent
            ' to the server.
            Dim results() As Object = Me.Invoke("DeleteMeetingInstance", New Object() {DeleteMeetingInstanceRequest})
            ' The response element is mapped to DeleteMeetingInstanceResponseMessageType by the
            ' attribute on the return value, and index 0 holds it for the same single-element Bare
            ' reason as the get call.
            Return CType(results(0),DeleteMeetingInstanceResponseMessageType)
        End Function

        '''<remarks/>
        Public Function BeginDeleteMeetingInstance(ByVal DeleteMeetingInstanceRequest As DeleteMeetingInstanceRequestType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The operation name string here must stay identical to the blocking method's name, or
            ' the base class cannot find the serialization metadata for the asynchronous call.
            Return Me.BeginInvoke("DeleteMeetingInstance", New Object() {DeleteMeetingInstanceRequest}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Function EndDeleteMeetingInstance(ByVal asyncResult As System.IAsyncResult) As DeleteMeetingInstanceResponseMessageType
            ' Passing an IAsyncResult from a different Begin method or another proxy instance is
            ' not supported; the result array is tied to the method that started it.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DeleteMeetingInstanceResponseMessageType)
        End Function

        '''<remarks/>
        Public Overloads Sub DeleteMeetingInstanceAsync(ByVal DeleteMeetingInstanceRequest As DeleteMeetingInstanceRequestType)
            ' Forwards with no user state; only one such stateless call is distinguishable at a
            ' time from the handler's point of view.
            Me.DeleteMeetingInstanceAsync(DeleteMeetingInstanceRequest, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub DeleteMeetingInstanceAsync(ByVal DeleteMeetingInstanceRequest As DeleteMeetingInstanceRequestType, ByVal userState As Object)
            ' Lazily bound the same way as the get operation; the check keeps the field stable
            ' once set, so swapping it would redirect every later DeleteMeetingInstanceAsync
            ' completion.
            If (Me.DeleteMeetingInstanceOperationCompleted Is Nothing) Then
                Me.DeleteMeetingInstanceOperationCompleted = AddressOf Me.OnDeleteMeetingInstanceOperationCompleted
            End If
            ' The request object is captured in the parameter array at call time, so changing it
            ' after this line returns may still affect what is serialized if serialization has not
            ' yet happened.
            Me.InvokeAsync("DeleteMeetingInstance", New Object() {DeleteMeetingInstanceRequest}, Me.DeleteMeetingInstanceOperationCompleted, userState)
        End Sub

        Private Sub OnDeleteMeetingInstanceOperationCompleted(ByVal arg As Object)
            ' Subscribers are checked at completion time, not at call time, so a handler attached
            ' after DeleteMeetingInstanceAsync was called but before it finished still receives
            ' the result.
            If (Not (Me.DeleteMeetingInstanceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Cancelled is true when the call was stopped through CancelAsync with the same
                ' userState, in which case Results should not be relied on.
                RaiseEvent DeleteMeetingInstanceCompleted(Me, New DeleteMeetingInstanceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/UpdateMeetingIns"& _ 
            "tanceRequest", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole")>  _
        Public Function UpdateMeetingInstance(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
                        ByVal UpdateMeetingInstanceRequest As UpdateMeetingInstanceRequestType) As <System.Xml.Serialization.XmlElementAttribute("UpdateMeetingInstanceResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> UpdateMeetingInstanceResponseMessageType
            ' Update request sent with the same three headers as the other meeting-instance calls;
            ' because ManagementRole is declared as an inbound header, whatever that member holds
            ' at call time travels with every such request from this instance.
            Dim results() As Object = Me.Invoke("UpdateMeetingInstance", New Object() {UpdateMeetingInstanceRequest})
            ' A response of a different element type would fail the cast here with
            ' InvalidCastException, which is how a mismatch between the declared response and what
            ' the serializer produced becomes visible.
            Return CType(results(0),UpdateMeetingInstanceResponseMessageType)
        End Function

        '''<remarks/>
        Public Function BeginUpdateMeetingInstance(ByVal UpdateMeetingInstanceRequest As UpdateMeetingInstanceRequestType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the update without blocking; the caller owns the returned IAsyncResult and
            ' must eventually pass it to EndUpdateMeetingInstance to observe errors.
            Return Me.BeginInvoke("UpdateMeetingInstance", New Object() {UpdateMeetingInstanceRequest}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Function EndUpdateMeetingInstance(ByVal asyncResult As System.IAsyncResult) As UpdateMeetingInstanceResponseMessageType
            ' Blocks if the update is still in flight; calling this from the callback itself is
            ' the usual way to collect the result without waiting.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),UpdateMeetingInstanceResponseMessageType)
        End Function

        '''<remarks/>
        Public Overloads Sub UpdateMeetingInstanceAsync(ByVal UpdateMeetingInstanceRequest As UpdateMeetingInstanceRequestType)
            ' Stateless overload of the event-based update call; the Completed event then reports
            ' Nothing as UserState.
            Me.UpdateMeetingInstanceAsync(UpdateMeetingInstanceRequest, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub UpdateMeetingInstanceAsync(ByVal UpdateMeetingInstanceRequest As UpdateMeetingInstanceRequestType, ByVal userState As Object)
            ' First async update binds the handler; the field is shared by all later update calls
            ' on this proxy instance.
            If (Me.UpdateMeetingInstanceOperationCompleted Is Nothing) Then
                Me.UpdateMeetingInstanceOperationCompleted = AddressOf Me.OnUpdateMeetingInstanceOperationCompleted
            End If
            ' Completion is reported only through UpdateMeetingInstanceCompleted, since this
            ' method returns nothing and swallows no result of its own.
            Me.InvokeAsync("UpdateMeetingInstance", New Object() {UpdateMeetingInstanceRequest}, Me.UpdateMeetingInstanceOperationCompleted, userState)
        End Sub

        Private Sub OnUpdateMeetingInstanceOperationCompleted(ByVal arg As Object)
            ' When nothing is subscribed, failures of asynchronous updates are not reported
            ' anywhere, so callers using the Async overloads must attach a handler to learn about
            ' errors.
            If (Not (Me.UpdateMeetingInstanceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateMeetingInstanceCompleted(Me, New UpdateMeetingInstanceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/CreateMeetingIns"& _ 
            "tanceRequest", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole")>  _
        Public Function CreateMeetingInstance(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
                        ByVal CreateMeetingInstanceRequest As CreateMeetingInstanceRequestType) As <System.Xml.Serialization.XmlElementAttribute("CreateMeetingInstanceResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> CreateMeetingInstanceResponseMessageType
            ' Create request; as with the other meeting-instance calls, the SOAP action string is
            ' built from two literal halves that the compiler joins into one constant ending in
            ' "Request", and that whole string is what gets sent as the action.
            Dim results() As Object = Me.Invoke("CreateMeetingInstance", New Object() {CreateMeetingInstanceRequest})
            ' The created instance response comes back at index 0 and is cast to
            ' CreateMeetingInstanceResponseMessageType; a Nothing body gives Nothing.
            Return CType(results(0),CreateMeetingInstanceResponseMessageType)
        End Function

        '''<remarks/>
        Public Function BeginCreateMeetingInstance(ByVal CreateMeetingInstanceRequest As CreateMeetingInstanceRequestType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The callback receives the IAsyncResult and can read asyncState from it to know which
            ' create it belongs to.
            Return Me.BeginInvoke("CreateMeetingInstance", New Object() {CreateMeetingInstanceRequest}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Function EndCreateMeetingInstance(ByVal asyncResult As System.IAsyncResult) As CreateMeetingInstanceResponseMessageType
            ' Rethrows any SOAP fault or transport error raised while the create was running in
            ' the background.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),CreateMeetingInstanceResponseMessageType)
        End Function

        '''<remarks/>
        Public Overloads Sub CreateMeetingInstanceAsync(ByVal CreateMeetingInstanceRequest As CreateMeetingInstanceRequestType)
            ' Stateless convenience form of the event-based create.
            Me.CreateMeetingInstanceAsync(CreateMeetingInstanceRequest, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub CreateMeetingInstanceAsync(ByVal CreateMeetingInstanceRequest As CreateMeetingInstanceRequestType, ByVal userState As Object)
            ' Binding happens once per instance; later CreateMeetingInstanceAsync calls go
            ' straight to InvokeAsync.
            If (Me.CreateMeetingInstanceOperationCompleted Is Nothing) Then
                Me.CreateMeetingInstanceOperationCompleted = AddressOf Me.OnCreateMeetingInstanceOperationCompleted
            End If
            ' Several creates may be outstanding at once; giving each a distinct userState is what
            ' lets the Completed handler match results to requests.
            Me.InvokeAsync("CreateMeetingInstance", New Object() {CreateMeetingInstanceRequest}, Me.CreateMeetingInstanceOperationCompleted, userState)
        End Sub

        Private Sub OnCreateMeetingInstanceOperationCompleted(ByVal arg As Object)
            ' Same subscriber check as the other handlers; the event is raised once per finished
            ' create.
            If (Not (Me.CreateMeetingInstanceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' CreateMeetingInstanceCompletedEventArgs gets the raw Results array, Error,
                ' Cancelled and UserState unchanged.
                RaiseEvent CreateMeetingInstanceCompleted(Me, New CreateMeetingInstanceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/StartSearchSessi"& _ 
            "on", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function StartSearchSession(<System.Xml.Serialization.XmlElementAttribute("StartSearchSession", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
                        ByVal StartSearchSession1 As StartSearchSession) As <System.Xml.Serialization.XmlElementAttribute("StartSearchSessionResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> StartSearchSessionResponseMessage
            ' Search operations differ from the meeting-instance ones in two ways: they send
            ' MailboxCulture instead of ManagementRole, and the parameter's XmlElementAttribute
            ' names the element explicitly, so the body element is "StartSearchSession" even
            ' though the parameter is called StartSearchSession1. The suffix avoids clashing with
            ' the type name without changing the XML.
            Dim results() As Object = Me.Invoke("StartSearchSession", New Object() {StartSearchSession1})
            ' The result is cast to StartSearchSessionResponseMessage, matching the element name
            ' declared on the return value.
            Return CType(results(0),StartSearchSessionResponseMessage)
        End Function

        '''<remarks/>
        Public Function BeginStartSearchSession(ByVal StartSearchSession1 As StartSearchSession, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The asynchronous start sends the same MailboxCulture and version headers as the
            ' blocking call, taken from the member values at the moment the request is serialized.
            Return Me.BeginInvoke("StartSearchSession", New Object() {StartSearchSession1}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Function EndStartSearchSession(ByVal asyncResult As System.IAsyncResult) As StartSearchSessionResponseMessage
            ' Must receive the IAsyncResult from BeginStartSearchSession; it rethrows any error
            ' from the background call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),StartSearchSessionResponseMessage)
        End Function

        '''<remarks/>
        Public Overloads Sub StartSearchSessionAsync(ByVal StartSearchSession1 As StartSearchSession)
            ' Stateless overload; the Completed event reports Nothing as UserState.
            Me.StartSearchSessionAsync(StartSearchSession1, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub StartSearchSessionAsync(ByVal StartSearchSession1 As StartSearchSession, ByVal userState As Object)
            ' Lazily creates and caches the completion delegate, as for the other operations.
            If (Me.StartSearchSessionOperationCompleted Is Nothing) Then
                Me.StartSearchSessionOperationCompleted = AddressOf Me.OnStartSearchSessionOperationCompleted
            End If
            ' The ServerVersionInfoValue member is filled from the response of whichever call
            ' finishes, so with overlapping calls its value reflects the last response processed
            ' rather than this specific one.
            Me.InvokeAsync("StartSearchSession", New Object() {StartSearchSession1}, Me.StartSearchSessionOperationCompleted, userState)
        End Sub

        Private Sub OnStartSearchSessionOperationCompleted(ByVal arg As Object)
            ' Raises StartSearchSessionCompleted only when a handler is attached.
            If (Not (Me.StartSearchSessionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent StartSearchSessionCompleted(Me, New StartSearchSessionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetSearchSuggesti"& _ 
            "ons", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function GetSearchSuggestions(<System.Xml.Serialization.XmlElementAttribute("GetSearchSuggestions", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
                        ByVal GetSearchSuggestions1 As GetSearchSuggestions) As <System.Xml.Serialization.XmlElementAttribute("GetSearchSuggestionsResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetSearchSuggestionsResponseMessage
            ' Suggestion lookup; the explicit element name "GetSearchSuggestions" again decouples
            ' the XML from the parameter name GetSearchSuggestions1.
            Dim results() As Object = Me.Invoke("GetSearchSuggestions", New Object() {GetSearchSuggestions1})
            ' Cast to GetSearchSuggestionsResponseMessage from the single response element at
            ' index 0.
            Return CType(results(0),GetSearchSuggestionsResponseMessage)
        End Function

        '''<remarks/>
        Public Function BeginGetSearchSuggestions(ByVal GetSearchSuggestions1 As GetSearchSuggestions, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Non-blocking suggestion lookup; pair it with EndGetSearchSuggestions to retrieve the
            ' response.
            Return Me.BeginInvoke("GetSearchSuggestions", New Object() {GetSearchSuggestions1}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Function EndGetSearchSuggestions(ByVal asyncResult As System.IAsyncResult) As GetSearchSuggestionsResponseMessage
            ' Waits for and returns the suggestion response, rethrowing any failure.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetSearchSuggestionsResponseMessage)
        End Function

        '''<remarks/>
        Public Overloads Sub GetSearchSuggestionsAsync(ByVal GetSearchSuggestions1 As GetSearchSuggestions)
            Me.GetSearchSuggestionsAsync(GetSearchSuggestions1, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub GetSearchSuggestionsAsync(ByVal GetSearchSuggestions1 As GetSearchSuggestions, ByVal userState As Object)
            ' Suggestion requests share one cached completion delegate per proxy instance.
            If (Me.GetSearchSuggestionsOperationCompleted Is Nothing) Then
                Me.GetSearchSuggestionsOperationCompleted = AddressOf Me.OnGetSearchSuggestionsOperationCompleted
            End If
            ' Completion is delivered through GetSearchSuggestionsCompleted with the userState
            ' given here.
            Me.InvokeAsync("GetSearchSuggestions", New Object() {GetSearchSuggestions1}, Me.GetSearchSuggestionsOperationCompleted, userState)
        End Sub

        Private Sub OnGetSearchSuggestionsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetSearchSuggestionsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetSearchSuggestionsCompleted(Me, New GetSearchSuggestionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/DeleteSearchSugg"& _ 
            "estion", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function DeleteSearchSuggestion(<System.Xml.Serialization.XmlElementAttribute("DeleteSearchSuggestion", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
                        ByVal DeleteSearchSuggestion1 As DeleteSearchSuggestion) As <System.Xml.Serialization.XmlElementAttribute("DeleteSearchSuggestionResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> DeleteSearchSuggestionResponseMessageType
            ' Unlike the other search calls, the response type here ends in "Type"
            ' (DeleteSearchSuggestionResponseMessageType), so code that handles search responses
            ' uniformly must account for this name.
            Dim results() As Object = Me.Invoke("DeleteSearchSuggestion", New Object() {DeleteSearchSuggestion1})
            Return CType(results(0),DeleteSearchSuggestionResponseMessageType)
        End Function

        '''<remarks/>
        Public Function BeginDeleteSearchSuggestion(ByVal DeleteSearchSuggestion1 As DeleteSearchSuggestion, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The operation name must match DeleteSearchSuggestion for the base class to find the
            ' attributes above.
            Return Me.BeginInvoke("DeleteSearchSuggestion", New Object() {DeleteSearchSuggestion1}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Function EndDeleteSearchSuggestion(ByVal asyncResult As System.IAsyncResult) As DeleteSearchSuggestionResponseMessageType
            ' Rethrows any fault from the background delete.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DeleteSearchSuggestionResponseMessageType)
        End Function

        '''<remarks/>
        Public Overloads Sub DeleteSearchSuggestionAsync(ByVal DeleteSearchSuggestion1 As DeleteSearchSuggestion)
            Me.DeleteSearchSuggestionAsync(DeleteSearchSuggestion1, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub DeleteSearchSuggestionAsync(ByVal DeleteSearchSuggestion1 As DeleteSearchSuggestion, ByVal userState As Object)
            ' Binds the delete-suggestion completion handler once per instance.
            If (Me.DeleteSearchSuggestionOperationCompleted Is Nothing) Then
                Me.DeleteSearchSuggestionOperationCompleted = AddressOf Me.OnDeleteSearchSuggestionOperationCompleted
            End If
            ' The request is wrapped in a one-element array exactly as in the blocking form, so
            ' serialization is identical across the three calling styles.
            Me.InvokeAsync("DeleteSearchSuggestion", New Object() {DeleteSearchSuggestion1}, Me.DeleteSearchSuggestionOperationCompleted, userState)
        End Sub

        Private Sub OnDeleteSearchSuggestionOperationCompleted(ByVal arg As Object)
            ' Nothing is raised if no handler is subscribed, and an error from the delete is then
            ' lost.
            If (Not (Me.DeleteSearchSuggestionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DeleteSearchSuggestionCompleted(Me, New DeleteSearchSuggestionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/ExecuteSearch", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function ExecuteSearch(<System.Xml.Serialization.XmlElementAttribute("ExecuteSearch", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
                        ByVal ExecuteSearch1 As ExecuteSearch) As <System.Xml.Serialization.XmlElementAttribute("ExecuteSearchResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ExecuteSearchResponseMessage
            ' Runs the search synchronously; the SOAP action here is a single literal rather than
            ' two joined halves, but the Bare literal body style and the header set match the
            ' other search operations.
            Dim results() As Object = Me.Invoke("ExecuteSearch", New Object() {ExecuteSearch1})
            ' The search response is at index 0 and cast to ExecuteSearchResponseMessage.
            Return CType(results(0),ExecuteSearchResponseMessage)
        End Function

        '''<remarks/>
        Public Function BeginExecuteSearch(ByVal ExecuteSearch1 As ExecuteSearch, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Non-blocking search; callback and asyncState behave as in the other Begin methods.
            Return Me.BeginInvoke("ExecuteSearch", New Object() {ExecuteSearch1}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Function EndExecuteSearch(ByVal asyncResult As System.IAsyncResult) As ExecuteSearchResponseMessage
            ' Blocks until the search finishes and rethrows any error.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ExecuteSearchResponseMessage)
        End Function

        '''<remarks/>
        Public Overloads Sub ExecuteSearchAsync(ByVal ExecuteSearch1 As ExecuteSearch)
            Me.ExecuteSearchAsync(ExecuteSearch1, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub ExecuteSearchAsync(ByVal ExecuteSearch1 As ExecuteSearch, ByVal userState As Object)
            ' Lazily binds the search completion handler to the cached field.
            If (Me.ExecuteSearchOperationCompleted Is Nothing) Then
                Me.ExecuteSearchOperationCompleted = AddressOf Me.OnExecuteSearchOperationCompleted
            End If
            ' Overlapping searches need distinct userState objects so the Completed handler and
            ' CancelAsync can tell them apart.
            Me.InvokeAsync("ExecuteSearch", New Object() {ExecuteSearch1}, Me.ExecuteSearchOperationCompleted, userState)
        End Sub

        Private Sub OnExecuteSearchOperationCompleted(ByVal arg As Object)
            ' ExecuteSearchCompleted is raised only when something is subscribed; it carries
            ' Results, Error, Cancelled and UserState unchanged.
            If (Not (Me.ExecuteSearchCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExecuteSearchCompleted(Me, New ExecuteSearchCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

    End Class

End Namespace
