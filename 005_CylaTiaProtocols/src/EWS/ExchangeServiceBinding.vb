' Declares the client proxy class for the ExchangeServiceBinding SOAP binding. It inherits
' SoapHttpClientProtocol, which supplies the HTTP transport, the endpoint Url, credentials and the
' synchronous and asynchronous invoke helpers. The class attributes name the binding and its
' messages namespace, and they register the listed types with XmlSerializer so instances of them
' can appear where a declared type is expected. Per-request settings are kept in private fields
' behind read-write properties: impersonation, mailbox culture, requested server version, server
' version info, time zone context, management role and date-time precision. A long run of private
' SendOrPostCallback fields, one named after each operation, sits beside public XxxCompleted
' events. The constructor only calls the base constructor, so every field starts at its default
' until a caller sets properties on the instance.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace EWS
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ExchangeServiceBinding", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ChangeDescriptionType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(BasePermissionType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(AttachmentType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(BaseEmailAddressType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ServiceConfiguration)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(AttendeeConflictData)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(BaseResponseMessageType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(BasePagingType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(BaseFolderType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(BaseFolderIdType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(BaseItemIdType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(BaseRequestType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(RuleOperationType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(BaseGroupByType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(BaseSubscriptionRequestType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(MeetingTimeCandidatesConstraintItem)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(DirectoryEntryType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(RecurrencePatternBaseType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(RecurrenceRangeBaseType))>  _
    Partial Public Class ExchangeServiceBinding
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Backing store for ExchangeImpersonation. Like the other per-request settings below, it
        ''' starts at its type's default, because neither a field initializer nor the constructor
        ''' assigns it.
        ''' </summary>
        Private exchangeImpersonationField As ExchangeImpersonationType
        
        ''' <summary>
        ''' Backing store for MailboxCulture, read and written only through that property within
        ''' this class.
        ''' </summary>
        Private mailboxCultureField As MailboxCultureType
        
        ''' <summary>
        ''' Backing store for RequestServerVersionValue. The property's name carries a Value suffix,
        ''' so inside this class the name RequestServerVersion still resolves to the type and not to
        ''' a member.
        ''' </summary>
        Private requestServerVersionValueField As RequestServerVersion
        
        ''' <summary>
        ''' Backing store for ServerVersionInfoValue. It uses the same suffix naming, so
        ''' ServerVersionInfo inside this class still names the type.
        ''' </summary>
        Private serverVersionInfoValueField As ServerVersionInfo
        
        ''' <summary>
        ''' SendOrPostCallback is the delegate shape that SynchronizationContext.Post and
        ''' AsyncOperation.PostOperationCompleted accept, with a single Object argument. This field
        ''' is Private and the constructor leaves it Nothing, so any code that posts through it must
        ''' assign it first.
        ''' </summary>
        Private ResolveNamesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Each callback slot follows the field above and is named after one operation, matching an
        ''' event of the same stem, for example ExpandDL and ExpandDLCompleted.
        ''' </summary>
        Private ExpandDLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetServerTimeZonesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backing store for TimeZoneContext, accessed only through that property's getter and
        ''' setter.
        ''' </summary>
        Private timeZoneContextField As TimeZoneContextType
        
        ''' <summary>
        ''' Backing store for ManagementRole. It is an instance field like the other settings, so
        ''' each proxy object carries its own value.
        ''' </summary>
        Private managementRoleField As ManagementRoleType
        
        Private FindFolderOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backing store for DateTimePrecision. It is declared among the callback fields, but it is
        ''' a plain setting read and written only by its property.
        ''' </summary>
        Private dateTimePrecisionField As DateTimePrecisionType
        
        Private FindItemOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetFolderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UploadItemsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExportItemsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ConvertIdOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CreateFolderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CreateFolderPathOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeleteFolderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private EmptyFolderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateFolderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private MoveFolderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CopyFolderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SubscribeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UnsubscribeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetEventsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetStreamingEventsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SyncFolderHierarchyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SyncFolderItemsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CreateManagedFolderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetItemOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CreateItemOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeleteItemOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateItemOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateItemInRecoverableItemsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SendItemOperationCompleted As System.Threading.SendOrPostCallback
        
        Private MoveItemOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CopyItemOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ArchiveItemOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CreateAttachmentOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeleteAttachmentOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetAttachmentOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetClientAccessTokenOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetDelegateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AddDelegateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RemoveDelegateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateDelegateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CreateUserConfigurationOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeleteUserConfigurationOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetUserConfigurationOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetSpecificUserConfigurationOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateUserConfigurationOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetUserAvailabilityOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetUserOofSettingsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetUserOofSettingsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetServiceConfigurationOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetMailTipsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PlayOnPhoneOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetPhoneCallInformationOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DisconnectPhoneCallOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetSharingMetadataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RefreshSharingFolderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetSharingFolderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetTeamMailboxOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UnpinTeamMailboxOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetRoomListsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetRoomsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private FindMessageTrackingReportOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetMessageTrackingReportOperationCompleted As System.Threading.SendOrPostCallback
        
        Private FindConversationOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ApplyConversationActionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetConversationItemsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private FindPeopleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private FindTagsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AddTagOperationCompleted As System.Threading.SendOrPostCallback
        
        Private HideTagOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetPersonaOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetInboxRulesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateInboxRulesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetPasswordExpirationDateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetSearchableMailboxesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SearchMailboxesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetDiscoverySearchConfigurationOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetHoldOnMailboxesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetHoldOnMailboxesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetNonIndexableItemStatisticsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetNonIndexableItemDetailsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private MarkAllItemsAsReadOperationCompleted As System.Threading.SendOrPostCallback
        
        Private MarkAsJunkOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ReportMessageOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetAppManifestsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AddNewImContactToGroupOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AddNewTelUriContactToGroupOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AddImContactToGroupOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RemoveImContactFromGroupOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AddImGroupOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AddDistributionGroupToImListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetImItemListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetImItemsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RemoveContactFromImListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RemoveDistributionGroupFromImListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RemoveImGroupOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetImGroupOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetImListMigrationCompletedOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetUserRetentionPolicyTagsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private InstallAppOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateExtensionUsageOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UninstallAppOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DisableAppOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetAppMarketplaceUrlOperationCompleted As System.Threading.SendOrPostCallback
        
        Private FindAvailableMeetingTimesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private FindMeetingTimeCandidatesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetUserPhotoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetUserPhotoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetMeetingSpaceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeleteMeetingSpaceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateMeetingSpaceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CreateMeetingSpaceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private FindMeetingSpaceByJoinUrlOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetMeetingInstanceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeleteMeetingInstanceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateMeetingInstanceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CreateMeetingInstanceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private StartSearchSessionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetSearchSuggestionsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeleteSearchSuggestionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExecuteSearchOperationCompleted As System.Threading.SendOrPostCallback
        
        Private EndSearchSessionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetLastPrivateCatalogUpdateOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is the last of the callback slots. Each one is Private, so only code inside this
        ''' class can assign or read it.
        ''' </summary>
        Private GetPrivateCatalogAddInsOperationCompleted As System.Threading.SendOrPostCallback
        
        '''<remarks/>
        Public Sub New()
            ' Calls only the SoapHttpClientProtocol constructor, so Url, Credentials and all
            ' setting fields keep their defaults. Until a caller assigns Url on the new instance,
            ' the base class has no endpoint to send to.
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' This is a plain read-write wrapper. The setter stores what it is given without
        ''' validation, and assigning Nothing puts the field back to its default.
        ''' </summary>
        Public Property ExchangeImpersonation() As ExchangeImpersonationType
            Get
                Return Me.exchangeImpersonationField
            End Get
            Set
                ' value is the implicit parameter of a Set accessor declared without a parameter
                ' list, and its type is the property's type.
                Me.exchangeImpersonationField = value
            End Set
        End Property
        
        ''' <summary>
        ''' MailboxCulture uses the same accessor pattern as ExchangeImpersonation. The two are
        ''' stored independently, so setting one never changes the other.
        ''' </summary>
        Public Property MailboxCulture() As MailboxCultureType
            Get
                Return Me.mailboxCultureField
            End Get
            Set
                Me.mailboxCultureField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The getter returns whatever was last assigned, or the field's default if nothing was.
        ''' </summary>
        Public Property RequestServerVersionValue() As RequestServerVersion
            Get
                Return Me.requestServerVersionValueField
            End Get
            Set
                Me.requestServerVersionValueField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The setter is public and unchecked, so any caller can overwrite this value, and the
        ''' class keeps only the most recent assignment.
        ''' </summary>
        Public Property ServerVersionInfoValue() As ServerVersionInfo
            Get
                Return Me.serverVersionInfoValueField
            End Get
            Set
                ' Nothing here checks this value against RequestServerVersionValue; the two are
                ' stored in separate fields.
                Me.serverVersionInfoValueField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Event ResolveNamesCompleted As ResolveNamesCompletedEventHandler
        
        '''<remarks/>
        Public Event ExpandDLCompleted As ExpandDLCompletedEventHandler
        
        '''<remarks/>
        Public Event GetServerTimeZonesCompleted As GetServerTimeZonesCompletedEventHandler
        
        ''' <summary>
        ''' This holds the time zone context setting. One instance shared across threads shares this
        ''' field as well, and there is no locking around either get or set.
        ''' </summary>
        Public Property TimeZoneContext() As TimeZoneContextType
            Get
                Return Me.timeZoneContextField
            End Get
            Set
                Me.timeZoneContextField = value
            End Set
        End Property
        
        ''' <summary>
        ''' ManagementRole follows the same unchecked get/set pattern. Nothing here ties it to
        ''' ExchangeImpersonation or to any other property.
        ''' </summary>
        Public Property ManagementRole() As ManagementRoleType
            Get
                Return Me.managementRoleField
            End Get
            Set
                Me.managementRoleField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Event FindFolderCompleted As FindFolderCompletedEventHandler
        
        ''' <summary>
        ''' The DateTimePrecision accessor is declared between event declarations. Its position
        ''' among the members does not change how it behaves.
        ''' </summary>
        Public Property DateTimePrecision() As DateTimePrecisionType
            Get
                Return Me.dateTimePrecisionField
            End Get
            Set
                ' The last assignment wins: repeated sets overwrite the field without keeping any
                ' history, and the getter then returns the new value.
                Me.dateTimePrecisionField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Event FindItemCompleted As FindItemCompletedEventHandler
        
        '''<remarks/>
        Public Event GetFolderCompleted As GetFolderCompletedEventHandler
        
        '''<remarks/>
        Public Event UploadItemsCompleted As UploadItemsCompletedEventHandler
        
        '''<remarks/>
        Public Event ExportItemsCompleted As ExportItemsCompletedEventHandler
        
        '''<remarks/>
        Public Event ConvertIdCompleted As ConvertIdCompletedEventHandler
        
        '''<remarks/>
        Public Event CreateFolderCompleted As CreateFolderCompletedEventHandler
        
        '''<remarks/>
        Public Event CreateFolderPathCompleted As CreateFolderPathCompletedEventHandler
        
        '''<remarks/>
        Public Event DeleteFolderCompleted As DeleteFolderCompletedEventHandler
        
        '''<remarks/>
        Public Event EmptyFolderCompleted As EmptyFolderCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdateFolderCompleted As UpdateFolderCompletedEventHandler
        
    End Class
    
End Namespace
