' Exposes SOAP operations of a web service client, each in three calling styles that all go
' through the base SoapHttpClientProtocol. The styles are a blocking call over Invoke, a Begin/End
' pair over BeginInvoke and EndInvoke, and an event-based Async overload over InvokeAsync that
' reports through a private handler and a public Completed event. Every style sends the single
' request object as a one-element argument array under the operation's name, and reads the
' response from element zero. Header members named by the SoapHeader attributes are shared
' instance state: they are read when a request is serialized, and ServerVersionInfoValue is
' written back from each response.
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
        Public Overloads Sub ExpandDLAsync(ByVal ExpandDL1 As ExpandDLType)
            ' The one-argument overload passes Nothing as userState, so ExpandDLCompleted handlers
            ' see Nothing in UserState and cannot tell overlapping ExpandDL calls apart by it.
            Me.ExpandDLAsync(ExpandDL1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ExpandDLAsync(ByVal ExpandDL1 As ExpandDLType, ByVal userState As Object)
            ' The completion delegate is created on the first Async call and then reused. Every
            ' later ExpandDL call from this instance routes through the same handler without
            ' allocating a new delegate.
            If (Me.ExpandDLOperationCompleted Is Nothing) Then
                Me.ExpandDLOperationCompleted = AddressOf Me.OnExpandDLOperationCompleted
            End If
            ' InvokeAsync returns at once. The base class captures the caller's synchronization
            ' context, sends the request, and later posts the cached delegate with an
            ' InvokeCompletedEventArgs carrying results, error, cancel flag and userState. The
            ' handler therefore runs on the calling context, such as a forms UI thread.
            Me.InvokeAsync("ExpandDL", New Object() {ExpandDL1}, Me.ExpandDLOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the argument posted by InvokeAsync as a plain Object and rewraps it in the
        ''' operation-specific event argument type.
        ''' </summary>
        Private Sub OnExpandDLOperationCompleted(ByVal arg As Object)
            ' ExpandDLCompletedEvent is the hidden backing delegate of the ExpandDLCompleted
            ' event. When no handler is attached it is Nothing, and the outcome is dropped
            ' unreported, including any Error from a failed request.
            If (Not (Me.ExpandDLCompletedEvent) Is Nothing) Then
                ' The cast relies on InvokeAsync posting an InvokeCompletedEventArgs; any other
                ' argument would raise InvalidCastException here.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Handlers get the raw result array together with Error, Cancelled and UserState,
                ' so they need to check Error and Cancelled before using any result.
                RaiseEvent ExpandDLCompleted(Me, New ExpandDLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetServerTimeZones", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture")>  _
        Public Function GetServerTimeZones(<System.Xml.Serialization.XmlElementAttribute("GetServerTimeZones", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetServerTimeZones1 As GetServerTimeZonesType) As <System.Xml.Serialization.XmlElementAttribute("GetServerTimeZonesResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetServerTimeZonesResponseType
            ' Invoke locates this operation's SOAP metadata by the method name string, so the
            ' string has to match the method's own name or the call fails at run time. It blocks
            ' until the response arrives and throws SoapException on a SOAP fault or WebException
            ' on a transport failure. Only RequestServerVersionValue and MailboxCulture go out as
            ' headers here.
            Dim results() As Object = Me.Invoke("GetServerTimeZones", New Object() {GetServerTimeZones1})
            ' With the Bare parameter style the response body is the single
            ' GetServerTimeZonesResponse element, so the array holds that one deserialized object
            ' at index zero.
            Return CType(results(0),GetServerTimeZonesResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginGetServerTimeZones(ByVal GetServerTimeZones1 As GetServerTimeZonesType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the same request without blocking. callback runs when the response arrives,
            ' and asyncState comes back through the returned IAsyncResult's AsyncState.
            Return Me.BeginInvoke("GetServerTimeZones", New Object() {GetServerTimeZones1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetServerTimeZones(ByVal asyncResult As System.IAsyncResult) As GetServerTimeZonesResponseType
            ' EndInvoke waits if the request is still running and rethrows any failure here rather
            ' than in BeginGetServerTimeZones. asyncResult should be the value that
            ' BeginGetServerTimeZones returned.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The same cast as the blocking method, so both styles yield the same response type
            ' for the same request.
            Return CType(results(0),GetServerTimeZonesResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetServerTimeZonesAsync(ByVal GetServerTimeZones1 As GetServerTimeZonesType)
            ' Forwards with a userState of Nothing, exactly as the ExpandDL overload does.
            Me.GetServerTimeZonesAsync(GetServerTimeZones1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetServerTimeZonesAsync(ByVal GetServerTimeZones1 As GetServerTimeZonesType, ByVal userState As Object)
            ' GetServerTimeZonesOperationCompleted stays Nothing until the first call of this
            ' overload, then holds the delegate for all later ones.
            If (Me.GetServerTimeZonesOperationCompleted Is Nothing) Then
                Me.GetServerTimeZonesOperationCompleted = AddressOf Me.OnGetServerTimeZonesOperationCompleted
            End If
            ' Overlapping GetServerTimeZonesAsync calls complete in whatever order their responses
            ' arrive. The userState given here is the only link from a completion back to its
            ' request.
            Me.InvokeAsync("GetServerTimeZones", New Object() {GetServerTimeZones1}, Me.GetServerTimeZonesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetServerTimeZonesOperationCompleted(ByVal arg As Object)
            ' Without a subscriber to GetServerTimeZonesCompleted, results and errors from the
            ' asynchronous call are discarded.
            If (Not (Me.GetServerTimeZonesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' A new event argument object is built per completion, so handlers of separate
                ' calls never share one.
                RaiseEvent GetServerTimeZonesCompleted(Me, New GetServerTimeZonesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/FindFolder", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("TimeZoneContext"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue")>  _
        Public Function FindFolder(<System.Xml.Serialization.XmlElementAttribute("FindFolder", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal FindFolder1 As FindFolderType) As <System.Xml.Serialization.XmlElementAttribute("FindFolderResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> FindFolderResponseType
            ' FindFolder sends MailboxCulture, ExchangeImpersonation, ManagementRole,
            ' TimeZoneContext and RequestServerVersionValue, and receives ServerVersionInfoValue.
            ' Set those members on this instance before the call for them to take part in the
            ' request.
            Dim results() As Object = Me.Invoke("FindFolder", New Object() {FindFolder1})
            ' A SOAP fault never reaches this line, since Invoke throws first. A returned value
            ' means the body was read as a FindFolderResponse element.
            Return CType(results(0),FindFolderResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginFindFolder(ByVal FindFolder1 As FindFolderType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The returned IAsyncResult is the only handle for collecting this response. It must
            ' be passed to EndFindFolder, which is also where any failure surfaces.
            Return Me.BeginInvoke("FindFolder", New Object() {FindFolder1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndFindFolder(ByVal asyncResult As System.IAsyncResult) As FindFolderResponseType
            ' Calling EndFindFolder before the request finishes blocks the calling thread until
            ' the response arrives.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Index zero holds the deserialized FindFolderResponse body, as in the blocking
            ' FindFolder.
            Return CType(results(0),FindFolderResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub FindFolderAsync(ByVal FindFolder1 As FindFolderType)
            ' Forwards with no user state, so any pending FindFolder calls started this way are
            ' indistinguishable in FindFolderCompleted.
            Me.FindFolderAsync(FindFolder1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub FindFolderAsync(ByVal FindFolder1 As FindFolderType, ByVal userState As Object)
            ' Lazily creates the FindFolder completion delegate on first use and keeps it in its
            ' instance field.
            If (Me.FindFolderOperationCompleted Is Nothing) Then
                Me.FindFolderOperationCompleted = AddressOf Me.OnFindFolderOperationCompleted
            End If
            ' The argument array has one element because the Bare style maps the single FindFolder
            ' request object onto the whole SOAP body.
            Me.InvokeAsync("FindFolder", New Object() {FindFolder1}, Me.FindFolderOperationCompleted, userState)
        End Sub
        
        Private Sub OnFindFolderOperationCompleted(ByVal arg As Object)
            ' The explicit Nothing test also skips building FindFolderCompletedEventArgs when
            ' nobody listens.
            If (Not (Me.FindFolderCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raised on the context InvokeAsync captured, so handlers can touch objects bound
                ' to that context.
                RaiseEvent FindFolderCompleted(Me, New FindFolderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("DateTimePrecision"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("TimeZoneContext"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/FindItem", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation")>  _
        Public Function FindItem(<System.Xml.Serialization.XmlElementAttribute("FindItem", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal FindItem1 As FindItemType) As <System.Xml.Serialization.XmlElementAttribute("FindItemResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> FindItemResponseType
            ' Among the operations in this file, FindItem is the only one that also sends the
            ' DateTimePrecision header. It sends it alongside ManagementRole, TimeZoneContext,
            ' MailboxCulture, ExchangeImpersonation and RequestServerVersionValue.
            Dim results() As Object = Me.Invoke("FindItem", New Object() {FindItem1})
            ' Element zero is the deserialized FindItemResponse body element.
            Return CType(results(0),FindItemResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginFindItem(ByVal FindItem1 As FindItemType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Non-blocking form of FindItem. The request uses the header members as they stand on
            ' this instance.
            Return Me.BeginInvoke("FindItem", New Object() {FindItem1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndFindItem(ByVal asyncResult As System.IAsyncResult) As FindItemResponseType
            ' Any SOAP fault or transport error from BeginFindItem is rethrown here, not at the
            ' start of the request.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),FindItemResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub FindItemAsync(ByVal FindItem1 As FindItemType)
            ' Convenience overload: the completion carries Nothing as UserState.
            Me.FindItemAsync(FindItem1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub FindItemAsync(ByVal FindItem1 As FindItemType, ByVal userState As Object)
            ' The same lazy caching as the other operations: the delegate is made once per
            ' instance and reused.
            If (Me.FindItemOperationCompleted Is Nothing) Then
                Me.FindItemOperationCompleted = AddressOf Me.OnFindItemOperationCompleted
            End If
            ' Returns at once; the outcome arrives only through FindItemCompleted.
            Me.InvokeAsync("FindItem", New Object() {FindItem1}, Me.FindItemOperationCompleted, userState)
        End Sub
        
        Private Sub OnFindItemOperationCompleted(ByVal arg As Object)
            ' With no handler on FindItemCompleted, a failed asynchronous FindItem goes unnoticed.
            If (Not (Me.FindItemCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the four parts of the base completion data in the FindItem-specific
                ' argument type.
                RaiseEvent FindItemCompleted(Me, New FindItemCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("TimeZoneContext"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetFolder", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue")>  _
        Public Function GetFolder(<System.Xml.Serialization.XmlElementAttribute("GetFolder", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetFolder1 As GetFolderType) As <System.Xml.Serialization.XmlElementAttribute("GetFolderResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetFolderResponseType
            ' GetFolder sends the same headers as FindFolder. The XmlElement attribute on the
            ' parameter names the body element GetFolder in the messages namespace, so changing
            ' that name or namespace changes what the service receives.
            Dim results() As Object = Me.Invoke("GetFolder", New Object() {GetFolder1})
            Return CType(results(0),GetFolderResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginGetFolder(ByVal GetFolder1 As GetFolderType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begin half of the asynchronous GetFolder pattern; pair it with EndGetFolder.
            Return Me.BeginInvoke("GetFolder", New Object() {GetFolder1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetFolder(ByVal asyncResult As System.IAsyncResult) As GetFolderResponseType
            ' Waits for completion if needed, then returns or throws just as the blocking
            ' GetFolder would.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetFolderResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetFolderAsync(ByVal GetFolder1 As GetFolderType)
            ' Forwards with no user state.
            Me.GetFolderAsync(GetFolder1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetFolderAsync(ByVal GetFolder1 As GetFolderType, ByVal userState As Object)
            ' The delegate is cached in GetFolderOperationCompleted after the first call, so later
            ' calls reuse it.
            If (Me.GetFolderOperationCompleted Is Nothing) Then
                Me.GetFolderOperationCompleted = AddressOf Me.OnGetFolderOperationCompleted
            End If
            ' Sends GetFolder1 as the sole body element and posts the cached handler when the
            ' response arrives.
            Me.InvokeAsync("GetFolder", New Object() {GetFolder1}, Me.GetFolderOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetFolderOperationCompleted(ByVal arg As Object)
            ' Nothing is reported without a GetFolderCompleted subscriber, even if the call
            ' failed.
            If (Not (Me.GetFolderCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' UserState here is the object given to GetFolderAsync, or Nothing from the
                ' one-argument overload.
                RaiseEvent GetFolderCompleted(Me, New GetFolderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/UploadItems", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function UploadItems(<System.Xml.Serialization.XmlElementAttribute("UploadItems", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal UploadItems1 As UploadItemsType) As <System.Xml.Serialization.XmlElementAttribute("UploadItemsResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> UploadItemsResponseType
            ' UploadItems sends RequestServerVersionValue, ExchangeImpersonation and
            ' MailboxCulture but neither TimeZoneContext nor ManagementRole. Values in those two
            ' members have no effect on this call.
            Dim results() As Object = Me.Invoke("UploadItems", New Object() {UploadItems1})
            ' Casts the single body element of the response to UploadItemsResponseType.
            Return CType(results(0),UploadItemsResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginUploadItems(ByVal UploadItems1 As UploadItemsType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts UploadItems without blocking; asyncState is returned through the
            ' IAsyncResult.
            Return Me.BeginInvoke("UploadItems", New Object() {UploadItems1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndUploadItems(ByVal asyncResult As System.IAsyncResult) As UploadItemsResponseType
            ' Must receive the IAsyncResult from BeginUploadItems; failures are rethrown here.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),UploadItemsResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UploadItemsAsync(ByVal UploadItems1 As UploadItemsType)
            ' Forwards with a userState of Nothing.
            Me.UploadItemsAsync(UploadItems1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UploadItemsAsync(ByVal UploadItems1 As UploadItemsType, ByVal userState As Object)
            ' Creates the UploadItems completion delegate only once per instance.
            If (Me.UploadItemsOperationCompleted Is Nothing) Then
                Me.UploadItemsOperationCompleted = AddressOf Me.OnUploadItemsOperationCompleted
            End If
            ' Posts OnUploadItemsOperationCompleted on the captured context when the upload
            ' response arrives.
            Me.InvokeAsync("UploadItems", New Object() {UploadItems1}, Me.UploadItemsOperationCompleted, userState)
        End Sub
        
        Private Sub OnUploadItemsOperationCompleted(ByVal arg As Object)
            ' A failed upload with no UploadItemsCompleted handler attached is silently discarded.
            If (Not (Me.UploadItemsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UploadItemsCompleted(Me, New UploadItemsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/ExportItems", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture")>  _
        Public Function ExportItems(<System.Xml.Serialization.XmlElementAttribute("ExportItems", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal ExportItems1 As ExportItemsType) As <System.Xml.Serialization.XmlElementAttribute("ExportItemsResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ExportItemsResponseType
            ' ExportItems sends the same headers as UploadItems plus ManagementRole, and like it
            ' sends no TimeZoneContext.
            Dim results() As Object = Me.Invoke("ExportItems", New Object() {ExportItems1})
            Return CType(results(0),ExportItemsResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginExportItems(ByVal ExportItems1 As ExportItemsType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Asynchronous start of ExportItems; collect the result with EndExportItems.
            Return Me.BeginInvoke("ExportItems", New Object() {ExportItems1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndExportItems(ByVal asyncResult As System.IAsyncResult) As ExportItemsResponseType
            ' Blocks until done if needed and rethrows any error from the export request.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ExportItemsResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub ExportItemsAsync(ByVal ExportItems1 As ExportItemsType)
            ' Forwards with no user state.
            Me.ExportItemsAsync(ExportItems1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ExportItemsAsync(ByVal ExportItems1 As ExportItemsType, ByVal userState As Object)
            ' Lazily caches the ExportItems completion delegate.
            If (Me.ExportItemsOperationCompleted Is Nothing) Then
                Me.ExportItemsOperationCompleted = AddressOf Me.OnExportItemsOperationCompleted
            End If
            ' The request object becomes the whole ExportItems body element under the Bare style.
            Me.InvokeAsync("ExportItems", New Object() {ExportItems1}, Me.ExportItemsOperationCompleted, userState)
        End Sub
        
        Private Sub OnExportItemsOperationCompleted(ByVal arg As Object)
            ' Skips raising ExportItemsCompleted when no handler is attached, dropping errors with
            ' it.
            If (Not (Me.ExportItemsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExportItemsCompleted(Me, New ExportItemsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/ConvertId", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function ConvertId(<System.Xml.Serialization.XmlElementAttribute("ConvertId", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal ConvertId1 As ConvertIdType) As <System.Xml.Serialization.XmlElementAttribute("ConvertIdResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ConvertIdResponseType
            ' ConvertId sends only ExchangeImpersonation and RequestServerVersionValue, so
            ' MailboxCulture, TimeZoneContext and ManagementRole play no part in this call.
            ' ServerVersionInfoValue is still refreshed from the response.
            Dim results() As Object = Me.Invoke("ConvertId", New Object() {ConvertId1})
            ' Index zero is the ConvertIdResponse body element read from the reply.
            Return CType(results(0),ConvertIdResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginConvertId(ByVal ConvertId1 As ConvertIdType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts ConvertId without blocking; the header members are used as they stand on this
            ' instance.
            Return Me.BeginInvoke("ConvertId", New Object() {ConvertId1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndConvertId(ByVal asyncResult As System.IAsyncResult) As ConvertIdResponseType
            ' Rethrows any failure of the ConvertId request started by BeginConvertId.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ConvertIdResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub ConvertIdAsync(ByVal ConvertId1 As ConvertIdType)
            ' Forwards with a userState of Nothing.
            Me.ConvertIdAsync(ConvertId1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ConvertIdAsync(ByVal ConvertId1 As ConvertIdType, ByVal userState As Object)
            ' The ConvertId completion delegate is built once and kept for all later calls.
            If (Me.ConvertIdOperationCompleted Is Nothing) Then
                Me.ConvertIdOperationCompleted = AddressOf Me.OnConvertIdOperationCompleted
            End If
            ' Returns immediately; ConvertIdCompleted later delivers the result or error.
            Me.InvokeAsync("ConvertId", New Object() {ConvertId1}, Me.ConvertIdOperationCompleted, userState)
        End Sub
        
        Private Sub OnConvertIdOperationCompleted(ByVal arg As Object)
            ' No ConvertIdCompleted handler means the asynchronous outcome, including errors, is
            ' lost.
            If (Not (Me.ConvertIdCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ConvertIdCompleted(Me, New ConvertIdCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("TimeZoneContext"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/CreateFolder", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture")>  _
        Public Function CreateFolder(<System.Xml.Serialization.XmlElementAttribute("CreateFolder", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal CreateFolder1 As CreateFolderType) As <System.Xml.Serialization.XmlElementAttribute("CreateFolderResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> CreateFolderResponseType
            ' CreateFolder and CreateFolderPath share one header set: ExchangeImpersonation,
            ' TimeZoneContext, RequestServerVersionValue and MailboxCulture go out, and
            ' ServerVersionInfoValue comes back.
            Dim results() As Object = Me.Invoke("CreateFolder", New Object() {CreateFolder1})
            ' Casts the single CreateFolderResponse body element returned by Invoke.
            Return CType(results(0),CreateFolderResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginCreateFolder(ByVal CreateFolder1 As CreateFolderType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Non-blocking CreateFolder; collect its result with EndCreateFolder.
            Return Me.BeginInvoke("CreateFolder", New Object() {CreateFolder1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndCreateFolder(ByVal asyncResult As System.IAsyncResult) As CreateFolderResponseType
            ' Waits if necessary and surfaces any fault from the CreateFolder request here.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),CreateFolderResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CreateFolderAsync(ByVal CreateFolder1 As CreateFolderType)
            ' Forwards with no user state.
            Me.CreateFolderAsync(CreateFolder1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CreateFolderAsync(ByVal CreateFolder1 As CreateFolderType, ByVal userState As Object)
            ' The CreateFolder completion delegate is assigned once and reused afterwards.
            If (Me.CreateFolderOperationCompleted Is Nothing) Then
                Me.CreateFolderOperationCompleted = AddressOf Me.OnCreateFolderOperationCompleted
            End If
            ' Sends the request and later posts the cached handler on the captured context.
            Me.InvokeAsync("CreateFolder", New Object() {CreateFolder1}, Me.CreateFolderOperationCompleted, userState)
        End Sub
        
        Private Sub OnCreateFolderOperationCompleted(ByVal arg As Object)
            ' Without a CreateFolderCompleted handler the result and any error are dropped.
            If (Not (Me.CreateFolderCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CreateFolderCompleted(Me, New CreateFolderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/CreateFolderPath", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("TimeZoneContext")>  _
        Public Function CreateFolderPath(<System.Xml.Serialization.XmlElementAttribute("CreateFolderPath", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal CreateFolderPath1 As CreateFolderPathType) As <System.Xml.Serialization.XmlElementAttribute("CreateFolderPathResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> CreateFolderPathResponseType
            ' Like the other blocking calls, the operation name passed to Invoke must equal this
            ' method's name, and faults surface as exceptions.
            Dim results() As Object = Me.Invoke("CreateFolderPath", New Object() {CreateFolderPath1})
            Return CType(results(0),CreateFolderPathResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginCreateFolderPath(ByVal CreateFolderPath1 As CreateFolderPathType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts CreateFolderPath without blocking. The returned IAsyncResult is what an
            ' EndCreateFolderPath call needs to collect the response.
            Return Me.BeginInvoke("CreateFolderPath", New Object() {CreateFolderPath1}, callback, asyncState)
        End Function
        
    End Class
    
End Namespace
