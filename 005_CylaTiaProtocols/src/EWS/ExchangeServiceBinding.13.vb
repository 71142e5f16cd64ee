' Client-side SOAP calls for eight Exchange Web Services operations. Each call sends one bare
' document-literal body element in the EWS messages namespace and reads back one typed response
' element. Every operation can be called three ways: a blocking call through the base class
' Invoke, a Begin/End pair over BeginInvoke and EndInvoke, or an event-based Async overload pair
' over InvokeAsync that reports through a Completed event. Each path passes the operation name as
' a string, and the base class uses that string to find the method that carries the SOAP action
' and header attributes, so it must match the public method name exactly. The header attributes
' name members whose values go into the request, while ServerVersionInfoValue is marked Out and is
' filled from the response after a call.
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
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetNonIndexableItemDeta" & _
            "ils", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function GetNonIndexableItemDetails(<System.Xml.Serialization.XmlElementAttribute("GetNonIndexableItemDetails", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetNonIndexableItemDetails1 _
                    As GetNonIndexableItemDetailsType) As <System.Xml.Serialization.XmlElementAttribute("GetNonIndexableItemDetailsResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetNonIndexableItemDetailsResponseMessageType
            ' Invoke blocks until the reply arrives. It serializes the argument as the
            ' GetNonIndexableItemDetails element and attaches the RequestServerVersionValue and
            ' ManagementRole headers; this operation sends no impersonation or mailbox culture
            ' header. A SOAP fault or transport failure comes out of this line as an exception,
            ' not as a response object.
            Dim results() As Object = Me.Invoke("GetNonIndexableItemDetails", New Object() {GetNonIndexableItemDetails1})
            ' Invoke returns the return value first, followed by any ByRef values; with no ByRef
            ' parameters the array has one element, so index 0 holds the whole response. CType
            ' throws if that element is of another type, and a Nothing element converts to
            ' Nothing.
            Return CType(results(0), GetNonIndexableItemDetailsResponseMessageType)
        End Function

        '''<remarks/>
        Public Function BeginGetNonIndexableItemDetails(ByVal GetNonIndexableItemDetails1 As GetNonIndexableItemDetailsType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the same request without blocking; callback is run when it finishes, and
            ' asyncState travels on the returned IAsyncResult. Pass this same IAsyncResult to
            ' EndGetNonIndexableItemDetails later to collect the response or its exception.
            Return Me.BeginInvoke("GetNonIndexableItemDetails", New Object() {GetNonIndexableItemDetails1}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Function EndGetNonIndexableItemDetails(ByVal asyncResult As System.IAsyncResult) As GetNonIndexableItemDetailsResponseMessageType
            ' EndInvoke waits if the call is still running and rethrows any failure from the
            ' request, so errors from the Begin call appear here rather than in the callback.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), GetNonIndexableItemDetailsResponseMessageType)
        End Function

        '''<remarks/>
        Public Overloads Sub GetNonIndexableItemDetailsAsync(ByVal GetNonIndexableItemDetails1 As GetNonIndexableItemDetailsType)
            ' A Nothing userState leaves no way to tell the completions of overlapping calls
            ' apart; use the two-argument overload when several calls may be outstanding at once.
            Me.GetNonIndexableItemDetailsAsync(GetNonIndexableItemDetails1, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub GetNonIndexableItemDetailsAsync(ByVal GetNonIndexableItemDetails1 As GetNonIndexableItemDetailsType, ByVal userState As Object)
            ' The completion delegate is built only on the first event-based call and then reused,
            ' so later calls share one delegate instance.
            If (Me.GetNonIndexableItemDetailsOperationCompleted Is Nothing) Then
                ' AddressOf binds to this instance, so completions report through this object's
                ' own event.
                Me.GetNonIndexableItemDetailsOperationCompleted = AddressOf Me.OnGetNonIndexableItemDetailsOperationCompleted
            End If
            ' InvokeAsync returns at once. When the call ends, the base class invokes the cached
            ' delegate with an InvokeCompletedEventArgs that carries the results, the error, the
            ' cancellation flag and userState.
            Me.InvokeAsync("GetNonIndexableItemDetails", New Object() {GetNonIndexableItemDetails1}, Me.GetNonIndexableItemDetailsOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Turns the untyped completion callback from the base class into the typed
        ''' GetNonIndexableItemDetailsCompleted event.
        ''' </summary>
        Private Sub OnGetNonIndexableItemDetailsOperationCompleted(ByVal arg As Object)
            ' GetNonIndexableItemDetailsCompletedEvent is the hidden backing field that Visual
            ' Basic creates for the event. When no handler is attached it is Nothing, and the
            ' outcome, including any error, is dropped without notice.
            If (Not (Me.GetNonIndexableItemDetailsCompletedEvent) Is Nothing) Then
                ' The argument arrives as Object; the cast recovers the InvokeCompletedEventArgs
                ' that InvokeAsync supplies to this callback.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The handler receives the caller's original userState, which lets it match this
                ' completion to the call that started it.
                RaiseEvent GetNonIndexableItemDetailsCompleted(Me, New GetNonIndexableItemDetailsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/MarkAllItemsAsRead", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function MarkAllItemsAsRead(<System.Xml.Serialization.XmlElementAttribute("MarkAllItemsAsRead", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal MarkAllItemsAsRead1 As  _
                    MarkAllItemsAsReadType) As <System.Xml.Serialization.XmlElementAttribute("MarkAllItemsAsReadResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> MarkAllItemsAsReadResponseType
            ' This request carries the ExchangeImpersonation and MailboxCulture headers as well as
            ' RequestServerVersionValue, so whatever those members hold at call time is sent with
            ' it.
            Dim results() As Object = Me.Invoke("MarkAllItemsAsRead", New Object() {MarkAllItemsAsRead1})
            ' A fault never reaches this line because Invoke throws first; only a deserialized
            ' reply element is cast here.
            Return CType(results(0), MarkAllItemsAsReadResponseType)
        End Function

        '''<remarks/>
        Public Function BeginMarkAllItemsAsRead(ByVal MarkAllItemsAsRead1 As MarkAllItemsAsReadType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The string "MarkAllItemsAsRead" must equal the name of the method that bears the
            ' SOAP attributes, or the base class cannot resolve the operation's metadata.
            Return Me.BeginInvoke("MarkAllItemsAsRead", New Object() {MarkAllItemsAsRead1}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Function EndMarkAllItemsAsRead(ByVal asyncResult As System.IAsyncResult) As MarkAllItemsAsReadResponseType
            ' Pair this only with an IAsyncResult returned by BeginMarkAllItemsAsRead; element 0
            ' is then a MarkAllItemsAsReadResponseType.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), MarkAllItemsAsReadResponseType)
        End Function

        '''<remarks/>
        Public Overloads Sub MarkAllItemsAsReadAsync(ByVal MarkAllItemsAsRead1 As MarkAllItemsAsReadType)
            ' Forwards with no user state, so handlers of MarkAllItemsAsReadCompleted see Nothing
            ' as UserState.
            Me.MarkAllItemsAsReadAsync(MarkAllItemsAsRead1, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub MarkAllItemsAsReadAsync(ByVal MarkAllItemsAsRead1 As MarkAllItemsAsReadType, ByVal userState As Object)
            ' Each operation has its own cached delegate field, so this check and assignment never
            ' affect the delegates of the other operations.
            If (Me.MarkAllItemsAsReadOperationCompleted Is Nothing) Then
                Me.MarkAllItemsAsReadOperationCompleted = AddressOf Me.OnMarkAllItemsAsReadOperationCompleted
            End If
            ' The cached delegate is handed to InvokeAsync instead of a new one, so a delegate is
            ' created only on the first call.
            Me.InvokeAsync("MarkAllItemsAsRead", New Object() {MarkAllItemsAsRead1}, Me.MarkAllItemsAsReadOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Runs when an event-based MarkAllItemsAsRead call finishes, whether it succeeded, failed
        ''' or was cancelled.
        ''' </summary>
        Private Sub OnMarkAllItemsAsReadOperationCompleted(ByVal arg As Object)
            ' The check happens at completion time, not at start, so a handler attached after the
            ' call began still receives the result.
            If (Not (Me.MarkAllItemsAsReadCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Me is passed as sender, which lets one handler serve several proxy instances and
                ' tell them apart.
                RaiseEvent MarkAllItemsAsReadCompleted(Me, New MarkAllItemsAsReadCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/MarkAsJunk", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function MarkAsJunk(<System.Xml.Serialization.XmlElementAttribute("MarkAsJunk", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal MarkAsJunk1 As MarkAsJunkType) As <System.Xml.Serialization.XmlElementAttribute("MarkAsJunkResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> MarkAsJunkResponseType
            ' The header set matches MarkAllItemsAsRead: impersonation, the requested server
            ' version, mailbox culture, and the Out server version header refreshed from this
            ' reply.
            Dim results() As Object = Me.Invoke("MarkAsJunk", New Object() {MarkAsJunk1})
            Return CType(results(0), MarkAsJunkResponseType)
        End Function

        '''<remarks/>
        Public Function BeginMarkAsJunk(ByVal MarkAsJunk1 As MarkAsJunkType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The Begin/End pattern raises no event; the callback, or a wait on the returned
            ' IAsyncResult, is the only signal that the call has ended.
            Return Me.BeginInvoke("MarkAsJunk", New Object() {MarkAsJunk1}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Function EndMarkAsJunk(ByVal asyncResult As System.IAsyncResult) As MarkAsJunkResponseType
            ' Call this exactly once per Begin call, even if the response is not needed, so that
            ' any exception from the request is observed.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), MarkAsJunkResponseType)
        End Function

        '''<remarks/>
        Public Overloads Sub MarkAsJunkAsync(ByVal MarkAsJunk1 As MarkAsJunkType)
            ' Same as the two-argument overload with userState Nothing.
            Me.MarkAsJunkAsync(MarkAsJunk1, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub MarkAsJunkAsync(ByVal MarkAsJunk1 As MarkAsJunkType, ByVal userState As Object)
            ' Both Async overloads reach this point, so the delegate is set up on the first
            ' event-based MarkAsJunk call whichever overload is used.
            If (Me.MarkAsJunkOperationCompleted Is Nothing) Then
                Me.MarkAsJunkOperationCompleted = AddressOf Me.OnMarkAsJunkOperationCompleted
            End If
            ' The single argument is wrapped in a one-element array in the same way as in the
            ' synchronous and Begin paths, so all three paths send an identical request body.
            Me.InvokeAsync("MarkAsJunk", New Object() {MarkAsJunk1}, Me.MarkAsJunkOperationCompleted, userState)
        End Sub

        Private Sub OnMarkAsJunkOperationCompleted(ByVal arg As Object)
            ' Reads the MarkAsJunkCompleted backing field; when no handler is subscribed, a failed
            ' MarkAsJunk call reports nothing.
            If (Not (Me.MarkAsJunkCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Cancelled is copied straight from the base class arguments, so handlers can tell
                ' a cancelled call from one that failed with an error.
                RaiseEvent MarkAsJunkCompleted(Me, New MarkAsJunkCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/ReportMessage", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function ReportMessage(<System.Xml.Serialization.XmlElementAttribute("ReportMessage", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal ReportMessage1 As ReportMessageType) As <System.Xml.Serialization.XmlElementAttribute("ReportMessageResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ReportMessageResponseType
            ' ReportMessage sends the same four headers as MarkAsJunk; the attribute order
            ' differs, but that does not change which headers are sent.
            Dim results() As Object = Me.Invoke("ReportMessage", New Object() {ReportMessage1})
            ' The response is returned as is, with no check of its contents; any per-item result
            ' codes inside ReportMessageResponseType are left to the caller.
            Return CType(results(0), ReportMessageResponseType)
        End Function

        '''<remarks/>
        Public Function BeginReportMessage(ByVal ReportMessage1 As ReportMessageType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' asyncState is carried on the IAsyncResult only and is not passed to the request.
            Return Me.BeginInvoke("ReportMessage", New Object() {ReportMessage1}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Function EndReportMessage(ByVal asyncResult As System.IAsyncResult) As ReportMessageResponseType
            ' If the request failed, the exception surfaces here, so the cast below runs only for
            ' a successful reply.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), ReportMessageResponseType)
        End Function

        '''<remarks/>
        Public Overloads Sub ReportMessageAsync(ByVal ReportMessage1 As ReportMessageType)
            ' Delegates to the overload that takes state.
            Me.ReportMessageAsync(ReportMessage1, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub ReportMessageAsync(ByVal ReportMessage1 As ReportMessageType, ByVal userState As Object)
            ' First-use setup of the shared ReportMessage completion delegate.
            If (Me.ReportMessageOperationCompleted Is Nothing) Then
                Me.ReportMessageOperationCompleted = AddressOf Me.OnReportMessageOperationCompleted
            End If
            ' The operation name given here selects the same SOAP action and headers as the
            ' synchronous ReportMessage method.
            Me.InvokeAsync("ReportMessage", New Object() {ReportMessage1}, Me.ReportMessageOperationCompleted, userState)
        End Sub

        Private Sub OnReportMessageOperationCompleted(ByVal arg As Object)
            ' Without a subscriber the completed call is dropped silently, errors included.
            If (Not (Me.ReportMessageCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Each completion gets a fresh ReportMessageCompletedEventArgs built from the base
                ' class arguments.
                RaiseEvent ReportMessageCompleted(Me, New ReportMessageCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetAppManifests", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function GetAppManifests(<System.Xml.Serialization.XmlElementAttribute("GetAppManifests", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetAppManifests1 As  _
                    GetAppManifestsType) As <System.Xml.Serialization.XmlElementAttribute("GetAppManifestsResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetAppManifestsResponseType
            ' Only RequestServerVersionValue is sent with GetAppManifests; impersonation and
            ' mailbox culture are not attached, and ServerVersionInfoValue is updated from the
            ' reply.
            Dim results() As Object = Me.Invoke("GetAppManifests", New Object() {GetAppManifests1})
            ' Element 0 is the single GetAppManifestsResponse element named in the return
            ' attribute.
            Return CType(results(0), GetAppManifestsResponseType)
        End Function

        '''<remarks/>
        Public Function BeginGetAppManifests(ByVal GetAppManifests1 As GetAppManifestsType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Uses the same operation name as the synchronous call, so the same headers and SOAP
            ' action apply.
            Return Me.BeginInvoke("GetAppManifests", New Object() {GetAppManifests1}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Function EndGetAppManifests(ByVal asyncResult As System.IAsyncResult) As GetAppManifestsResponseType
            ' Blocks until the GetAppManifests request started by the matching Begin call has
            ' finished.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), GetAppManifestsResponseType)
        End Function

        '''<remarks/>
        Public Overloads Sub GetAppManifestsAsync(ByVal GetAppManifests1 As GetAppManifestsType)
            ' No user state is attached to this call.
            Me.GetAppManifestsAsync(GetAppManifests1, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub GetAppManifestsAsync(ByVal GetAppManifests1 As GetAppManifestsType, ByVal userState As Object)
            ' The delegate is cached after the first call, so repeated GetAppManifestsAsync calls
            ' skip the assignment below.
            If (Me.GetAppManifestsOperationCompleted Is Nothing) Then
                Me.GetAppManifestsOperationCompleted = AddressOf Me.OnGetAppManifestsOperationCompleted
            End If
            ' Returns immediately; the outcome arrives only through GetAppManifestsCompleted.
            Me.InvokeAsync("GetAppManifests", New Object() {GetAppManifests1}, Me.GetAppManifestsOperationCompleted, userState)
        End Sub

        Private Sub OnGetAppManifestsOperationCompleted(ByVal arg As Object)
            ' A Nothing backing field means no subscriber, and the result is discarded.
            If (Not (Me.GetAppManifestsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error and Cancelled are passed through unchanged, so handlers should inspect
                ' them before using any result.
                RaiseEvent GetAppManifestsCompleted(Me, New GetAppManifestsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/AddNewImContactToGroup", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function AddNewImContactToGroup(<System.Xml.Serialization.XmlElementAttribute("AddNewImContactToGroup", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal AddNewImContactToGroup1 _
                    As AddNewImContactToGroupType) As <System.Xml.Serialization.XmlElementAttribute("AddNewImContactToGroupResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> AddNewImContactToGroupResponseMessageType
            ' AddNewImContactToGroup carries all four headers: impersonation, mailbox culture, the
            ' requested version, and the Out server version.
            Dim results() As Object = Me.Invoke("AddNewImContactToGroup", New Object() {AddNewImContactToGroup1})
            ' The response type name ends in ResponseMessageType, matching the return element
            ' declared for this operation.
            Return CType(results(0), AddNewImContactToGroupResponseMessageType)
        End Function

        '''<remarks/>
        Public Function BeginAddNewImContactToGroup(ByVal AddNewImContactToGroup1 As AddNewImContactToGroupType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The request array is built the same way as in the synchronous path, so the same body
            ' is sent.
            Return Me.BeginInvoke("AddNewImContactToGroup", New Object() {AddNewImContactToGroup1}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Function EndAddNewImContactToGroup(ByVal asyncResult As System.IAsyncResult) As AddNewImContactToGroupResponseMessageType
            ' Yields the array the base class stored for this call; index 0 is the reply.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), AddNewImContactToGroupResponseMessageType)
        End Function

        '''<remarks/>
        Public Overloads Sub AddNewImContactToGroupAsync(ByVal AddNewImContactToGroup1 As AddNewImContactToGroupType)
            ' Convenience overload with no user state.
            Me.AddNewImContactToGroupAsync(AddNewImContactToGroup1, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub AddNewImContactToGroupAsync(ByVal AddNewImContactToGroup1 As AddNewImContactToGroupType, ByVal userState As Object)
            ' One-time binding of the completion delegate for AddNewImContactToGroup.
            If (Me.AddNewImContactToGroupOperationCompleted Is Nothing) Then
                Me.AddNewImContactToGroupOperationCompleted = AddressOf Me.OnAddNewImContactToGroupOperationCompleted
            End If
            ' userState travels to the completion callback unchanged and is not sent to the
            ' server.
            Me.InvokeAsync("AddNewImContactToGroup", New Object() {AddNewImContactToGroup1}, Me.AddNewImContactToGroupOperationCompleted, userState)
        End Sub

        Private Sub OnAddNewImContactToGroupOperationCompleted(ByVal arg As Object)
            ' Raises nothing when no handler is attached.
            If (Not (Me.AddNewImContactToGroupCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Sender is this proxy; the event args wrap the base class results.
                RaiseEvent AddNewImContactToGroupCompleted(Me, New AddNewImContactToGroupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/AddNewTelUriContactToGr" & _
            "oup", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare), _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"), _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"), _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out), _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation")> _
        Public Function AddNewTelUriContactToGroup(<System.Xml.Serialization.XmlElementAttribute("AddNewTelUriContactToGroup", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal AddNewTelUriContactToGroup1 _
                    As AddNewTelUriContactToGroupType) As <System.Xml.Serialization.XmlElementAttribute("AddNewTelUriContactToGroupResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> AddNewTelUriContactToGroupResponseMessageType
            ' AddNewTelUriContactToGroup lists its SOAP action attribute before its four headers;
            ' attribute order does not matter, and the same four headers as AddNewImContactToGroup
            ' are sent.
            Dim results() As Object = Me.Invoke("AddNewTelUriContactToGroup", New Object() {AddNewTelUriContactToGroup1})
            ' Casts the single response element to the TelUri response message type.
            Return CType(results(0), AddNewTelUriContactToGroupResponseMessageType)
        End Function

        '''<remarks/>
        Public Function BeginAddNewTelUriContactToGroup(ByVal AddNewTelUriContactToGroup1 As AddNewTelUriContactToGroupType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the call without blocking; finish it with EndAddNewTelUriContactToGroup.
            Return Me.BeginInvoke("AddNewTelUriContactToGroup", New Object() {AddNewTelUriContactToGroup1}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Function EndAddNewTelUriContactToGroup(ByVal asyncResult As System.IAsyncResult) As AddNewTelUriContactToGroupResponseMessageType
            ' Rethrows any request failure before the cast below can run.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), AddNewTelUriContactToGroupResponseMessageType)
        End Function

        '''<remarks/>
        Public Overloads Sub AddNewTelUriContactToGroupAsync(ByVal AddNewTelUriContactToGroup1 As AddNewTelUriContactToGroupType)
            ' Forwards with a Nothing state.
            Me.AddNewTelUriContactToGroupAsync(AddNewTelUriContactToGroup1, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub AddNewTelUriContactToGroupAsync(ByVal AddNewTelUriContactToGroup1 As AddNewTelUriContactToGroupType, ByVal userState As Object)
            ' Lazily creates the completion delegate shared by every
            ' AddNewTelUriContactToGroupAsync call.
            If (Me.AddNewTelUriContactToGroupOperationCompleted Is Nothing) Then
                Me.AddNewTelUriContactToGroupOperationCompleted = AddressOf Me.OnAddNewTelUriContactToGroupOperationCompleted
            End If
            ' Reports back only through AddNewTelUriContactToGroupCompleted.
            Me.InvokeAsync("AddNewTelUriContactToGroup", New Object() {AddNewTelUriContactToGroup1}, Me.AddNewTelUriContactToGroupOperationCompleted, userState)
        End Sub

        Private Sub OnAddNewTelUriContactToGroupOperationCompleted(ByVal arg As Object)
            ' No subscriber means the completion and any error are ignored.
            If (Not (Me.AddNewTelUriContactToGroupCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AddNewTelUriContactToGroupCompleted(Me, New AddNewTelUriContactToGroupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/AddImContactToGroup", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue")>  _
        Public Function AddImContactToGroup(<System.Xml.Serialization.XmlElementAttribute("AddImContactToGroup", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal AddImContactToGroup1 As  _
                    AddImContactToGroupType) As <System.Xml.Serialization.XmlElementAttribute("AddImContactToGroupResponse", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> AddImContactToGroupResponseMessageType
            ' AddImContactToGroup sends the same four headers as the other contact-group
            ' operations, read from the members at call time.
            Dim results() As Object = Me.Invoke("AddImContactToGroup", New Object() {AddImContactToGroup1})
            ' Index 0 holds the AddImContactToGroupResponse element.
            Return CType(results(0), AddImContactToGroupResponseMessageType)
        End Function

        '''<remarks/>
        Public Function BeginAddImContactToGroup(ByVal AddImContactToGroup1 As AddImContactToGroupType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Pair with EndAddImContactToGroup using the returned IAsyncResult.
            Return Me.BeginInvoke("AddImContactToGroup", New Object() {AddImContactToGroup1}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Function EndAddImContactToGroup(ByVal asyncResult As System.IAsyncResult) As AddImContactToGroupResponseMessageType
            ' Waits for completion if needed and surfaces any failure.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), AddImContactToGroupResponseMessageType)
        End Function

        '''<remarks/>
        Public Overloads Sub AddImContactToGroupAsync(ByVal AddImContactToGroup1 As AddImContactToGroupType)
            ' No user state is passed.
            Me.AddImContactToGroupAsync(AddImContactToGroup1, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub AddImContactToGroupAsync(ByVal AddImContactToGroup1 As AddImContactToGroupType, ByVal userState As Object)
            ' Delegate setup runs on the first event-based call only.
            If (Me.AddImContactToGroupOperationCompleted Is Nothing) Then
                Me.AddImContactToGroupOperationCompleted = AddressOf Me.OnAddImContactToGroupOperationCompleted
            End If
            ' Completion flows to OnAddImContactToGroupOperationCompleted through the cached
            ' delegate.
            Me.InvokeAsync("AddImContactToGroup", New Object() {AddImContactToGroup1}, Me.AddImContactToGroupOperationCompleted, userState)
        End Sub

        Private Sub OnAddImContactToGroupOperationCompleted(ByVal arg As Object)
            ' A Nothing backing field means no handler, so nothing is raised.
            If (Not (Me.AddImContactToGroupCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes Results, Error, Cancelled and UserState through to subscribers unchanged.
                RaiseEvent AddImContactToGroupCompleted(Me, New AddImContactToGroupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

    End Class

End Namespace
