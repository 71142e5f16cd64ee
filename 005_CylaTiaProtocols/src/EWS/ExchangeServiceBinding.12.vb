' Calls SOAP operations on an Exchange Web Services endpoint: updating inbox rules, reading a
' password expiration date, and the discovery operations for searchable mailboxes, mailbox search,
' search configuration, holds and non-indexable item statistics. Each operation can be called four
' ways: a blocking call through Invoke, a Begin/End pair on BeginInvoke and EndInvoke, and two
' event-based Async overloads on InvokeAsync. The Async overloads report back through a private
' completion handler that raises a typed Completed event. All paths share this instance's header
' members, which the SOAP runtime reads before sending and, for ServerVersionInfoValue, fills from
' the response. The operation name string passed to the runtime must equal the method name so the
' runtime can find that method's attributes.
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
        ''' Each listed header is read from the member of this instance with that name when the
        ''' request is built. ServerVersionInfoValue is marked Out, so it is not sent but is filled
        ''' from the response header. Literal use with Bare style puts the request object itself, as
        ''' the UpdateInboxRules element, directly in the SOAP body with no wrapper. The first
        ''' argument is the SOAPAction sent with the HTTP request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("TimeZoneContext"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/UpdateInboxRules", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function UpdateInboxRules(<System.Xml.Serialization.XmlElementAttribute("UpdateInboxRules", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal UpdateInboxRules1 As UpdateInboxRulesRequestType) As <System.Xml.Serialization.XmlElementAttribute("UpdateInboxRulesResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> UpdateInboxRulesResponseType
            ' Invoke blocks until the response arrives and finds this method's serialization
            ' details by the name string, so that string must stay equal to the method name. It
            ' throws on a SOAP fault or transport error instead of returning.
            Dim results() As Object = Me.Invoke("UpdateInboxRules", New Object() {UpdateInboxRules1})
            ' With one Bare return value, the deserialized response body sits at index 0. A body
            ' of another type would make CType throw an InvalidCastException.
            Return CType(results(0),UpdateInboxRulesResponseType)
        End Function
        
        ''' <summary>
        ''' Starts the same request without blocking. The callback runs when the call completes, and
        ''' asyncState comes back through the returned IAsyncResult for the caller's own use.
        ''' </summary>
        Public Function BeginUpdateInboxRules(ByVal UpdateInboxRules1 As UpdateInboxRulesRequestType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("UpdateInboxRules", New Object() {UpdateInboxRules1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Must be given the IAsyncResult returned by BeginUpdateInboxRules. It waits if the call
        ''' is still running.
        ''' </summary>
        Public Function EndUpdateInboxRules(ByVal asyncResult As System.IAsyncResult) As UpdateInboxRulesResponseType
            ' EndInvoke rethrows any fault or transport error the call met, so failures on the
            ' Begin path surface here rather than in the callback.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),UpdateInboxRulesResponseType)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState, so the call carries no token to tell its completion apart
        ''' from other calls or to cancel it by.
        ''' </summary>
        Public Overloads Sub UpdateInboxRulesAsync(ByVal UpdateInboxRules1 As UpdateInboxRulesRequestType)
            Me.UpdateInboxRulesAsync(UpdateInboxRules1, Nothing)
        End Sub
        
        Public Overloads Sub UpdateInboxRulesAsync(ByVal UpdateInboxRules1 As UpdateInboxRulesRequestType, ByVal userState As Object)
            ' The completion delegate is built on the first call and reused by every later call on
            ' this instance, so repeated calls do not allocate a new delegate.
            If (Me.UpdateInboxRulesOperationCompleted Is Nothing) Then
                Me.UpdateInboxRulesOperationCompleted = AddressOf Me.OnUpdateInboxRulesOperationCompleted
            End If
            ' InvokeAsync returns at once. When the call finishes, whether by success, fault or
            ' cancellation, the runtime passes an InvokeCompletedEventArgs to the stored delegate
            ' on the synchronization context captured at this call, such as a UI thread.
            Me.InvokeAsync("UpdateInboxRules", New Object() {UpdateInboxRules1}, Me.UpdateInboxRulesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Turns the runtime's untyped completion arguments into typed event arguments. Failures
        ''' reach handlers through the Error value and are not thrown here.
        ''' </summary>
        Private Sub OnUpdateInboxRulesOperationCompleted(ByVal arg As Object)
            ' UpdateInboxRulesCompletedEvent is the backing delegate of the
            ' UpdateInboxRulesCompleted event. Testing it first skips building the arguments when
            ' no handler is attached, and in that case the result is dropped.
            If (Not (Me.UpdateInboxRulesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState pass through unchanged, so a handler can
                ' match this completion to the userState given to UpdateInboxRulesAsync.
                RaiseEvent UpdateInboxRulesCompleted(Me, New UpdateInboxRulesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends only RequestServerVersionValue and MailboxCulture. Unlike UpdateInboxRules, it
        ''' carries no impersonation or time zone header. The server version from the response again
        ''' lands in ServerVersionInfoValue.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetPasswordExpirationDate", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function GetPasswordExpirationDate(<System.Xml.Serialization.XmlElementAttribute("GetPasswordExpirationDate", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetPasswordExpirationDate1 As GetPasswordExpirationDateType) As <System.Xml.Serialization.XmlElementAttribute("GetPasswordExpirationDateResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetPasswordExpirationDateResponseMessageType
            ' Same blocking path as UpdateInboxRules. The string must match this method's name for
            ' the runtime lookup to succeed.
            Dim results() As Object = Me.Invoke("GetPasswordExpirationDate", New Object() {GetPasswordExpirationDate1})
            ' The GetPasswordExpirationDateResponse element is deserialized into the message type
            ' held at index 0.
            Return CType(results(0),GetPasswordExpirationDateResponseMessageType)
        End Function
        
        ''' <summary>
        ''' Non-blocking start. Pair it with one EndGetPasswordExpirationDate call on the returned
        ''' IAsyncResult to collect the result or the error.
        ''' </summary>
        Public Function BeginGetPasswordExpirationDate(ByVal GetPasswordExpirationDate1 As GetPasswordExpirationDateType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetPasswordExpirationDate", New Object() {GetPasswordExpirationDate1}, callback, asyncState)
        End Function
        
        Public Function EndGetPasswordExpirationDate(ByVal asyncResult As System.IAsyncResult) As GetPasswordExpirationDateResponseMessageType
            ' Rethrows any failure of the call started by BeginGetPasswordExpirationDate.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetPasswordExpirationDateResponseMessageType)
        End Function
        
        Public Overloads Sub GetPasswordExpirationDateAsync(ByVal GetPasswordExpirationDate1 As GetPasswordExpirationDateType)
            Me.GetPasswordExpirationDateAsync(GetPasswordExpirationDate1, Nothing)
        End Sub
        
        Public Overloads Sub GetPasswordExpirationDateAsync(ByVal GetPasswordExpirationDate1 As GetPasswordExpirationDateType, ByVal userState As Object)
            ' One-time creation of the completion delegate, shared by every
            ' GetPasswordExpirationDateAsync call on this instance.
            If (Me.GetPasswordExpirationDateOperationCompleted Is Nothing) Then
                Me.GetPasswordExpirationDateOperationCompleted = AddressOf Me.OnGetPasswordExpirationDateOperationCompleted
            End If
            ' userState is also the token that CancelAsync takes to cancel this outstanding call.
            Me.InvokeAsync("GetPasswordExpirationDate", New Object() {GetPasswordExpirationDate1}, Me.GetPasswordExpirationDateOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPasswordExpirationDateOperationCompleted(ByVal arg As Object)
            ' When no handler is attached to GetPasswordExpirationDateCompleted, the completion is
            ' discarded without building event arguments.
            If (Not (Me.GetPasswordExpirationDateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPasswordExpirationDateCompleted(Me, New GetPasswordExpirationDateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Like the other discovery operations below, it sends ManagementRole and
        ''' RequestServerVersionValue, with no MailboxCulture or impersonation header. The order of
        ''' these attributes does not change which headers go out.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetSearchableMailboxes", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue")>  _
        Public Function GetSearchableMailboxes(<System.Xml.Serialization.XmlElementAttribute("GetSearchableMailboxes", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetSearchableMailboxes1 As GetSearchableMailboxesType) As <System.Xml.Serialization.XmlElementAttribute("GetSearchableMailboxesResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetSearchableMailboxesResponseMessageType
            ' Blocks until the reply, throws on a fault, and relies on the name string matching
            ' this method.
            Dim results() As Object = Me.Invoke("GetSearchableMailboxes", New Object() {GetSearchableMailboxes1})
            ' The GetSearchableMailboxesResponse body comes back at index 0 and is cast to its
            ' message type.
            Return CType(results(0),GetSearchableMailboxesResponseMessageType)
        End Function
        
        ''' <summary>
        ''' Asynchronous start. The request object is wrapped in a one-element array, the same way
        ''' as in the blocking call.
        ''' </summary>
        Public Function BeginGetSearchableMailboxes(ByVal GetSearchableMailboxes1 As GetSearchableMailboxesType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetSearchableMailboxes", New Object() {GetSearchableMailboxes1}, callback, asyncState)
        End Function
        
        Public Function EndGetSearchableMailboxes(ByVal asyncResult As System.IAsyncResult) As GetSearchableMailboxesResponseMessageType
            ' Completes the Begin call and throws if the request failed.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetSearchableMailboxesResponseMessageType)
        End Function
        
        Public Overloads Sub GetSearchableMailboxesAsync(ByVal GetSearchableMailboxes1 As GetSearchableMailboxesType)
            Me.GetSearchableMailboxesAsync(GetSearchableMailboxes1, Nothing)
        End Sub
        
        Public Overloads Sub GetSearchableMailboxesAsync(ByVal GetSearchableMailboxes1 As GetSearchableMailboxesType, ByVal userState As Object)
            ' Built once, then reused by all GetSearchableMailboxesAsync calls.
            If (Me.GetSearchableMailboxesOperationCompleted Is Nothing) Then
                Me.GetSearchableMailboxesOperationCompleted = AddressOf Me.OnGetSearchableMailboxesOperationCompleted
            End If
            ' The completion runs OnGetSearchableMailboxesOperationCompleted, which raises
            ' GetSearchableMailboxesCompleted.
            Me.InvokeAsync("GetSearchableMailboxes", New Object() {GetSearchableMailboxes1}, Me.GetSearchableMailboxesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetSearchableMailboxesOperationCompleted(ByVal arg As Object)
            ' Without a subscriber to GetSearchableMailboxesCompleted, nothing is raised and the
            ' response is not surfaced anywhere.
            If (Not (Me.GetSearchableMailboxesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetSearchableMailboxesCompleted(Me, New GetSearchableMailboxesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends the ManagementRole and RequestServerVersionValue headers and reads
        ''' ServerVersionInfoValue back. The SOAPAction and body element are both SearchMailboxes.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/SearchMailboxes", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function SearchMailboxes(<System.Xml.Serialization.XmlElementAttribute("SearchMailboxes", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal SearchMailboxes1 As SearchMailboxesType) As <System.Xml.Serialization.XmlElementAttribute("SearchMailboxesResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> SearchMailboxesResponseType
            ' Blocking search call. Invoke throws on fault, so a returned value means the server
            ' produced a SearchMailboxesResponse.
            Dim results() As Object = Me.Invoke("SearchMailboxes", New Object() {SearchMailboxes1})
            ' This response type is named SearchMailboxesResponseType, not a ResponseMessageType
            ' like its neighbours, so the cast must use that exact type.
            Return CType(results(0),SearchMailboxesResponseType)
        End Function
        
        ''' <summary>
        ''' Starts the search without blocking. The header values are read from this instance when
        ''' the request is built.
        ''' </summary>
        Public Function BeginSearchMailboxes(ByVal SearchMailboxes1 As SearchMailboxesType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SearchMailboxes", New Object() {SearchMailboxes1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Returns the search response or rethrows the error of the call started by
        ''' BeginSearchMailboxes.
        ''' </summary>
        Public Function EndSearchMailboxes(ByVal asyncResult As System.IAsyncResult) As SearchMailboxesResponseType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),SearchMailboxesResponseType)
        End Function
        
        Public Overloads Sub SearchMailboxesAsync(ByVal SearchMailboxes1 As SearchMailboxesType)
            Me.SearchMailboxesAsync(SearchMailboxes1, Nothing)
        End Sub
        
        Public Overloads Sub SearchMailboxesAsync(ByVal SearchMailboxes1 As SearchMailboxesType, ByVal userState As Object)
            ' The completion delegate is created on the first SearchMailboxesAsync call only.
            If (Me.SearchMailboxesOperationCompleted Is Nothing) Then
                Me.SearchMailboxesOperationCompleted = AddressOf Me.OnSearchMailboxesOperationCompleted
            End If
            ' Returns immediately. Results arrive later through the SearchMailboxesCompleted
            ' event.
            Me.InvokeAsync("SearchMailboxes", New Object() {SearchMailboxes1}, Me.SearchMailboxesOperationCompleted, userState)
        End Sub
        
        Private Sub OnSearchMailboxesOperationCompleted(ByVal arg As Object)
            ' Skips building event arguments when SearchMailboxesCompleted has no handlers.
            If (Not (Me.SearchMailboxesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SearchMailboxesCompleted(Me, New SearchMailboxesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Uses the same header set as the other discovery calls: ManagementRole and
        ''' RequestServerVersionValue in, ServerVersionInfoValue out.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetDiscoverySearchConfiguration", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function GetDiscoverySearchConfiguration(<System.Xml.Serialization.XmlElementAttribute("GetDiscoverySearchConfiguration", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetDiscoverySearchConfiguration1 As GetDiscoverySearchConfigurationType) As <System.Xml.Serialization.XmlElementAttribute("GetDiscoverySearchConfigurationResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetDiscoverySearchConfigurationResponseMessageType
            ' Blocking call keyed by the name GetDiscoverySearchConfiguration, which must match
            ' this method.
            Dim results() As Object = Me.Invoke("GetDiscoverySearchConfiguration", New Object() {GetDiscoverySearchConfiguration1})
            ' The deserialized GetDiscoverySearchConfigurationResponse is the single result at
            ' index 0.
            Return CType(results(0),GetDiscoverySearchConfigurationResponseMessageType)
        End Function
        
        Public Function BeginGetDiscoverySearchConfiguration(ByVal GetDiscoverySearchConfiguration1 As GetDiscoverySearchConfigurationType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begin form. The caller must later pass the returned IAsyncResult to
            ' EndGetDiscoverySearchConfiguration.
            Return Me.BeginInvoke("GetDiscoverySearchConfiguration", New Object() {GetDiscoverySearchConfiguration1}, callback, asyncState)
        End Function
        
        Public Function EndGetDiscoverySearchConfiguration(ByVal asyncResult As System.IAsyncResult) As GetDiscoverySearchConfigurationResponseMessageType
            ' Waits for completion if needed and rethrows any fault.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetDiscoverySearchConfigurationResponseMessageType)
        End Function
        
        Public Overloads Sub GetDiscoverySearchConfigurationAsync(ByVal GetDiscoverySearchConfiguration1 As GetDiscoverySearchConfigurationType)
            Me.GetDiscoverySearchConfigurationAsync(GetDiscoverySearchConfiguration1, Nothing)
        End Sub
        
        Public Overloads Sub GetDiscoverySearchConfigurationAsync(ByVal GetDiscoverySearchConfiguration1 As GetDiscoverySearchConfigurationType, ByVal userState As Object)
            ' Lazily stores the handler delegate so that later calls reuse it.
            If (Me.GetDiscoverySearchConfigurationOperationCompleted Is Nothing) Then
                Me.GetDiscoverySearchConfigurationOperationCompleted = AddressOf Me.OnGetDiscoverySearchConfigurationOperationCompleted
            End If
            ' The completion is posted to the synchronization context captured at this call.
            Me.InvokeAsync("GetDiscoverySearchConfiguration", New Object() {GetDiscoverySearchConfiguration1}, Me.GetDiscoverySearchConfigurationOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetDiscoverySearchConfigurationOperationCompleted(ByVal arg As Object)
            ' Raises GetDiscoverySearchConfigurationCompleted only when a handler is attached.
            If (Not (Me.GetDiscoverySearchConfigurationCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetDiscoverySearchConfigurationCompleted(Me, New GetDiscoverySearchConfigurationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Reads holds through the discovery header set. ServerVersionInfoValue is overwritten from
        ''' each response.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetHoldOnMailboxes", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole")>  _
        Public Function GetHoldOnMailboxes(<System.Xml.Serialization.XmlElementAttribute("GetHoldOnMailboxes", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetHoldOnMailboxes1 As GetHoldOnMailboxesType) As <System.Xml.Serialization.XmlElementAttribute("GetHoldOnMailboxesResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetHoldOnMailboxesResponseMessageType
            ' Blocking call. Its SOAP body is the GetHoldOnMailboxes element built from the
            ' request object.
            Dim results() As Object = Me.Invoke("GetHoldOnMailboxes", New Object() {GetHoldOnMailboxes1})
            ' Casts the first result to the GetHoldOnMailboxes response message type.
            Return CType(results(0),GetHoldOnMailboxesResponseMessageType)
        End Function
        
        Public Function BeginGetHoldOnMailboxes(ByVal GetHoldOnMailboxes1 As GetHoldOnMailboxesType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Non-blocking start of the same request, with callback and asyncState passed through
            ' to the runtime.
            Return Me.BeginInvoke("GetHoldOnMailboxes", New Object() {GetHoldOnMailboxes1}, callback, asyncState)
        End Function
        
        Public Function EndGetHoldOnMailboxes(ByVal asyncResult As System.IAsyncResult) As GetHoldOnMailboxesResponseMessageType
            ' Ends the call started by BeginGetHoldOnMailboxes and rethrows its failure, if any.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetHoldOnMailboxesResponseMessageType)
        End Function
        
        Public Overloads Sub GetHoldOnMailboxesAsync(ByVal GetHoldOnMailboxes1 As GetHoldOnMailboxesType)
            Me.GetHoldOnMailboxesAsync(GetHoldOnMailboxes1, Nothing)
        End Sub
        
        Public Overloads Sub GetHoldOnMailboxesAsync(ByVal GetHoldOnMailboxes1 As GetHoldOnMailboxesType, ByVal userState As Object)
            ' A single delegate instance serves every GetHoldOnMailboxesAsync call.
            If (Me.GetHoldOnMailboxesOperationCompleted Is Nothing) Then
                Me.GetHoldOnMailboxesOperationCompleted = AddressOf Me.OnGetHoldOnMailboxesOperationCompleted
            End If
            ' Passing the same non-Nothing userState to CancelAsync cancels this call, and the
            ' completion then reports Cancelled.
            Me.InvokeAsync("GetHoldOnMailboxes", New Object() {GetHoldOnMailboxes1}, Me.GetHoldOnMailboxesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetHoldOnMailboxesOperationCompleted(ByVal arg As Object)
            ' Only builds and raises GetHoldOnMailboxesCompleted when someone is subscribed.
            If (Not (Me.GetHoldOnMailboxesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetHoldOnMailboxesCompleted(Me, New GetHoldOnMailboxesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Changes holds. It sends ManagementRole and RequestServerVersionValue, and the server
        ''' version comes back in ServerVersionInfoValue.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/SetHoldOnMailboxes", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue")>  _
        Public Function SetHoldOnMailboxes(<System.Xml.Serialization.XmlElementAttribute("SetHoldOnMailboxes", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal SetHoldOnMailboxes1 As SetHoldOnMailboxesType) As <System.Xml.Serialization.XmlElementAttribute("SetHoldOnMailboxesResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> SetHoldOnMailboxesResponseMessageType
            ' Blocks until the server answers. A SOAP fault is thrown rather than returned.
            Dim results() As Object = Me.Invoke("SetHoldOnMailboxes", New Object() {SetHoldOnMailboxes1})
            ' The SetHoldOnMailboxesResponse body is returned from index 0.
            Return CType(results(0),SetHoldOnMailboxesResponseMessageType)
        End Function
        
        Public Function BeginSetHoldOnMailboxes(ByVal SetHoldOnMailboxes1 As SetHoldOnMailboxesType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begin form of the hold update. The request is sent using the header values current
            ' when the request is built.
            Return Me.BeginInvoke("SetHoldOnMailboxes", New Object() {SetHoldOnMailboxes1}, callback, asyncState)
        End Function
        
        Public Function EndSetHoldOnMailboxes(ByVal asyncResult As System.IAsyncResult) As SetHoldOnMailboxesResponseMessageType
            ' Returns the SetHoldOnMailboxes response or rethrows the failure from the Begin call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),SetHoldOnMailboxesResponseMessageType)
        End Function
        
        Public Overloads Sub SetHoldOnMailboxesAsync(ByVal SetHoldOnMailboxes1 As SetHoldOnMailboxesType)
            Me.SetHoldOnMailboxesAsync(SetHoldOnMailboxes1, Nothing)
        End Sub
        
        Public Overloads Sub SetHoldOnMailboxesAsync(ByVal SetHoldOnMailboxes1 As SetHoldOnMailboxesType, ByVal userState As Object)
            ' The completion delegate is created once per instance.
            If (Me.SetHoldOnMailboxesOperationCompleted Is Nothing) Then
                Me.SetHoldOnMailboxesOperationCompleted = AddressOf Me.OnSetHoldOnMailboxesOperationCompleted
            End If
            ' Completion is reported through SetHoldOnMailboxesCompleted on the captured context.
            Me.InvokeAsync("SetHoldOnMailboxes", New Object() {SetHoldOnMailboxes1}, Me.SetHoldOnMailboxesOperationCompleted, userState)
        End Sub
        
        Private Sub OnSetHoldOnMailboxesOperationCompleted(ByVal arg As Object)
            ' With no handler attached to SetHoldOnMailboxesCompleted, the result and any error
            ' are dropped silently.
            If (Not (Me.SetHoldOnMailboxesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetHoldOnMailboxesCompleted(Me, New SetHoldOnMailboxesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Uses the discovery header set again: RequestServerVersionValue and ManagementRole in,
        ''' ServerVersionInfoValue out.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetNonIndexableItemStatistics", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function GetNonIndexableItemStatistics(<System.Xml.Serialization.XmlElementAttribute("GetNonIndexableItemStatistics", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetNonIndexableItemStatistics1 As GetNonIndexableItemStatisticsType) As <System.Xml.Serialization.XmlElementAttribute("GetNonIndexableItemStatisticsResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetNonIndexableItemStatisticsResponseMessageType
            ' Blocking call. The name string selects this method's serialization metadata.
            Dim results() As Object = Me.Invoke("GetNonIndexableItemStatistics", New Object() {GetNonIndexableItemStatistics1})
            ' The GetNonIndexableItemStatisticsResponse element is deserialized and returned from
            ' index 0.
            Return CType(results(0),GetNonIndexableItemStatisticsResponseMessageType)
        End Function
        
        Public Function BeginGetNonIndexableItemStatistics(ByVal GetNonIndexableItemStatistics1 As GetNonIndexableItemStatisticsType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the statistics request asynchronously and returns the IAsyncResult to hand to
            ' the End method.
            Return Me.BeginInvoke("GetNonIndexableItemStatistics", New Object() {GetNonIndexableItemStatistics1}, callback, asyncState)
        End Function
        
        Public Function EndGetNonIndexableItemStatistics(ByVal asyncResult As System.IAsyncResult) As GetNonIndexableItemStatisticsResponseMessageType
            ' Collects the response, or rethrows the error, of the call begun by
            ' BeginGetNonIndexableItemStatistics.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetNonIndexableItemStatisticsResponseMessageType)
        End Function
        
        Public Overloads Sub GetNonIndexableItemStatisticsAsync(ByVal GetNonIndexableItemStatistics1 As GetNonIndexableItemStatisticsType)
            Me.GetNonIndexableItemStatisticsAsync(GetNonIndexableItemStatistics1, Nothing)
        End Sub
        
        Public Overloads Sub GetNonIndexableItemStatisticsAsync(ByVal GetNonIndexableItemStatistics1 As GetNonIndexableItemStatisticsType, ByVal userState As Object)
            ' Lazy one-time creation of the delegate used by GetNonIndexableItemStatisticsAsync.
            If (Me.GetNonIndexableItemStatisticsOperationCompleted Is Nothing) Then
                Me.GetNonIndexableItemStatisticsOperationCompleted = AddressOf Me.OnGetNonIndexableItemStatisticsOperationCompleted
            End If
            ' Returns at once. The outcome, including errors and cancellation, arrives through
            ' GetNonIndexableItemStatisticsCompleted.
            Me.InvokeAsync("GetNonIndexableItemStatistics", New Object() {GetNonIndexableItemStatistics1}, Me.GetNonIndexableItemStatisticsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetNonIndexableItemStatisticsOperationCompleted(ByVal arg As Object)
            ' No event arguments are built unless GetNonIndexableItemStatisticsCompleted has a
            ' handler.
            If (Not (Me.GetNonIndexableItemStatisticsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the runtime's results in typed arguments, keeping Error, Cancelled and
                ' UserState as they were.
                RaiseEvent GetNonIndexableItemStatisticsCompleted(Me, New GetNonIndexableItemStatisticsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
    End Class
    
End Namespace
