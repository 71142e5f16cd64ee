Option Strict On
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace EWS
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub UninstallAppCompletedEventHandler(ByVal sender As Object, ByVal e As UninstallAppCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub UnpinTeamMailboxCompletedEventHandler(ByVal sender As Object, ByVal e As UnpinTeamMailboxCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub UnsubscribeCompletedEventHandler(ByVal sender As Object, ByVal e As UnsubscribeCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub UpdateDelegateCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDelegateCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub UpdateExtensionUsageCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateExtensionUsageCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub UpdateFolderCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateFolderCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub UpdateInboxRulesCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateInboxRulesCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub UpdateItemCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateItemCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub UpdateItemInRecoverableItemsCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateItemInRecoverableItemsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub UpdateMeetingInstanceCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateMeetingInstanceCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub UpdateMeetingSpaceCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateMeetingSpaceCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub UpdateUserConfigurationCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateUserConfigurationCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
    Public Delegate Sub UploadItemsCompletedEventHandler(ByVal sender As Object, ByVal e As UploadItemsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum UserConfigurationDictionaryObjectTypesType
        
        '''<remarks/>
        DateTime
        
        '''<remarks/>
        [Boolean]
        
        '''<remarks/>
        [Byte]
        
        '''<remarks/>
        [String]
        
        '''<remarks/>
        Integer32
        
        '''<remarks/>
        UnsignedInteger32
        
        '''<remarks/>
        Integer64
        
        '''<remarks/>
        UnsignedInteger64
        
        '''<remarks/>
        StringArray
        
        '''<remarks/>
        ByteArray
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types"),  _
     System.FlagsAttribute()>  _
    Public Enum UserConfigurationPropertyType
        
        '''<remarks/>
        Id = 1
        
        '''<remarks/>
        Dictionary = 2
        
        '''<remarks/>
        XmlData = 4
        
        '''<remarks/>
        BinaryData = 8
        
        '''<remarks/>
        All = 16
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum UserPhotoSizeType
        
        '''<remarks/>
        HR48x48
        
        '''<remarks/>
        HR64x64
        
        '''<remarks/>
        HR96x96
        
        '''<remarks/>
        HR120x120
        
        '''<remarks/>
        HR240x240
        
        '''<remarks/>
        HR360x360
        
        '''<remarks/>
        HR432x432
        
        '''<remarks/>
        HR504x504
        
        '''<remarks/>
        HR648x648
        
        '''<remarks/>
        HR1024xN
        
        '''<remarks/>
        HR1920xN
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum UserPhotoTypeType
        
        '''<remarks/>
        UserPhoto
        
        '''<remarks/>
        ProfileHeaderPhoto
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Enum ViewFilterType
        
        '''<remarks/>
        All
        
        '''<remarks/>
        Flagged
        
        '''<remarks/>
        HasAttachment
        
        '''<remarks/>
        ToOrCcMe
        
        '''<remarks/>
        Unread
        
        '''<remarks/>
        TaskActive
        
        '''<remarks/>
        TaskOverdue
        
        '''<remarks/>
        TaskCompleted
        
        '''<remarks/>
        NoClutter
        
        '''<remarks/>
        Clutter
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types"),  _
     System.FlagsAttribute()>  _
    Public Enum WarmupOptionsType
        
        '''<remarks/>
        None = 1
        
        '''<remarks/>
        Suggestions = 2
        
        '''<remarks/>
        Results = 4
        
        '''<remarks/>
        All = 8
    End Enum
    
End Namespace
