' Wraps a set of Exchange Web Services SOAP operations as client methods of the partial
' ExchangeServiceBinding proxy, which is built on SoapHttpClientProtocol; the operations cover
' sharing metadata and folders, team mailboxes, room lists and rooms, and message tracking
' reports. Each operation is offered in up to three calling styles: a blocking call through
' Invoke, a Begin/End pair following the IAsyncResult pattern, and an event-based XxxAsync method.
' The XxxAsync method's completion travels through a private OnXxxOperationCompleted handler and
' is raised as an XxxCompleted event. Every style hands the base class the operation's method name
' plus a one-element argument array, and the base class reads that method's SOAP attributes to
' build the request and parse the reply. Header members named in those attributes, such as
' RequestServerVersionValue and ServerVersionInfoValue, are instance state shared by every call
' made through the same proxy object.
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
        ''' Starts GetSharingMetadata without blocking the caller; the base class resolves the
        ''' string to this class's SOAP method description, so the name must exactly match a method
        ''' carrying a SoapDocumentMethod attribute or the lookup fails.
        ''' </summary>
        Public Function BeginGetSharingMetadata(ByVal GetSharingMetadata1 As GetSharingMetadataType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The callback runs when the response arrives or the request fails, possibly on a
            ' thread other than the caller's; asyncState comes back unchanged through
            ' IAsyncResult.AsyncState so the caller can tell concurrent calls apart.
            Return Me.BeginInvoke("GetSharingMetadata", New Object() {GetSharingMetadata1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Must be paired with the IAsyncResult from BeginGetSharingMetadata; if the call is still
        ''' in flight, this waits until the reply is in.
        ''' </summary>
        Public Function EndGetSharingMetadata(ByVal asyncResult As System.IAsyncResult) As GetSharingMetadataResponseMessageType
            ' EndInvoke rethrows any transport error or SOAP fault from the call here, not inside
            ' the callback, so exception handling for the Begin/End style belongs around this
            ' line.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' With literal use and bare parameters the reply body holds a single element, so the
            ' array has exactly one entry at index 0; a Nothing entry casts to Nothing instead of
            ' throwing.
            Return CType(results(0),GetSharingMetadataResponseMessageType)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState, so completions of calls started through this overload all
        ''' arrive with UserState Nothing and cannot be told apart by it.
        ''' </summary>
        Public Overloads Sub GetSharingMetadataAsync(ByVal GetSharingMetadata1 As GetSharingMetadataType)
            Me.GetSharingMetadataAsync(GetSharingMetadata1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based variant: it returns at once and reports the outcome through the
        ''' GetSharingMetadataCompleted event instead of a return value or an IAsyncResult.
        ''' </summary>
        Public Overloads Sub GetSharingMetadataAsync(ByVal GetSharingMetadata1 As GetSharingMetadataType, ByVal userState As Object)
            ' The completion delegate is created on first use and cached in the field, so later
            ' calls reuse the same SendOrPostCallback instead of allocating a new one each time.
            If (Me.GetSharingMetadataOperationCompleted Is Nothing) Then
                Me.GetSharingMetadataOperationCompleted = AddressOf Me.OnGetSharingMetadataOperationCompleted
            End If
            ' When the call ends, the base class posts the cached callback through the
            ' synchronization context captured here, so in a UI application the handler runs on
            ' the thread that started the request; userState is also the key that CancelAsync uses
            ' to abort this pending call.
            Me.InvokeAsync("GetSharingMetadata", New Object() {GetSharingMetadata1}, Me.GetSharingMetadataOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Invoked by the base class with an InvokeCompletedEventArgs typed as Object; it converts
        ''' that into the operation-specific event arguments.
        ''' </summary>
        Private Sub OnGetSharingMetadataOperationCompleted(ByVal arg As Object)
            ' VB keeps the handlers of GetSharingMetadataCompleted in the hidden
            ' GetSharingMetadataCompletedEvent field; when no handler is attached, nothing is
            ' raised and the outcome, including any error, goes unreported.
            If (Not (Me.GetSharingMetadataCompletedEvent) Is Nothing) Then
                ' The cast relies on the base class passing InvokeCompletedEventArgs; any other
                ' object type would make CType throw here.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are passed through unchanged; with this
                ' style a failure or cancellation reaches handlers only through these fields,
                ' never as an exception at the call site.
                RaiseEvent GetSharingMetadataCompleted(Me, New GetSharingMetadataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/RefreshSharingFolder", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function RefreshSharingFolder(<System.Xml.Serialization.XmlElementAttribute("RefreshSharingFolder", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal RefreshSharingFolder1 As RefreshSharingFolderType) As <System.Xml.Serialization.XmlElementAttribute("RefreshSharingFolderResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> RefreshSharingFolderResponseMessageType
            ' Blocking call: the attributes give the SOAPAction URI and, with literal use and bare
            ' parameters, make the RefreshSharingFolder element itself the SOAP body;
            ' RequestServerVersionValue is sent as a request header, and because
            ' ServerVersionInfoValue is marked Out, the server's version header is read back into
            ' it.
            Dim results() As Object = Me.Invoke("RefreshSharingFolder", New Object() {RefreshSharingFolder1})
            ' A SOAP fault is raised as an exception inside Invoke, so reaching this line means
            ' the body was deserialized, with the RefreshSharingFolderResponse element mapped to
            ' the response type.
            Return CType(results(0),RefreshSharingFolderResponseMessageType)
        End Function
        
        ''' <summary>
        ''' Same request and headers as RefreshSharingFolder, but it returns immediately with an
        ''' IAsyncResult that must later be handed to EndRefreshSharingFolder.
        ''' </summary>
        Public Function BeginRefreshSharingFolder(ByVal RefreshSharingFolder1 As RefreshSharingFolderType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("RefreshSharingFolder", New Object() {RefreshSharingFolder1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Blocks if the request has not finished yet; errors from the call surface here.
        ''' </summary>
        Public Function EndRefreshSharingFolder(ByVal asyncResult As System.IAsyncResult) As RefreshSharingFolderResponseMessageType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' One body element comes back, so only index 0 is read.
            Return CType(results(0),RefreshSharingFolderResponseMessageType)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing userState to the two-argument overload.
        ''' </summary>
        Public Overloads Sub RefreshSharingFolderAsync(ByVal RefreshSharingFolder1 As RefreshSharingFolderType)
            Me.RefreshSharingFolderAsync(RefreshSharingFolder1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Completion is signalled through the RefreshSharingFolderCompleted event; this method
        ''' itself reports no errors from the remote call.
        ''' </summary>
        Public Overloads Sub RefreshSharingFolderAsync(ByVal RefreshSharingFolder1 As RefreshSharingFolderType, ByVal userState As Object)
            ' Lazy one-time creation of the completion delegate, reused by every later
            ' RefreshSharingFolderAsync call on this instance.
            If (Me.RefreshSharingFolderOperationCompleted Is Nothing) Then
                Me.RefreshSharingFolderOperationCompleted = AddressOf Me.OnRefreshSharingFolderOperationCompleted
            End If
            ' The argument array mirrors the synchronous method's single parameter; the method
            ' name string selects the SOAP description and headers used for serialization.
            Me.InvokeAsync("RefreshSharingFolder", New Object() {RefreshSharingFolder1}, Me.RefreshSharingFolderOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when the base class reports the end of a RefreshSharingFolderAsync call.
        ''' </summary>
        Private Sub OnRefreshSharingFolderOperationCompleted(ByVal arg As Object)
            ' The hidden event field is Nothing when no handler is attached, and in that case the
            ' completion is dropped.
            If (Not (Me.RefreshSharingFolderCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error and Cancelled are forwarded, not thrown, so subscribers see failures only
                ' through the event arguments.
                RaiseEvent RefreshSharingFolderCompleted(Me, New RefreshSharingFolderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetSharingFolder", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function GetSharingFolder(<System.Xml.Serialization.XmlElementAttribute("GetSharingFolder", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetSharingFolder1 As GetSharingFolderType) As <System.Xml.Serialization.XmlElementAttribute("GetSharingFolderResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetSharingFolderResponseMessageType
            ' Uses the same header pair as RefreshSharingFolder: RequestServerVersionValue goes
            ' out with the request, and ServerVersionInfoValue is overwritten from the reply on
            ' each call.
            Dim results() As Object = Me.Invoke("GetSharingFolder", New Object() {GetSharingFolder1})
            ' With bare parameters the GetSharingFolderResponse element is the whole reply body
            ' and lands at index 0.
            Return CType(results(0),GetSharingFolderResponseMessageType)
        End Function
        
        ''' <summary>
        ''' Non-blocking form; the returned IAsyncResult is the only handle for retrieving the
        ''' result through EndGetSharingFolder.
        ''' </summary>
        Public Function BeginGetSharingFolder(ByVal GetSharingFolder1 As GetSharingFolderType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetSharingFolder", New Object() {GetSharingFolder1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Any exception raised during the request is rethrown by EndInvoke inside this method.
        ''' </summary>
        Public Function EndGetSharingFolder(ByVal asyncResult As System.IAsyncResult) As GetSharingFolderResponseMessageType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetSharingFolderResponseMessageType)
        End Function
        
        ''' <summary>
        ''' No userState, so handlers receive Nothing as UserState.
        ''' </summary>
        Public Overloads Sub GetSharingFolderAsync(ByVal GetSharingFolder1 As GetSharingFolderType)
            Me.GetSharingFolderAsync(GetSharingFolder1, Nothing)
        End Sub
        
        ''' <summary>
        ''' The userState value identifies this call in the completion event and can be passed to
        ''' CancelAsync.
        ''' </summary>
        Public Overloads Sub GetSharingFolderAsync(ByVal GetSharingFolder1 As GetSharingFolderType, ByVal userState As Object)
            ' The cached delegate means only the first call allocates the callback.
            If (Me.GetSharingFolderOperationCompleted Is Nothing) Then
                Me.GetSharingFolderOperationCompleted = AddressOf Me.OnGetSharingFolderOperationCompleted
            End If
            ' Returns before any network work completes; the result arrives later in
            ' OnGetSharingFolderOperationCompleted.
            Me.InvokeAsync("GetSharingFolder", New Object() {GetSharingFolder1}, Me.GetSharingFolderOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetSharingFolderOperationCompleted(ByVal arg As Object)
            ' Skips building event arguments when nobody subscribes to GetSharingFolderCompleted.
            If (Not (Me.GetSharingFolderCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the untyped results array so handlers can read the GetSharingFolder reply
                ' in typed form.
                RaiseEvent GetSharingFolderCompleted(Me, New GetSharingFolderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/SetTeamMailbox", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function SetTeamMailbox(<System.Xml.Serialization.XmlElementAttribute("SetTeamMailbox", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal SetTeamMailbox1 As SetTeamMailboxRequestType) As <System.Xml.Serialization.XmlElementAttribute("SetTeamMailboxResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> SetTeamMailboxResponseMessageType
            ' SetTeamMailbox is the only operation here that also uses the ManagementRole header,
            ' in addition to the version headers; whatever ManagementRole holds at call time is
            ' what this request uses, so a value set for an earlier call still applies.
            Dim results() As Object = Me.Invoke("SetTeamMailbox", New Object() {SetTeamMailbox1})
            ' Index 0 holds the deserialized SetTeamMailboxResponse element.
            Return CType(results(0),SetTeamMailboxResponseMessageType)
        End Function
        
        ''' <summary>
        ''' Same three-header request as SetTeamMailbox, started without waiting; ManagementRole is
        ''' read when the request is built, so later changes do not affect it.
        ''' </summary>
        Public Function BeginSetTeamMailbox(ByVal SetTeamMailbox1 As SetTeamMailboxRequestType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SetTeamMailbox", New Object() {SetTeamMailbox1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Completes a BeginSetTeamMailbox call; faults and transport errors are rethrown here.
        ''' </summary>
        Public Function EndSetTeamMailbox(ByVal asyncResult As System.IAsyncResult) As SetTeamMailboxResponseMessageType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),SetTeamMailboxResponseMessageType)
        End Function
        
        ''' <summary>
        ''' Delegates with a Nothing userState.
        ''' </summary>
        Public Overloads Sub SetTeamMailboxAsync(ByVal SetTeamMailbox1 As SetTeamMailboxRequestType)
            Me.SetTeamMailboxAsync(SetTeamMailbox1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts SetTeamMailbox in the event-based style; results come through
        ''' SetTeamMailboxCompleted.
        ''' </summary>
        Public Overloads Sub SetTeamMailboxAsync(ByVal SetTeamMailbox1 As SetTeamMailboxRequestType, ByVal userState As Object)
            ' Lazily creates and caches the completion delegate for all SetTeamMailboxAsync calls.
            If (Me.SetTeamMailboxOperationCompleted Is Nothing) Then
                Me.SetTeamMailboxOperationCompleted = AddressOf Me.OnSetTeamMailboxOperationCompleted
            End If
            ' The base class captures the calling thread's synchronization context here and later
            ' posts the completion through it.
            Me.InvokeAsync("SetTeamMailbox", New Object() {SetTeamMailbox1}, Me.SetTeamMailboxOperationCompleted, userState)
        End Sub
        
        Private Sub OnSetTeamMailboxOperationCompleted(ByVal arg As Object)
            ' No handler attached means the outcome of the call is discarded.
            If (Not (Me.SetTeamMailboxCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event carries the error or cancellation flag instead of throwing it.
                RaiseEvent SetTeamMailboxCompleted(Me, New SetTeamMailboxCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/UnpinTeamMailbox", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function UnpinTeamMailbox(<System.Xml.Serialization.XmlElementAttribute("UnpinTeamMailbox", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal UnpinTeamMailbox1 As UnpinTeamMailboxRequestType) As <System.Xml.Serialization.XmlElementAttribute("UnpinTeamMailboxResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> UnpinTeamMailboxResponseMessageType
            ' UnpinTeamMailbox sends only the request version header and receives the server
            ' version header; unlike SetTeamMailbox, it does not use ManagementRole.
            Dim results() As Object = Me.Invoke("UnpinTeamMailbox", New Object() {UnpinTeamMailbox1})
            ' Reads the single UnpinTeamMailboxResponse element from index 0.
            Return CType(results(0),UnpinTeamMailboxResponseMessageType)
        End Function
        
        ''' <summary>
        ''' Asynchronous start; asyncState comes back through the IAsyncResult for the callback to
        ''' use.
        ''' </summary>
        Public Function BeginUnpinTeamMailbox(ByVal UnpinTeamMailbox1 As UnpinTeamMailboxRequestType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("UnpinTeamMailbox", New Object() {UnpinTeamMailbox1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Waits for and unwraps a BeginUnpinTeamMailbox call; errors rethrow here.
        ''' </summary>
        Public Function EndUnpinTeamMailbox(ByVal asyncResult As System.IAsyncResult) As UnpinTeamMailboxResponseMessageType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),UnpinTeamMailboxResponseMessageType)
        End Function
        
        ''' <summary>
        ''' Short form with no userState.
        ''' </summary>
        Public Overloads Sub UnpinTeamMailboxAsync(ByVal UnpinTeamMailbox1 As UnpinTeamMailboxRequestType)
            Me.UnpinTeamMailboxAsync(UnpinTeamMailbox1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based form; the remote outcome is reported only through UnpinTeamMailboxCompleted.
        ''' </summary>
        Public Overloads Sub UnpinTeamMailboxAsync(ByVal UnpinTeamMailbox1 As UnpinTeamMailboxRequestType, ByVal userState As Object)
            ' One delegate is built on first use and then reused.
            If (Me.UnpinTeamMailboxOperationCompleted Is Nothing) Then
                Me.UnpinTeamMailboxOperationCompleted = AddressOf Me.OnUnpinTeamMailboxOperationCompleted
            End If
            ' Returns immediately; completion is posted back through the captured synchronization
            ' context.
            Me.InvokeAsync("UnpinTeamMailbox", New Object() {UnpinTeamMailbox1}, Me.UnpinTeamMailboxOperationCompleted, userState)
        End Sub
        
        Private Sub OnUnpinTeamMailboxOperationCompleted(ByVal arg As Object)
            ' Completion with no subscribers is silently dropped.
            If (Not (Me.UnpinTeamMailboxCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Forwards the raw results, error, cancel flag and userState to the typed event
                ' arguments.
                RaiseEvent UnpinTeamMailboxCompleted(Me, New UnpinTeamMailboxCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetRoomLists", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function GetRoomLists(<System.Xml.Serialization.XmlElementAttribute("GetRoomLists", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetRoomLists1 As GetRoomListsType) As <System.Xml.Serialization.XmlElementAttribute("GetRoomListsResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetRoomListsResponseMessageType
            ' GetRoomLists adds the ExchangeImpersonation and MailboxCulture headers to the
            ' version pair, so the values held in those members at call time apply to this
            ' request.
            Dim results() As Object = Me.Invoke("GetRoomLists", New Object() {GetRoomLists1})
            ' The GetRoomListsResponse element is the only body element and is found at index 0.
            Return CType(results(0),GetRoomListsResponseMessageType)
        End Function
        
        ''' <summary>
        ''' Non-blocking start using the same four headers as the synchronous GetRoomLists.
        ''' </summary>
        Public Function BeginGetRoomLists(ByVal GetRoomLists1 As GetRoomListsType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetRoomLists", New Object() {GetRoomLists1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Finishes the call; any fault or transport failure is rethrown from EndInvoke.
        ''' </summary>
        Public Function EndGetRoomLists(ByVal asyncResult As System.IAsyncResult) As GetRoomListsResponseMessageType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetRoomListsResponseMessageType)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState.
        ''' </summary>
        Public Overloads Sub GetRoomListsAsync(ByVal GetRoomLists1 As GetRoomListsType)
            Me.GetRoomListsAsync(GetRoomLists1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based GetRoomLists; the outcome arrives in GetRoomListsCompleted.
        ''' </summary>
        Public Overloads Sub GetRoomListsAsync(ByVal GetRoomLists1 As GetRoomListsType, ByVal userState As Object)
            ' Creates the completion delegate once and caches it.
            If (Me.GetRoomListsOperationCompleted Is Nothing) Then
                Me.GetRoomListsOperationCompleted = AddressOf Me.OnGetRoomListsOperationCompleted
            End If
            ' Starts the request and returns without waiting for the reply.
            Me.InvokeAsync("GetRoomLists", New Object() {GetRoomLists1}, Me.GetRoomListsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetRoomListsOperationCompleted(ByVal arg As Object)
            ' Skips raising the event when no handler is attached.
            If (Not (Me.GetRoomListsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Errors and cancellation reach subscribers only through these event arguments.
                RaiseEvent GetRoomListsCompleted(Me, New GetRoomListsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetRooms", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue")>  _
        Public Function GetRooms(<System.Xml.Serialization.XmlElementAttribute("GetRooms", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetRooms1 As GetRoomsType) As <System.Xml.Serialization.XmlElementAttribute("GetRoomsResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetRoomsResponseMessageType
            ' Uses the same four headers as GetRoomLists (impersonation, mailbox culture and the
            ' version pair); only the order in which the attributes are listed differs.
            Dim results() As Object = Me.Invoke("GetRooms", New Object() {GetRooms1})
            ' Index 0 holds the GetRoomsResponse element.
            Return CType(results(0),GetRoomsResponseMessageType)
        End Function
        
        ''' <summary>
        ''' Asynchronous GetRooms start; it must be completed with EndGetRooms.
        ''' </summary>
        Public Function BeginGetRooms(ByVal GetRooms1 As GetRoomsType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetRooms", New Object() {GetRooms1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Waits if needed, then rethrows any error or returns the typed response.
        ''' </summary>
        Public Function EndGetRooms(ByVal asyncResult As System.IAsyncResult) As GetRoomsResponseMessageType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetRoomsResponseMessageType)
        End Function
        
        ''' <summary>
        ''' No userState is supplied, so the completion cannot be matched by UserState.
        ''' </summary>
        Public Overloads Sub GetRoomsAsync(ByVal GetRooms1 As GetRoomsType)
            Me.GetRoomsAsync(GetRooms1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based GetRooms; the reply is delivered through GetRoomsCompleted.
        ''' </summary>
        Public Overloads Sub GetRoomsAsync(ByVal GetRooms1 As GetRoomsType, ByVal userState As Object)
            ' Lazy, one-time creation of the cached completion delegate.
            If (Me.GetRoomsOperationCompleted Is Nothing) Then
                Me.GetRoomsOperationCompleted = AddressOf Me.OnGetRoomsOperationCompleted
            End If
            ' The call proceeds in the background and its result is posted back through the
            ' captured context.
            Me.InvokeAsync("GetRooms", New Object() {GetRooms1}, Me.GetRoomsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetRoomsOperationCompleted(ByVal arg As Object)
            ' Without subscribers, the completion is discarded.
            If (Not (Me.GetRoomsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Builds the typed event arguments from the untyped completion data.
                RaiseEvent GetRoomsCompleted(Me, New GetRoomsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/FindMessageTrackingReport", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function FindMessageTrackingReport(<System.Xml.Serialization.XmlElementAttribute("FindMessageTrackingReport", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal FindMessageTrackingReport1 As FindMessageTrackingReportRequestType) As <System.Xml.Serialization.XmlElementAttribute("FindMessageTrackingReportResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> FindMessageTrackingReportResponseMessageType
            ' FindMessageTrackingReport sends the request version header and reads the server
            ' version header back into ServerVersionInfoValue; it uses no impersonation or culture
            ' header.
            Dim results() As Object = Me.Invoke("FindMessageTrackingReport", New Object() {FindMessageTrackingReport1})
            ' The single FindMessageTrackingReportResponse element is read from index 0.
            Return CType(results(0),FindMessageTrackingReportResponseMessageType)
        End Function
        
        ''' <summary>
        ''' Starts the same request without blocking; asyncState is returned through the
        ''' IAsyncResult.
        ''' </summary>
        Public Function BeginFindMessageTrackingReport(ByVal FindMessageTrackingReport1 As FindMessageTrackingReportRequestType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("FindMessageTrackingReport", New Object() {FindMessageTrackingReport1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Completes the call begun by BeginFindMessageTrackingReport and rethrows any failure.
        ''' </summary>
        Public Function EndFindMessageTrackingReport(ByVal asyncResult As System.IAsyncResult) As FindMessageTrackingReportResponseMessageType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),FindMessageTrackingReportResponseMessageType)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub FindMessageTrackingReportAsync(ByVal FindMessageTrackingReport1 As FindMessageTrackingReportRequestType)
            Me.FindMessageTrackingReportAsync(FindMessageTrackingReport1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based form; the outcome is reported through FindMessageTrackingReportCompleted.
        ''' </summary>
        Public Overloads Sub FindMessageTrackingReportAsync(ByVal FindMessageTrackingReport1 As FindMessageTrackingReportRequestType, ByVal userState As Object)
            ' Caches the completion delegate on first use.
            If (Me.FindMessageTrackingReportOperationCompleted Is Nothing) Then
                Me.FindMessageTrackingReportOperationCompleted = AddressOf Me.OnFindMessageTrackingReportOperationCompleted
            End If
            ' Returns at once, and completion later runs through
            ' OnFindMessageTrackingReportOperationCompleted.
            Me.InvokeAsync("FindMessageTrackingReport", New Object() {FindMessageTrackingReport1}, Me.FindMessageTrackingReportOperationCompleted, userState)
        End Sub
        
        Private Sub OnFindMessageTrackingReportOperationCompleted(ByVal arg As Object)
            ' The event is not raised when it has no handlers.
            If (Not (Me.FindMessageTrackingReportCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The error, cancel flag and userState are passed along unchanged.
                RaiseEvent FindMessageTrackingReportCompleted(Me, New FindMessageTrackingReportCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetMessageTrackingReport", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function GetMessageTrackingReport(<System.Xml.Serialization.XmlElementAttribute("GetMessageTrackingReport", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetMessageTrackingReport1 As GetMessageTrackingReportRequestType) As <System.Xml.Serialization.XmlElementAttribute("GetMessageTrackingReportResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetMessageTrackingReportResponseMessageType
            ' GetMessageTrackingReport uses the same two version headers as
            ' FindMessageTrackingReport, so ServerVersionInfoValue reflects whichever of the calls
            ' returned last.
            Dim results() As Object = Me.Invoke("GetMessageTrackingReport", New Object() {GetMessageTrackingReport1})
            ' Index 0 holds the GetMessageTrackingReportResponse element.
            Return CType(results(0),GetMessageTrackingReportResponseMessageType)
        End Function
        
        ''' <summary>
        ''' Non-blocking start of GetMessageTrackingReport, to be paired with
        ''' EndGetMessageTrackingReport.
        ''' </summary>
        Public Function BeginGetMessageTrackingReport(ByVal GetMessageTrackingReport1 As GetMessageTrackingReportRequestType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetMessageTrackingReport", New Object() {GetMessageTrackingReport1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Waits for the result if needed; faults are rethrown here.
        ''' </summary>
        Public Function EndGetMessageTrackingReport(ByVal asyncResult As System.IAsyncResult) As GetMessageTrackingReportResponseMessageType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetMessageTrackingReportResponseMessageType)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState.
        ''' </summary>
        Public Overloads Sub GetMessageTrackingReportAsync(ByVal GetMessageTrackingReport1 As GetMessageTrackingReportRequestType)
            Me.GetMessageTrackingReportAsync(GetMessageTrackingReport1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based form; the result arrives through GetMessageTrackingReportCompleted.
        ''' </summary>
        Public Overloads Sub GetMessageTrackingReportAsync(ByVal GetMessageTrackingReport1 As GetMessageTrackingReportRequestType, ByVal userState As Object)
            ' Creates and caches the completion delegate once per instance.
            If (Me.GetMessageTrackingReportOperationCompleted Is Nothing) Then
                Me.GetMessageTrackingReportOperationCompleted = AddressOf Me.OnGetMessageTrackingReportOperationCompleted
            End If
            ' Returns immediately; the completion is posted back through the synchronization
            ' context captured here.
            Me.InvokeAsync("GetMessageTrackingReport", New Object() {GetMessageTrackingReport1}, Me.GetMessageTrackingReportOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetMessageTrackingReportOperationCompleted(ByVal arg As Object)
            ' Skips building arguments when nothing subscribes.
            If (Not (Me.GetMessageTrackingReportCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Failures and cancellation reach handlers through these arguments rather than as
                ' thrown exceptions.
                RaiseEvent GetMessageTrackingReportCompleted(Me, New GetMessageTrackingReportCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
    End Class
    
End Namespace
