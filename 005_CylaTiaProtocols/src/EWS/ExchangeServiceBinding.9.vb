' Calls a set of Exchange Web Services SOAP operations through this partial class, which builds on
' SoapHttpClientProtocol: availability, out-of-office settings, service configuration, mail tips,
' phone calls and sharing metadata. Most operations come in three forms that share one SOAP
' action. There is a blocking call through Invoke, a Begin/End pair through BeginInvoke and
' EndInvoke, and an event form through InvokeAsync, whose callback is cached in a per-operation
' delegate field and raised as a typed Completed event. GetSharingMetadata has only the blocking
' form. SOAP header values come from members of this instance named in each SoapHeaderAttribute,
' and ServerVersionInfoValue is written back from every reply rather than sent.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace EWS
    
    Partial Public Class ExchangeServiceBinding
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("TimeZoneContext"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetUserAvailability", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue")>  _
        Public Function GetUserAvailability(<System.Xml.Serialization.XmlElementAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetUserAvailabilityRequest As GetUserAvailabilityRequestType) As <System.Xml.Serialization.XmlElementAttribute("GetUserAvailabilityResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetUserAvailabilityResponseType
            ' Invoke finds the SOAP metadata by this method name and serializes the request as the
            ' bare body element in the messages namespace. It sends the TimeZoneContext,
            ' ExchangeImpersonation and RequestServerVersionValue headers held on this instance,
            ' then blocks until the reply arrives. A SOAP fault returned by the server surfaces as
            ' a SoapException rather than as a return value.
            Dim results() As Object = Me.Invoke("GetUserAvailability", New Object() {GetUserAvailabilityRequest})
            ' Index 0 holds the deserialized GetUserAvailabilityResponse body element. By this
            ' point the ServerVersionInfoValue header from the same reply has already been stored
            ' on this instance, so callers can read it right after the call.
            Return CType(results(0),GetUserAvailabilityResponseType)
        End Function
        
        '''<remarks/>
        Public Function BeginGetUserAvailability(ByVal GetUserAvailabilityRequest As GetUserAvailabilityRequestType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the same exchange without blocking. The callback runs when the reply arrives,
            ' and asyncState travels on the returned IAsyncResult. The response can only be read
            ' by passing that IAsyncResult to EndGetUserAvailability.
            Return Me.BeginInvoke("GetUserAvailability", New Object() {GetUserAvailabilityRequest}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetUserAvailability(ByVal asyncResult As System.IAsyncResult) As GetUserAvailabilityResponseType
            ' EndInvoke waits if the request is still running and rethrows any failure from it, so
            ' errors from a Begin call appear here, not at BeginGetUserAvailability.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetUserAvailabilityResponseType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetUserAvailabilityAsync(ByVal GetUserAvailabilityRequest As GetUserAvailabilityRequestType)
            ' Calls made through this overload report Nothing as UserState in the Completed event,
            ' so they cannot be told apart by state.
            Me.GetUserAvailabilityAsync(GetUserAvailabilityRequest, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetUserAvailabilityAsync(ByVal GetUserAvailabilityRequest As GetUserAvailabilityRequestType, ByVal userState As Object)
            ' The completion delegate is created once per instance on first use and then reused by
            ' every later call of this operation.
            If (Me.GetUserAvailabilityOperationCompleted Is Nothing) Then
                Me.GetUserAvailabilityOperationCompleted = AddressOf Me.OnGetUserAvailabilityOperationCompleted
            End If
            ' InvokeAsync records the caller's synchronization context and later calls the cached
            ' delegate with InvokeCompletedEventArgs. userState is also the key that CancelAsync
            ' uses to find and cancel this particular call.
            Me.InvokeAsync("GetUserAvailability", New Object() {GetUserAvailabilityRequest}, Me.GetUserAvailabilityOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Turns the untyped completion callback from InvokeAsync into the typed
        ''' GetUserAvailabilityCompleted event.
        ''' </summary>
        Private Sub OnGetUserAvailabilityOperationCompleted(ByVal arg As Object)
            ' GetUserAvailabilityCompletedEvent is the backing delegate that VB generates for the
            ' event. With no subscribers the outcome, including any error, is dropped without
            ' anyone seeing it.
            If (Not (Me.GetUserAvailabilityCompletedEvent) Is Nothing) Then
                ' The cast relies on this method being registered only as the InvokeAsync
                ' callback, which always passes InvokeCompletedEventArgs.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are forwarded unchanged. A failed or
                ' cancelled call therefore still raises the event, with Error or Cancelled set.
                RaiseEvent GetUserAvailabilityCompleted(Me, New GetUserAvailabilityCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetUserOofSettings", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation")>  _
        Public Function GetUserOofSettings(<System.Xml.Serialization.XmlElementAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetUserOofSettingsRequest As GetUserOofSettingsRequest) As <System.Xml.Serialization.XmlElementAttribute("GetUserOofSettingsResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetUserOofSettingsResponse
            ' Unlike GetUserAvailability, this request carries only the ExchangeImpersonation
            ' header; TimeZoneContext and RequestServerVersionValue are not attached even when
            ' set. ServerVersionInfoValue is still read back from the reply.
            Dim results() As Object = Me.Invoke("GetUserOofSettings", New Object() {GetUserOofSettingsRequest})
            ' Index 0 is the deserialized GetUserOofSettingsResponse element, and
            ' ServerVersionInfoValue has already been replaced by this reply's value.
            Return CType(results(0),GetUserOofSettingsResponse)
        End Function
        
        '''<remarks/>
        Public Function BeginGetUserOofSettings(ByVal GetUserOofSettingsRequest As GetUserOofSettingsRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Non-blocking start with the same headers as GetUserOofSettings; the matching
            ' EndGetUserOofSettings call must receive the returned IAsyncResult.
            Return Me.BeginInvoke("GetUserOofSettings", New Object() {GetUserOofSettingsRequest}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetUserOofSettings(ByVal asyncResult As System.IAsyncResult) As GetUserOofSettingsResponse
            ' Blocks until completion if needed and rethrows any transport or SOAP failure from
            ' the started call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetUserOofSettingsResponse)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetUserOofSettingsAsync(ByVal GetUserOofSettingsRequest As GetUserOofSettingsRequest)
            ' Delegates to the two-argument overload with Nothing as the state object.
            Me.GetUserOofSettingsAsync(GetUserOofSettingsRequest, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetUserOofSettingsAsync(ByVal GetUserOofSettingsRequest As GetUserOofSettingsRequest, ByVal userState As Object)
            ' Creates the delegate only once; later calls reuse it, so every GetUserOofSettings
            ' completion goes through the same handler.
            If (Me.GetUserOofSettingsOperationCompleted Is Nothing) Then
                Me.GetUserOofSettingsOperationCompleted = AddressOf Me.OnGetUserOofSettingsOperationCompleted
            End If
            ' The completion is marshalled back to the context captured here, so handlers attached
            ' from a UI thread run on that thread.
            Me.InvokeAsync("GetUserOofSettings", New Object() {GetUserOofSettingsRequest}, Me.GetUserOofSettingsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetUserOofSettingsOperationCompleted(ByVal arg As Object)
            ' Without a subscriber to GetUserOofSettingsCompleted, the result and any error are
            ' discarded.
            If (Not (Me.GetUserOofSettingsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The wrapped args carry the raw results array as given; Error or Cancelled tell
                ' whether it holds a usable response.
                RaiseEvent GetUserOofSettingsCompleted(Me, New GetUserOofSettingsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/SetUserOofSettings", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function SetUserOofSettings(<System.Xml.Serialization.XmlElementAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal SetUserOofSettingsRequest As SetUserOofSettingsRequest) As <System.Xml.Serialization.XmlElementAttribute("SetUserOofSettingsResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> SetUserOofSettingsResponse
            ' The write operation uses the same header set as GetUserOofSettings: only
            ' ExchangeImpersonation goes out, and ServerVersionInfoValue is overwritten from this
            ' reply.
            Dim results() As Object = Me.Invoke("SetUserOofSettings", New Object() {SetUserOofSettingsRequest})
            ' Index 0 is the SetUserOofSettingsResponse body element, which is a different type
            ' from the request object sent.
            Return CType(results(0),SetUserOofSettingsResponse)
        End Function
        
        '''<remarks/>
        Public Function BeginSetUserOofSettings(ByVal SetUserOofSettingsRequest As SetUserOofSettingsRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the update without blocking; the reply is only read back through
            ' EndSetUserOofSettings with this IAsyncResult.
            Return Me.BeginInvoke("SetUserOofSettings", New Object() {SetUserOofSettingsRequest}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndSetUserOofSettings(ByVal asyncResult As System.IAsyncResult) As SetUserOofSettingsResponse
            ' Any failure of the update is rethrown here rather than in the Begin call or its
            ' callback.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),SetUserOofSettingsResponse)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SetUserOofSettingsAsync(ByVal SetUserOofSettingsRequest As SetUserOofSettingsRequest)
            ' Passes Nothing as userState, so completions from this overload cannot be matched to
            ' a specific call by state.
            Me.SetUserOofSettingsAsync(SetUserOofSettingsRequest, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SetUserOofSettingsAsync(ByVal SetUserOofSettingsRequest As SetUserOofSettingsRequest, ByVal userState As Object)
            ' Lazily binds the shared completion delegate for SetUserOofSettings on first use.
            If (Me.SetUserOofSettingsOperationCompleted Is Nothing) Then
                Me.SetUserOofSettingsOperationCompleted = AddressOf Me.OnSetUserOofSettingsOperationCompleted
            End If
            ' userState comes back in the Completed event and also identifies the call for
            ' CancelAsync.
            Me.InvokeAsync("SetUserOofSettings", New Object() {SetUserOofSettingsRequest}, Me.SetUserOofSettingsOperationCompleted, userState)
        End Sub
        
        Private Sub OnSetUserOofSettingsOperationCompleted(ByVal arg As Object)
            ' With no subscriber to SetUserOofSettingsCompleted, the outcome of the update,
            ' including failure, goes unreported.
            If (Not (Me.SetUserOofSettingsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error and Cancelled are forwarded as reported by InvokeAsync, so a failed update
                ' still raises the event.
                RaiseEvent SetUserOofSettingsCompleted(Me, New SetUserOofSettingsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetServiceConfiguration", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function GetServiceConfiguration(<System.Xml.Serialization.XmlElementAttribute("GetServiceConfiguration", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetServiceConfiguration1 As GetServiceConfigurationType) As <System.Xml.Serialization.XmlElementAttribute("GetServiceConfigurationResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetServiceConfigurationResponseMessageType
            ' The XmlElementAttribute on the parameter names the body element
            ' GetServiceConfiguration, so the trailing 1 in the parameter name never reaches the
            ' wire. This request sends the MailboxCulture, RequestServerVersionValue and
            ' ExchangeImpersonation headers.
            Dim results() As Object = Me.Invoke("GetServiceConfiguration", New Object() {GetServiceConfiguration1})
            ' Index 0 is the GetServiceConfigurationResponse element deserialized as
            ' GetServiceConfigurationResponseMessageType.
            Return CType(results(0),GetServiceConfigurationResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginGetServiceConfiguration(ByVal GetServiceConfiguration1 As GetServiceConfigurationType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Non-blocking start with the same element name and headers as the blocking call.
            Return Me.BeginInvoke("GetServiceConfiguration", New Object() {GetServiceConfiguration1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetServiceConfiguration(ByVal asyncResult As System.IAsyncResult) As GetServiceConfigurationResponseMessageType
            ' EndInvoke blocks until the request is done and rethrows its failure, if any.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetServiceConfigurationResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetServiceConfigurationAsync(ByVal GetServiceConfiguration1 As GetServiceConfigurationType)
            ' Shorthand for the two-argument overload with no user state.
            Me.GetServiceConfigurationAsync(GetServiceConfiguration1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetServiceConfigurationAsync(ByVal GetServiceConfiguration1 As GetServiceConfigurationType, ByVal userState As Object)
            ' The completion delegate is created on first use and kept for later
            ' GetServiceConfiguration calls.
            If (Me.GetServiceConfigurationOperationCompleted Is Nothing) Then
                Me.GetServiceConfigurationOperationCompleted = AddressOf Me.OnGetServiceConfigurationOperationCompleted
            End If
            ' The cached delegate is called on the context captured here once the reply or an
            ' error arrives.
            Me.InvokeAsync("GetServiceConfiguration", New Object() {GetServiceConfiguration1}, Me.GetServiceConfigurationOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetServiceConfigurationOperationCompleted(ByVal arg As Object)
            ' Without a subscriber to GetServiceConfigurationCompleted, the result is dropped.
            If (Not (Me.GetServiceConfigurationCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' All four completion values pass through to the typed args without inspection.
                RaiseEvent GetServiceConfigurationCompleted(Me, New GetServiceConfigurationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetMailTips", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture")>  _
        Public Function GetMailTips(<System.Xml.Serialization.XmlElementAttribute("GetMailTips", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetMailTips1 As GetMailTipsType) As <System.Xml.Serialization.XmlElementAttribute("GetMailTipsResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetMailTipsResponseMessageType
            ' Sends the MailboxCulture and RequestServerVersionValue headers but not
            ' ExchangeImpersonation, so any impersonation set on this instance does not apply to
            ' mail tips. The body element is named GetMailTips regardless of the parameter name.
            Dim results() As Object = Me.Invoke("GetMailTips", New Object() {GetMailTips1})
            ' Index 0 is the deserialized GetMailTipsResponse element.
            Return CType(results(0),GetMailTipsResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginGetMailTips(ByVal GetMailTips1 As GetMailTipsType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the mail tips request without blocking; the matching EndGetMailTips call
            ' reads the result.
            Return Me.BeginInvoke("GetMailTips", New Object() {GetMailTips1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetMailTips(ByVal asyncResult As System.IAsyncResult) As GetMailTipsResponseMessageType
            ' Waits for completion if necessary and rethrows any failure of the request.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetMailTipsResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetMailTipsAsync(ByVal GetMailTips1 As GetMailTipsType)
            ' Forwards with Nothing as userState.
            Me.GetMailTipsAsync(GetMailTips1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetMailTipsAsync(ByVal GetMailTips1 As GetMailTipsType, ByVal userState As Object)
            ' The delegate for GetMailTips completions is bound once and then reused.
            If (Me.GetMailTipsOperationCompleted Is Nothing) Then
                Me.GetMailTipsOperationCompleted = AddressOf Me.OnGetMailTipsOperationCompleted
            End If
            ' Completion is posted back to the context that was current when this method ran.
            Me.InvokeAsync("GetMailTips", New Object() {GetMailTips1}, Me.GetMailTipsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetMailTipsOperationCompleted(ByVal arg As Object)
            ' No subscriber to GetMailTipsCompleted means the response or error is silently
            ' ignored.
            If (Not (Me.GetMailTipsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are handed to
                ' GetMailTipsCompletedEventArgs unchanged.
                RaiseEvent GetMailTipsCompleted(Me, New GetMailTipsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/PlayOnPhone", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation")>  _
        Public Function PlayOnPhone(<System.Xml.Serialization.XmlElementAttribute("PlayOnPhone", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal PlayOnPhone1 As PlayOnPhoneType) As <System.Xml.Serialization.XmlElementAttribute("PlayOnPhoneResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> PlayOnPhoneResponseMessageType
            ' Sends all three request headers used in this class besides TimeZoneContext:
            ' MailboxCulture, RequestServerVersionValue and ExchangeImpersonation. The body
            ' element is named PlayOnPhone.
            Dim results() As Object = Me.Invoke("PlayOnPhone", New Object() {PlayOnPhone1})
            ' Index 0 is the PlayOnPhoneResponse element deserialized as
            ' PlayOnPhoneResponseMessageType.
            Return CType(results(0),PlayOnPhoneResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginPlayOnPhone(ByVal PlayOnPhone1 As PlayOnPhoneType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Non-blocking start of the same PlayOnPhone exchange, to be finished with
            ' EndPlayOnPhone.
            Return Me.BeginInvoke("PlayOnPhone", New Object() {PlayOnPhone1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndPlayOnPhone(ByVal asyncResult As System.IAsyncResult) As PlayOnPhoneResponseMessageType
            ' Rethrows any error of the started call after waiting for it to finish.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),PlayOnPhoneResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub PlayOnPhoneAsync(ByVal PlayOnPhone1 As PlayOnPhoneType)
            ' Forwards with no user state, so the Completed event reports Nothing as UserState.
            Me.PlayOnPhoneAsync(PlayOnPhone1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub PlayOnPhoneAsync(ByVal PlayOnPhone1 As PlayOnPhoneType, ByVal userState As Object)
            ' The completion delegate is bound on first use and shared by later PlayOnPhone calls.
            If (Me.PlayOnPhoneOperationCompleted Is Nothing) Then
                Me.PlayOnPhoneOperationCompleted = AddressOf Me.OnPlayOnPhoneOperationCompleted
            End If
            ' userState is returned in the Completed event and can be passed to CancelAsync to
            ' cancel this call.
            Me.InvokeAsync("PlayOnPhone", New Object() {PlayOnPhone1}, Me.PlayOnPhoneOperationCompleted, userState)
        End Sub
        
        Private Sub OnPlayOnPhoneOperationCompleted(ByVal arg As Object)
            ' If nothing subscribes to PlayOnPhoneCompleted, the reply is never surfaced.
            If (Not (Me.PlayOnPhoneCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The completion values are forwarded as-is, so handlers must check Error and
                ' Cancelled themselves.
                RaiseEvent PlayOnPhoneCompleted(Me, New PlayOnPhoneCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetPhoneCallInformation", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture")>  _
        Public Function GetPhoneCallInformation(<System.Xml.Serialization.XmlElementAttribute("GetPhoneCallInformation", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetPhoneCallInformation1 As GetPhoneCallInformationType) As <System.Xml.Serialization.XmlElementAttribute("GetPhoneCallInformationResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetPhoneCallInformationResponseMessageType
            ' Uses the same header set as PlayOnPhone (MailboxCulture, RequestServerVersionValue,
            ' ExchangeImpersonation), with GetPhoneCallInformation as the body element name.
            Dim results() As Object = Me.Invoke("GetPhoneCallInformation", New Object() {GetPhoneCallInformation1})
            ' Index 0 is the GetPhoneCallInformationResponse element.
            Return CType(results(0),GetPhoneCallInformationResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginGetPhoneCallInformation(ByVal GetPhoneCallInformation1 As GetPhoneCallInformationType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the query without blocking; EndGetPhoneCallInformation completes it.
            Return Me.BeginInvoke("GetPhoneCallInformation", New Object() {GetPhoneCallInformation1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetPhoneCallInformation(ByVal asyncResult As System.IAsyncResult) As GetPhoneCallInformationResponseMessageType
            ' Blocks until done and rethrows any failure from the started call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetPhoneCallInformationResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetPhoneCallInformationAsync(ByVal GetPhoneCallInformation1 As GetPhoneCallInformationType)
            ' Uses Nothing as the user state.
            Me.GetPhoneCallInformationAsync(GetPhoneCallInformation1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetPhoneCallInformationAsync(ByVal GetPhoneCallInformation1 As GetPhoneCallInformationType, ByVal userState As Object)
            ' Binds the completion delegate once per instance.
            If (Me.GetPhoneCallInformationOperationCompleted Is Nothing) Then
                Me.GetPhoneCallInformationOperationCompleted = AddressOf Me.OnGetPhoneCallInformationOperationCompleted
            End If
            ' Completion runs on the synchronization context captured by InvokeAsync here.
            Me.InvokeAsync("GetPhoneCallInformation", New Object() {GetPhoneCallInformation1}, Me.GetPhoneCallInformationOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPhoneCallInformationOperationCompleted(ByVal arg As Object)
            ' No subscriber to GetPhoneCallInformationCompleted means the outcome is dropped.
            If (Not (Me.GetPhoneCallInformationCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The typed args wrap the raw completion data unchanged.
                RaiseEvent GetPhoneCallInformationCompleted(Me, New GetPhoneCallInformationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/DisconnectPhoneCall", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation")>  _
        Public Function DisconnectPhoneCall(<System.Xml.Serialization.XmlElementAttribute("DisconnectPhoneCall", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal DisconnectPhoneCall1 As DisconnectPhoneCallType) As <System.Xml.Serialization.XmlElementAttribute("DisconnectPhoneCallResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> DisconnectPhoneCallResponseMessageType
            ' Sends MailboxCulture, RequestServerVersionValue and ExchangeImpersonation, like the
            ' other phone operations, with DisconnectPhoneCall as the body element name.
            Dim results() As Object = Me.Invoke("DisconnectPhoneCall", New Object() {DisconnectPhoneCall1})
            ' Index 0 is the DisconnectPhoneCallResponse element.
            Return CType(results(0),DisconnectPhoneCallResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Function BeginDisconnectPhoneCall(ByVal DisconnectPhoneCall1 As DisconnectPhoneCallType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Non-blocking start; the reply is read through EndDisconnectPhoneCall.
            Return Me.BeginInvoke("DisconnectPhoneCall", New Object() {DisconnectPhoneCall1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndDisconnectPhoneCall(ByVal asyncResult As System.IAsyncResult) As DisconnectPhoneCallResponseMessageType
            ' Rethrows any failure of the disconnect request after waiting for it.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DisconnectPhoneCallResponseMessageType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub DisconnectPhoneCallAsync(ByVal DisconnectPhoneCall1 As DisconnectPhoneCallType)
            ' Forwards with no user state.
            Me.DisconnectPhoneCallAsync(DisconnectPhoneCall1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub DisconnectPhoneCallAsync(ByVal DisconnectPhoneCall1 As DisconnectPhoneCallType, ByVal userState As Object)
            ' The delegate for DisconnectPhoneCall completions is created on first use only.
            If (Me.DisconnectPhoneCallOperationCompleted Is Nothing) Then
                Me.DisconnectPhoneCallOperationCompleted = AddressOf Me.OnDisconnectPhoneCallOperationCompleted
            End If
            ' The cached delegate receives the completion on the captured context.
            Me.InvokeAsync("DisconnectPhoneCall", New Object() {DisconnectPhoneCall1}, Me.DisconnectPhoneCallOperationCompleted, userState)
        End Sub
        
        Private Sub OnDisconnectPhoneCallOperationCompleted(ByVal arg As Object)
            ' Without a subscriber to DisconnectPhoneCallCompleted, success or failure goes
            ' unreported.
            If (Not (Me.DisconnectPhoneCallCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are forwarded to the typed event
                ' unchanged.
                RaiseEvent DisconnectPhoneCallCompleted(Me, New DisconnectPhoneCallCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetSharingMetadata", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue")>  _
        Public Function GetSharingMetadata(<System.Xml.Serialization.XmlElementAttribute("GetSharingMetadata", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetSharingMetadata1 As GetSharingMetadataType) As <System.Xml.Serialization.XmlElementAttribute("GetSharingMetadataResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetSharingMetadataResponseMessageType
            ' Only the RequestServerVersionValue header is sent, with neither impersonation nor
            ' mailbox culture, and ServerVersionInfoValue is read back. This operation has no
            ' Begin/End or event-based form in this class, so callers must block on it.
            Dim results() As Object = Me.Invoke("GetSharingMetadata", New Object() {GetSharingMetadata1})
            ' Index 0 is the GetSharingMetadataResponse element deserialized as
            ' GetSharingMetadataResponseMessageType.
            Return CType(results(0),GetSharingMetadataResponseMessageType)
        End Function
        
    End Class
    
End Namespace
