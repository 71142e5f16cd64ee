' Client-side SOAP proxy methods that send delegate requests (get, add, remove, update) and
' user-configuration requests (create, delete, get, get specific, update) to the server and return
' its typed responses. Each operation comes in three shapes, and all of them end in the base
' SoapHttpClientProtocol: a blocking call through Invoke, a Begin/End pair through BeginInvoke and
' EndInvoke, and event-based Async overloads that run InvokeAsync and report back through a
' private handler that raises a Completed event. All calls share the instance's header members,
' its cached per-operation callbacks and its event handler lists. Header values set before a call
' travel with it, and the out header is overwritten by each response.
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
        Public Overloads Sub GetDelegateAsync(ByVal GetDelegate1 As GetDelegateType, ByVal userState As Object)
            ' The completion callback is built once per instance and kept in a field, so every
            ' later GetDelegateAsync call hands InvokeAsync the same delegate instead of creating
            ' a new one; the Nothing check is what makes only the first call create it.
            If (Me.GetDelegateOperationCompleted Is Nothing) Then
                Me.GetDelegateOperationCompleted = AddressOf Me.OnGetDelegateOperationCompleted
            End If
            ' InvokeAsync returns at once. The request is packed as the single element of the
            ' argument array, matching the one parameter of the SOAP method. userState travels
            ' untouched to the completed event, and it is also the key that the base class's
            ' CancelAsync uses to cancel this particular call.
            Me.InvokeAsync("GetDelegate", New Object() {GetDelegate1}, Me.GetDelegateOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' The base class calls this when a GetDelegate request started through InvokeAsync
        ''' finishes, whether it succeeded, failed or was cancelled. The callback is posted through
        ''' the synchronization context captured when the call began, so in a UI application it runs
        ''' on the starting thread.
        ''' </summary>
        Private Sub OnGetDelegateOperationCompleted(ByVal arg As Object)
            ' GetDelegateCompletedEvent is the hidden backing field Visual Basic creates for the
            ' GetDelegateCompleted event and is Nothing while no handler is attached. Handlers are
            ' checked at completion time, not call time, so a handler attached after the reply is
            ' in never sees it.
            If (Not (Me.GetDelegateCompletedEvent) Is Nothing) Then
                ' The parameter is typed Object because it arrives through a SendOrPostCallback;
                ' InvokeAsync passes its InvokeCompletedEventArgs here, and the cast recovers that
                ' type.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' A failed or cancelled call does not throw at this point; the exception and the
                ' cancel flag reach handlers only through Error and Cancelled in the new args,
                ' together with the raw Results array.
                RaiseEvent GetDelegateCompleted(Me, New GetDelegateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Each SoapHeader attribute names a member of this class. ExchangeImpersonation,
        ''' RequestServerVersionValue and MailboxCulture are written into the outgoing envelope from
        ''' those members, while ServerVersionInfoValue, marked Out, is filled from the response
        ''' header once the call returns. Literal use with Bare style puts the AddDelegate element
        ''' itself directly in the SOAP body without a wrapper, and the first argument is sent as
        ''' the SOAPAction.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/AddDelegate", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function AddDelegate(<System.Xml.Serialization.XmlElementAttribute("AddDelegate", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal AddDelegate1 As AddDelegateType) As <System.Xml.Serialization.XmlElementAttribute("AddDelegateResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> AddDelegateResponseMessageType
            ' Invoke finds this method's attributes by the string "AddDelegate", so the string
            ' must stay equal to the method name; renaming one without the other breaks the call.
            ' It serializes the request, posts it to Url and blocks until the reply is parsed. A
            ' SOAP fault surfaces as a SoapException and a transport failure as a WebException.
            Dim results() As Object = Me.Invoke("AddDelegate", New Object() {AddDelegate1})
            ' With Bare style and no ByRef parameters the returned array has exactly one element,
            ' the deserialized AddDelegateResponse body, so index 0 is the whole result. The CType
            ' only narrows Object back to the response type.
            Return CType(results(0),AddDelegateResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginAddDelegate(ByVal AddDelegate1 As AddDelegateType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the same request without blocking and returns the IAsyncResult that
            ' EndAddDelegate later needs. callback, if not Nothing, runs when the reply arrives,
            ' and asyncState comes back as the result's AsyncState.
            Return Me.BeginInvoke("AddDelegate", New Object() {AddDelegate1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndAddDelegate(ByVal asyncResult As System.IAsyncResult) As AddDelegateResponseMessageType
            ' EndInvoke waits if the request has not finished yet, and any failure of the request
            ' is rethrown here rather than in BeginAddDelegate, so users of the Begin/End pair see
            ' faults only at this point.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),AddDelegateResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub AddDelegateAsync(ByVal AddDelegate1 As AddDelegateType)
            ' This overload passes Nothing as the state, so the completions of several overlapping
            ' AddDelegateAsync calls made this way cannot be told apart by UserState, nor
            ' cancelled one by one.
            Me.AddDelegateAsync(AddDelegate1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub AddDelegateAsync(ByVal AddDelegate1 As AddDelegateType, ByVal userState As Object)
            ' The same lazy caching as for GetDelegate: once set, the field keeps its delegate for
            ' the life of the instance, so AddressOf runs only on the first asynchronous
            ' AddDelegate.
            If (Me.AddDelegateOperationCompleted Is Nothing) Then
                Me.AddDelegateOperationCompleted = AddressOf Me.OnAddDelegateOperationCompleted
            End If
            ' Unlike BeginAddDelegate, this path returns no IAsyncResult. The response reaches the
            ' caller only through AddDelegateCompleted, so a handler has to be attached before the
            ' reply comes in.
            Me.InvokeAsync("AddDelegate", New Object() {AddDelegate1}, Me.AddDelegateOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Mirrors the GetDelegate handler but builds AddDelegateCompletedEventArgs. Each operation
        ''' has its own handler because the args type decides which typed response the event
        ''' carries.
        ''' </summary>
        Private Sub OnAddDelegateOperationCompleted(ByVal arg As Object)
            If (Not (Me.AddDelegateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Me is passed as sender, so one handler attached to several proxy instances can
                ' tell which of them finished.
                RaiseEvent AddDelegateCompleted(Me, New AddDelegateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The same four headers as AddDelegate in a different listing order: three are sent from
        ''' their members, and ServerVersionInfoValue is read back.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/RemoveDelegate", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function RemoveDelegate(<System.Xml.Serialization.XmlElementAttribute("RemoveDelegate", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal RemoveDelegate1 As RemoveDelegateType) As <System.Xml.Serialization.XmlElementAttribute("RemoveDelegateResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> RemoveDelegateResponseMessageType
            ' The argument array is {RemoveDelegate1}, length 1, matching the single body element
            ' that Bare style expects. Invoke keys on the "RemoveDelegate" string, while the
            ' action URI above is what goes on the wire.
            Dim results() As Object = Me.Invoke("RemoveDelegate", New Object() {RemoveDelegate1})
            Return CType(results(0),RemoveDelegateResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginRemoveDelegate(ByVal RemoveDelegate1 As RemoveDelegateType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' BeginRemoveDelegate returns as soon as the request is queued. The returned
            ' IAsyncResult must be the one given to EndRemoveDelegate, or the response of this
            ' call is never collected.
            Return Me.BeginInvoke("RemoveDelegate", New Object() {RemoveDelegate1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndRemoveDelegate(ByVal asyncResult As System.IAsyncResult) As RemoveDelegateResponseMessageType
            ' Blocks until the response is in when called before completion; calling it from the
            ' callback handed to BeginRemoveDelegate avoids that wait.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),RemoveDelegateResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub RemoveDelegateAsync(ByVal RemoveDelegate1 As RemoveDelegateType)
            ' Overload without state; the caller learns of completion only through
            ' RemoveDelegateCompleted.
            Me.RemoveDelegateAsync(RemoveDelegate1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub RemoveDelegateAsync(ByVal RemoveDelegate1 As RemoveDelegateType, ByVal userState As Object)
            ' A cached SendOrPostCallback is specific to RemoveDelegate; each operation keeps a
            ' separate field, so setting one never affects another operation's completion path.
            If (Me.RemoveDelegateOperationCompleted Is Nothing) Then
                Me.RemoveDelegateOperationCompleted = AddressOf Me.OnRemoveDelegateOperationCompleted
            End If
            ' Completions are raised in the order replies arrive, not the order calls were made.
            ' For example, calls with states 1 then 2 can raise events with UserState 2 first and
            ' then 1.
            Me.InvokeAsync("RemoveDelegate", New Object() {RemoveDelegate1}, Me.RemoveDelegateOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs after InvokeAsync finishes a RemoveDelegate request and turns the untyped
        ''' completion data into RemoveDelegateCompletedEventArgs for subscribers.
        ''' </summary>
        Private Sub OnRemoveDelegateOperationCompleted(ByVal arg As Object)
            If (Not (Me.RemoveDelegateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RemoveDelegateCompleted(Me, New RemoveDelegateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Here the SoapDocumentMethod attribute is listed first, but the binding is the same: a
        ''' bare literal UpdateDelegate body, with three headers sent from members and
        ''' ServerVersionInfoValue filled from the reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/UpdateDelegate", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function UpdateDelegate(<System.Xml.Serialization.XmlElementAttribute("UpdateDelegate", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal UpdateDelegate1 As UpdateDelegateType) As <System.Xml.Serialization.XmlElementAttribute("UpdateDelegateResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> UpdateDelegateResponseMessageType
            ' A blocking call. Because ServerVersionInfoValue is a single member of the instance,
            ' after overlapping calls on one proxy it holds whatever the last response to arrive
            ' put there.
            Dim results() As Object = Me.Invoke("UpdateDelegate", New Object() {UpdateDelegate1})
            Return CType(results(0),UpdateDelegateResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginUpdateDelegate(ByVal UpdateDelegate1 As UpdateDelegateType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Shares the serialization and header handling of UpdateDelegate, but the outgoing
            ' headers are read from the members when the request is built, so changing them after
            ' BeginUpdateDelegate returns does not affect this request.
            Return Me.BeginInvoke("UpdateDelegate", New Object() {UpdateDelegate1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndUpdateDelegate(ByVal asyncResult As System.IAsyncResult) As UpdateDelegateResponseMessageType
            ' Pairs only with an IAsyncResult from BeginUpdateDelegate; the cast then yields the
            ' UpdateDelegateResponse body from index 0 of the one-element array.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),UpdateDelegateResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UpdateDelegateAsync(ByVal UpdateDelegate1 As UpdateDelegateType)
            Me.UpdateDelegateAsync(UpdateDelegate1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UpdateDelegateAsync(ByVal UpdateDelegate1 As UpdateDelegateType, ByVal userState As Object)
            ' The first asynchronous UpdateDelegate stores the callback; later calls skip the
            ' assignment and reuse it.
            If (Me.UpdateDelegateOperationCompleted Is Nothing) Then
                Me.UpdateDelegateOperationCompleted = AddressOf Me.OnUpdateDelegateOperationCompleted
            End If
            Me.InvokeAsync("UpdateDelegate", New Object() {UpdateDelegate1}, Me.UpdateDelegateOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises UpdateDelegateCompleted only when at least one handler is attached; otherwise the
        ''' finished call leaves no trace on the instance.
        ''' </summary>
        Private Sub OnUpdateDelegateOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateDelegateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateDelegateCompleted(Me, New UpdateDelegateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' CreateUserConfiguration sends the same header set as the delegate operations; only the
        ''' body element and the action URI differ, both derived from the operation name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/CreateUserConfiguration", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture")>  _
        Public Function CreateUserConfiguration(<System.Xml.Serialization.XmlElementAttribute("CreateUserConfiguration", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal CreateUserConfiguration1 As CreateUserConfigurationType) As <System.Xml.Serialization.XmlElementAttribute("CreateUserConfigurationResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> CreateUserConfigurationResponseType
            ' The request object is serialized under the element name and namespace given on the
            ' parameter above. A response without a body element leaves results(0) as Nothing, and
            ' the CType then returns Nothing instead of throwing.
            Dim results() As Object = Me.Invoke("CreateUserConfiguration", New Object() {CreateUserConfiguration1})
            Return CType(results(0),CreateUserConfigurationResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginCreateUserConfiguration(ByVal CreateUserConfiguration1 As CreateUserConfigurationType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The asynchronous start for CreateUserConfiguration. Failures during the request are
            ' not thrown here; they are held until EndCreateUserConfiguration.
            Return Me.BeginInvoke("CreateUserConfiguration", New Object() {CreateUserConfiguration1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndCreateUserConfiguration(ByVal asyncResult As System.IAsyncResult) As CreateUserConfigurationResponseType
            ' EndInvoke returns the same kind of one-element array that Invoke does, so both paths
            ' share the index-0 cast.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),CreateUserConfigurationResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CreateUserConfigurationAsync(ByVal CreateUserConfiguration1 As CreateUserConfigurationType)
            Me.CreateUserConfigurationAsync(CreateUserConfiguration1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CreateUserConfigurationAsync(ByVal CreateUserConfiguration1 As CreateUserConfigurationType, ByVal userState As Object)
            ' The cached callback field is per instance: two proxy objects each build their own on
            ' their first CreateUserConfigurationAsync.
            If (Me.CreateUserConfigurationOperationCompleted Is Nothing) Then
                Me.CreateUserConfigurationOperationCompleted = AddressOf Me.OnCreateUserConfigurationOperationCompleted
            End If
            Me.InvokeAsync("CreateUserConfiguration", New Object() {CreateUserConfiguration1}, Me.CreateUserConfigurationOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps the finished CreateUserConfiguration call for subscribers; the cast below matches
        ''' what InvokeAsync passes to its callback.
        ''' </summary>
        Private Sub OnCreateUserConfigurationOperationCompleted(ByVal arg As Object)
            If (Not (Me.CreateUserConfigurationCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CreateUserConfigurationCompleted(Me, New CreateUserConfigurationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' ServerVersionInfoValue is the only header in the list marked Out, so it is the only one
        ''' the reply can change; the other three are never written by the call.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/DeleteUserConfiguration", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function DeleteUserConfiguration(<System.Xml.Serialization.XmlElementAttribute("DeleteUserConfiguration", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal DeleteUserConfiguration1 As DeleteUserConfigurationType) As <System.Xml.Serialization.XmlElementAttribute("DeleteUserConfigurationResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> DeleteUserConfigurationResponseType
            ' Blocking delete call; it returns only after the server's response has been fully
            ' deserialized, or it throws.
            Dim results() As Object = Me.Invoke("DeleteUserConfiguration", New Object() {DeleteUserConfiguration1})
            Return CType(results(0),DeleteUserConfigurationResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginDeleteUserConfiguration(ByVal DeleteUserConfiguration1 As DeleteUserConfigurationType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' callback may be Nothing, in which case the caller has to poll or wait on the
            ' returned IAsyncResult and still call EndDeleteUserConfiguration to get the result or
            ' the error.
            Return Me.BeginInvoke("DeleteUserConfiguration", New Object() {DeleteUserConfiguration1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndDeleteUserConfiguration(ByVal asyncResult As System.IAsyncResult) As DeleteUserConfigurationResponseType
            ' This is the only point on the Begin/End path where a fault from
            ' DeleteUserConfiguration becomes an exception for the caller.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DeleteUserConfigurationResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub DeleteUserConfigurationAsync(ByVal DeleteUserConfiguration1 As DeleteUserConfigurationType)
            Me.DeleteUserConfigurationAsync(DeleteUserConfiguration1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub DeleteUserConfigurationAsync(ByVal DeleteUserConfiguration1 As DeleteUserConfigurationType, ByVal userState As Object)
            ' Caches the completion delegate on the first asynchronous delete; the same field is
            ' read again in the InvokeAsync call below.
            If (Me.DeleteUserConfigurationOperationCompleted Is Nothing) Then
                Me.DeleteUserConfigurationOperationCompleted = AddressOf Me.OnDeleteUserConfigurationOperationCompleted
            End If
            Me.InvokeAsync("DeleteUserConfiguration", New Object() {DeleteUserConfiguration1}, Me.DeleteUserConfigurationOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' The sender passed to handlers is this proxy; the response sits in the args built from
        ''' Results.
        ''' </summary>
        Private Sub OnDeleteUserConfigurationOperationCompleted(ByVal arg As Object)
            If (Not (Me.DeleteUserConfigurationCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DeleteUserConfigurationCompleted(Me, New DeleteUserConfigurationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The header list names members by string, so renaming ExchangeImpersonation,
        ''' RequestServerVersionValue, MailboxCulture or ServerVersionInfoValue in the class without
        ''' updating these strings breaks every method listed here.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetUserConfiguration", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function GetUserConfiguration(<System.Xml.Serialization.XmlElementAttribute("GetUserConfiguration", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetUserConfiguration1 As GetUserConfigurationType) As <System.Xml.Serialization.XmlElementAttribute("GetUserConfigurationResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetUserConfigurationResponseType
            ' Sends GetUserConfiguration as the bare body element and blocks until the reply is
            ' in; the Out header member is refreshed from that reply before this method returns.
            Dim results() As Object = Me.Invoke("GetUserConfiguration", New Object() {GetUserConfiguration1})
            Return CType(results(0),GetUserConfigurationResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginGetUserConfiguration(ByVal GetUserConfiguration1 As GetUserConfigurationType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts GetUserConfiguration without blocking; the result has to be collected with
            ' EndGetUserConfiguration using the returned IAsyncResult.
            Return Me.BeginInvoke("GetUserConfiguration", New Object() {GetUserConfiguration1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetUserConfiguration(ByVal asyncResult As System.IAsyncResult) As GetUserConfigurationResponseType
            ' Rethrows a fault or transport error from the request, then narrows index 0 to the
            ' typed response.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetUserConfigurationResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetUserConfigurationAsync(ByVal GetUserConfiguration1 As GetUserConfigurationType)
            Me.GetUserConfigurationAsync(GetUserConfiguration1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetUserConfigurationAsync(ByVal GetUserConfiguration1 As GetUserConfigurationType, ByVal userState As Object)
            ' Same once-only callback assignment as the other operations, keyed on its own field
            ' for GetUserConfiguration.
            If (Me.GetUserConfigurationOperationCompleted Is Nothing) Then
                Me.GetUserConfigurationOperationCompleted = AddressOf Me.OnGetUserConfigurationOperationCompleted
            End If
            Me.InvokeAsync("GetUserConfiguration", New Object() {GetUserConfiguration1}, Me.GetUserConfigurationOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Converts the completion data of GetUserConfiguration into the typed args only when a
        ''' handler is subscribed.
        ''' </summary>
        Private Sub OnGetUserConfigurationOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetUserConfigurationCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetUserConfigurationCompleted(Me, New GetUserConfigurationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' GetSpecificUserConfiguration is bound like GetUserConfiguration but with its own body
        ''' element and action URI, so the two are separate operations on the wire.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetSpecificUserConfiguration", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture")>  _
        Public Function GetSpecificUserConfiguration(<System.Xml.Serialization.XmlElementAttribute("GetSpecificUserConfiguration", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetSpecificUserConfiguration1 As GetSpecificUserConfigurationType) As <System.Xml.Serialization.XmlElementAttribute("GetSpecificUserConfigurationResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetSpecificUserConfigurationResponseType
            ' The name string picks this method's attributes; with Bare style the one argument
            ' becomes the entire SOAP body.
            Dim results() As Object = Me.Invoke("GetSpecificUserConfiguration", New Object() {GetSpecificUserConfiguration1})
            Return CType(results(0),GetSpecificUserConfigurationResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginGetSpecificUserConfiguration(ByVal GetSpecificUserConfiguration1 As GetSpecificUserConfigurationType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' BeginInvoke reuses the attribute metadata found by name, so the same string rule as
            ' in the blocking call applies here.
            Return Me.BeginInvoke("GetSpecificUserConfiguration", New Object() {GetSpecificUserConfiguration1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetSpecificUserConfiguration(ByVal asyncResult As System.IAsyncResult) As GetSpecificUserConfigurationResponseType
            ' Blocks if the request is still running, otherwise returns at once with the cached
            ' reply.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetSpecificUserConfigurationResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetSpecificUserConfigurationAsync(ByVal GetSpecificUserConfiguration1 As GetSpecificUserConfigurationType)
            Me.GetSpecificUserConfigurationAsync(GetSpecificUserConfiguration1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetSpecificUserConfigurationAsync(ByVal GetSpecificUserConfiguration1 As GetSpecificUserConfigurationType, ByVal userState As Object)
            ' Builds the GetSpecificUserConfiguration completion delegate only if no earlier call
            ' on this instance has done so.
            If (Me.GetSpecificUserConfigurationOperationCompleted Is Nothing) Then
                Me.GetSpecificUserConfigurationOperationCompleted = AddressOf Me.OnGetSpecificUserConfigurationOperationCompleted
            End If
            Me.InvokeAsync("GetSpecificUserConfiguration", New Object() {GetSpecificUserConfiguration1}, Me.GetSpecificUserConfigurationOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Passes Results, Error, Cancelled and UserState through unchanged into
        ''' GetSpecificUserConfigurationCompletedEventArgs.
        ''' </summary>
        Private Sub OnGetSpecificUserConfigurationOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetSpecificUserConfigurationCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetSpecificUserConfigurationCompleted(Me, New GetSpecificUserConfigurationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The last operation here, UpdateUserConfiguration, uses the same four headers in yet
        ''' another order, sending three and reading ServerVersionInfoValue back.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/UpdateUserConfiguration", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue")>  _
        Public Function UpdateUserConfiguration(<System.Xml.Serialization.XmlElementAttribute("UpdateUserConfiguration", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal UpdateUserConfiguration1 As UpdateUserConfigurationType) As <System.Xml.Serialization.XmlElementAttribute("UpdateUserConfigurationResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> UpdateUserConfigurationResponseType
            ' Invoke serializes UpdateUserConfiguration1 under the element and namespace given on
            ' its parameter attribute, then blocks until the response is parsed.
            Dim results() As Object = Me.Invoke("UpdateUserConfiguration", New Object() {UpdateUserConfiguration1})
            Return CType(results(0),UpdateUserConfigurationResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginUpdateUserConfiguration(ByVal UpdateUserConfiguration1 As UpdateUserConfigurationType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The returned IAsyncResult is the only handle on this request; losing it leaves the
            ' response uncollected.
            Return Me.BeginInvoke("UpdateUserConfiguration", New Object() {UpdateUserConfiguration1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndUpdateUserConfiguration(ByVal asyncResult As System.IAsyncResult) As UpdateUserConfigurationResponseType
            ' Converts index 0 of the finished call's result array to the typed response, or
            ' throws the stored failure.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),UpdateUserConfigurationResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UpdateUserConfigurationAsync(ByVal UpdateUserConfiguration1 As UpdateUserConfigurationType)
            Me.UpdateUserConfigurationAsync(UpdateUserConfiguration1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UpdateUserConfigurationAsync(ByVal UpdateUserConfiguration1 As UpdateUserConfigurationType, ByVal userState As Object)
            ' The first asynchronous UpdateUserConfiguration caches the handler; every later call
            ' reuses it.
            If (Me.UpdateUserConfigurationOperationCompleted Is Nothing) Then
                Me.UpdateUserConfigurationOperationCompleted = AddressOf Me.OnUpdateUserConfigurationOperationCompleted
            End If
            Me.InvokeAsync("UpdateUserConfiguration", New Object() {UpdateUserConfiguration1}, Me.UpdateUserConfigurationOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises UpdateUserConfigurationCompleted with this proxy as sender when the asynchronous
        ''' request ends, carrying success, error or cancellation alike.
        ''' </summary>
        Private Sub OnUpdateUserConfigurationOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateUserConfigurationCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateUserConfigurationCompleted(Me, New UpdateUserConfigurationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
    End Class
    
End Namespace
