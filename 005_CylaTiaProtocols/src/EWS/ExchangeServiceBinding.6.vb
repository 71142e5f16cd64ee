' Client proxy calls for the EWS SOAP operations in this file, built on SoapHttpClientProtocol.
' Each operation's synchronous method passes its operation name and a one-element argument array
' to Invoke and casts element 0 of the result. The Begin/End pair splits the same call across
' BeginInvoke and EndInvoke. The event-style Async overloads lazily store a completion delegate,
' hand it to InvokeAsync, and a private handler turns the base class's InvokeCompletedEventArgs
' into a typed event. Header members named in the SoapHeader attributes live on the instance, so
' values set there go with every call that lists them.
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
        Public Overloads Function BeginGetStreamingEvents(ByVal GetStreamingEvents1 As GetStreamingEventsType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' BeginInvoke sends the GetStreamingEvents request without blocking and returns at
            ' once. The IAsyncResult it returns must later be passed to EndGetStreamingEvents. The
            ' callback runs when the call finishes, and asyncState comes back unchanged in
            ' IAsyncResult.AsyncState.
            Return Me.BeginInvoke("GetStreamingEvents", New Object() {GetStreamingEvents1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Overloads Function EndGetStreamingEvents(ByVal asyncResult As System.IAsyncResult) As GetStreamingEventsResponseType
            ' EndInvoke waits for the call if it is still running. A transport error or SOAP fault
            ' from the request is thrown here, not from BeginGetStreamingEvents.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' With Bare parameter style the response body is a single element, so the deserialized
            ' response sits at index 0. CType yields Nothing if that element is Nothing and throws
            ' InvalidCastException if it holds another type.
            Return CType(results(0),GetStreamingEventsResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetStreamingEventsAsync(ByVal GetStreamingEvents1 As GetStreamingEventsType)
            ' Forwards to the two-argument overload with Nothing as userState, so the completion
            ' event arguments will carry Nothing in UserState.
            Me.GetStreamingEventsAsync(GetStreamingEvents1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetStreamingEventsAsync(ByVal GetStreamingEvents1 As GetStreamingEventsType, ByVal userState As Object)
            ' The completion delegate is created only on the first event-style call for this
            ' operation and is reused by every later call on the same instance.
            If (Me.GetStreamingEventsOperationCompleted Is Nothing) Then
                Me.GetStreamingEventsOperationCompleted = AddressOf Me.OnGetStreamingEventsOperationCompleted
            End If
            ' InvokeAsync returns immediately. When the call ends, the base class posts the stored
            ' delegate through the AsyncOperation made for this call, so the handler runs on the
            ' synchronization context that was current when InvokeAsync was called.
            Me.InvokeAsync("GetStreamingEvents", New Object() {GetStreamingEvents1}, Me.GetStreamingEventsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' arg is typed Object to fit the SendOrPostCallback shape. In this code the delegate is
        ''' handed only to InvokeAsync, which passes an InvokeCompletedEventArgs, so the cast below
        ''' relies on that.
        ''' </summary>
        Private Sub OnGetStreamingEventsOperationCompleted(ByVal arg As Object)
            ' GetStreamingEventsCompletedEvent is the hidden backing field VB creates for the
            ' GetStreamingEventsCompleted event. When nobody has subscribed, the outcome is
            ' dropped, including any error.
            If (Not (Me.GetStreamingEventsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are copied into the typed arguments as
                ' received. A failed call reports its exception through Error instead of throwing
                ' from GetStreamingEventsAsync.
                RaiseEvent GetStreamingEventsCompleted(Me, New GetStreamingEventsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue",Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/SyncFolderHierarchy", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation")>  _
        Public Function SyncFolderHierarchy(<System.Xml.Serialization.XmlElementAttribute("SyncFolderHierarchy", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal SyncFolderHierarchy1 As SyncFolderHierarchyType) As <System.Xml.Serialization.XmlElementAttribute("SyncFolderHierarchyResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> SyncFolderHierarchyResponseType
            ' Invoke serializes SyncFolderHierarchy1 as the SyncFolderHierarchy body element and
            ' sends this instance's ExchangeImpersonation, RequestServerVersionValue and
            ' MailboxCulture members as request headers. It then blocks until the reply and stores
            ' the reply's header in ServerVersionInfoValue, which is Out only. Faults are thrown
            ' from this call.
            Dim results() As Object = Me.Invoke("SyncFolderHierarchy", New Object() {SyncFolderHierarchy1})
            ' Index 0 holds the deserialized SyncFolderHierarchyResponse element. CType gives
            ' Nothing for a missing element and throws InvalidCastException on a type mismatch.
            Return CType(results(0),SyncFolderHierarchyResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Function BeginSyncFolderHierarchy(ByVal SyncFolderHierarchy1 As SyncFolderHierarchyType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the same SyncFolderHierarchy call as the synchronous method, with the same
            ' header members, without blocking. The returned IAsyncResult is what
            ' EndSyncFolderHierarchy needs.
            Return Me.BeginInvoke("SyncFolderHierarchy", New Object() {SyncFolderHierarchy1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Overloads Function EndSyncFolderHierarchy(ByVal asyncResult As System.IAsyncResult) As SyncFolderHierarchyResponseType
            ' Waits for the call from BeginSyncFolderHierarchy if it has not finished. Any fault
            ' raised by that request surfaces here.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The single response element is cast the same way as in SyncFolderHierarchy, so a
            ' Nothing element comes back as Nothing.
            Return CType(results(0),SyncFolderHierarchyResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SyncFolderHierarchyAsync(ByVal SyncFolderHierarchy1 As SyncFolderHierarchyType)
            ' Without a caller token, the completion event's UserState is Nothing, so handlers
            ' cannot use it to tell overlapping SyncFolderHierarchy calls apart.
            Me.SyncFolderHierarchyAsync(SyncFolderHierarchy1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SyncFolderHierarchyAsync(ByVal SyncFolderHierarchy1 As SyncFolderHierarchyType, ByVal userState As Object)
            ' The delegate field is filled once per instance. Later calls reuse it instead of
            ' creating a new delegate each time.
            If (Me.SyncFolderHierarchyOperationCompleted Is Nothing) Then
                Me.SyncFolderHierarchyOperationCompleted = AddressOf Me.OnSyncFolderHierarchyOperationCompleted
            End If
            ' The header members are read when the request is built, so changing them after this
            ' returns does not affect this request. The result arrives only through
            ' SyncFolderHierarchyCompleted.
            Me.InvokeAsync("SyncFolderHierarchy", New Object() {SyncFolderHierarchy1}, Me.SyncFolderHierarchyOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs once per finished SyncFolderHierarchyAsync call, on the context captured when that
        ''' call started.
        ''' </summary>
        Private Sub OnSyncFolderHierarchyOperationCompleted(ByVal arg As Object)
            ' Skips building event arguments when the SyncFolderHierarchyCompleted event has no
            ' handlers.
            If (Not (Me.SyncFolderHierarchyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base class's results array, error, cancel flag and user state in
                ' SyncFolderHierarchyCompletedEventArgs and raises the event with this proxy as
                ' sender.
                RaiseEvent SyncFolderHierarchyCompleted(Me, New SyncFolderHierarchyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue",Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/SyncFolderItems", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture")>  _
        Public Function SyncFolderItems(<System.Xml.Serialization.XmlElementAttribute("SyncFolderItems", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal SyncFolderItems1 As SyncFolderItemsType) As <System.Xml.Serialization.XmlElementAttribute("SyncFolderItemsResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> SyncFolderItemsResponseType
            ' Sends SyncFolderItems1 as the SyncFolderItems body element. ExchangeImpersonation,
            ' RequestServerVersionValue and MailboxCulture go out as headers.
            ' ServerVersionInfoValue is overwritten from the reply, so overlapping calls on one
            ' instance each write to that one member.
            Dim results() As Object = Me.Invoke("SyncFolderItems", New Object() {SyncFolderItems1})
            ' Returns the SyncFolderItemsResponse element from index 0. A Nothing element yields
            ' Nothing, and a different type throws InvalidCastException.
            Return CType(results(0),SyncFolderItemsResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Function BeginSyncFolderItems(ByVal SyncFolderItems1 As SyncFolderItemsType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Non-blocking form of SyncFolderItems. Callback and asyncState pass straight through
            ' to BeginInvoke.
            Return Me.BeginInvoke("SyncFolderItems", New Object() {SyncFolderItems1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Overloads Function EndSyncFolderItems(ByVal asyncResult As System.IAsyncResult) As SyncFolderItemsResponseType
            ' Must receive the IAsyncResult from BeginSyncFolderItems on this instance. EndInvoke
            ' blocks until completion and rethrows the call's failure.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Same index 0 cast as the synchronous method.
            Return CType(results(0),SyncFolderItemsResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SyncFolderItemsAsync(ByVal SyncFolderItems1 As SyncFolderItemsType)
            ' Forwards with Nothing as userState, so SyncFolderItemsCompleted sees Nothing in
            ' UserState.
            Me.SyncFolderItemsAsync(SyncFolderItems1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SyncFolderItemsAsync(ByVal SyncFolderItems1 As SyncFolderItemsType, ByVal userState As Object)
            ' Creates the completion delegate on first use only, so it is allocated at most once
            ' per instance.
            If (Me.SyncFolderItemsOperationCompleted Is Nothing) Then
                Me.SyncFolderItemsOperationCompleted = AddressOf Me.OnSyncFolderItemsOperationCompleted
            End If
            ' Queues the SyncFolderItems call and returns. The outcome is delivered only through
            ' OnSyncFolderItemsOperationCompleted.
            Me.InvokeAsync("SyncFolderItems", New Object() {SyncFolderItems1}, Me.SyncFolderItemsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Called by the base class after an event-style SyncFolderItems call ends, successfully or
        ''' not.
        ''' </summary>
        Private Sub OnSyncFolderItemsOperationCompleted(ByVal arg As Object)
            ' Without a subscriber to SyncFolderItemsCompleted, the results array is discarded
            ' here.
            If (Not (Me.SyncFolderItemsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises SyncFolderItemsCompleted with the four fields taken unchanged from the
                ' base class arguments.
                RaiseEvent SyncFolderItemsCompleted(Me, New SyncFolderItemsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/CreateManagedFolder", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue",Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue")>  _
        Public Function CreateManagedFolder(<System.Xml.Serialization.XmlElementAttribute("CreateManagedFolder", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal CreateManagedFolder1 As CreateManagedFolderRequestType) As <System.Xml.Serialization.XmlElementAttribute("CreateManagedFolderResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> CreateManagedFolderResponseType
            ' Sends CreateManagedFolder1 as the CreateManagedFolder body element. It uses the same
            ' three request headers as the sync operations and reads ServerVersionInfoValue back
            ' from the reply. The order of the SoapHeader attributes above differs from the other
            ' methods, but only the member names and directions matter.
            Dim results() As Object = Me.Invoke("CreateManagedFolder", New Object() {CreateManagedFolder1})
            ' The CreateManagedFolderResponse element at index 0 is cast to its typed response.
            Return CType(results(0),CreateManagedFolderResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Function BeginCreateManagedFolder(ByVal CreateManagedFolder1 As CreateManagedFolderRequestType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts CreateManagedFolder asynchronously. Pair it with EndCreateManagedFolder using
            ' the returned IAsyncResult.
            Return Me.BeginInvoke("CreateManagedFolder", New Object() {CreateManagedFolder1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Overloads Function EndCreateManagedFolder(ByVal asyncResult As System.IAsyncResult) As CreateManagedFolderResponseType
            ' Blocks until the call started by BeginCreateManagedFolder ends, throwing its fault
            ' or transport error if there was one.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Casts index 0 just as CreateManagedFolder does.
            Return CType(results(0),CreateManagedFolderResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CreateManagedFolderAsync(ByVal CreateManagedFolder1 As CreateManagedFolderRequestType)
            ' Forwards to the full overload with no user state.
            Me.CreateManagedFolderAsync(CreateManagedFolder1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CreateManagedFolderAsync(ByVal CreateManagedFolder1 As CreateManagedFolderRequestType, ByVal userState As Object)
            ' Lazily stores the handler delegate the first time, then reuses it for later calls.
            If (Me.CreateManagedFolderOperationCompleted Is Nothing) Then
                Me.CreateManagedFolderOperationCompleted = AddressOf Me.OnCreateManagedFolderOperationCompleted
            End If
            ' InvokeAsync serializes the request now and raises the completion later through the
            ' stored delegate.
            Me.InvokeAsync("CreateManagedFolder", New Object() {CreateManagedFolder1}, Me.CreateManagedFolderOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Converts the base class's completion arguments for CreateManagedFolder into the typed
        ''' event.
        ''' </summary>
        Private Sub OnCreateManagedFolderOperationCompleted(ByVal arg As Object)
            ' Does nothing when the CreateManagedFolderCompleted event has no handlers.
            If (Not (Me.CreateManagedFolderCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The new event arguments carry the raw results array, so the typed response is
                ' taken from it, not from a return value.
                RaiseEvent CreateManagedFolderCompleted(Me, New CreateManagedFolderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue",Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("DateTimePrecision"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("TimeZoneContext"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetItem", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function GetItem(<System.Xml.Serialization.XmlElementAttribute("GetItem", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetItem1 As GetItemType) As <System.Xml.Serialization.XmlElementAttribute("GetItemResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetItemResponseType
            ' GetItem sends seven header members from this instance. Six go out with the request:
            ' MailboxCulture, ExchangeImpersonation, RequestServerVersionValue, DateTimePrecision,
            ' ManagementRole and TimeZoneContext. ServerVersionInfoValue is filled from the reply.
            ' So a DateTimePrecision or TimeZoneContext set for GetItem also applies to later
            ' GetItem calls on this instance until it is changed.
            Dim results() As Object = Me.Invoke("GetItem", New Object() {GetItem1})
            ' Index 0 holds the GetItemResponse element. A type mismatch throws
            ' InvalidCastException.
            Return CType(results(0),GetItemResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Function BeginGetItem(ByVal GetItem1 As GetItemType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Asynchronous start of GetItem with the same seven header bindings as the synchronous
            ' method.
            Return Me.BeginInvoke("GetItem", New Object() {GetItem1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Overloads Function EndGetItem(ByVal asyncResult As System.IAsyncResult) As GetItemResponseType
            ' Ends a GetItem begun on this instance. Errors from the request are raised here.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Same cast of index 0 as GetItem.
            Return CType(results(0),GetItemResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetItemAsync(ByVal GetItem1 As GetItemType)
            ' Forwards to the userState overload with Nothing.
            Me.GetItemAsync(GetItem1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetItemAsync(ByVal GetItem1 As GetItemType, ByVal userState As Object)
            ' The GetItem completion delegate is created once and then kept in its field.
            If (Me.GetItemOperationCompleted Is Nothing) Then
                Me.GetItemOperationCompleted = AddressOf Me.OnGetItemOperationCompleted
            End If
            ' Starts GetItem. The response reaches the caller only via the GetItemCompleted event.
            Me.InvokeAsync("GetItem", New Object() {GetItem1}, Me.GetItemOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when an event-style GetItem call completes, on the context captured by InvokeAsync.
        ''' </summary>
        Private Sub OnGetItemOperationCompleted(ByVal arg As Object)
            ' Ignores completion when no handler is attached to GetItemCompleted.
            If (Not (Me.GetItemCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Builds GetItemCompletedEventArgs from the base class values and raises the
                ' event.
                RaiseEvent GetItemCompleted(Me, New GetItemCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/CreateItem", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("TimeZoneContext"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue",Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function CreateItem(<System.Xml.Serialization.XmlElementAttribute("CreateItem", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal CreateItem1 As CreateItemType) As <System.Xml.Serialization.XmlElementAttribute("CreateItemResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> CreateItemResponseType
            ' CreateItem sends RequestServerVersionValue, ExchangeImpersonation, MailboxCulture
            ' and TimeZoneContext as request headers and reads ServerVersionInfoValue back. Unlike
            ' GetItem, it does not send DateTimePrecision or ManagementRole even if they are set.
            Dim results() As Object = Me.Invoke("CreateItem", New Object() {CreateItem1})
            ' Casts the CreateItemResponse element at index 0. Nothing passes through as Nothing.
            Return CType(results(0),CreateItemResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Function BeginCreateItem(ByVal CreateItem1 As CreateItemType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Non-blocking CreateItem. The returned IAsyncResult must go to EndCreateItem.
            Return Me.BeginInvoke("CreateItem", New Object() {CreateItem1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Overloads Function EndCreateItem(ByVal asyncResult As System.IAsyncResult) As CreateItemResponseType
            ' Completes the CreateItem call, blocking if needed and rethrowing its failure.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Same index 0 cast as CreateItem.
            Return CType(results(0),CreateItemResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CreateItemAsync(ByVal CreateItem1 As CreateItemType)
            ' Calls the full overload with Nothing as userState.
            Me.CreateItemAsync(CreateItem1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CreateItemAsync(ByVal CreateItem1 As CreateItemType, ByVal userState As Object)
            ' First-use creation of the CreateItem completion delegate.
            If (Me.CreateItemOperationCompleted Is Nothing) Then
                Me.CreateItemOperationCompleted = AddressOf Me.OnCreateItemOperationCompleted
            End If
            ' Queues CreateItem. Header member values are read when the request is built.
            Me.InvokeAsync("CreateItem", New Object() {CreateItem1}, Me.CreateItemOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the base class's completion arguments for CreateItem.
        ''' </summary>
        Private Sub OnCreateItemOperationCompleted(ByVal arg As Object)
            ' No handlers on CreateItemCompleted means the outcome is dropped.
            If (Not (Me.CreateItemCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises CreateItemCompleted with the results, error, cancel flag and user state
                ' unchanged.
                RaiseEvent CreateItemCompleted(Me, New CreateItemCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/DeleteItem", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue",Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function DeleteItem(<System.Xml.Serialization.XmlElementAttribute("DeleteItem", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal DeleteItem1 As DeleteItemType) As <System.Xml.Serialization.XmlElementAttribute("DeleteItemResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> DeleteItemResponseType
            ' DeleteItem sends only MailboxCulture, RequestServerVersionValue and
            ' ExchangeImpersonation, with ServerVersionInfoValue coming back from the reply.
            ' TimeZoneContext has no effect on this call.
            Dim results() As Object = Me.Invoke("DeleteItem", New Object() {DeleteItem1})
            ' Casts the DeleteItemResponse element from index 0.
            Return CType(results(0),DeleteItemResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Function BeginDeleteItem(ByVal DeleteItem1 As DeleteItemType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts DeleteItem asynchronously, passing callback and asyncState through to
            ' BeginInvoke.
            Return Me.BeginInvoke("DeleteItem", New Object() {DeleteItem1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Overloads Function EndDeleteItem(ByVal asyncResult As System.IAsyncResult) As DeleteItemResponseType
            ' Ends the DeleteItem call, blocking and rethrowing as EndInvoke does.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Same cast as DeleteItem.
            Return CType(results(0),DeleteItemResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub DeleteItemAsync(ByVal DeleteItem1 As DeleteItemType)
            ' Forwards with no user state.
            Me.DeleteItemAsync(DeleteItem1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub DeleteItemAsync(ByVal DeleteItem1 As DeleteItemType, ByVal userState As Object)
            ' Creates the DeleteItem completion delegate only if the field is still Nothing.
            If (Me.DeleteItemOperationCompleted Is Nothing) Then
                Me.DeleteItemOperationCompleted = AddressOf Me.OnDeleteItemOperationCompleted
            End If
            ' Starts DeleteItem and returns before the server replies.
            Me.InvokeAsync("DeleteItem", New Object() {DeleteItem1}, Me.DeleteItemOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Handles completion of an event-style DeleteItem call.
        ''' </summary>
        Private Sub OnDeleteItemOperationCompleted(ByVal arg As Object)
            ' Skips raising DeleteItemCompleted when it has no handlers.
            If (Not (Me.DeleteItemCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises DeleteItemCompleted with the base class values wrapped in the typed
                ' arguments.
                RaiseEvent DeleteItemCompleted(Me, New DeleteItemCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/UpdateItem", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("TimeZoneContext"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue",Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function UpdateItem(<System.Xml.Serialization.XmlElementAttribute("UpdateItem", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal UpdateItem1 As UpdateItemType) As <System.Xml.Serialization.XmlElementAttribute("UpdateItemResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> UpdateItemResponseType
            ' UpdateItem sends MailboxCulture, RequestServerVersionValue, ExchangeImpersonation
            ' and TimeZoneContext as request headers, the same request set as CreateItem, and
            ' receives ServerVersionInfoValue.
            Dim results() As Object = Me.Invoke("UpdateItem", New Object() {UpdateItem1})
            ' Casts the UpdateItemResponse element at index 0.
            Return CType(results(0),UpdateItemResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Function BeginUpdateItem(ByVal UpdateItem1 As UpdateItemType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Asynchronous start of UpdateItem. The IAsyncResult must go to EndUpdateItem.
            Return Me.BeginInvoke("UpdateItem", New Object() {UpdateItem1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Overloads Function EndUpdateItem(ByVal asyncResult As System.IAsyncResult) As UpdateItemResponseType
            ' Blocks until UpdateItem finishes and rethrows any fault from the call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Same cast as UpdateItem.
            Return CType(results(0),UpdateItemResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UpdateItemAsync(ByVal UpdateItem1 As UpdateItemType)
            ' Forwards to the userState overload with Nothing.
            Me.UpdateItemAsync(UpdateItem1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UpdateItemAsync(ByVal UpdateItem1 As UpdateItemType, ByVal userState As Object)
            ' The UpdateItem completion delegate is stored the first time and reused afterwards.
            If (Me.UpdateItemOperationCompleted Is Nothing) Then
                Me.UpdateItemOperationCompleted = AddressOf Me.OnUpdateItemOperationCompleted
            End If
            ' Queues UpdateItem. Completion arrives through OnUpdateItemOperationCompleted.
            Me.InvokeAsync("UpdateItem", New Object() {UpdateItem1}, Me.UpdateItemOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives completion of an event-style UpdateItem call.
        ''' </summary>
        Private Sub OnUpdateItemOperationCompleted(ByVal arg As Object)
            ' Nothing is raised when UpdateItemCompleted has no subscribers.
            If (Not (Me.UpdateItemCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises UpdateItemCompleted with the four values from the base class arguments.
                RaiseEvent UpdateItemCompleted(Me, New UpdateItemCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue",Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("TimeZoneContext"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/UpdateItemInRecoverableI" & _
            "tems", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation")>  _
        Public Function UpdateItemInRecoverableItems(<System.Xml.Serialization.XmlElementAttribute("UpdateItemInRecoverableItems", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal UpdateItemInRecoverableItems1 As UpdateItemInRecoverableItemsType) As <System.Xml.Serialization.XmlElementAttribute("UpdateItemInRecoverableItemsResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> UpdateItemInRecoverableItemsResponseType
            ' The action string in the attribute above is two literals joined with &, so it forms
            ' one unbroken action name. This call sends MailboxCulture, ManagementRole,
            ' TimeZoneContext, RequestServerVersionValue and ExchangeImpersonation, and reads
            ' ServerVersionInfoValue back from the reply.
            Dim results() As Object = Me.Invoke("UpdateItemInRecoverableItems", New Object() {UpdateItemInRecoverableItems1})
            ' Casts the UpdateItemInRecoverableItemsResponse element at index 0.
            Return CType(results(0),UpdateItemInRecoverableItemsResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Function BeginUpdateItemInRecoverableItems(ByVal UpdateItemInRecoverableItems1 As UpdateItemInRecoverableItemsType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts UpdateItemInRecoverableItems without blocking. The returned IAsyncResult is
            ' needed by the End method.
            Return Me.BeginInvoke("UpdateItemInRecoverableItems", New Object() {UpdateItemInRecoverableItems1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Overloads Function EndUpdateItemInRecoverableItems(ByVal asyncResult As System.IAsyncResult) As UpdateItemInRecoverableItemsResponseType
            ' Waits for the call from BeginUpdateItemInRecoverableItems and rethrows its failure.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Same index 0 cast as the synchronous method.
            Return CType(results(0),UpdateItemInRecoverableItemsResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UpdateItemInRecoverableItemsAsync(ByVal UpdateItemInRecoverableItems1 As UpdateItemInRecoverableItemsType)
            ' Forwards with Nothing as userState.
            Me.UpdateItemInRecoverableItemsAsync(UpdateItemInRecoverableItems1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UpdateItemInRecoverableItemsAsync(ByVal UpdateItemInRecoverableItems1 As UpdateItemInRecoverableItemsType, ByVal userState As Object)
            ' Fills the completion delegate field on first use with
            ' OnUpdateItemInRecoverableItemsOperationCompleted.
            If (Me.UpdateItemInRecoverableItemsOperationCompleted Is Nothing) Then
                Me.UpdateItemInRecoverableItemsOperationCompleted = AddressOf Me.OnUpdateItemInRecoverableItemsOperationCompleted
            End If
            ' Queues the call. The stored delegate is invoked with the base class completion
            ' arguments when it ends.
            Me.InvokeAsync("UpdateItemInRecoverableItems", New Object() {UpdateItemInRecoverableItems1}, Me.UpdateItemInRecoverableItemsOperationCompleted, userState)
        End Sub
        
    End Class
    
End Namespace
