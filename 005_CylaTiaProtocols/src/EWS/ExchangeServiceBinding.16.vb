' Sends Exchange Web Services SOAP requests for meeting time suggestions, user photos and meeting
' spaces, offering the operations through the SoapHttpClientProtocol base class in blocking,
' Begin/End and event-based forms. The blocking form passes the request to Invoke and casts the
' first result, and Begin/End wrap BeginInvoke and EndInvoke. The two-argument Async overloads
' call InvokeAsync with a completion delegate that each one stores in a field on first use. The
' completion handlers turn the framework's InvokeCompletedEventArgs into operation-specific event
' args and raise the matching Completed event. The operation name string ties every form back to
' its attributed blocking method, so that method's headers and SOAP action apply to all three
' forms.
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
        Public Overloads Sub FindAvailableMeetingTimesAsync(ByVal FindAvailableMeetingTimes1 As FindAvailableMeetingTimesType, ByVal userState As Object)
            ' The delegate field starts as Nothing, so the first call creates it and later calls
            ' reuse it; for example, two calls in a row both hand InvokeAsync the same delegate
            ' instance.
            If (Me.FindAvailableMeetingTimesOperationCompleted Is Nothing) Then
                Me.FindAvailableMeetingTimesOperationCompleted = AddressOf Me.OnFindAvailableMeetingTimesOperationCompleted
            End If
            ' The name must match a SOAP-attributed method on this class so the base class can
            ' find its action and headers. The call returns at once and the outcome arrives
            ' through the delegate, with userState carried through unchanged so callers can tell
            ' overlapping calls apart or cancel one through CancelAsync.
            Me.InvokeAsync("FindAvailableMeetingTimes", New Object() {FindAvailableMeetingTimes1}, Me.FindAvailableMeetingTimesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the InvokeCompletedEventArgs that InvokeAsync passes to the stored delegate
        ''' once the request finishes, fails or is cancelled.
        ''' </summary>
        Private Sub OnFindAvailableMeetingTimesOperationCompleted(ByVal arg As Object)
            ' Not binds looser than Is, so this tests that the event's backing field is not
            ' Nothing; with no subscriber the outcome, including any error, is dropped without
            ' building event args.
            If (Not (Me.FindAvailableMeetingTimesCompletedEvent) Is Nothing) Then
                ' The cast throws InvalidCastException for anything other than the
                ' InvokeCompletedEventArgs that InvokeAsync supplies.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are copied across as they are, so a
                ' failed or cancelled call still raises the event, carrying its exception in
                ' Error.
                RaiseEvent FindAvailableMeetingTimesCompleted(Me, New FindAvailableMeetingTimesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/FindMeetingTimeCandi"& _ 
            "dates", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function FindMeetingTimeCandidates(<System.Xml.Serialization.XmlElementAttribute("FindMeetingTimeCandidates", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal FindMeetingTimeCandidates1 As FindMeetingTimeCandidatesType) As <System.Xml.Serialization.XmlElementAttribute("FindMeetingTimeCandidatesResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> FindMeetingTimeCandidatesResponseMessageType
            ' Blocks until the reply arrives: before sending, the base class writes
            ' RequestServerVersionValue as a SOAP header, and afterwards it stores the returned
            ' server version header in ServerVersionInfoValue. A SOAP fault comes out of Invoke as
            ' an exception instead of a return value.
            Dim results() As Object = Me.Invoke("FindMeetingTimeCandidates", New Object() {FindMeetingTimeCandidates1})
            ' With the bare parameter style the reply body is one element, so the array holds one
            ' entry; for example, a single FindMeetingTimeCandidatesResponse element arrives as
            ' results(0). A Nothing entry passes through CType as Nothing.
            Return CType(results(0),FindMeetingTimeCandidatesResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginFindMeetingTimeCandidates(ByVal FindMeetingTimeCandidates1 As FindMeetingTimeCandidatesType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the same request without blocking; the returned IAsyncResult is the caller's
            ' handle for the call and is what EndFindMeetingTimeCandidates needs later.
            Return Me.BeginInvoke("FindMeetingTimeCandidates", New Object() {FindMeetingTimeCandidates1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndFindMeetingTimeCandidates(ByVal asyncResult As System.IAsyncResult) As FindMeetingTimeCandidatesResponseMessageType
            ' EndInvoke waits if the request is still running and rethrows any failure it met, so
            ' errors reach the caller here and not at BeginInvoke.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Unpacks the array the same way as the blocking form, so both paths yield the same
            ' response object.
            Return CType(results(0),FindMeetingTimeCandidatesResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub FindMeetingTimeCandidatesAsync(ByVal FindMeetingTimeCandidates1 As FindMeetingTimeCandidatesType)
            ' Passing Nothing as user state means completions of overlapping calls made through
            ' this overload cannot be told apart by UserState.
            Me.FindMeetingTimeCandidatesAsync(FindMeetingTimeCandidates1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub FindMeetingTimeCandidatesAsync(ByVal FindMeetingTimeCandidates1 As FindMeetingTimeCandidatesType, ByVal userState As Object)
            ' Checked on every call but assigned only once; after that the field stays set for the
            ' life of this instance.
            If (Me.FindMeetingTimeCandidatesOperationCompleted Is Nothing) Then
                Me.FindMeetingTimeCandidatesOperationCompleted = AddressOf Me.OnFindMeetingTimeCandidatesOperationCompleted
            End If
            Me.InvokeAsync("FindMeetingTimeCandidates", New Object() {FindMeetingTimeCandidates1}, Me.FindMeetingTimeCandidatesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards to FindMeetingTimeCandidatesCompleted only when someone has subscribed, in the
        ''' same way as the other completion handlers.
        ''' </summary>
        Private Sub OnFindMeetingTimeCandidatesOperationCompleted(ByVal arg As Object)
            If (Not (Me.FindMeetingTimeCandidatesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The raw Results array goes to FindMeetingTimeCandidatesCompletedEventArgs
                ' unopened, so picking out the response is left to that class.
                RaiseEvent FindMeetingTimeCandidatesCompleted(Me, New FindMeetingTimeCandidatesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetUserPhoto", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function GetUserPhoto(<System.Xml.Serialization.XmlElementAttribute("GetUserPhoto", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetUserPhoto1 As GetUserPhotoType) As <System.Xml.Serialization.XmlElementAttribute("GetUserPhotoResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetUserPhotoResponseMessageType
            ' GetUserPhoto sends the version header but not the ManagementRole header that the
            ' meeting space operations below add.
            Dim results() As Object = Me.Invoke("GetUserPhoto", New Object() {GetUserPhoto1})
            ' CType throws InvalidCastException if the deserialized element is anything other than
            ' a GetUserPhotoResponseMessageType.
            Return CType(results(0),GetUserPhotoResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginGetUserPhoto(ByVal GetUserPhoto1 As GetUserPhotoType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Callback and asyncState go straight to BeginInvoke; the callback runs once the
            ' request completes and can read asyncState back from the IAsyncResult's AsyncState.
            Return Me.BeginInvoke("GetUserPhoto", New Object() {GetUserPhoto1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetUserPhoto(ByVal asyncResult As System.IAsyncResult) As GetUserPhotoResponseMessageType
            ' Expects the IAsyncResult that BeginGetUserPhoto returned, and blocks until that call
            ' has finished.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetUserPhotoResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetUserPhotoAsync(ByVal GetUserPhoto1 As GetUserPhotoType)
            ' Convenience overload that supplies no user state and otherwise behaves exactly like
            ' the two-argument form.
            Me.GetUserPhotoAsync(GetUserPhoto1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetUserPhotoAsync(ByVal GetUserPhoto1 As GetUserPhotoType, ByVal userState As Object)
            ' Stores the handler delegate lazily, so no delegate is created for this operation
            ' until the first asynchronous photo request.
            If (Me.GetUserPhotoOperationCompleted Is Nothing) Then
                Me.GetUserPhotoOperationCompleted = AddressOf Me.OnGetUserPhotoOperationCompleted
            End If
            ' Returns before the photo is fetched; the response reaches callers only through the
            ' GetUserPhotoCompleted event.
            Me.InvokeAsync("GetUserPhoto", New Object() {GetUserPhoto1}, Me.GetUserPhotoOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetUserPhotoOperationCompleted(ByVal arg As Object)
            ' The subscriber check happens when the reply arrives, not when the call starts, so a
            ' handler attached after GetUserPhotoAsync returns still receives the result.
            If (Not (Me.GetUserPhotoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' UserState here is the object given to the two-argument overload, or Nothing when
                ' the one-argument overload was used.
                RaiseEvent GetUserPhotoCompleted(Me, New GetUserPhotoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/SetUserPhoto", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function SetUserPhoto(<System.Xml.Serialization.XmlElementAttribute("SetUserPhoto", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal SetUserPhoto1 As SetUserPhotoType) As <System.Xml.Serialization.XmlElementAttribute("SetUserPhotoResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> SetUserPhotoResponseMessageType
            ' Uses the same header set as GetUserPhoto: the request version is sent and the
            ' server's version is written back into ServerVersionInfoValue.
            Dim results() As Object = Me.Invoke("SetUserPhoto", New Object() {SetUserPhoto1})
            ' One bare response element is expected, so only results(0) is read and converted.
            Return CType(results(0),SetUserPhotoResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginSetUserPhoto(ByVal SetUserPhoto1 As SetUserPhotoType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Nothing is sent to the server until BeginInvoke runs here; the photo request travels
            ' as the bare SOAP body.
            Return Me.BeginInvoke("SetUserPhoto", New Object() {SetUserPhoto1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndSetUserPhoto(ByVal asyncResult As System.IAsyncResult) As SetUserPhotoResponseMessageType
            ' Rethrows a failed SetUserPhoto request at this point, so a caller using Begin/End
            ' handles errors here.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),SetUserPhotoResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SetUserPhotoAsync(ByVal SetUserPhoto1 As SetUserPhotoType)
            ' Delegates to the two-argument overload with Nothing as the state.
            Me.SetUserPhotoAsync(SetUserPhoto1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SetUserPhotoAsync(ByVal SetUserPhoto1 As SetUserPhotoType, ByVal userState As Object)
            ' All SetUserPhoto calls on this instance share this one delegate, so userState is the
            ' only per-call value that tells their completions apart.
            If (Me.SetUserPhotoOperationCompleted Is Nothing) Then
                Me.SetUserPhotoOperationCompleted = AddressOf Me.OnSetUserPhotoOperationCompleted
            End If
            ' The request object is wrapped in a one-element array because the operation takes one
            ' bare body parameter.
            Me.InvokeAsync("SetUserPhoto", New Object() {SetUserPhoto1}, Me.SetUserPhotoOperationCompleted, userState)
        End Sub
        
        Private Sub OnSetUserPhotoOperationCompleted(ByVal arg As Object)
            ' Skips event construction entirely when SetUserPhotoCompleted has no handlers.
            If (Not (Me.SetUserPhotoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the outcome for SetUserPhotoCompleted, passing on Cancelled so subscribers
                ' can tell a cancelled call from a failed one.
                RaiseEvent SetUserPhotoCompleted(Me, New SetUserPhotoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetMeetingSpace", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function GetMeetingSpace(<System.Xml.Serialization.XmlElementAttribute("GetMeetingSpace", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetMeetingSpace1 As GetMeetingSpaceType) As <System.Xml.Serialization.XmlElementAttribute("GetMeetingSpaceResponseMessage", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetMeetingSpaceResponseMessageType
            ' Meeting space operations also send the ManagementRole header, so whatever
            ' ManagementRole holds when the call starts travels with the request alongside the
            ' version header.
            Dim results() As Object = Me.Invoke("GetMeetingSpace", New Object() {GetMeetingSpace1})
            ' The reply element here is GetMeetingSpaceResponseMessage rather than a name ending
            ' in Response as in the photo calls; the return XmlElementAttribute has to match the
            ' element the server sends.
            Return CType(results(0),GetMeetingSpaceResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginGetMeetingSpace(ByVal GetMeetingSpace1 As GetMeetingSpaceType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Uses the attributes of GetMeetingSpace, ManagementRole included, because the name
            ' passed to BeginInvoke looks them up.
            Return Me.BeginInvoke("GetMeetingSpace", New Object() {GetMeetingSpace1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetMeetingSpace(ByVal asyncResult As System.IAsyncResult) As GetMeetingSpaceResponseMessageType
            ' Returns the same GetMeetingSpaceResponseMessageType as the blocking call after
            ' waiting for completion.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetMeetingSpaceResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetMeetingSpaceAsync(ByVal GetMeetingSpace1 As GetMeetingSpaceType)
            Me.GetMeetingSpaceAsync(GetMeetingSpace1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetMeetingSpaceAsync(ByVal GetMeetingSpace1 As GetMeetingSpaceType, ByVal userState As Object)
            ' Binds the completion handler on first use; later GetMeetingSpaceAsync calls skip the
            ' assignment.
            If (Me.GetMeetingSpaceOperationCompleted Is Nothing) Then
                Me.GetMeetingSpaceOperationCompleted = AddressOf Me.OnGetMeetingSpaceOperationCompleted
            End If
            ' Returns at once; the result is delivered through GetMeetingSpaceCompleted.
            Me.InvokeAsync("GetMeetingSpace", New Object() {GetMeetingSpace1}, Me.GetMeetingSpaceOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetMeetingSpaceOperationCompleted(ByVal arg As Object)
            ' With no GetMeetingSpaceCompleted subscriber the response is discarded.
            If (Not (Me.GetMeetingSpaceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Builds GetMeetingSpaceCompletedEventArgs from the framework's completion data
                ' and raises it with this client as sender.
                RaiseEvent GetMeetingSpaceCompleted(Me, New GetMeetingSpaceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/DeleteMeetingSpace", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function DeleteMeetingSpace(<System.Xml.Serialization.XmlElementAttribute("DeleteMeetingSpace", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal DeleteMeetingSpace1 As DeleteMeetingSpaceType) As <System.Xml.Serialization.XmlElementAttribute("DeleteMeetingSpaceResponseMessage", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> DeleteMeetingSpaceResponseMessageType
            ' Sends the same three headers as GetMeetingSpace; the different order of the
            ' attributes on this method does not change which headers go out.
            Dim results() As Object = Me.Invoke("DeleteMeetingSpace", New Object() {DeleteMeetingSpace1})
            ' Converts the single reply element to DeleteMeetingSpaceResponseMessageType.
            Return CType(results(0),DeleteMeetingSpaceResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginDeleteMeetingSpace(ByVal DeleteMeetingSpace1 As DeleteMeetingSpaceType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The returned IAsyncResult must be handed to EndDeleteMeetingSpace to finish the call
            ' and collect its result.
            Return Me.BeginInvoke("DeleteMeetingSpace", New Object() {DeleteMeetingSpace1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndDeleteMeetingSpace(ByVal asyncResult As System.IAsyncResult) As DeleteMeetingSpaceResponseMessageType
            ' Blocks until the delete request completes and rethrows any failure from it.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DeleteMeetingSpaceResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub DeleteMeetingSpaceAsync(ByVal DeleteMeetingSpace1 As DeleteMeetingSpaceType)
            ' Starts the delete with no user state, so its completion carries Nothing in
            ' UserState.
            Me.DeleteMeetingSpaceAsync(DeleteMeetingSpace1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub DeleteMeetingSpaceAsync(ByVal DeleteMeetingSpace1 As DeleteMeetingSpaceType, ByVal userState As Object)
            ' Sets up the DeleteMeetingSpace completion delegate once per instance.
            If (Me.DeleteMeetingSpaceOperationCompleted Is Nothing) Then
                Me.DeleteMeetingSpaceOperationCompleted = AddressOf Me.OnDeleteMeetingSpaceOperationCompleted
            End If
            ' Headers are read from this instance when the request is sent, so changing
            ' ManagementRole before this call affects the request.
            Me.InvokeAsync("DeleteMeetingSpace", New Object() {DeleteMeetingSpace1}, Me.DeleteMeetingSpaceOperationCompleted, userState)
        End Sub
        
        Private Sub OnDeleteMeetingSpaceOperationCompleted(ByVal arg As Object)
            ' Raises DeleteMeetingSpaceCompleted only when it has subscribers, in the same way as
            ' the other handlers.
            If (Not (Me.DeleteMeetingSpaceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Errors and cancellation reach subscribers through the event args instead of
                ' being thrown on this thread.
                RaiseEvent DeleteMeetingSpaceCompleted(Me, New DeleteMeetingSpaceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/UpdateMeetingSpace", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole")>  _
        Public Function UpdateMeetingSpace(<System.Xml.Serialization.XmlElementAttribute("UpdateMeetingSpace", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal UpdateMeetingSpace1 As UpdateMeetingSpaceType) As <System.Xml.Serialization.XmlElementAttribute("UpdateMeetingSpaceResponseMessage", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> UpdateMeetingSpaceResponseMessageType
            ' Invoke looks up this method by the name UpdateMeetingSpace, so renaming either the
            ' method or the string breaks the lookup of its SOAP action and headers.
            Dim results() As Object = Me.Invoke("UpdateMeetingSpace", New Object() {UpdateMeetingSpace1})
            ' Expects one UpdateMeetingSpaceResponseMessage element as the reply body.
            Return CType(results(0),UpdateMeetingSpaceResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginUpdateMeetingSpace(ByVal UpdateMeetingSpace1 As UpdateMeetingSpaceType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Nonblocking counterpart of UpdateMeetingSpace, with the same headers and SOAP
            ' action.
            Return Me.BeginInvoke("UpdateMeetingSpace", New Object() {UpdateMeetingSpace1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndUpdateMeetingSpace(ByVal asyncResult As System.IAsyncResult) As UpdateMeetingSpaceResponseMessageType
            ' Finishes the update started by BeginUpdateMeetingSpace and unpacks its response.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),UpdateMeetingSpaceResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UpdateMeetingSpaceAsync(ByVal UpdateMeetingSpace1 As UpdateMeetingSpaceType)
            ' Same as calling the two-argument overload with Nothing as state.
            Me.UpdateMeetingSpaceAsync(UpdateMeetingSpace1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UpdateMeetingSpaceAsync(ByVal UpdateMeetingSpace1 As UpdateMeetingSpaceType, ByVal userState As Object)
            ' Creates the UpdateMeetingSpace completion delegate on the first asynchronous update
            ' only.
            If (Me.UpdateMeetingSpaceOperationCompleted Is Nothing) Then
                Me.UpdateMeetingSpaceOperationCompleted = AddressOf Me.OnUpdateMeetingSpaceOperationCompleted
            End If
            ' Queues the update; completion is reported through UpdateMeetingSpaceCompleted.
            Me.InvokeAsync("UpdateMeetingSpace", New Object() {UpdateMeetingSpace1}, Me.UpdateMeetingSpaceOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateMeetingSpaceOperationCompleted(ByVal arg As Object)
            ' A missing subscriber means the update's outcome is not reported anywhere.
            If (Not (Me.UpdateMeetingSpaceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Forwards Results, Error, Cancelled and UserState into
                ' UpdateMeetingSpaceCompletedEventArgs.
                RaiseEvent UpdateMeetingSpaceCompleted(Me, New UpdateMeetingSpaceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/CreateMeetingSpace", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue")>  _
        Public Function CreateMeetingSpace(<System.Xml.Serialization.XmlElementAttribute("CreateMeetingSpace", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal CreateMeetingSpace1 As CreateMeetingSpaceType) As <System.Xml.Serialization.XmlElementAttribute("CreateMeetingSpaceResponseMessage", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> CreateMeetingSpaceResponseMessageType
            ' Sends the ManagementRole and request version headers and reads the server version
            ' header back, as the other meeting space calls do.
            Dim results() As Object = Me.Invoke("CreateMeetingSpace", New Object() {CreateMeetingSpace1})
            ' Converts the CreateMeetingSpaceResponseMessage element to its response type.
            Return CType(results(0),CreateMeetingSpaceResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginCreateMeetingSpace(ByVal CreateMeetingSpace1 As CreateMeetingSpaceType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts creation without waiting; pair it with EndCreateMeetingSpace.
            Return Me.BeginInvoke("CreateMeetingSpace", New Object() {CreateMeetingSpace1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndCreateMeetingSpace(ByVal asyncResult As System.IAsyncResult) As CreateMeetingSpaceResponseMessageType
            ' Waits for the create request and returns its response, rethrowing any failure.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),CreateMeetingSpaceResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CreateMeetingSpaceAsync(ByVal CreateMeetingSpace1 As CreateMeetingSpaceType)
            ' Starts creation with no user state attached.
            Me.CreateMeetingSpaceAsync(CreateMeetingSpace1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CreateMeetingSpaceAsync(ByVal CreateMeetingSpace1 As CreateMeetingSpaceType, ByVal userState As Object)
            ' Caches the CreateMeetingSpace completion delegate on first use.
            If (Me.CreateMeetingSpaceOperationCompleted Is Nothing) Then
                Me.CreateMeetingSpaceOperationCompleted = AddressOf Me.OnCreateMeetingSpaceOperationCompleted
            End If
            ' Hands the request to InvokeAsync; the caller learns the outcome from
            ' CreateMeetingSpaceCompleted.
            Me.InvokeAsync("CreateMeetingSpace", New Object() {CreateMeetingSpace1}, Me.CreateMeetingSpaceOperationCompleted, userState)
        End Sub
        
        Private Sub OnCreateMeetingSpaceOperationCompleted(ByVal arg As Object)
            ' Builds no event args when nothing listens to CreateMeetingSpaceCompleted.
            If (Not (Me.CreateMeetingSpaceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises CreateMeetingSpaceCompleted with this client as sender and the completion
                ' data copied in.
                RaiseEvent CreateMeetingSpaceCompleted(Me, New CreateMeetingSpaceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ManagementRole"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/FindMeetingSpaceByJo"& _ 
            "inUrl", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function FindMeetingSpaceByJoinUrl(<System.Xml.Serialization.XmlElementAttribute("FindMeetingSpaceByJoinUrl", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal FindMeetingSpaceByJoinUrl1 As FindMeetingSpaceByJoinUrlType) As <System.Xml.Serialization.XmlElementAttribute("FindMeetingSpaceByJoinUrlResponseMessage", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> FindMeetingSpaceByJoinUrlResponseMessageType
            ' The SOAP action literal in the attribute is split over two source lines and joined
            ' with &, giving one action string that ends in FindMeetingSpaceByJoinUrl.
            Dim results() As Object = Me.Invoke("FindMeetingSpaceByJoinUrl", New Object() {FindMeetingSpaceByJoinUrl1})
            ' Expects the FindMeetingSpaceByJoinUrlResponseMessage element as the single reply
            ' entry.
            Return CType(results(0),FindMeetingSpaceByJoinUrlResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginFindMeetingSpaceByJoinUrl(ByVal FindMeetingSpaceByJoinUrl1 As FindMeetingSpaceByJoinUrlType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Nonblocking form of the join URL lookup, sending the same headers through the shared
            ' method name.
            Return Me.BeginInvoke("FindMeetingSpaceByJoinUrl", New Object() {FindMeetingSpaceByJoinUrl1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndFindMeetingSpaceByJoinUrl(ByVal asyncResult As System.IAsyncResult) As FindMeetingSpaceByJoinUrlResponseMessageType
            ' Completes the lookup begun by BeginFindMeetingSpaceByJoinUrl and unpacks its single
            ' result.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),FindMeetingSpaceByJoinUrlResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub FindMeetingSpaceByJoinUrlAsync(ByVal FindMeetingSpaceByJoinUrl1 As FindMeetingSpaceByJoinUrlType)
            ' Starts the lookup with Nothing as user state.
            Me.FindMeetingSpaceByJoinUrlAsync(FindMeetingSpaceByJoinUrl1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub FindMeetingSpaceByJoinUrlAsync(ByVal FindMeetingSpaceByJoinUrl1 As FindMeetingSpaceByJoinUrlType, ByVal userState As Object)
            ' Assigns the lookup's completion delegate only if no earlier call has done so.
            If (Me.FindMeetingSpaceByJoinUrlOperationCompleted Is Nothing) Then
                Me.FindMeetingSpaceByJoinUrlOperationCompleted = AddressOf Me.OnFindMeetingSpaceByJoinUrlOperationCompleted
            End If
            ' Returns immediately; the lookup result is delivered through the stored completion
            ' delegate together with userState.
            Me.InvokeAsync("FindMeetingSpaceByJoinUrl", New Object() {FindMeetingSpaceByJoinUrl1}, Me.FindMeetingSpaceByJoinUrlOperationCompleted, userState)
        End Sub
        
    End Class
    
End Namespace
