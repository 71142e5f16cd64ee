' Client-side proxy methods that send Exchange Web Services SOAP requests to send, move, copy and
' archive items, create, delete and fetch attachments, obtain client access tokens and read
' delegates. Each operation offers three calling styles built on the inherited
' SoapHttpClientProtocol: a blocking call through Invoke, a Begin/End pair through BeginInvoke and
' EndInvoke, and event-based Async overloads through InvokeAsync. In the event-based style, the
' Async method lazily stores a callback delegate in a per-operation field. The library calls that
' delegate when the reply arrives, and the matching private completion method raises the public
' Completed event with a typed argument object. The operation name string passed to the library
' must match the public method that carries the SoapDocumentMethod attribute, because the library
' finds that method's serialization metadata by name.
Option Strict On
Option Explicit On


Namespace EWS
    
    Partial Public Class ExchangeServiceBinding
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        '''<remarks/>
        Private Sub OnUpdateItemInRecoverableItemsOperationCompleted(ByVal arg As Object)
            ' Runs when the library reports that an event-based call has finished. Testing the
            ' hidden event backing field for Nothing skips all work when no handler has
            ' subscribed, so an unwatched call ends silently and any error it carried is not
            ' surfaced.
            If (Not (Me.UpdateItemInRecoverableItemsCompletedEvent) Is Nothing) Then
                ' The library hands this callback an InvokeCompletedEventArgs typed as Object, so
                ' an explicit narrowing CType is required under Option Strict.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are passed through unchanged, so a
                ' handler gets back the same user state it supplied when starting the call and can
                ' check Error and Cancelled before reading the reply.
                RaiseEvent UpdateItemInRecoverableItemsCompleted(Me, New UpdateItemInRecoverableItemsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/SendItem", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture")>  _
        Public Function SendItem(<System.Xml.Serialization.XmlElementAttribute("SendItem", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal SendItem1 As SendItemType) As <System.Xml.Serialization.XmlElementAttribute("SendItemResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> SendItemResponseType
            ' Invoke serializes SendItem1 as the SendItem body element together with the header
            ' members named above, posts it to the service URL and blocks until the reply arrives.
            ' A SOAP fault surfaces as an exception rather than as a return value.
            Dim results() As Object = Me.Invoke("SendItem", New Object() {SendItem1})
            ' With the bare parameter style the response body carries a single element, so the
            ' deserialized reply sits at index 0 of the results array. CType only narrows it to
            ' the declared response type.
            Return CType(results(0),SendItemResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginSendItem(ByVal SendItem1 As SendItemType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the same SendItem request without blocking. The returned IAsyncResult must
            ' later be given to EndSendItem, and callback, when not Nothing, runs once the reply
            ' is in.
            Return Me.BeginInvoke("SendItem", New Object() {SendItem1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndSendItem(ByVal asyncResult As System.IAsyncResult) As SendItemResponseType
            ' EndInvoke waits for the call begun by BeginSendItem if it is still running, and
            ' rethrows any fault or transport error that call produced.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Unpacks the reply the same way as the blocking SendItem, from the single-element
            ' results array.
            Return CType(results(0),SendItemResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SendItemAsync(ByVal SendItem1 As SendItemType)
            ' Passes Nothing as user state. For example, SendItemAsync(request) becomes
            ' SendItemAsync(request, Nothing), so the SendItemCompleted handler sees UserState =
            ' Nothing and this call cannot be singled out later for CancelAsync.
            Me.SendItemAsync(SendItem1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SendItemAsync(ByVal SendItem1 As SendItemType, ByVal userState As Object)
            ' The callback delegate is created on first use and then reused, so repeated
            ' SendItemAsync calls share one delegate bound to this proxy instance.
            If (Me.SendItemOperationCompleted Is Nothing) Then
                Me.SendItemOperationCompleted = AddressOf Me.OnSendItemOperationCompleted
            End If
            ' InvokeAsync returns at once. It captures the current synchronization context, so the
            ' completion delegate, and therefore the SendItemCompleted handlers, run on that
            ' context, such as a UI caller's thread. A non-Nothing userState is also the key
            ' CancelAsync uses to cancel this particular call.
            Me.InvokeAsync("SendItem", New Object() {SendItem1}, Me.SendItemOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Bridges the library's untyped completion callback to the typed SendItemCompleted event.
        ''' </summary>
        Private Sub OnSendItemOperationCompleted(ByVal arg As Object)
            If (Not (Me.SendItemCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wrapping the raw Results array in SendItemCompletedEventArgs lets handlers read
                ' the reply through that class instead of indexing an Object array themselves.
                RaiseEvent SendItemCompleted(Me, New SendItemCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/MoveItem", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function MoveItem(<System.Xml.Serialization.XmlElementAttribute("MoveItem", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal MoveItem1 As MoveItemType) As <System.Xml.Serialization.XmlElementAttribute("MoveItemResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> MoveItemResponseType
            ' MoveItem1 goes out as the MoveItem element of the messages namespace, with the
            ' impersonation, mailbox culture and requested server version header members attached.
            ' After the reply, ServerVersionInfoValue holds the version header the server
            ' returned, because that header is marked Out.
            Dim results() As Object = Me.Invoke("MoveItem", New Object() {MoveItem1})
            ' Index 0 is the only entry for this bare-style operation; it is cast to
            ' MoveItemResponseType.
            Return CType(results(0),MoveItemResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginMoveItem(ByVal MoveItem1 As MoveItemType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' asyncState is not read here. It comes back unchanged as the AsyncState of the
            ' returned IAsyncResult, where the caller's callback can pick it up.
            Return Me.BeginInvoke("MoveItem", New Object() {MoveItem1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndMoveItem(ByVal asyncResult As System.IAsyncResult) As MoveItemResponseType
            ' Blocks until the move completes. Calling it from inside the BeginMoveItem callback
            ' returns without waiting, because the reply is already in by then.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),MoveItemResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub MoveItemAsync(ByVal MoveItem1 As MoveItemType)
            ' Forwards to the two-argument overload with no user state, so completion cannot be
            ' matched to a particular call by state.
            Me.MoveItemAsync(MoveItem1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub MoveItemAsync(ByVal MoveItem1 As MoveItemType, ByVal userState As Object)
            ' Lazy setup of the callback field. It runs only on the first MoveItemAsync call made
            ' on this proxy instance.
            If (Me.MoveItemOperationCompleted Is Nothing) Then
                Me.MoveItemOperationCompleted = AddressOf Me.OnMoveItemOperationCompleted
            End If
            ' Returns immediately. The outcome, including any exception, reaches the caller only
            ' through the MoveItemCompleted event, never as a thrown exception here.
            Me.InvokeAsync("MoveItem", New Object() {MoveItem1}, Me.MoveItemOperationCompleted, userState)
        End Sub
        
        Private Sub OnMoveItemOperationCompleted(ByVal arg As Object)
            ' Without subscribers the completed reply is discarded. A caller that needs the result
            ' must attach a handler before calling MoveItemAsync.
            If (Not (Me.MoveItemCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The sender passed to handlers is this proxy, so one handler shared by several
                ' proxies can tell them apart.
                RaiseEvent MoveItemCompleted(Me, New MoveItemCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/CopyItem", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture")>  _
        Public Function CopyItem(<System.Xml.Serialization.XmlElementAttribute("CopyItem", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal CopyItem1 As CopyItemType) As <System.Xml.Serialization.XmlElementAttribute("CopyItemResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> CopyItemResponseType
            ' CopyItem sends the same four request headers as SendItem and MoveItem:
            ' impersonation, mailbox culture, requested server version, and the outgoing server
            ' version info read from the reply.
            Dim results() As Object = Me.Invoke("CopyItem", New Object() {CopyItem1})
            ' Casts the single deserialized reply element to CopyItemResponseType.
            Return CType(results(0),CopyItemResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginCopyItem(ByVal CopyItem1 As CopyItemType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Pairs with EndCopyItem. Each IAsyncResult from here should be ended exactly once to
            ' collect the reply or its error.
            Return Me.BeginInvoke("CopyItem", New Object() {CopyItem1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndCopyItem(ByVal asyncResult As System.IAsyncResult) As CopyItemResponseType
            ' Any failure from the background copy request is thrown here, not in BeginCopyItem.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),CopyItemResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CopyItemAsync(ByVal CopyItem1 As CopyItemType)
            ' Convenience overload that leaves the user state as Nothing.
            Me.CopyItemAsync(CopyItem1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CopyItemAsync(ByVal CopyItem1 As CopyItemType, ByVal userState As Object)
            ' Creates the completion delegate only once per proxy instance; later CopyItemAsync
            ' calls reuse it.
            If (Me.CopyItemOperationCompleted Is Nothing) Then
                Me.CopyItemOperationCompleted = AddressOf Me.OnCopyItemOperationCompleted
            End If
            ' When two CopyItemAsync calls are in flight at once, distinct userState objects are
            ' what let the CopyItemCompleted handler tell their results apart.
            Me.InvokeAsync("CopyItem", New Object() {CopyItem1}, Me.CopyItemOperationCompleted, userState)
        End Sub
        
        Private Sub OnCopyItemOperationCompleted(ByVal arg As Object)
            ' Raising is skipped when nobody listens, which also avoids building the argument
            ' object for nothing.
            If (Not (Me.CopyItemCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error and Cancelled are forwarded alongside Results, so a failed or cancelled
                ' copy still raises CopyItemCompleted rather than going silent.
                RaiseEvent CopyItemCompleted(Me, New CopyItemCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/ArchiveItem", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue")>  _
        Public Function ArchiveItem(<System.Xml.Serialization.XmlElementAttribute("ArchiveItem", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal ArchiveItem1 As ArchiveItemType) As <System.Xml.Serialization.XmlElementAttribute("ArchiveItemResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ArchiveItemResponseType
            ' ArchiveItem uses the same header set as the other item operations here. Only the
            ' body element name and the request and response types differ.
            Dim results() As Object = Me.Invoke("ArchiveItem", New Object() {ArchiveItem1})
            ' Returns the ArchiveItemResponseType taken from the first and only result slot.
            Return CType(results(0),ArchiveItemResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginArchiveItem(ByVal ArchiveItem1 As ArchiveItemType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Non-blocking form of ArchiveItem; the reply is collected with EndArchiveItem.
            Return Me.BeginInvoke("ArchiveItem", New Object() {ArchiveItem1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndArchiveItem(ByVal asyncResult As System.IAsyncResult) As ArchiveItemResponseType
            ' Waits for the pending archive request and rethrows any error it ended with.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ArchiveItemResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub ArchiveItemAsync(ByVal ArchiveItem1 As ArchiveItemType)
            ' Delegates to the overload below with Nothing as user state.
            Me.ArchiveItemAsync(ArchiveItem1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ArchiveItemAsync(ByVal ArchiveItem1 As ArchiveItemType, ByVal userState As Object)
            ' First-call initialisation of the archive completion delegate.
            If (Me.ArchiveItemOperationCompleted Is Nothing) Then
                Me.ArchiveItemOperationCompleted = AddressOf Me.OnArchiveItemOperationCompleted
            End If
            ' The request is serialized and sent in the background; the result arrives through
            ' OnArchiveItemOperationCompleted.
            Me.InvokeAsync("ArchiveItem", New Object() {ArchiveItem1}, Me.ArchiveItemOperationCompleted, userState)
        End Sub
        
        Private Sub OnArchiveItemOperationCompleted(ByVal arg As Object)
            If (Not (Me.ArchiveItemCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Hands handlers the typed ArchiveItemCompletedEventArgs built from the library's
                ' generic completion data.
                RaiseEvent ArchiveItemCompleted(Me, New ArchiveItemCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/CreateAttachment", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("TimeZoneContext"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function CreateAttachment(<System.Xml.Serialization.XmlElementAttribute("CreateAttachment", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal CreateAttachment1 As CreateAttachmentType) As <System.Xml.Serialization.XmlElementAttribute("CreateAttachmentResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> CreateAttachmentResponseType
            ' Unlike the item operations above, CreateAttachment also sends the TimeZoneContext
            ' header member, so the time zone it holds goes out with the request alongside
            ' impersonation, culture and version headers.
            Dim results() As Object = Me.Invoke("CreateAttachment", New Object() {CreateAttachment1})
            ' The first results entry is the deserialized CreateAttachmentResponse element.
            Return CType(results(0),CreateAttachmentResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginCreateAttachment(ByVal CreateAttachment1 As CreateAttachmentType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begins the attachment-creation request; the IAsyncResult must be passed to
            ' EndCreateAttachment to get the reply.
            Return Me.BeginInvoke("CreateAttachment", New Object() {CreateAttachment1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndCreateAttachment(ByVal asyncResult As System.IAsyncResult) As CreateAttachmentResponseType
            ' Blocks until creation finishes; faults from the server surface here as exceptions.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),CreateAttachmentResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CreateAttachmentAsync(ByVal CreateAttachment1 As CreateAttachmentType)
            ' Calls the full overload with no user state.
            Me.CreateAttachmentAsync(CreateAttachment1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CreateAttachmentAsync(ByVal CreateAttachment1 As CreateAttachmentType, ByVal userState As Object)
            ' Lazily builds the completion delegate for attachment creation.
            If (Me.CreateAttachmentOperationCompleted Is Nothing) Then
                Me.CreateAttachmentOperationCompleted = AddressOf Me.OnCreateAttachmentOperationCompleted
            End If
            ' Starts the call in the background; its outcome is reported only through
            ' CreateAttachmentCompleted.
            Me.InvokeAsync("CreateAttachment", New Object() {CreateAttachment1}, Me.CreateAttachmentOperationCompleted, userState)
        End Sub
        
        Private Sub OnCreateAttachmentOperationCompleted(ByVal arg As Object)
            ' Nothing is raised when CreateAttachmentCompleted has no handlers.
            If (Not (Me.CreateAttachmentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Forwards the result, error, cancellation flag and caller state unchanged into
                ' the typed event arguments.
                RaiseEvent CreateAttachmentCompleted(Me, New CreateAttachmentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/DeleteAttachment", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue")>  _
        Public Function DeleteAttachment(<System.Xml.Serialization.XmlElementAttribute("DeleteAttachment", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal DeleteAttachment1 As DeleteAttachmentType) As <System.Xml.Serialization.XmlElementAttribute("DeleteAttachmentResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> DeleteAttachmentResponseType
            ' DeleteAttachment carries the impersonation, culture and version headers but not
            ' TimeZoneContext, unlike CreateAttachment and GetAttachment.
            Dim results() As Object = Me.Invoke("DeleteAttachment", New Object() {DeleteAttachment1})
            ' Narrows the single reply object to DeleteAttachmentResponseType.
            Return CType(results(0),DeleteAttachmentResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginDeleteAttachment(ByVal DeleteAttachment1 As DeleteAttachmentType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Asynchronous start of the delete; pair it with EndDeleteAttachment.
            Return Me.BeginInvoke("DeleteAttachment", New Object() {DeleteAttachment1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndDeleteAttachment(ByVal asyncResult As System.IAsyncResult) As DeleteAttachmentResponseType
            ' Collects the delete reply, waiting if needed and rethrowing any error.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DeleteAttachmentResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub DeleteAttachmentAsync(ByVal DeleteAttachment1 As DeleteAttachmentType)
            ' No user state is supplied by this overload.
            Me.DeleteAttachmentAsync(DeleteAttachment1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub DeleteAttachmentAsync(ByVal DeleteAttachment1 As DeleteAttachmentType, ByVal userState As Object)
            ' Creates the delete completion delegate on first use only.
            If (Me.DeleteAttachmentOperationCompleted Is Nothing) Then
                Me.DeleteAttachmentOperationCompleted = AddressOf Me.OnDeleteAttachmentOperationCompleted
            End If
            ' Returns before the delete finishes; the event handler receives the outcome.
            Me.InvokeAsync("DeleteAttachment", New Object() {DeleteAttachment1}, Me.DeleteAttachmentOperationCompleted, userState)
        End Sub
        
        Private Sub OnDeleteAttachmentOperationCompleted(ByVal arg As Object)
            If (Not (Me.DeleteAttachmentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Packages the completion data as DeleteAttachmentCompletedEventArgs for handlers.
                RaiseEvent DeleteAttachmentCompleted(Me, New DeleteAttachmentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("TimeZoneContext"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetAttachment", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation")>  _
        Public Function GetAttachment(<System.Xml.Serialization.XmlElementAttribute("GetAttachment", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetAttachment1 As GetAttachmentType) As <System.Xml.Serialization.XmlElementAttribute("GetAttachmentResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetAttachmentResponseType
            ' GetAttachment sends TimeZoneContext along with the other request headers, the same
            ' header set as CreateAttachment.
            Dim results() As Object = Me.Invoke("GetAttachment", New Object() {GetAttachment1})
            ' The fetched attachment data comes back inside the GetAttachmentResponseType held at
            ' index 0.
            Return CType(results(0),GetAttachmentResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginGetAttachment(ByVal GetAttachment1 As GetAttachmentType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Non-blocking fetch; the IAsyncResult identifies this call to EndGetAttachment.
            Return Me.BeginInvoke("GetAttachment", New Object() {GetAttachment1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetAttachment(ByVal asyncResult As System.IAsyncResult) As GetAttachmentResponseType
            ' Waits for the fetch if it is still running and rethrows any failure.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetAttachmentResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetAttachmentAsync(ByVal GetAttachment1 As GetAttachmentType)
            ' Passes Nothing for user state to the full overload.
            Me.GetAttachmentAsync(GetAttachment1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetAttachmentAsync(ByVal GetAttachment1 As GetAttachmentType, ByVal userState As Object)
            ' One delegate per proxy instance, created here on the first asynchronous fetch.
            If (Me.GetAttachmentOperationCompleted Is Nothing) Then
                Me.GetAttachmentOperationCompleted = AddressOf Me.OnGetAttachmentOperationCompleted
            End If
            ' Queues the fetch; the reply is delivered through GetAttachmentCompleted on the
            ' context captured at this call.
            Me.InvokeAsync("GetAttachment", New Object() {GetAttachment1}, Me.GetAttachmentOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetAttachmentOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetAttachmentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises GetAttachmentCompleted with the typed wrapper around the library's
                ' completion data.
                RaiseEvent GetAttachmentCompleted(Me, New GetAttachmentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetClientAccessToken", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function GetClientAccessToken(<System.Xml.Serialization.XmlElementAttribute("GetClientAccessToken", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetClientAccessToken1 As GetClientAccessTokenType) As <System.Xml.Serialization.XmlElementAttribute("GetClientAccessTokenResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetClientAccessTokenResponseType
            ' GetClientAccessToken sends only the requested server version header and reads back
            ' the server version info. No impersonation, mailbox culture or time zone header goes
            ' with this request.
            Dim results() As Object = Me.Invoke("GetClientAccessToken", New Object() {GetClientAccessToken1})
            ' Casts the sole result to GetClientAccessTokenResponseType.
            Return CType(results(0),GetClientAccessTokenResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginGetClientAccessToken(ByVal GetClientAccessToken1 As GetClientAccessTokenType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begins the token request; the reply is read with EndGetClientAccessToken.
            Return Me.BeginInvoke("GetClientAccessToken", New Object() {GetClientAccessToken1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetClientAccessToken(ByVal asyncResult As System.IAsyncResult) As GetClientAccessTokenResponseType
            ' Blocks until the token reply arrives and rethrows any error from the request.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetClientAccessTokenResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetClientAccessTokenAsync(ByVal GetClientAccessToken1 As GetClientAccessTokenType)
            ' Forwards with Nothing as user state.
            Me.GetClientAccessTokenAsync(GetClientAccessToken1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetClientAccessTokenAsync(ByVal GetClientAccessToken1 As GetClientAccessTokenType, ByVal userState As Object)
            ' Lazily creates and stores the token completion delegate.
            If (Me.GetClientAccessTokenOperationCompleted Is Nothing) Then
                Me.GetClientAccessTokenOperationCompleted = AddressOf Me.OnGetClientAccessTokenOperationCompleted
            End If
            ' Starts the token request in the background; the handler of
            ' GetClientAccessTokenCompleted receives the reply.
            Me.InvokeAsync("GetClientAccessToken", New Object() {GetClientAccessToken1}, Me.GetClientAccessTokenOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetClientAccessTokenOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetClientAccessTokenCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the completion data in GetClientAccessTokenCompletedEventArgs before
                ' raising the event.
                RaiseEvent GetClientAccessTokenCompleted(Me, New GetClientAccessTokenCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetDelegate", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function GetDelegate(<System.Xml.Serialization.XmlElementAttribute("GetDelegate", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetDelegate1 As GetDelegateType) As <System.Xml.Serialization.XmlElementAttribute("GetDelegateResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetDelegateResponseMessageType
            ' GetDelegate sends the impersonation, culture and version headers. Its reply element
            ' is GetDelegateResponse, deserialized as GetDelegateResponseMessageType rather than a
            ' type ending in ResponseType.
            Dim results() As Object = Me.Invoke("GetDelegate", New Object() {GetDelegate1})
            ' The cast targets GetDelegateResponseMessageType, matching the declared return type
            ' of this method.
            Return CType(results(0),GetDelegateResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginGetDelegate(ByVal GetDelegate1 As GetDelegateType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Asynchronous start of the delegate query; finish it with EndGetDelegate.
            Return Me.BeginInvoke("GetDelegate", New Object() {GetDelegate1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetDelegate(ByVal asyncResult As System.IAsyncResult) As GetDelegateResponseMessageType
            ' Waits for the delegate query and rethrows any error it ended with.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Returns the reply as GetDelegateResponseMessageType, taken from index 0.
            Return CType(results(0),GetDelegateResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetDelegateAsync(ByVal GetDelegate1 As GetDelegateType)
            ' Calls the two-argument overload with Nothing as the user state.
            Me.GetDelegateAsync(GetDelegate1, Nothing)
        End Sub
        
    End Class
    
End Namespace
