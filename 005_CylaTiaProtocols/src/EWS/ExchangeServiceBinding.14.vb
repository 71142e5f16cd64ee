' Exposes eight instant-messaging contact-list operations of Exchange Web Services as SOAP calls
' on this partial proxy class, each offered in three calling styles built on the
' SoapHttpClientProtocol base. The synchronous method hands its single request object to Invoke,
' which serializes it as the bare body element, sends it with the SOAP headers named in the
' method's attributes and returns the deserialized response. The Begin/End pairs wrap BeginInvoke
' and EndInvoke for the IAsyncResult pattern. The Async overloads use InvokeAsync with a lazily
' cached callback that turns the base class's completion data into a typed Completed event. Header
' values are read from and written back to members of this class, so every call made through one
' instance shares them.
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
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/RemoveImContactFromGro"& _ 
            "up", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function RemoveImContactFromGroup(<System.Xml.Serialization.XmlElementAttribute("RemoveImContactFromGroup", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal RemoveImContactFromGroup1 As RemoveImContactFromGroupType) _
                    As <System.Xml.Serialization.XmlElementAttribute("RemoveImContactFromGroupResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> RemoveImContactFromGroupResponseMessageType
            ' Invoke blocks until the reply arrives or the request fails, and a SOAP fault from
            ' the server surfaces here as a SoapException. The string must equal this method's own
            ' name, because the base class looks the method up by that name to read its SOAP
            ' attributes; renaming the method without renaming the string breaks the call.
            Dim results() As Object = Me.Invoke("RemoveImContactFromGroup", New Object() {RemoveImContactFromGroup1})
            ' With bare parameter style and one return value, the results array has a single
            ' element holding the deserialized response body. If that element is Nothing, CType
            ' passes Nothing through rather than throwing, so callers must allow for a Nothing
            ' response.
            Return CType(results(0),RemoveImContactFromGroupResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginRemoveImContactFromGroup(ByVal RemoveImContactFromGroup1 As RemoveImContactFromGroupType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Returns at once without waiting for the server. The callback runs when the exchange
            ' finishes, and asyncState travels on the returned IAsyncResult for the caller's own
            ' use.
            Return Me.BeginInvoke("RemoveImContactFromGroup", New Object() {RemoveImContactFromGroup1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndRemoveImContactFromGroup(ByVal asyncResult As System.IAsyncResult) As RemoveImContactFromGroupResponseMessageType
            ' EndInvoke waits if the request is still running and rethrows any transport error or
            ' SOAP fault, so errors from the Begin style surface here rather than in the callback.
            ' The IAsyncResult must be the one returned by the matching Begin call on this same
            ' instance.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The cast mirrors the synchronous path: element zero is the only result, because the
            ' request carried exactly one bare parameter.
            Return CType(results(0),RemoveImContactFromGroupResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub RemoveImContactFromGroupAsync(ByVal RemoveImContactFromGroup1 As RemoveImContactFromGroupType)
            ' Forwards with a Nothing user state, which gives up the ability to tell this call
            ' apart from other pending calls or to cancel it by state.
            Me.RemoveImContactFromGroupAsync(RemoveImContactFromGroup1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub RemoveImContactFromGroupAsync(ByVal RemoveImContactFromGroup1 As RemoveImContactFromGroupType, ByVal userState As Object)
            ' The completion delegate is created on the first asynchronous call and then reused by
            ' every later call on this instance, so repeated calls do not allocate a new delegate
            ' each time.
            If (Me.RemoveImContactFromGroupOperationCompleted Is Nothing) Then
                Me.RemoveImContactFromGroupOperationCompleted = AddressOf Me.OnRemoveImContactFromGroupOperationCompleted
            End If
            ' InvokeAsync captures the current synchronization context and posts the completion
            ' callback through it, so a call started on a UI thread raises its Completed event
            ' back on that thread. A non-Nothing userState must be unique among calls still
            ' pending on this instance, because the base class keys pending operations and
            ' CancelAsync by it.
            Me.InvokeAsync("RemoveImContactFromGroup", New Object() {RemoveImContactFromGroup1}, Me.RemoveImContactFromGroupOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the base class's InvokeCompletedEventArgs typed as Object, because the posted
        ''' callback delegate takes a single Object argument.
        ''' </summary>
        Private Sub OnRemoveImContactFromGroupOperationCompleted(ByVal arg As Object)
            ' The event's backing delegate field is Nothing while no handler is attached. Testing
            ' it first avoids the cast and the allocation of event args when nobody is listening.
            If (Not (Me.RemoveImContactFromGroupCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' A failed or cancelled call still raises the event, with Error or Cancelled set.
                ' Handlers must therefore check both before using the results that are passed
                ' through alongside them.
                RaiseEvent RemoveImContactFromGroupCompleted(Me, New RemoveImContactFromGroupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/AddImGroup", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function AddImGroup(<System.Xml.Serialization.XmlElementAttribute("AddImGroup", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal AddImGroup1 As AddImGroupType) _
                    As <System.Xml.Serialization.XmlElementAttribute("AddImGroupResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> AddImGroupResponseMessageType
            ' Same synchronous flow as the other operations. For example, New Object()
            ' {AddImGroup1} has length 1, which matches the one bare parameter the serializer
            ' expects for this method.
            Dim results() As Object = Me.Invoke("AddImGroup", New Object() {AddImGroup1})
            ' Headers marked Out, here ServerVersionInfoValue, are assigned from the response
            ' before Invoke returns. That member therefore reflects the most recent completed call
            ' on this instance.
            Return CType(results(0),AddImGroupResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginAddImGroup(ByVal AddImGroup1 As AddImGroupType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The same request array shape is used here, so the Begin, synchronous and Async
            ' styles all send an identical SOAP body for a given request object.
            Return Me.BeginInvoke("AddImGroup", New Object() {AddImGroup1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndAddImGroup(ByVal asyncResult As System.IAsyncResult) As AddImGroupResponseMessageType
            ' Blocks the calling thread until the operation ends, so calling this from inside the
            ' callback passed to BeginAddImGroup returns without waiting, because the operation is
            ' already complete by then.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),AddImGroupResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub AddImGroupAsync(ByVal AddImGroup1 As AddImGroupType)
            ' Convenience overload; behaviour is otherwise identical to the two-argument form,
            ' including which thread raises the Completed event.
            Me.AddImGroupAsync(AddImGroup1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub AddImGroupAsync(ByVal AddImGroup1 As AddImGroupType, ByVal userState As Object)
            If (Me.AddImGroupOperationCompleted Is Nothing) Then
                ' Each operation has its own cached delegate, so the group operation's completion
                ' never routes to another operation's event.
                Me.AddImGroupOperationCompleted = AddressOf Me.OnAddImGroupOperationCompleted
            End If
            ' Unlike the Begin form, no IAsyncResult is returned. The only ways to learn the
            ' outcome are the Completed event and the userState that comes back in its arguments.
            Me.InvokeAsync("AddImGroup", New Object() {AddImGroup1}, Me.AddImGroupOperationCompleted, userState)
        End Sub
        
        Private Sub OnAddImGroupOperationCompleted(ByVal arg As Object)
            ' Handlers attached after the response arrives but before this callback runs still
            ' receive the event, because the backing field is read only at this point.
            If (Not (Me.AddImGroupCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are copied straight from the base
                ' class's arguments, so the typed args carry exactly what InvokeAsync reported.
                RaiseEvent AddImGroupCompleted(Me, New AddImGroupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/AddDistributionGroupT"& _ 
            "oImList", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function AddDistributionGroupToImList(<System.Xml.Serialization.XmlElementAttribute("AddDistributionGroupToImList", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal AddDistributionGroupToImList1 As AddDistributionGroupToImListType) _
                    As <System.Xml.Serialization.XmlElementAttribute("AddDistributionGroupToImListResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> AddDistributionGroupToImListResponseMessageType
            ' The SOAPAction sent with this request is the attribute's action string after its two
            ' literal pieces are joined. Any change to either piece changes the action the server
            ' receives.
            Dim results() As Object = Me.Invoke("AddDistributionGroupToImList", New Object() {AddDistributionGroupToImList1})
            ' A response whose body element does not match the name declared in the return
            ' attribute fails in deserialization inside Invoke, before this cast is reached.
            Return CType(results(0),AddDistributionGroupToImListResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginAddDistributionGroupToImList(ByVal AddDistributionGroupToImList1 As AddDistributionGroupToImListType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' BeginInvoke uses the same SOAP metadata as the synchronous call, so the string here
            ' must also match the name of the synchronous method.
            Return Me.BeginInvoke("AddDistributionGroupToImList", New Object() {AddDistributionGroupToImList1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndAddDistributionGroupToImList(ByVal asyncResult As System.IAsyncResult) As AddDistributionGroupToImListResponseMessageType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Returns the response message object; whether the operation succeeded on the server
            ' is reported inside that message rather than by an exception, unless a SOAP fault
            ' occurred.
            Return CType(results(0),AddDistributionGroupToImListResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub AddDistributionGroupToImListAsync(ByVal AddDistributionGroupToImList1 As AddDistributionGroupToImListType)
            ' Passes Nothing as userState; several such calls may run concurrently because only
            ' non-Nothing states must be unique.
            Me.AddDistributionGroupToImListAsync(AddDistributionGroupToImList1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub AddDistributionGroupToImListAsync(ByVal AddDistributionGroupToImList1 As AddDistributionGroupToImListType, ByVal userState As Object)
            If (Me.AddDistributionGroupToImListOperationCompleted Is Nothing) Then
                ' The AddressOf target is the private handler just below, which adapts the untyped
                ' callback argument to this operation's typed event.
                Me.AddDistributionGroupToImListOperationCompleted = AddressOf Me.OnAddDistributionGroupToImListOperationCompleted
            End If
            ' The request object is handed over as is; its serialization happens later on the base
            ' class's request path, so callers should leave it unchanged until the event fires.
            Me.InvokeAsync("AddDistributionGroupToImList", New Object() {AddDistributionGroupToImList1}, Me.AddDistributionGroupToImListOperationCompleted, userState)
        End Sub
        
        Private Sub OnAddDistributionGroupToImListOperationCompleted(ByVal arg As Object)
            ' When no handler is attached, the completion is silently dropped, including any error
            ' it carried.
            If (Not (Me.AddDistributionGroupToImListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AddDistributionGroupToImListCompleted(Me, New AddDistributionGroupToImListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetImItemList", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function GetImItemList(<System.Xml.Serialization.XmlElementAttribute("GetImItemList", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetImItemList1 As GetImItemListType) _
                    As <System.Xml.Serialization.XmlElementAttribute("GetImItemListResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetImItemListResponseMessageType
            ' The order of the header attributes on this method has no effect on which headers are
            ' sent; all four named members take part whatever their order.
            Dim results() As Object = Me.Invoke("GetImItemList", New Object() {GetImItemList1})
            Return CType(results(0),GetImItemListResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginGetImItemList(ByVal GetImItemList1 As GetImItemListType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Nothing as the callback is accepted; the caller can then wait on the returned
            ' IAsyncResult and must still call EndGetImItemList to collect the result or the
            ' fault.
            Return Me.BeginInvoke("GetImItemList", New Object() {GetImItemList1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetImItemList(ByVal asyncResult As System.IAsyncResult) As GetImItemListResponseMessageType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The response type is fixed by the return attribute, so the cast succeeds whenever
            ' Invoke produced a non-Nothing result.
            Return CType(results(0),GetImItemListResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetImItemListAsync(ByVal GetImItemList1 As GetImItemListType)
            Me.GetImItemListAsync(GetImItemList1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetImItemListAsync(ByVal GetImItemList1 As GetImItemListType, ByVal userState As Object)
            If (Me.GetImItemListOperationCompleted Is Nothing) Then
                ' The delegate is stored in a field rather than kept as a local, so the same
                ' instance is handed to every InvokeAsync call for this operation.
                Me.GetImItemListOperationCompleted = AddressOf Me.OnGetImItemListOperationCompleted
            End If
            ' Every call uses the same operation name string, which again must match the
            ' synchronous method's name for the base class to find its SOAP attributes.
            Me.InvokeAsync("GetImItemList", New Object() {GetImItemList1}, Me.GetImItemListOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetImItemListOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetImItemListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event is raised with Me as sender, so a handler shared across several proxy
                ' instances can tell which one finished.
                RaiseEvent GetImItemListCompleted(Me, New GetImItemListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetImItems", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function GetImItems(<System.Xml.Serialization.XmlElementAttribute("GetImItems", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetImItems1 As GetImItemsType) _
                    As <System.Xml.Serialization.XmlElementAttribute("GetImItemsResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetImItemsResponseMessageType
            ' Any ExchangeImpersonation or MailboxCulture value left in the class members from an
            ' earlier call is sent again here, because headers are read from shared instance state
            ' at each request.
            Dim results() As Object = Me.Invoke("GetImItems", New Object() {GetImItems1})
            Return CType(results(0),GetImItemsResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginGetImItems(ByVal GetImItems1 As GetImItemsType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The returned IAsyncResult is the only handle to this request; losing it means
            ' EndGetImItems can never be called for it.
            Return Me.BeginInvoke("GetImItems", New Object() {GetImItems1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetImItems(ByVal asyncResult As System.IAsyncResult) As GetImItemsResponseMessageType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Reached only when EndInvoke did not throw, so a faulted call never gets as far as
            ' this cast.
            Return CType(results(0),GetImItemsResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetImItemsAsync(ByVal GetImItems1 As GetImItemsType)
            Me.GetImItemsAsync(GetImItems1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetImItemsAsync(ByVal GetImItems1 As GetImItemsType, ByVal userState As Object)
            If (Me.GetImItemsOperationCompleted Is Nothing) Then
                ' Caching happens per operation and per instance; a new proxy instance builds its
                ' own delegate on its first asynchronous call.
                Me.GetImItemsOperationCompleted = AddressOf Me.OnGetImItemsOperationCompleted
            End If
            ' The single-element argument array is the same shape Invoke receives, so the Async
            ' style serializes exactly what the synchronous call would.
            Me.InvokeAsync("GetImItems", New Object() {GetImItems1}, Me.GetImItemsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetImItemsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetImItemsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' A cancelled call raises this event too, with Cancelled set to True, rather than
                ' being dropped.
                RaiseEvent GetImItemsCompleted(Me, New GetImItemsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/RemoveContactFromImLis"& _ 
            "t", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture")>  _
        Public Function RemoveContactFromImList(<System.Xml.Serialization.XmlElementAttribute("RemoveContactFromImList", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal RemoveContactFromImList1 As RemoveContactFromImListType) _
                    As <System.Xml.Serialization.XmlElementAttribute("RemoveContactFromImListResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> RemoveContactFromImListResponseMessageType
            ' Here the method attribute sits between the header attributes and is not last;
            ' attribute order is immaterial, since the base class reads them by type.
            Dim results() As Object = Me.Invoke("RemoveContactFromImList", New Object() {RemoveContactFromImList1})
            Return CType(results(0),RemoveContactFromImListResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginRemoveContactFromImList(ByVal RemoveContactFromImList1 As RemoveContactFromImListType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the same request without blocking; a fault only appears when
            ' EndRemoveContactFromImList is called.
            Return Me.BeginInvoke("RemoveContactFromImList", New Object() {RemoveContactFromImList1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndRemoveContactFromImList(ByVal asyncResult As System.IAsyncResult) As RemoveContactFromImListResponseMessageType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' One element in, one element out: the bare request wrapper produces a single response
            ' wrapper at index zero.
            Return CType(results(0),RemoveContactFromImListResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub RemoveContactFromImListAsync(ByVal RemoveContactFromImList1 As RemoveContactFromImListType)
            Me.RemoveContactFromImListAsync(RemoveContactFromImList1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub RemoveContactFromImListAsync(ByVal RemoveContactFromImList1 As RemoveContactFromImListType, ByVal userState As Object)
            If (Me.RemoveContactFromImListOperationCompleted Is Nothing) Then
                ' The first asynchronous call on the instance sets the field; every later call
                ' skips the assignment because the check finds it already set.
                Me.RemoveContactFromImListOperationCompleted = AddressOf Me.OnRemoveContactFromImListOperationCompleted
            End If
            ' Completion is reported through the captured context; when the call starts with no
            ' such context, for example on a thread-pool thread, the event is raised on a worker
            ' thread instead.
            Me.InvokeAsync("RemoveContactFromImList", New Object() {RemoveContactFromImList1}, Me.RemoveContactFromImListOperationCompleted, userState)
        End Sub
        
        Private Sub OnRemoveContactFromImListOperationCompleted(ByVal arg As Object)
            If (Not (Me.RemoveContactFromImListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The typed args wrap the raw results array, so handlers get this operation's
                ' response type instead of a generic object array.
                RaiseEvent RemoveContactFromImListCompleted(Me, New RemoveContactFromImListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/RemoveDistributionGroup"& _ 
            "FromImList", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function RemoveDistributionGroupFromImList(<System.Xml.Serialization.XmlElementAttribute("RemoveDistributionGroupFromImList", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal RemoveDistributionGroupFromImList1 As RemoveDistributionGroupFromImListType) _
                    As <System.Xml.Serialization.XmlElementAttribute("RemoveDistributionGroupFromImListResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> RemoveDistributionGroupFromImListResponseMessageType
            ' The long action string is split across two literals in the attribute and joined to
            ' form a single SOAPAction.
            Dim results() As Object = Me.Invoke("RemoveDistributionGroupFromImList", New Object() {RemoveDistributionGroupFromImList1})
            Return CType(results(0),RemoveDistributionGroupFromImListResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginRemoveDistributionGroupFromImList(ByVal RemoveDistributionGroupFromImList1 As RemoveDistributionGroupFromImListType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Shares its metadata with the synchronous method by name, so both must be renamed
            ' together.
            Return Me.BeginInvoke("RemoveDistributionGroupFromImList", New Object() {RemoveDistributionGroupFromImList1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndRemoveDistributionGroupFromImList(ByVal asyncResult As System.IAsyncResult) As RemoveDistributionGroupFromImListResponseMessageType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The ServerVersionInfoValue member is also refreshed when EndInvoke completes, as it
            ' is on the synchronous path.
            Return CType(results(0),RemoveDistributionGroupFromImListResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub RemoveDistributionGroupFromImListAsync(ByVal RemoveDistributionGroupFromImList1 As RemoveDistributionGroupFromImListType)
            Me.RemoveDistributionGroupFromImListAsync(RemoveDistributionGroupFromImList1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub RemoveDistributionGroupFromImListAsync(ByVal RemoveDistributionGroupFromImList1 As RemoveDistributionGroupFromImListType, ByVal userState As Object)
            If (Me.RemoveDistributionGroupFromImListOperationCompleted Is Nothing) Then
                ' Binding to the private handler keeps the base class's completion data out of the
                ' public surface; only the typed event is exposed.
                Me.RemoveDistributionGroupFromImListOperationCompleted = AddressOf Me.OnRemoveDistributionGroupFromImListOperationCompleted
            End If
            ' A duplicate non-Nothing userState among pending calls makes this call fail before
            ' any request is sent.
            Me.InvokeAsync("RemoveDistributionGroupFromImList", New Object() {RemoveDistributionGroupFromImList1}, Me.RemoveDistributionGroupFromImListOperationCompleted, userState)
        End Sub
        
        Private Sub OnRemoveDistributionGroupFromImListOperationCompleted(ByVal arg As Object)
            If (Not (Me.RemoveDistributionGroupFromImListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error is passed through unchanged, so the exception a handler sees is the one
                ' the base class caught during the request.
                RaiseEvent RemoveDistributionGroupFromImListCompleted(Me, New RemoveDistributionGroupFromImListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/RemoveImGroup", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function RemoveImGroup(<System.Xml.Serialization.XmlElementAttribute("RemoveImGroup", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal RemoveImGroup1 As RemoveImGroupType) _
                    As <System.Xml.Serialization.XmlElementAttribute("RemoveImGroupResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> RemoveImGroupResponseMessageType
            ' Removing a group uses the same four headers as the other operations, so an
            ' impersonation value set for one call also applies to this one.
            Dim results() As Object = Me.Invoke("RemoveImGroup", New Object() {RemoveImGroup1})
            Return CType(results(0),RemoveImGroupResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginRemoveImGroup(ByVal RemoveImGroup1 As RemoveImGroupType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Works alongside other Begin calls on the same instance; each returns its own
            ' IAsyncResult to pass to the matching End method.
            Return Me.BeginInvoke("RemoveImGroup", New Object() {RemoveImGroup1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndRemoveImGroup(ByVal asyncResult As System.IAsyncResult) As RemoveImGroupResponseMessageType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The return value reflects only the server's response message; consult its contents
            ' for the per-request outcome.
            Return CType(results(0),RemoveImGroupResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub RemoveImGroupAsync(ByVal RemoveImGroup1 As RemoveImGroupType)
            Me.RemoveImGroupAsync(RemoveImGroup1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub RemoveImGroupAsync(ByVal RemoveImGroup1 As RemoveImGroupType, ByVal userState As Object)
            If (Me.RemoveImGroupOperationCompleted Is Nothing) Then
                ' A lazily filled field like its siblings, so the first RemoveImGroupAsync call
                ' pays the small cost of creating the delegate.
                Me.RemoveImGroupOperationCompleted = AddressOf Me.OnRemoveImGroupOperationCompleted
            End If
            ' Returns at once; the outcome arrives only through RemoveImGroupCompleted, and any
            ' exception is delivered in the event's Error rather than thrown here.
            Me.InvokeAsync("RemoveImGroup", New Object() {RemoveImGroup1}, Me.RemoveImGroupOperationCompleted, userState)
        End Sub
        
        Private Sub OnRemoveImGroupOperationCompleted(ByVal arg As Object)
            ' Skipping the raise when the backing field is Nothing also skips the cast, so no work
            ' is done for unobserved completions.
            If (Not (Me.RemoveImGroupCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' This is the last step of the asynchronous path: InvokeAsync, then the cached
                ' callback, then this typed event.
                RaiseEvent RemoveImGroupCompleted(Me, New RemoveImGroupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
    End Class
    
End Namespace
