' Calls an Exchange Web Services endpoint over SOAP for folder path creation, deleting, emptying,
' updating, moving and copying folders, subscribing and unsubscribing, reading events, and a
' streaming-events request. Most operations come in three forms: a blocking method that passes its
' single request object to the base Invoke and casts element 0 of the reply, a Begin/End pair over
' BeginInvoke and EndInvoke, and two event-based Async overloads. The Async form creates its
' completion delegate on first use, caches it in a per-operation field, and raises the matching
' Completed event only when a handler is attached. Header members named in the attributes are
' instance state shared by every call that lists them.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace EWS

    Partial Public Class ExchangeServiceBinding
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol


        ''' <summary>
        ''' Takes the IAsyncResult from a BeginInvoke of CreateFolderPath on this same instance.
        ''' EndInvoke blocks until the reply has arrived and rethrows any exception the call raised,
        ''' so the cast below runs only for a successful reply.
        ''' </summary>
        Public Function EndCreateFolderPath(ByVal asyncResult As System.IAsyncResult) As CreateFolderPathResponseType
            ' EndInvoke returns the decoded reply as an object array: the return value first, then
            ' any out parameters. This operation has no out parameters, so the array has length 1
            ' and index 0 is the response.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), CreateFolderPathResponseType)
        End Function

        ''' <summary>
        ''' Forwards Nothing as the caller state, so the completion event later reports Nothing as
        ''' UserState and the caller cannot use a state object to tell this call apart from others.
        ''' </summary>
        Public Overloads Sub CreateFolderPathAsync(ByVal CreateFolderPath1 As CreateFolderPathType)
            Me.CreateFolderPathAsync(CreateFolderPath1, Nothing)
        End Sub

        ''' <summary>
        ''' Starts the call and returns at once. The result comes back only through the
        ''' CreateFolderPathCompleted event, never as a return value.
        ''' </summary>
        Public Overloads Sub CreateFolderPathAsync(ByVal CreateFolderPath1 As CreateFolderPathType, ByVal userState As Object)
            ' The callback field stays Nothing until the first Async call for this operation.
            ' After that one delegate instance is reused by every later call on this proxy.
            If (Me.CreateFolderPathOperationCompleted Is Nothing) Then
                Me.CreateFolderPathOperationCompleted = AddressOf Me.OnCreateFolderPathOperationCompleted
            End If
            ' InvokeAsync captures the synchronization context current at this call and posts the
            ' callback through it, so in a UI application the completion event is raised on the
            ' thread that started the call. userState reaches the event unchanged and is the value
            ' CancelAsync takes to cancel this call.
            Me.InvokeAsync("CreateFolderPath", New Object() {CreateFolderPath1}, Me.CreateFolderPathOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Runs as the SendOrPostCallback for CreateFolderPath. It adapts the base class's generic
        ''' completion data into this operation's typed event arguments.
        ''' </summary>
        Private Sub OnCreateFolderPathOperationCompleted(ByVal arg As Object)
            ' CreateFolderPathCompletedEvent is the hidden field Visual Basic generates behind the
            ' CreateFolderPathCompleted event. It is Nothing while no handler is attached, and in
            ' that case no event args are built at all.
            If (Not (Me.CreateFolderPathCompletedEvent) Is Nothing) Then
                ' The argument arrives typed as Object to fit SendOrPostCallback. The cast
                ' recovers the InvokeCompletedEventArgs the base class posted.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are passed through as they are, so a
                ' handler can check for failure or cancellation before it reads the response.
                RaiseEvent CreateFolderPathCompleted(Me, New CreateFolderPathCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' RequestServerVersionValue, MailboxCulture and ExchangeImpersonation are sent as request
        ''' headers whenever those members hold a value. ServerVersionInfoValue has direction Out
        ''' and is overwritten from the reply's header. Bare parameter style with literal use makes
        ''' the argument itself the DeleteFolder body element in the messages namespace, with no
        ''' wrapper element. The first string is sent as the SOAPAction.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out), _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"), _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"), _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/DeleteFolder", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare), _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue")> _
        Public Function DeleteFolder(<System.Xml.Serialization.XmlElementAttribute("DeleteFolder", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal DeleteFolder1 As DeleteFolderType) As <System.Xml.Serialization.XmlElementAttribute("DeleteFolderResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> DeleteFolderResponseType
            ' Invoke blocks for the whole HTTP round trip. A SOAP fault returned by the server is
            ' thrown from here as a SoapException, so a fault never reaches the cast.
            Dim results() As Object = Me.Invoke("DeleteFolder", New Object() {DeleteFolder1})
            ' The string given to Invoke must equal this method's own name, because the base class
            ' uses it to find the method's serialization metadata and header bindings.
            Return CType(results(0), DeleteFolderResponseType)
        End Function

        ''' <summary>
        ''' Returns without blocking. The callback runs once the reply is in and is not marshalled
        ''' back to the caller's context, which differs from the Async/event form. asyncState is
        ''' exposed as the AsyncState of the returned IAsyncResult.
        ''' </summary>
        Public Function BeginDeleteFolder(ByVal DeleteFolder1 As DeleteFolderType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("DeleteFolder", New Object() {DeleteFolder1}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Pairs with BeginDeleteFolder. Until this is called, the response and any error stay held
        ''' inside the IAsyncResult.
        ''' </summary>
        Public Function EndDeleteFolder(ByVal asyncResult As System.IAsyncResult) As DeleteFolderResponseType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), DeleteFolderResponseType)
        End Function

        ''' <summary>
        ''' Same as the two-argument overload with no caller state.
        ''' </summary>
        Public Overloads Sub DeleteFolderAsync(ByVal DeleteFolder1 As DeleteFolderType)
            Me.DeleteFolderAsync(DeleteFolder1, Nothing)
        End Sub

        ''' <summary>
        ''' Shares the cached callback field with every other DeleteFolderAsync call on this
        ''' instance. Each call still gets its own completion event, told apart by userState.
        ''' </summary>
        Public Overloads Sub DeleteFolderAsync(ByVal DeleteFolder1 As DeleteFolderType, ByVal userState As Object)
            If (Me.DeleteFolderOperationCompleted Is Nothing) Then
                Me.DeleteFolderOperationCompleted = AddressOf Me.OnDeleteFolderOperationCompleted
            End If
            ' The request goes in a one-element array because the bare style maps exactly one
            ' parameter to the SOAP body.
            Me.InvokeAsync("DeleteFolder", New Object() {DeleteFolder1}, Me.DeleteFolderOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Raises DeleteFolderCompleted once per finished, failed or cancelled DeleteFolderAsync
        ''' call that had a handler attached when it completed.
        ''' </summary>
        Private Sub OnDeleteFolderOperationCompleted(ByVal arg As Object)
            ' The handler check happens when the call completes, not when it starts. A handler
            ' attached while the request is in flight is still notified.
            If (Not (Me.DeleteFolderCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DeleteFolderCompleted(Me, New DeleteFolderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Lists the same four headers as DeleteFolder in a different order, and the order has no
        ''' effect. A header value assigned for one call stays on the instance and is also sent by
        ''' every later call that lists that header.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"), _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/EmptyFolder", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare), _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"), _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"), _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)> _
        Public Function EmptyFolder(<System.Xml.Serialization.XmlElementAttribute("EmptyFolder", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal EmptyFolder1 As EmptyFolderType) As <System.Xml.Serialization.XmlElementAttribute("EmptyFolderResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> EmptyFolderResponseType
            ' The reply's EmptyFolderResponse element in the messages namespace is decoded into
            ' element 0 of the array that is returned.
            Dim results() As Object = Me.Invoke("EmptyFolder", New Object() {EmptyFolder1})
            Return CType(results(0), EmptyFolderResponseType)
        End Function

        ''' <summary>
        ''' Starts EmptyFolder on a background request. Call EndEmptyFolder with the returned
        ''' IAsyncResult, from the callback or afterwards, to get the response.
        ''' </summary>
        Public Function BeginEmptyFolder(ByVal EmptyFolder1 As EmptyFolderType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("EmptyFolder", New Object() {EmptyFolder1}, callback, asyncState)
        End Function

        ''' <summary>
        ''' If the request failed, the exception is thrown here rather than in BeginEmptyFolder.
        ''' </summary>
        Public Function EndEmptyFolder(ByVal asyncResult As System.IAsyncResult) As EmptyFolderResponseType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), EmptyFolderResponseType)
        End Function

        Public Overloads Sub EmptyFolderAsync(ByVal EmptyFolder1 As EmptyFolderType)
            Me.EmptyFolderAsync(EmptyFolder1, Nothing)
        End Sub

        ''' <summary>
        ''' The first call creates and stores the delegate. Later calls skip the assignment and pass
        ''' the stored delegate straight to InvokeAsync.
        ''' </summary>
        Public Overloads Sub EmptyFolderAsync(ByVal EmptyFolder1 As EmptyFolderType, ByVal userState As Object)
            If (Me.EmptyFolderOperationCompleted Is Nothing) Then
                Me.EmptyFolderOperationCompleted = AddressOf Me.OnEmptyFolderOperationCompleted
            End If
            Me.InvokeAsync("EmptyFolder", New Object() {EmptyFolder1}, Me.EmptyFolderOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Bridges the base completion callback to the public EmptyFolderCompleted event.
        ''' </summary>
        Private Sub OnEmptyFolderOperationCompleted(ByVal arg As Object)
            If (Not (Me.EmptyFolderCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent EmptyFolderCompleted(Me, New EmptyFolderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Among the operations in this class, only UpdateFolder also lists TimeZoneContext. A
        ''' value assigned to that member is sent with this request and is ignored by the other
        ''' calls shown here.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"), _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/UpdateFolder", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare), _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out), _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"), _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"), _
         System.Web.Services.Protocols.SoapHeaderAttribute("TimeZoneContext")> _
        Public Function UpdateFolder(<System.Xml.Serialization.XmlElementAttribute("UpdateFolder", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal UpdateFolder1 As UpdateFolderType) As <System.Xml.Serialization.XmlElementAttribute("UpdateFolderResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> UpdateFolderResponseType
            ' Both the outgoing TimeZoneContext header and the incoming ServerVersionInfoValue are
            ' handled by the base class around this single Invoke call.
            Dim results() As Object = Me.Invoke("UpdateFolder", New Object() {UpdateFolder1})
            Return CType(results(0), UpdateFolderResponseType)
        End Function

        ''' <summary>
        ''' Header values are read from the instance when the request is serialized. Changing a
        ''' header member right after this call may or may not affect a request that is already
        ''' starting.
        ''' </summary>
        Public Function BeginUpdateFolder(ByVal UpdateFolder1 As UpdateFolderType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("UpdateFolder", New Object() {UpdateFolder1}, callback, asyncState)
        End Function

        ''' <summary>
        ''' The cast assumes element 0 holds the UpdateFolderResponse built by the serializer for
        ''' this method's declared return type.
        ''' </summary>
        Public Function EndUpdateFolder(ByVal asyncResult As System.IAsyncResult) As UpdateFolderResponseType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), UpdateFolderResponseType)
        End Function

        Public Overloads Sub UpdateFolderAsync(ByVal UpdateFolder1 As UpdateFolderType)
            Me.UpdateFolderAsync(UpdateFolder1, Nothing)
        End Sub

        ''' <summary>
        ''' Event-based form of UpdateFolder. The typed response is read from the
        ''' UpdateFolderCompletedEventArgs passed to the handler.
        ''' </summary>
        Public Overloads Sub UpdateFolderAsync(ByVal UpdateFolder1 As UpdateFolderType, ByVal userState As Object)
            If (Me.UpdateFolderOperationCompleted Is Nothing) Then
                Me.UpdateFolderOperationCompleted = AddressOf Me.OnUpdateFolderOperationCompleted
            End If
            ' The operation name string ties this request to the UpdateFolder method's metadata,
            ' including its TimeZoneContext header.
            Me.InvokeAsync("UpdateFolder", New Object() {UpdateFolder1}, Me.UpdateFolderOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' When no UpdateFolderCompleted handler is attached, the result of the finished call is
        ''' dropped silently.
        ''' </summary>
        Private Sub OnUpdateFolderOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateFolderCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateFolderCompleted(Me, New UpdateFolderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Sends the same three request headers as the other folder calls and reads
        ''' ServerVersionInfoValue back from the reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"), _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"), _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"), _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/MoveFolder", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare), _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)> _
        Public Function MoveFolder(<System.Xml.Serialization.XmlElementAttribute("MoveFolder", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal MoveFolder1 As MoveFolderType) As <System.Xml.Serialization.XmlElementAttribute("MoveFolderResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> MoveFolderResponseType
            ' A MoveFolder request with a single argument produces args of length 1. The reply
            ' array likewise holds only the return value at index 0.
            Dim results() As Object = Me.Invoke("MoveFolder", New Object() {MoveFolder1})
            Return CType(results(0), MoveFolderResponseType)
        End Function

        ''' <summary>
        ''' Begin form of MoveFolder. Each call returns its own IAsyncResult, so several moves can
        ''' be pending at once and ended separately.
        ''' </summary>
        Public Function BeginMoveFolder(ByVal MoveFolder1 As MoveFolderType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("MoveFolder", New Object() {MoveFolder1}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Blocks if the MoveFolder call has not finished yet. When it has, it returns immediately.
        ''' </summary>
        Public Function EndMoveFolder(ByVal asyncResult As System.IAsyncResult) As MoveFolderResponseType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), MoveFolderResponseType)
        End Function

        Public Overloads Sub MoveFolderAsync(ByVal MoveFolder1 As MoveFolderType)
            Me.MoveFolderAsync(MoveFolder1, Nothing)
        End Sub

        ''' <summary>
        ''' The userState given here is the one the MoveFolderCompleted handler receives, letting a
        ''' single handler match the event to its request.
        ''' </summary>
        Public Overloads Sub MoveFolderAsync(ByVal MoveFolder1 As MoveFolderType, ByVal userState As Object)
            If (Me.MoveFolderOperationCompleted Is Nothing) Then
                Me.MoveFolderOperationCompleted = AddressOf Me.OnMoveFolderOperationCompleted
            End If
            Me.InvokeAsync("MoveFolder", New Object() {MoveFolder1}, Me.MoveFolderOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Only raises MoveFolderCompleted. The result is not stored anywhere on the proxy.
        ''' </summary>
        Private Sub OnMoveFolderOperationCompleted(ByVal arg As Object)
            If (Not (Me.MoveFolderCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent MoveFolderCompleted(Me, New MoveFolderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' CopyFolder uses the same header set as MoveFolder. Only the action, the element names
        ''' and the request and response types differ.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"), _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/CopyFolder", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare), _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"), _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"), _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)> _
        Public Function CopyFolder(<System.Xml.Serialization.XmlElementAttribute("CopyFolder", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal CopyFolder1 As CopyFolderType) As <System.Xml.Serialization.XmlElementAttribute("CopyFolderResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> CopyFolderResponseType
            ' The CopyFolder body element name and namespace come from the XmlElement attribute on
            ' the parameter, not from the parameter's own name.
            Dim results() As Object = Me.Invoke("CopyFolder", New Object() {CopyFolder1})
            Return CType(results(0), CopyFolderResponseType)
        End Function

        ''' <summary>
        ''' Passes callback and asyncState straight through to the base BeginInvoke.
        ''' </summary>
        Public Function BeginCopyFolder(ByVal CopyFolder1 As CopyFolderType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("CopyFolder", New Object() {CopyFolder1}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Gets the CopyFolder response or rethrows the call's exception.
        ''' </summary>
        Public Function EndCopyFolder(ByVal asyncResult As System.IAsyncResult) As CopyFolderResponseType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), CopyFolderResponseType)
        End Function

        Public Overloads Sub CopyFolderAsync(ByVal CopyFolder1 As CopyFolderType)
            Me.CopyFolderAsync(CopyFolder1, Nothing)
        End Sub

        ''' <summary>
        ''' Event-based CopyFolder. Completion is posted to the context captured at this call.
        ''' </summary>
        Public Overloads Sub CopyFolderAsync(ByVal CopyFolder1 As CopyFolderType, ByVal userState As Object)
            If (Me.CopyFolderOperationCompleted Is Nothing) Then
                Me.CopyFolderOperationCompleted = AddressOf Me.OnCopyFolderOperationCompleted
            End If
            Me.InvokeAsync("CopyFolder", New Object() {CopyFolder1}, Me.CopyFolderOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Wraps the completed CopyFolder call's data into CopyFolderCompletedEventArgs for
        ''' subscribers.
        ''' </summary>
        Private Sub OnCopyFolderOperationCompleted(ByVal arg As Object)
            If (Not (Me.CopyFolderCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CopyFolderCompleted(Me, New CopyFolderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Subscribe sends RequestServerVersionValue, MailboxCulture and ExchangeImpersonation and
        ''' reads back ServerVersionInfoValue, the same header handling as the folder operations.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"), _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/Subscribe", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare), _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"), _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"), _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)> _
        Public Function Subscribe(<System.Xml.Serialization.XmlElementAttribute("Subscribe", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal Subscribe1 As SubscribeType) As <System.Xml.Serialization.XmlElementAttribute("SubscribeResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> SubscribeResponseType
            ' The SubscribeType argument is serialized as the Subscribe body element, and the
            ' reply is decoded into SubscribeResponseType at index 0.
            Dim results() As Object = Me.Invoke("Subscribe", New Object() {Subscribe1})
            Return CType(results(0), SubscribeResponseType)
        End Function

        ''' <summary>
        ''' Non-blocking Subscribe. Collect the response with EndSubscribe using the returned
        ''' IAsyncResult.
        ''' </summary>
        Public Function BeginSubscribe(ByVal Subscribe1 As SubscribeType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Subscribe", New Object() {Subscribe1}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Returns the typed Subscribe response, or throws what the request threw.
        ''' </summary>
        Public Function EndSubscribe(ByVal asyncResult As System.IAsyncResult) As SubscribeResponseType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), SubscribeResponseType)
        End Function

        Public Overloads Sub SubscribeAsync(ByVal Subscribe1 As SubscribeType)
            Me.SubscribeAsync(Subscribe1, Nothing)
        End Sub

        ''' <summary>
        ''' Lazily wires OnSubscribeOperationCompleted into the SubscribeOperationCompleted field
        ''' before starting the call.
        ''' </summary>
        Public Overloads Sub SubscribeAsync(ByVal Subscribe1 As SubscribeType, ByVal userState As Object)
            If (Me.SubscribeOperationCompleted Is Nothing) Then
                Me.SubscribeOperationCompleted = AddressOf Me.OnSubscribeOperationCompleted
            End If
            Me.InvokeAsync("Subscribe", New Object() {Subscribe1}, Me.SubscribeOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Raises SubscribeCompleted with the results, error, cancel flag and state of the finished
        ''' call.
        ''' </summary>
        Private Sub OnSubscribeOperationCompleted(ByVal arg As Object)
            If (Not (Me.SubscribeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SubscribeCompleted(Me, New SubscribeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The four header attributes here match those on Subscribe. ServerVersionInfoValue is
        ''' again Out only and is replaced by each reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"), _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"), _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"), _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out), _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/Unsubscribe", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)> _
        Public Function Unsubscribe(<System.Xml.Serialization.XmlElementAttribute("Unsubscribe", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal Unsubscribe1 As UnsubscribeType) As <System.Xml.Serialization.XmlElementAttribute("UnsubscribeResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> UnsubscribeResponseType
            ' Blocking Unsubscribe. Returns only after the server's reply has been received and
            ' decoded.
            Dim results() As Object = Me.Invoke("Unsubscribe", New Object() {Unsubscribe1})
            Return CType(results(0), UnsubscribeResponseType)
        End Function

        ''' <summary>
        ''' Starts Unsubscribe without blocking the caller.
        ''' </summary>
        Public Function BeginUnsubscribe(ByVal Unsubscribe1 As UnsubscribeType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Unsubscribe", New Object() {Unsubscribe1}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Completes a pending Unsubscribe begun on this instance.
        ''' </summary>
        Public Function EndUnsubscribe(ByVal asyncResult As System.IAsyncResult) As UnsubscribeResponseType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), UnsubscribeResponseType)
        End Function

        Public Overloads Sub UnsubscribeAsync(ByVal Unsubscribe1 As UnsubscribeType)
            Me.UnsubscribeAsync(Unsubscribe1, Nothing)
        End Sub

        ''' <summary>
        ''' Event-based Unsubscribe. The response is delivered through UnsubscribeCompleted.
        ''' </summary>
        Public Overloads Sub UnsubscribeAsync(ByVal Unsubscribe1 As UnsubscribeType, ByVal userState As Object)
            If (Me.UnsubscribeOperationCompleted Is Nothing) Then
                Me.UnsubscribeOperationCompleted = AddressOf Me.OnUnsubscribeOperationCompleted
            End If
            Me.InvokeAsync("Unsubscribe", New Object() {Unsubscribe1}, Me.UnsubscribeOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Converts the base completion data into UnsubscribeCompletedEventArgs when a handler is
        ''' attached.
        ''' </summary>
        Private Sub OnUnsubscribeOperationCompleted(ByVal arg As Object)
            If (Not (Me.UnsubscribeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UnsubscribeCompleted(Me, New UnsubscribeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' GetEvents carries the same request and response headers as the other operations in this
        ''' class.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"), _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"), _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"), _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetEvents", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare), _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)> _
        Public Function GetEvents(<System.Xml.Serialization.XmlElementAttribute("GetEvents", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetEvents1 As GetEventsType) As <System.Xml.Serialization.XmlElementAttribute("GetEventsResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetEventsResponseType
            ' One GetEventsType request in, one GetEventsResponseType out at index 0 of the reply
            ' array.
            Dim results() As Object = Me.Invoke("GetEvents", New Object() {GetEvents1})
            Return CType(results(0), GetEventsResponseType)
        End Function

        ''' <summary>
        ''' Non-blocking GetEvents. The IAsyncResult it returns must be passed to EndGetEvents.
        ''' </summary>
        Public Function BeginGetEvents(ByVal GetEvents1 As GetEventsType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetEvents", New Object() {GetEvents1}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Throws the call's error if it failed, otherwise casts the single reply element.
        ''' </summary>
        Public Function EndGetEvents(ByVal asyncResult As System.IAsyncResult) As GetEventsResponseType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), GetEventsResponseType)
        End Function

        Public Overloads Sub GetEventsAsync(ByVal GetEvents1 As GetEventsType)
            Me.GetEventsAsync(GetEvents1, Nothing)
        End Sub

        ''' <summary>
        ''' The cached GetEventsOperationCompleted delegate is created once and then reused by each
        ''' later GetEventsAsync call.
        ''' </summary>
        Public Overloads Sub GetEventsAsync(ByVal GetEvents1 As GetEventsType, ByVal userState As Object)
            If (Me.GetEventsOperationCompleted Is Nothing) Then
                Me.GetEventsOperationCompleted = AddressOf Me.OnGetEventsOperationCompleted
            End If
            Me.InvokeAsync("GetEvents", New Object() {GetEvents1}, Me.GetEventsOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Delivers the finished GetEvents call to GetEventsCompleted subscribers.
        ''' </summary>
        Private Sub OnGetEventsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetEventsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetEventsCompleted(Me, New GetEventsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Lists the same four headers as GetEvents. The parameter and return attributes name the
        ''' GetStreamingEvents and GetStreamingEventsResponse elements in the messages namespace.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetEvents", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare), _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"), _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out), _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"), _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation")> _
        Public Function GetStreamingEvents(<System.Xml.Serialization.XmlElementAttribute("GetStreamingEvents", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetStreamingEvents1 As GetStreamingEventsType) As <System.Xml.Serialization.XmlElementAttribute("GetStreamingEventsResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetStreamingEventsResponseType
            ' This string must stay equal to the method name GetStreamingEvents so the base class
            ' finds the metadata built from this method's attributes.
            Dim results() As Object = Me.Invoke("GetStreamingEvents", New Object() {GetStreamingEvents1})

            ' Invoke has already read and decoded the whole reply by this point. Element 0 holds
            ' the response decoded from the GetStreamingEventsResponse element named on the return
            ' type.
            Return CType(results(0), GetStreamingEventsResponseType)
        End Function

    End Class


End Namespace
