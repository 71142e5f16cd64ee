' Declares the completion events of a SOAP client for Exchange Web Services, one public event per
' operation, from folder moves through mailbox searches. The class inherits
' SoapHttpClientProtocol, which supplies the HTTP transport and the URL, credential and timeout
' settings that every call on an instance shares. Each event has its own delegate type, so each
' operation fixes its own handler signature and result type. Callers attach handlers with
' AddHandler or a WithEvents field and Handles clause, and a handler attached after an event has
' been raised does not see that occurrence.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace EWS
    
    Partial Public Class ExchangeServiceBinding
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Folder operation completions run from here to CreateManagedFolderCompleted. Event names
        ''' are public API, so renaming one breaks every Handles clause and AddHandler call that
        ''' names it.
        ''' </summary>
        Public Event MoveFolderCompleted As MoveFolderCompletedEventHandler
        
        Public Event CopyFolderCompleted As CopyFolderCompletedEventHandler
        
        ''' <summary>
        ''' These four events make up the notification group. In Visual Basic, RaiseEvent with no
        ''' handler attached does nothing, so subscribing to any of them is optional.
        ''' </summary>
        Public Event SubscribeCompleted As SubscribeCompletedEventHandler
        
        Public Event UnsubscribeCompleted As UnsubscribeCompletedEventHandler
        
        Public Event GetEventsCompleted As GetEventsCompletedEventHandler
        
        Public Event GetStreamingEventsCompleted As GetStreamingEventsCompletedEventHandler
        
        ''' <summary>
        ''' Hierarchy and item synchronization have separate events, so a handler on one is not
        ''' called for the other.
        ''' </summary>
        Public Event SyncFolderHierarchyCompleted As SyncFolderHierarchyCompletedEventHandler
        
        Public Event SyncFolderItemsCompleted As SyncFolderItemsCompletedEventHandler
        
        Public Event CreateManagedFolderCompleted As CreateManagedFolderCompletedEventHandler
        
        ''' <summary>
        ''' Item operation completions start here. UpdateItemInRecoverableItems and ArchiveItem have
        ''' their own events, so handlers on UpdateItemCompleted or MoveItemCompleted do not receive
        ''' them.
        ''' </summary>
        Public Event GetItemCompleted As GetItemCompletedEventHandler
        
        Public Event CreateItemCompleted As CreateItemCompletedEventHandler
        
        Public Event DeleteItemCompleted As DeleteItemCompletedEventHandler
        
        Public Event UpdateItemCompleted As UpdateItemCompletedEventHandler
        
        Public Event UpdateItemInRecoverableItemsCompleted As UpdateItemInRecoverableItemsCompletedEventHandler
        
        Public Event SendItemCompleted As SendItemCompletedEventHandler
        
        Public Event MoveItemCompleted As MoveItemCompletedEventHandler
        
        Public Event CopyItemCompleted As CopyItemCompletedEventHandler
        
        Public Event ArchiveItemCompleted As ArchiveItemCompletedEventHandler
        
        ''' <summary>
        ''' Attachment create, delete and get each report through their own event.
        ''' </summary>
        Public Event CreateAttachmentCompleted As CreateAttachmentCompletedEventHandler
        
        Public Event DeleteAttachmentCompleted As DeleteAttachmentCompletedEventHandler
        
        Public Event GetAttachmentCompleted As GetAttachmentCompletedEventHandler
        
        Public Event GetClientAccessTokenCompleted As GetClientAccessTokenCompletedEventHandler
        
        ''' <summary>
        ''' Delegate management completions. Each event's .NET delegate type, such as
        ''' GetDelegateCompletedEventHandler, fixes the handler signature.
        ''' </summary>
        Public Event GetDelegateCompleted As GetDelegateCompletedEventHandler
        
        Public Event AddDelegateCompleted As AddDelegateCompletedEventHandler
        
        Public Event RemoveDelegateCompleted As RemoveDelegateCompletedEventHandler
        
        Public Event UpdateDelegateCompleted As UpdateDelegateCompletedEventHandler
        
        ''' <summary>
        ''' User configuration has five events. Get and GetSpecific are distinct, so a handler must
        ''' be attached to whichever one the caller uses.
        ''' </summary>
        Public Event CreateUserConfigurationCompleted As CreateUserConfigurationCompletedEventHandler
        
        Public Event DeleteUserConfigurationCompleted As DeleteUserConfigurationCompletedEventHandler
        
        Public Event GetUserConfigurationCompleted As GetUserConfigurationCompletedEventHandler
        
        Public Event GetSpecificUserConfigurationCompleted As GetSpecificUserConfigurationCompletedEventHandler
        
        Public Event UpdateUserConfigurationCompleted As UpdateUserConfigurationCompletedEventHandler
        
        ''' <summary>
        ''' Availability and out-of-office settings completions.
        ''' </summary>
        Public Event GetUserAvailabilityCompleted As GetUserAvailabilityCompletedEventHandler
        
        Public Event GetUserOofSettingsCompleted As GetUserOofSettingsCompletedEventHandler
        
        Public Event SetUserOofSettingsCompleted As SetUserOofSettingsCompletedEventHandler
        
        Public Event GetServiceConfigurationCompleted As GetServiceConfigurationCompletedEventHandler
        
        Public Event GetMailTipsCompleted As GetMailTipsCompletedEventHandler
        
        ''' <summary>
        ''' Phone call completions for playing, querying and disconnecting a call.
        ''' </summary>
        Public Event PlayOnPhoneCompleted As PlayOnPhoneCompletedEventHandler
        
        Public Event GetPhoneCallInformationCompleted As GetPhoneCallInformationCompletedEventHandler
        
        Public Event DisconnectPhoneCallCompleted As DisconnectPhoneCallCompletedEventHandler
        
        ''' <summary>
        ''' Sharing metadata and sharing folder completions.
        ''' </summary>
        Public Event GetSharingMetadataCompleted As GetSharingMetadataCompletedEventHandler
        
        Public Event RefreshSharingFolderCompleted As RefreshSharingFolderCompletedEventHandler
        
        Public Event GetSharingFolderCompleted As GetSharingFolderCompletedEventHandler
        
        Public Event SetTeamMailboxCompleted As SetTeamMailboxCompletedEventHandler
        
        Public Event UnpinTeamMailboxCompleted As UnpinTeamMailboxCompletedEventHandler
        
        ''' <summary>
        ''' Room list and room lookup completions.
        ''' </summary>
        Public Event GetRoomListsCompleted As GetRoomListsCompletedEventHandler
        
        Public Event GetRoomsCompleted As GetRoomsCompletedEventHandler
        
        ''' <summary>
        ''' Message tracking uses a find event and a report event.
        ''' </summary>
        Public Event FindMessageTrackingReportCompleted As FindMessageTrackingReportCompletedEventHandler
        
        Public Event GetMessageTrackingReportCompleted As GetMessageTrackingReportCompletedEventHandler
        
        ''' <summary>
        ''' Conversation search, action and item retrieval completions.
        ''' </summary>
        Public Event FindConversationCompleted As FindConversationCompletedEventHandler
        
        Public Event ApplyConversationActionCompleted As ApplyConversationActionCompletedEventHandler
        
        Public Event GetConversationItemsCompleted As GetConversationItemsCompletedEventHandler
        
        ''' <summary>
        ''' People, tag and persona completions.
        ''' </summary>
        Public Event FindPeopleCompleted As FindPeopleCompletedEventHandler
        
        Public Event FindTagsCompleted As FindTagsCompletedEventHandler
        
        Public Event AddTagCompleted As AddTagCompletedEventHandler
        
        Public Event HideTagCompleted As HideTagCompletedEventHandler
        
        Public Event GetPersonaCompleted As GetPersonaCompletedEventHandler
        
        ''' <summary>
        ''' Inbox rule read and update completions.
        ''' </summary>
        Public Event GetInboxRulesCompleted As GetInboxRulesCompletedEventHandler
        
        Public Event UpdateInboxRulesCompleted As UpdateInboxRulesCompletedEventHandler
        
        Public Event GetPasswordExpirationDateCompleted As GetPasswordExpirationDateCompletedEventHandler
        
        Public Event GetSearchableMailboxesCompleted As GetSearchableMailboxesCompletedEventHandler
        
        ''' <summary>
        ''' A handler added twice to the same event runs twice per raise, and handlers run in the
        ''' order they were added.
        ''' </summary>
        Public Event SearchMailboxesCompleted As SearchMailboxesCompletedEventHandler
        
    End Class
    
End Namespace
