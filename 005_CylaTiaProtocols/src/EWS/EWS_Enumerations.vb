Namespace EWS
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum AADOfficeExtensionStatusType
        
        '''<remarks/>
        OptionalDisabled
        
        '''<remarks/>
        OptionalEnabled
        
        '''<remarks/>
        Mandatory
        
        '''<remarks/>
        Undefined
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum AbchEmailAddressTypeType
        
        '''<remarks/>
        Personal
        
        '''<remarks/>
        Business
        
        '''<remarks/>
        Other
        
        '''<remarks/>
        Passport
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum ActivityDomainType
        
        '''<remarks/>
        Unknown
        
        '''<remarks/>
        Personal
        
        '''<remarks/>
        Work
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub AddDelegateCompletedEventHandler(ByVal sender As Object, ByVal e As AddDelegateCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub AddDistributionGroupToImListCompletedEventHandler(ByVal sender As Object, ByVal e As AddDistributionGroupToImListCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub AddImContactToGroupCompletedEventHandler(ByVal sender As Object, ByVal e As AddImContactToGroupCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub AddImGroupCompletedEventHandler(ByVal sender As Object, ByVal e As AddImGroupCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum AddInStateType
        
        '''<remarks/>
        Flagged
        
        '''<remarks/>
        OK
        
        '''<remarks/>
        Removed
        
        '''<remarks/>
        Undefined
        
        '''<remarks/>
        WithdrawingSoon
        
        '''<remarks/>
        Withdrawn
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub AddNewImContactToGroupCompletedEventHandler(ByVal sender As Object, ByVal e As AddNewImContactToGroupCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub AddNewTelUriContactToGroupCompletedEventHandler(ByVal sender As Object, ByVal e As AddNewTelUriContactToGroupCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub AddTagCompletedEventHandler(ByVal sender As Object, ByVal e As AddTagCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum AffectedTaskOccurrencesType
        
        '''<remarks/>
        AllOccurrences
        
        '''<remarks/>
        SpecifiedOccurrenceOnly
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum AggregateType
        
        '''<remarks/>
        Minimum
        
        '''<remarks/>
        Maximum
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub ApplyConversationActionCompletedEventHandler(ByVal sender As Object, ByVal e As ApplyConversationActionCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub ArchiveItemCompletedEventHandler(ByVal sender As Object, ByVal e As ArchiveItemCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum AvailabilityStatusType
        
        '''<remarks/>
        Unknown
        
        '''<remarks/>
        Free
        
        '''<remarks/>
        Tentative
        
        '''<remarks/>
        Busy
        
        '''<remarks/>
        Oof
        
        '''<remarks/>
        WorkingElsewhere
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum BodyTypeResponseType
        
        '''<remarks/>
        Best
        
        '''<remarks/>
        HTML
        
        '''<remarks/>
        Text
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum BodyTypeType
        
        '''<remarks/>
        HTML
        
        '''<remarks/>
        Text
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum CalendarItemCreateOrDeleteOperationType
        
        '''<remarks/>
        SendToNone
        
        '''<remarks/>
        SendOnlyToAll
        
        '''<remarks/>
        SendToAllAndSaveCopy
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum CalendarItemTypeType
        
        '''<remarks/>
        [Single]
        
        '''<remarks/>
        Occurrence
        
        '''<remarks/>
        Exception
        
        '''<remarks/>
        RecurringMaster
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum CalendarItemUpdateOperationType
        
        '''<remarks/>
        SendToNone
        
        '''<remarks/>
        SendOnlyToAll
        
        '''<remarks/>
        SendOnlyToChanged
        
        '''<remarks/>
        SendToAllAndSaveCopy
        
        '''<remarks/>
        SendToChangedAndSaveCopy
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum CalendarPermissionLevelType
        
        '''<remarks/>
        None
        
        '''<remarks/>
        Owner
        
        '''<remarks/>
        PublishingEditor
        
        '''<remarks/>
        Editor
        
        '''<remarks/>
        PublishingAuthor
        
        '''<remarks/>
        Author
        
        '''<remarks/>
        NoneditingAuthor
        
        '''<remarks/>
        Reviewer
        
        '''<remarks/>
        Contributor
        
        '''<remarks/>
        FreeBusyTimeOnly
        
        '''<remarks/>
        FreeBusyTimeAndSubjectAndLocation
        
        '''<remarks/>
        Custom
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum CalendarPermissionReadAccessType
        
        '''<remarks/>
        None
        
        '''<remarks/>
        TimeOnly
        
        '''<remarks/>
        TimeAndSubjectAndLocation
        
        '''<remarks/>
        FullDetails
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum ClientAccessTokenTypeType
        
        '''<remarks/>
        CallerIdentity
        
        '''<remarks/>
        ExtensionCallback
        
        '''<remarks/>
        ScopedToken
        
        '''<remarks/>
        ExtensionRestApiCallback
        
        '''<remarks/>
        Connectors
        
        '''<remarks/>
        Loki
        
        '''<remarks/>
        DesktopOutlook
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum ConflictResolutionType
        
        '''<remarks/>
        NeverOverwrite
        
        '''<remarks/>
        AutoResolve
        
        '''<remarks/>
        AlwaysOverwrite
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum ConnectionFailureCauseType
        
        '''<remarks/>
        None
        
        '''<remarks/>
        UserBusy
        
        '''<remarks/>
        NoAnswer
        
        '''<remarks/>
        Unavailable
        
        '''<remarks/>
        Other
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum ConnectionStatusType
        
        '''<remarks/>
        OK
        
        '''<remarks/>
        Closed
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum ConsentStateType
        
        '''<remarks/>
        NotResponded
        
        '''<remarks/>
        NotConsented
        
        '''<remarks/>
        Consented
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum ContactSourceType
        
        '''<remarks/>
        ActiveDirectory
        
        '''<remarks/>
        Store
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum ContactUrlKeyType
        
        '''<remarks/>
        Personal
        
        '''<remarks/>
        Business
        
        '''<remarks/>
        Attachment
        
        '''<remarks/>
        EbcDisplayDefinition
        
        '''<remarks/>
        EbcFinalImage
        
        '''<remarks/>
        EbcLogo
        
        '''<remarks/>
        Feed
        
        '''<remarks/>
        Image
        
        '''<remarks/>
        InternalMarker
        
        '''<remarks/>
        Other
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum ContainmentComparisonType
        
        '''<remarks/>
        Exact
        
        '''<remarks/>
        IgnoreCase
        
        '''<remarks/>
        IgnoreNonSpacingCharacters
        
        '''<remarks/>
        Loose
        
        '''<remarks/>
        IgnoreCaseAndNonSpacingCharacters
        
        '''<remarks/>
        LooseAndIgnoreCase
        
        '''<remarks/>
        LooseAndIgnoreNonSpace
        
        '''<remarks/>
        LooseAndIgnoreCaseAndIgnoreNonSpace
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum ContainmentModeType
        
        '''<remarks/>
        FullString
        
        '''<remarks/>
        Prefixed
        
        '''<remarks/>
        Substring
        
        '''<remarks/>
        PrefixOnWords
        
        '''<remarks/>
        ExactPhrase
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum ContentActivityAcl
        
        '''<remarks/>
        Organizer
        
        '''<remarks/>
        Presenter
        
        '''<remarks/>
        Everyone
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum ContentActivityMediaType
        
        '''<remarks/>
        AppSharing
        
        '''<remarks/>
        AudioVideo
        
        '''<remarks/>
        Chat
        
        '''<remarks/>
        DataConf
        
        '''<remarks/>
        Meeting
        
        '''<remarks/>
        MeetingConf
        
        '''<remarks/>
        PhoneConf
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    <System.SerializableAttribute()>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum ContentActivityType
        
        '''<remarks/>
        Poll
        
        '''<remarks/>
        WhiteBoard
        
        '''<remarks/>
        QAndA
        
        '''<remarks/>
        Chat
        
        '''<remarks/>
        Meeting
        
        '''<remarks/>
        Annotations
        
        '''<remarks/>
        SharedNotes
    End Enum
End Namespace
