' Exposes the Exchange Web Services ResolveNames and ExpandDL SOAP operations as typed methods on
' a client proxy derived from SoapHttpClientProtocol. Callers pass a request object and get back a
' response object deserialized from the reply envelope. ResolveNames offers three calling styles:
' a blocking call through Invoke, a Begin/End pair on the IAsyncResult pattern, and an event-based
' ResolveNamesAsync whose completion runs OnResolveNamesOperationCompleted to raise
' ResolveNamesCompleted. ExpandDL offers only the blocking and Begin/End styles. Header values set
' on the instance's members before a call are sent with it, and the server version header is
' copied back into ServerVersionInfoValue afterwards.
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
        ''' Each Completed event below has its own handler delegate type. The ResolveNames code
        ''' further down shows how such an event is raised: from the completion callback of an
        ''' InvokeAsync call, and only when a handler is attached.
        ''' </summary>
        Public Event GetDiscoverySearchConfigurationCompleted As GetDiscoverySearchConfigurationCompletedEventHandler
        
        Public Event GetHoldOnMailboxesCompleted As GetHoldOnMailboxesCompletedEventHandler
        
        Public Event SetHoldOnMailboxesCompleted As SetHoldOnMailboxesCompletedEventHandler
        
        Public Event GetNonIndexableItemStatisticsCompleted As GetNonIndexableItemStatisticsCompletedEventHandler
        
        Public Event GetNonIndexableItemDetailsCompleted As GetNonIndexableItemDetailsCompletedEventHandler
        
        Public Event MarkAllItemsAsReadCompleted As MarkAllItemsAsReadCompletedEventHandler

        Public Event MarkAsJunkCompleted As MarkAsJunkCompletedEventHandler

        Public Event ReportMessageCompleted As ReportMessageCompletedEventHandler

        Public Event GetAppManifestsCompleted As GetAppManifestsCompletedEventHandler
        
        Public Event AddNewImContactToGroupCompleted As AddNewImContactToGroupCompletedEventHandler
        
        Public Event AddNewTelUriContactToGroupCompleted As AddNewTelUriContactToGroupCompletedEventHandler
        
        Public Event AddImContactToGroupCompleted As AddImContactToGroupCompletedEventHandler
        
        Public Event RemoveImContactFromGroupCompleted As RemoveImContactFromGroupCompletedEventHandler
        
        Public Event AddImGroupCompleted As AddImGroupCompletedEventHandler
        
        Public Event AddDistributionGroupToImListCompleted As AddDistributionGroupToImListCompletedEventHandler
        
        Public Event GetImItemListCompleted As GetImItemListCompletedEventHandler
        
        Public Event GetImItemsCompleted As GetImItemsCompletedEventHandler
        
        Public Event RemoveContactFromImListCompleted As RemoveContactFromImListCompletedEventHandler
        
        Public Event RemoveDistributionGroupFromImListCompleted As RemoveDistributionGroupFromImListCompletedEventHandler
        
        Public Event RemoveImGroupCompleted As RemoveImGroupCompletedEventHandler
        
        Public Event SetImGroupCompleted As SetImGroupCompletedEventHandler
        
        ''' <summary>
        ''' The doubled suffix is the operation name SetImListMigrationCompleted with the usual
        ''' Completed added for its event.
        ''' </summary>
        Public Event SetImListMigrationCompletedCompleted As SetImListMigrationCompletedCompletedEventHandler
        
        Public Event GetUserRetentionPolicyTagsCompleted As GetUserRetentionPolicyTagsCompletedEventHandler
        
        Public Event InstallAppCompleted As InstallAppCompletedEventHandler
        
        Public Event UpdateExtensionUsageCompleted As UpdateExtensionUsageCompletedEventHandler
        
        Public Event UninstallAppCompleted As UninstallAppCompletedEventHandler
        
        Public Event DisableAppCompleted As DisableAppCompletedEventHandler
        
        Public Event GetAppMarketplaceUrlCompleted As GetAppMarketplaceUrlCompletedEventHandler
        
        Public Event FindAvailableMeetingTimesCompleted As FindAvailableMeetingTimesCompletedEventHandler
        
        Public Event FindMeetingTimeCandidatesCompleted As FindMeetingTimeCandidatesCompletedEventHandler
        
        Public Event GetUserPhotoCompleted As GetUserPhotoCompletedEventHandler
        
        Public Event SetUserPhotoCompleted As SetUserPhotoCompletedEventHandler
        
        Public Event GetMeetingSpaceCompleted As GetMeetingSpaceCompletedEventHandler
        
        Public Event DeleteMeetingSpaceCompleted As DeleteMeetingSpaceCompletedEventHandler
        
        Public Event UpdateMeetingSpaceCompleted As UpdateMeetingSpaceCompletedEventHandler
        
        Public Event CreateMeetingSpaceCompleted As CreateMeetingSpaceCompletedEventHandler
        
        Public Event FindMeetingSpaceByJoinUrlCompleted As FindMeetingSpaceByJoinUrlCompletedEventHandler
        
        Public Event GetMeetingInstanceCompleted As GetMeetingInstanceCompletedEventHandler
        
        Public Event DeleteMeetingInstanceCompleted As DeleteMeetingInstanceCompletedEventHandler
        
        Public Event UpdateMeetingInstanceCompleted As UpdateMeetingInstanceCompletedEventHandler
        
        Public Event CreateMeetingInstanceCompleted As CreateMeetingInstanceCompletedEventHandler
        
        Public Event StartSearchSessionCompleted As StartSearchSessionCompletedEventHandler
        
        Public Event GetSearchSuggestionsCompleted As GetSearchSuggestionsCompletedEventHandler
        
        Public Event DeleteSearchSuggestionCompleted As DeleteSearchSuggestionCompletedEventHandler
        
        Public Event ExecuteSearchCompleted As ExecuteSearchCompletedEventHandler
        
        Public Event EndSearchSessionCompleted As EndSearchSessionCompletedEventHandler
        
        Public Event GetLastPrivateCatalogUpdateCompleted As GetLastPrivateCatalogUpdateCompletedEventHandler
        
        Public Event GetPrivateCatalogAddInsCompleted As GetPrivateCatalogAddInsCompletedEventHandler
        
        ''' <summary>
        ''' The Out direction makes the framework fill ServerVersionInfoValue from the response
        ''' header. The other three headers are read from the named members and sent with the
        ''' request. Bare parameter style with Literal use makes the request object itself the
        ''' ResolveNames body element in the messages namespace.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/ResolveNames", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function ResolveNames(<System.Xml.Serialization.XmlElementAttribute("ResolveNames", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal ResolveNames1 As ResolveNamesType) As <System.Xml.Serialization.XmlElementAttribute("ResolveNamesResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ResolveNamesResponseType
            ' Invoke serializes the request, blocks until the reply arrives, and returns the
            ' deserialized body parts with the return value at index 0. A SOAP fault comes back as
            ' a SoapException thrown from this call.
            Dim results() As Object = Me.Invoke("ResolveNames", New Object() {ResolveNames1})
            ' The XmlElement attribute on the return type tells the serializer to build a
            ' ResolveNamesResponseType from the ResolveNamesResponse element, so the cast matches
            ' what Invoke produced.
            Return CType(results(0),ResolveNamesResponseType)
        End Function
        
        ''' <summary>
        ''' Returns as soon as the request is started. The callback runs when it finishes, and
        ''' asyncState is handed back through IAsyncResult.AsyncState. Each call must be matched by
        ''' EndResolveNames with the returned IAsyncResult.
        ''' </summary>
        Public Function BeginResolveNames(ByVal ResolveNames1 As ResolveNamesType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ResolveNames", New Object() {ResolveNames1}, callback, asyncState)
        End Function
        
        Public Function EndResolveNames(ByVal asyncResult As System.IAsyncResult) As ResolveNamesResponseType
            ' EndInvoke waits if the request is still running and rethrows any fault or transport
            ' error, so errors from the asynchronous call surface here rather than in
            ' BeginResolveNames.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ResolveNamesResponseType)
        End Function
        
        ''' <summary>
        ''' Passing Nothing as user state means handlers of ResolveNamesCompleted cannot tell this
        ''' call's result apart by state.
        ''' </summary>
        Public Overloads Sub ResolveNamesAsync(ByVal ResolveNames1 As ResolveNamesType)
            Me.ResolveNamesAsync(ResolveNames1, Nothing)
        End Sub
        
        Public Overloads Sub ResolveNamesAsync(ByVal ResolveNames1 As ResolveNamesType, ByVal userState As Object)
            ' The callback delegate is created on first use and kept in the field, so later calls
            ' reuse the same delegate instead of allocating a new one each time.
            If (Me.ResolveNamesOperationCompleted Is Nothing) Then
                Me.ResolveNamesOperationCompleted = AddressOf Me.OnResolveNamesOperationCompleted
            End If
            ' userState travels with the operation and comes back on the completion arguments,
            ' letting a caller match results to requests when several are outstanding.
            Me.InvokeAsync("ResolveNames", New Object() {ResolveNames1}, Me.ResolveNamesOperationCompleted, userState)
        End Sub
        
        Private Sub OnResolveNamesOperationCompleted(ByVal arg As Object)
            ' ResolveNamesCompletedEvent is the backing delegate Visual Basic generates for the
            ' ResolveNamesCompleted event. Checking it for Nothing skips building the arguments
            ' when no handler is attached, so in that case the result is dropped.
            If (Not (Me.ResolveNamesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The raw framework arguments are repackaged unchanged into the typed
                ' ResolveNamesCompletedEventArgs, keeping results, error, cancellation flag and
                ' user state together for the handler.
                RaiseEvent ResolveNamesCompleted(Me, New ResolveNamesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same header set and bare literal binding as ResolveNames: the ExpandDL request object
        ''' becomes the body element, and the server version header is written back after the call.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ServerVersionInfoValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("RequestServerVersionValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("MailboxCulture"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ExchangeImpersonation"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/exchange/services/2006/messages/ExpandDL", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function ExpandDL(<System.Xml.Serialization.XmlElementAttribute("ExpandDL", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ByVal ExpandDL1 As ExpandDLType) As <System.Xml.Serialization.XmlElementAttribute("ExpandDLResponse", Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> ExpandDLResponseType
            ' Blocks until the distribution list expansion reply is received. Faults are thrown
            ' from here, as with ResolveNames.
            Dim results() As Object = Me.Invoke("ExpandDL", New Object() {ExpandDL1})
            ' Index 0 holds the return value, deserialized as ExpandDLResponseType because of the
            ' ExpandDLResponse element attribute on the return type.
            Return CType(results(0),ExpandDLResponseType)
        End Function
        
        ''' <summary>
        ''' Starts the ExpandDL request without waiting. The callback and asyncState behave as in
        ''' BeginResolveNames, and the result must be collected with EndExpandDL.
        ''' </summary>
        Public Function BeginExpandDL(ByVal ExpandDL1 As ExpandDLType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ExpandDL", New Object() {ExpandDL1}, callback, asyncState)
        End Function
        
        Public Function EndExpandDL(ByVal asyncResult As System.IAsyncResult) As ExpandDLResponseType
            ' Waits for completion if needed and rethrows any error from the request before the
            ' result is cast.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ExpandDLResponseType)
        End Function
        
    End Class
    
End Namespace
