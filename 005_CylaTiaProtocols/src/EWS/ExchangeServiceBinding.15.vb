' Exposes a set of Exchange Web Services operations as client calls on a SOAP proxy:
' instant-messaging group and list-migration updates, retention-policy tag lookup, app install,
' uninstall and disable, marketplace URL lookup, extension usage updates and meeting-time search.
' Each operation comes in three forms. There is a blocking call, a Begin/End pair for the
' IAsyncResult pattern, and an event-based Async form whose private completion handler raises a
' Completed event. Every form passes one request object to the base protocol under the operation's
' name, which selects the attributed method whose metadata drives serialization. Each form then
' reads element zero of the returned array as the typed response. Header values travel through the
' instance members named in the SoapHeader attributes, so they must be set before a call, and the
' server version member is refreshed from the reply.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace EWS
    
    Partial Public Class ExchangeServiceBinding
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each SoapHeader attribute names an instance member. MailboxCulture,
        ''' ExchangeImpersonation and RequestServerVersionValue are written into the request
        ''' envelope. ServerVersionInfoValue, marked Out, is filled from the response header once
        ''' the call returns. Literal use with the Bare parameter style makes the request object
        ''' itself the body element named SetImGroup, with no wrapper element around it.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/SetImGroup", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function SetImGroup(<System.Xml.Serialization.XmlElementAttribute("SetImGroup", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal SetImGroup1 As SetImGroupType) As <System.Xml.Serialization.XmlElementAttribute("SetImGroupResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> SetImGroupResponseMessageType
            ' Invoke finds this method by the given name to read its SOAP metadata, then
            ' serializes the argument array, posts the request and blocks until the reply is
            ' parsed. A SOAP fault comes back as a thrown SoapException rather than as a return
            ' value.
            Dim results() As Object = Me.Invoke("SetImGroup", New Object() {SetImGroup1})
            ' Under the Bare style the response body holds one element and there are no out
            ' parameters, so the result array has length one. The cast only restores the static
            ' type of that single object.
            Return CType(results(0),SetImGroupResponseMessageType)
        End Function
        
        ''' <summary>
        ''' Starts the same request without blocking the caller. The returned IAsyncResult must
        ''' later be passed to EndSetImGroup to get the response or the failure. The callback, when
        ''' given, runs once the reply has arrived.
        ''' </summary>
        Public Function BeginSetImGroup(ByVal SetImGroup1 As SetImGroupType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SetImGroup", New Object() {SetImGroup1}, callback, asyncState)
        End Function
        
        Public Function EndSetImGroup(ByVal asyncResult As System.IAsyncResult) As SetImGroupResponseMessageType
            ' EndInvoke waits for the pending call if it has not finished and rethrows any fault
            ' or transport error from it. Errors on this path therefore surface here, not in
            ' BeginSetImGroup.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),SetImGroupResponseMessageType)
        End Function
        
        Public Overloads Sub SetImGroupAsync(ByVal SetImGroup1 As SetImGroupType)
            ' Forwards with a Nothing state, so the completed event for this call reports Nothing
            ' as its UserState.
            Me.SetImGroupAsync(SetImGroup1, Nothing)
        End Sub
        
        Public Overloads Sub SetImGroupAsync(ByVal SetImGroup1 As SetImGroupType, ByVal userState As Object)
            ' The completion delegate is created on the first asynchronous SetImGroup call and
            ' stored in the field. Later calls on the same instance reuse it instead of allocating
            ' a new one each time.
            If (Me.SetImGroupOperationCompleted Is Nothing) Then
                Me.SetImGroupOperationCompleted = AddressOf Me.OnSetImGroupOperationCompleted
            End If
            ' InvokeAsync sends the request without blocking. On completion it calls the stored
            ' delegate with an InvokeCompletedEventArgs that carries results, error, cancellation
            ' flag and userState. The delegate runs through the synchronization context current at
            ' the start, so a call begun on a UI thread is reported on that thread.
            Me.InvokeAsync("SetImGroup", New Object() {SetImGroup1}, Me.SetImGroupOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Turns the untyped completion argument into operation-specific event args, so that
        ''' handlers get the outcome through a typed object.
        ''' </summary>
        Private Sub OnSetImGroupOperationCompleted(ByVal arg As Object)
            ' SetImGroupCompletedEvent is the backing delegate the language generates for the
            ' SetImGroupCompleted event. Testing it first skips building the args object when no
            ' handler is attached. A failed or cancelled call still reaches this point, with Error
            ' or Cancelled set.
            If (Not (Me.SetImGroupCompletedEvent) Is Nothing) Then
                ' The cast relies on the argument being the InvokeCompletedEventArgs that the base
                ' class passes to delegates registered through InvokeAsync.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The whole Results array, the Error, the Cancelled flag and the caller's
                ' UserState are forwarded unchanged. Handlers added after the call started but
                ' before it finished are still raised, since the check runs at completion time.
                RaiseEvent SetImGroupCompleted(Me, New SetImGroupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Uses the same header set as SetImGroup; only the order in which the attributes are
        ''' listed differs, and that order has no effect. The SOAPAction text is split with an
        ''' ampersand continuation only for line length and is joined into one constant string at
        ''' compile time.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/SetImListMigratio"& _ 
            "nCompleted", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function SetImListMigrationCompleted(<System.Xml.Serialization.XmlElementAttribute("SetImListMigrationCompleted", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal SetImListMigrationCompleted1 As SetImListMigrationCompletedType) As <System.Xml.Serialization.XmlElementAttribute("SetImListMigrationCompletedResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> SetImListMigrationCompletedResponseMessageType
            ' The request object is the only element of the argument array, matching the single
            ' Bare parameter. With more elements, serialization would no longer fit the method
            ' signature that Invoke looks up by name.
            Dim results() As Object = Me.Invoke("SetImListMigrationCompleted", New Object() {SetImListMigrationCompleted1})
            ' For example, a reply whose body is one SetImListMigrationCompletedResponse element
            ' is deserialized into a single object. results then has length one, and index zero is
            ' that object.
            Return CType(results(0),SetImListMigrationCompletedResponseMessageType)
        End Function
        
        ''' <summary>
        ''' asyncState comes back later as the AsyncState of the returned IAsyncResult, which lets a
        ''' shared callback tell concurrent calls apart.
        ''' </summary>
        Public Function BeginSetImListMigrationCompleted(ByVal SetImListMigrationCompleted1 As SetImListMigrationCompletedType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SetImListMigrationCompleted", New Object() {SetImListMigrationCompleted1}, callback, asyncState)
        End Function
        
        Public Function EndSetImListMigrationCompleted(ByVal asyncResult As System.IAsyncResult) As SetImListMigrationCompletedResponseMessageType
            ' This must receive the IAsyncResult from BeginSetImListMigrationCompleted. A result
            ' from another operation would carry a different response type, and the cast on the
            ' next line would then throw.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),SetImListMigrationCompletedResponseMessageType)
        End Function
        
        Public Overloads Sub SetImListMigrationCompletedAsync(ByVal SetImListMigrationCompleted1 As SetImListMigrationCompletedType)
            Me.SetImListMigrationCompletedAsync(SetImListMigrationCompleted1, Nothing)
        End Sub
        
        Public Overloads Sub SetImListMigrationCompletedAsync(ByVal SetImListMigrationCompleted1 As SetImListMigrationCompletedType, ByVal userState As Object)
            ' Has its own completion field, separate from the other operations, so its handler and
            ' event never mix with those of SetImGroup.
            If (Me.SetImListMigrationCompletedOperationCompleted Is Nothing) Then
                Me.SetImListMigrationCompletedOperationCompleted = AddressOf Me.OnSetImListMigrationCompletedOperationCompleted
            End If
            Me.InvokeAsync("SetImListMigrationCompleted", New Object() {SetImListMigrationCompleted1}, Me.SetImListMigrationCompletedOperationCompleted, userState)
        End Sub
        
        Private Sub OnSetImListMigrationCompletedOperationCompleted(ByVal arg As Object)
            ' Handlers attached to SetImListMigrationCompletedCompleted are raised only through
            ' this method, and only when at least one handler exists at the moment the call
            ' completes.
            If (Not (Me.SetImListMigrationCompletedCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetImListMigrationCompletedCompleted(Me, New SetImListMigrationCompletedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Unlike the instant-messaging operations, only the requested server version header goes
        ''' out here. Values in MailboxCulture or ExchangeImpersonation are not sent for this
        ''' operation even when set. ServerVersionInfoValue is still read back from the reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetUserRetentio"& _ 
            "nPolicyTags", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function GetUserRetentionPolicyTags(<System.Xml.Serialization.XmlElementAttribute("GetUserRetentionPolicyTags", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetUserRetentionPolicyTags1 As GetUserRetentionPolicyTagsType) As <System.Xml.Serialization.XmlElementAttribute("GetUserRetentionPolicyTagsResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetUserRetentionPolicyTagsResponseMessageType
            ' Blocks the calling thread for the whole round trip. Callers that must stay
            ' responsive should use the Begin/End pair or the Async form below.
            Dim results() As Object = Me.Invoke("GetUserRetentionPolicyTags", New Object() {GetUserRetentionPolicyTags1})
            Return CType(results(0),GetUserRetentionPolicyTagsResponseMessageType)
        End Function
        
        ''' <summary>
        ''' The Begin form does not touch the completion field or the Completed event; its outcome
        ''' is delivered only through the callback and EndGetUserRetentionPolicyTags.
        ''' </summary>
        Public Function BeginGetUserRetentionPolicyTags(ByVal GetUserRetentionPolicyTags1 As GetUserRetentionPolicyTagsType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetUserRetentionPolicyTags", New Object() {GetUserRetentionPolicyTags1}, callback, asyncState)
        End Function
        
        Public Function EndGetUserRetentionPolicyTags(ByVal asyncResult As System.IAsyncResult) As GetUserRetentionPolicyTagsResponseMessageType
            ' Call this once per Begin. The returned array again holds the single response object
            ' at index zero.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GetUserRetentionPolicyTagsResponseMessageType)
        End Function
        
        Public Overloads Sub GetUserRetentionPolicyTagsAsync(ByVal GetUserRetentionPolicyTags1 As GetUserRetentionPolicyTagsType)
            Me.GetUserRetentionPolicyTagsAsync(GetUserRetentionPolicyTags1, Nothing)
        End Sub
        
        Public Overloads Sub GetUserRetentionPolicyTagsAsync(ByVal GetUserRetentionPolicyTags1 As GetUserRetentionPolicyTagsType, ByVal userState As Object)
            ' The null check keeps one delegate instance for the life of the proxy, however many
            ' asynchronous retention-tag calls are made.
            If (Me.GetUserRetentionPolicyTagsOperationCompleted Is Nothing) Then
                Me.GetUserRetentionPolicyTagsOperationCompleted = AddressOf Me.OnGetUserRetentionPolicyTagsOperationCompleted
            End If
            ' Every Async overload for this operation ends up here. One stored delegate and one
            ' event therefore serve all concurrent GetUserRetentionPolicyTags calls, and only
            ' userState tells them apart.
            Me.InvokeAsync("GetUserRetentionPolicyTags", New Object() {GetUserRetentionPolicyTags1}, Me.GetUserRetentionPolicyTagsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetUserRetentionPolicyTagsOperationCompleted(ByVal arg As Object)
            ' When no handler is attached, a finished call is silently dropped, including any
            ' error it carried.
            If (Not (Me.GetUserRetentionPolicyTagsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetUserRetentionPolicyTagsCompleted(Me, New GetUserRetentionPolicyTagsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends the server version header and captures the server version info header. The
        ''' response type here is InstallAppResponseType rather than a ResponseMessageType name, and
        ''' the casts below must match it.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/InstallApp", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function InstallApp(<System.Xml.Serialization.XmlElementAttribute("InstallApp", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal InstallApp1 As InstallAppType) As <System.Xml.Serialization.XmlElementAttribute("InstallAppResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> InstallAppResponseType
            ' A fault raised by the server during installation surfaces as an exception from
            ' Invoke rather than as a returned object.
            Dim results() As Object = Me.Invoke("InstallApp", New Object() {InstallApp1})
            Return CType(results(0),InstallAppResponseType)
        End Function
        
        Public Function BeginInstallApp(ByVal InstallApp1 As InstallAppType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The operation name must equal the attributed method name exactly, because the base
            ' class finds serialization metadata by that string.
            Return Me.BeginInvoke("InstallApp", New Object() {InstallApp1}, callback, asyncState)
        End Function
        
        Public Function EndInstallApp(ByVal asyncResult As System.IAsyncResult) As InstallAppResponseType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' An InvalidCastException here would mean the IAsyncResult belongs to a different
            ' operation.
            Return CType(results(0),InstallAppResponseType)
        End Function
        
        Public Overloads Sub InstallAppAsync(ByVal InstallApp1 As InstallAppType)
            Me.InstallAppAsync(InstallApp1, Nothing)
        End Sub
        
        Public Overloads Sub InstallAppAsync(ByVal InstallApp1 As InstallAppType, ByVal userState As Object)
            If (Me.InstallAppOperationCompleted Is Nothing) Then
                ' AddressOf binds the private handler to this proxy instance, so completions raise
                ' events on the proxy that started them.
                Me.InstallAppOperationCompleted = AddressOf Me.OnInstallAppOperationCompleted
            End If
            Me.InvokeAsync("InstallApp", New Object() {InstallApp1}, Me.InstallAppOperationCompleted, userState)
        End Sub
        
        Private Sub OnInstallAppOperationCompleted(ByVal arg As Object)
            ' The check sees handlers that are attached at completion time, not when
            ' InstallAppAsync was called.
            If (Not (Me.InstallAppCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The response is not unpacked here; the whole Results array is handed to
                ' InstallAppCompletedEventArgs together with the error and cancellation state.
                RaiseEvent InstallAppCompleted(Me, New InstallAppCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same header handling as InstallApp: the requested server version goes out and the server
        ''' version info comes back into ServerVersionInfoValue.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/UpdateExtensionUs"& _ 
            "age", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function UpdateExtensionUsage(<System.Xml.Serialization.XmlElementAttribute("UpdateExtensionUsage", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal UpdateExtensionUsage1 As UpdateExtensionUsageType) As <System.Xml.Serialization.XmlElementAttribute("UpdateExtensionUsageResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> UpdateExtensionUsageResponseType
            ' Blocks until the reply is parsed. The argument array holds just the usage request
            ' object.
            Dim results() As Object = Me.Invoke("UpdateExtensionUsage", New Object() {UpdateExtensionUsage1})
            Return CType(results(0),UpdateExtensionUsageResponseType)
        End Function
        
        Public Function BeginUpdateExtensionUsage(ByVal UpdateExtensionUsage1 As UpdateExtensionUsageType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' asyncState is stored as given and is not inspected by this method.
            Return Me.BeginInvoke("UpdateExtensionUsage", New Object() {UpdateExtensionUsage1}, callback, asyncState)
        End Function
        
        Public Function EndUpdateExtensionUsage(ByVal asyncResult As System.IAsyncResult) As UpdateExtensionUsageResponseType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Returns index zero of the result array typed as UpdateExtensionUsageResponseType,
            ' matching the synchronous form.
            Return CType(results(0),UpdateExtensionUsageResponseType)
        End Function
        
        Public Overloads Sub UpdateExtensionUsageAsync(ByVal UpdateExtensionUsage1 As UpdateExtensionUsageType)
            Me.UpdateExtensionUsageAsync(UpdateExtensionUsage1, Nothing)
        End Sub
        
        Public Overloads Sub UpdateExtensionUsageAsync(ByVal UpdateExtensionUsage1 As UpdateExtensionUsageType, ByVal userState As Object)
            If (Me.UpdateExtensionUsageOperationCompleted Is Nothing) Then
                ' Created lazily like the other completion fields, so an instance that never uses
                ' the Async form never allocates this delegate.
                Me.UpdateExtensionUsageOperationCompleted = AddressOf Me.OnUpdateExtensionUsageOperationCompleted
            End If
            Me.InvokeAsync("UpdateExtensionUsage", New Object() {UpdateExtensionUsage1}, Me.UpdateExtensionUsageOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateExtensionUsageOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateExtensionUsageCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Errors and cancellation reach handlers through the args object rather than as
                ' thrown exceptions, because nothing on this path calls EndInvoke.
                RaiseEvent UpdateExtensionUsageCompleted(Me, New UpdateExtensionUsageCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The attributes are listed in a different order than on InstallApp, but the header set
        ''' and the binding style are the same.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/UninstallApp", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue")>  _
        Public Function UninstallApp(<System.Xml.Serialization.XmlElementAttribute("UninstallApp", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal UninstallApp1 As UninstallAppType) As <System.Xml.Serialization.XmlElementAttribute("UninstallAppResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> UninstallAppResponseType
            Dim results() As Object = Me.Invoke("UninstallApp", New Object() {UninstallApp1})
            ' With Option Strict Off, narrowing conversions may be implicit, but this explicit
            ' CType still checks the run-time type and throws on a mismatch.
            Return CType(results(0),UninstallAppResponseType)
        End Function
        
        Public Function BeginUninstallApp(ByVal UninstallApp1 As UninstallAppType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("UninstallApp", New Object() {UninstallApp1}, callback, asyncState)
        End Function
        
        Public Function EndUninstallApp(ByVal asyncResult As System.IAsyncResult) As UninstallAppResponseType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Callers of the Begin form must reach this method to observe failures; an unfinished
            ' call is waited for here.
            Return CType(results(0),UninstallAppResponseType)
        End Function
        
        Public Overloads Sub UninstallAppAsync(ByVal UninstallApp1 As UninstallAppType)
            Me.UninstallAppAsync(UninstallApp1, Nothing)
        End Sub
        
        Public Overloads Sub UninstallAppAsync(ByVal UninstallApp1 As UninstallAppType, ByVal userState As Object)
            If (Me.UninstallAppOperationCompleted Is Nothing) Then
                Me.UninstallAppOperationCompleted = AddressOf Me.OnUninstallAppOperationCompleted
            End If
            ' The request object is captured in a new array at this moment, so the serialized
            ' content reflects the object's state when sending begins.
            Me.InvokeAsync("UninstallApp", New Object() {UninstallApp1}, Me.UninstallAppOperationCompleted, userState)
        End Sub
        
        Private Sub OnUninstallAppOperationCompleted(ByVal arg As Object)
            If (Not (Me.UninstallAppCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raised on the synchronization context captured by InvokeAsync, so handlers can
                ' update UI state directly when the call started on a UI thread.
                RaiseEvent UninstallAppCompleted(Me, New UninstallAppCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends only the requested server version header and reads back the server version info.
        ''' The SOAPAction string ends with the operation name DisableApp.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/DisableApp", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function DisableApp(<System.Xml.Serialization.XmlElementAttribute("DisableApp", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal DisableApp1 As DisableAppType) As <System.Xml.Serialization.XmlElementAttribute("DisableAppResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> DisableAppResponseType
            Dim results() As Object = Me.Invoke("DisableApp", New Object() {DisableApp1})
            ' The single response object is cast to DisableAppResponseType; a missing body element
            ' would leave Nothing, and CType passes Nothing through.
            Return CType(results(0),DisableAppResponseType)
        End Function
        
        Public Function BeginDisableApp(ByVal DisableApp1 As DisableAppType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("DisableApp", New Object() {DisableApp1}, callback, asyncState)
        End Function
        
        Public Function EndDisableApp(ByVal asyncResult As System.IAsyncResult) As DisableAppResponseType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Mirrors the synchronous form's unpacking, so both paths return the same kind of
            ' object.
            Return CType(results(0),DisableAppResponseType)
        End Function
        
        Public Overloads Sub DisableAppAsync(ByVal DisableApp1 As DisableAppType)
            Me.DisableAppAsync(DisableApp1, Nothing)
        End Sub
        
        Public Overloads Sub DisableAppAsync(ByVal DisableApp1 As DisableAppType, ByVal userState As Object)
            If (Me.DisableAppOperationCompleted Is Nothing) Then
                ' After this assignment, every DisableAppAsync call reuses the same delegate, and
                ' the event is the only way their outcomes are reported.
                Me.DisableAppOperationCompleted = AddressOf Me.OnDisableAppOperationCompleted
            End If
            Me.InvokeAsync("DisableApp", New Object() {DisableApp1}, Me.DisableAppOperationCompleted, userState)
        End Sub
        
        Private Sub OnDisableAppOperationCompleted(ByVal arg As Object)
            If (Not (Me.DisableAppCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Each handler receives this proxy as sender plus a fresh
                ' DisableAppCompletedEventArgs built from the completion data.
                RaiseEvent DisableAppCompleted(Me, New DisableAppCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The Out direction on ServerVersionInfoValue means the member is written from the reply
        ''' rather than sent. The requested server version is sent as an input header.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/GetAppMarketplace"& _ 
            "Url", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue")>  _
        Public Function GetAppMarketplaceUrl(<System.Xml.Serialization.XmlElementAttribute("GetAppMarketplaceUrl", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal GetAppMarketplaceUrl1 As GetAppMarketplaceUrlType) As <System.Xml.Serialization.XmlElementAttribute("GetAppMarketplaceUrlResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> GetAppMarketplaceUrlResponseMessageType
            ' Invoke finds this method's attributes through the name GetAppMarketplaceUrl, so
            ' renaming the method without updating this string would break the lookup.
            Dim results() As Object = Me.Invoke("GetAppMarketplaceUrl", New Object() {GetAppMarketplaceUrl1})
            Return CType(results(0),GetAppMarketplaceUrlResponseMessageType)
        End Function
        
        Public Function BeginGetAppMarketplaceUrl(ByVal GetAppMarketplaceUrl1 As GetAppMarketplaceUrlType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetAppMarketplaceUrl", New Object() {GetAppMarketplaceUrl1}, callback, asyncState)
        End Function
        
        Public Function EndGetAppMarketplaceUrl(ByVal asyncResult As System.IAsyncResult) As GetAppMarketplaceUrlResponseMessageType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The result array from EndInvoke has the same layout as in the blocking call, with
            ' the response at index zero.
            Return CType(results(0),GetAppMarketplaceUrlResponseMessageType)
        End Function
        
        Public Overloads Sub GetAppMarketplaceUrlAsync(ByVal GetAppMarketplaceUrl1 As GetAppMarketplaceUrlType)
            Me.GetAppMarketplaceUrlAsync(GetAppMarketplaceUrl1, Nothing)
        End Sub
        
        Public Overloads Sub GetAppMarketplaceUrlAsync(ByVal GetAppMarketplaceUrl1 As GetAppMarketplaceUrlType, ByVal userState As Object)
            If (Me.GetAppMarketplaceUrlOperationCompleted Is Nothing) Then
                ' The completion delegate is set once and then shared by all marketplace URL
                ' requests made through the Async form on this instance.
                Me.GetAppMarketplaceUrlOperationCompleted = AddressOf Me.OnGetAppMarketplaceUrlOperationCompleted
            End If
            Me.InvokeAsync("GetAppMarketplaceUrl", New Object() {GetAppMarketplaceUrl1}, Me.GetAppMarketplaceUrlOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetAppMarketplaceUrlOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetAppMarketplaceUrlCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The typed args take the raw Results array; the marketplace URL is delivered only
                ' inside that response object.
                RaiseEvent GetAppMarketplaceUrlCompleted(Me, New GetAppMarketplaceUrlCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Headers are the requested server version going out and the server version info coming
        ''' back. Culture and impersonation members are not sent with meeting-time searches.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/FindAvailableMeeti"& _ 
            "ngTimes", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out)>  _
        Public Function FindAvailableMeetingTimes(<System.Xml.Serialization.XmlElementAttribute("FindAvailableMeetingTimes", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal FindAvailableMeetingTimes1 As FindAvailableMeetingTimesType) As <System.Xml.Serialization.XmlElementAttribute("FindAvailableMeetingTimesResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> FindAvailableMeetingTimesResponseMessageType
            ' The search request travels as the single Bare body element, and the call blocks
            ' until the available times come back or a fault is thrown.
            Dim results() As Object = Me.Invoke("FindAvailableMeetingTimes", New Object() {FindAvailableMeetingTimes1})
            Return CType(results(0),FindAvailableMeetingTimesResponseMessageType)
        End Function
        
        Public Function BeginFindAvailableMeetingTimes(ByVal FindAvailableMeetingTimes1 As FindAvailableMeetingTimesType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Returns at once. The response must be collected with EndFindAvailableMeetingTimes
            ' using the IAsyncResult returned here.
            Return Me.BeginInvoke("FindAvailableMeetingTimes", New Object() {FindAvailableMeetingTimes1}, callback, asyncState)
        End Function
        
        Public Function EndFindAvailableMeetingTimes(ByVal asyncResult As System.IAsyncResult) As FindAvailableMeetingTimesResponseMessageType
            ' Waits for completion if needed and rethrows any fault from the search before the
            ' cast runs.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),FindAvailableMeetingTimesResponseMessageType)
        End Function
        
        Public Overloads Sub FindAvailableMeetingTimesAsync(ByVal FindAvailableMeetingTimes1 As FindAvailableMeetingTimesType)
            ' Delegates to the overload that takes userState, passing Nothing. Calls started this
            ' way all report Nothing as their state, so they cannot be told apart from each other.
            Me.FindAvailableMeetingTimesAsync(FindAvailableMeetingTimes1, Nothing)
        End Sub
        
    End Class
    
End Namespace
