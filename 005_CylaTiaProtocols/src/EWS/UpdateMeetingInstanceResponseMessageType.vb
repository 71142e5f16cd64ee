' Represents the reply to updating a meeting instance. It also defines the meeting-instance record
' that the create, get and update replies embed, plus the two kinds of activity entry it holds.
' The reply holds a MeetingInstanceType, and that record holds arrays of ParticipantActivity and
' ContentActivity, each entry a flat record of strings and typed values. All timestamps are stored
' as text, and the activity arrays name no item element, so the serializer names each entry after
' its class. Nothing here validates identifiers, times or links between entries.
Option Strict Off
Option Explicit On

Imports System
Imports System.Diagnostics
Imports System.Web.Services
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace EWS
    
    ''' <summary>
    ''' Beyond the inherited response fields, carries only the updated instance, which stays Nothing
    ''' when the reply omits it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")>  _
    Public Class UpdateMeetingInstanceResponseMessageType
        Inherits ResponseMessageType
        Private meetingInstanceField As MeetingInstanceType
        
        Public Property MeetingInstance() As MeetingInstanceType
            Get
                Return Me.meetingInstanceField
            End Get
            Set
                Me.meetingInstanceField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One meeting instance. It repeats most MeetingSpaceType members but drops Type and
    ''' ExpiryTime, and adds ParentGoid and two activity arrays.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class MeetingInstanceType
        Private idField As String
        
        ''' <summary>
        ''' Passed through as opaque text; this class neither generates nor compares it.
        ''' </summary>
        Private changeKeyField As String
        
        Private versionField As String
        
        Private joinUrlField As String
        
        ''' <summary>
        ''' Timestamps are kept as strings, so their text round-trips unchanged, and any parsing or
        ''' time-zone handling belongs to the caller.
        ''' </summary>
        Private dateTimeCreatedField As String
        
        Private dateTimeModifiedField As String
        
        ''' <summary>
        ''' The XML element takes this exact spelling, so renaming the property changes the element
        ''' it matches.
        ''' </summary>
        Private meadataField As String
        
        Private tagField As String
        
        ''' <summary>
        ''' Plain text here; nothing links it to any other member or checks its format.
        ''' </summary>
        Private parentGoidField As String
        
        Private participantActivitiesField() As ParticipantActivity
        
        Private contentActivitiesField() As ContentActivity
        
        Public Property Id() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        Public Property ChangeKey() As String
            Get
                Return Me.changeKeyField
            End Get
            Set
                Me.changeKeyField = value
            End Set
        End Property
        
        Public Property Version() As String
            Get
                Return Me.versionField
            End Get
            Set
                Me.versionField = value
            End Set
        End Property
        
        Public Property JoinUrl() As String
            Get
                Return Me.joinUrlField
            End Get
            Set
                Me.joinUrlField = value
            End Set
        End Property
        
        Public Property DateTimeCreated() As String
            Get
                Return Me.dateTimeCreatedField
            End Get
            Set
                Me.dateTimeCreatedField = value
            End Set
        End Property
        
        Public Property DateTimeModified() As String
            Get
                Return Me.dateTimeModifiedField
            End Get
            Set
                Me.dateTimeModifiedField = value
            End Set
        End Property
        
        Public Property Meadata() As String
            Get
                Return Me.meadataField
            End Get
            Set
                Me.meadataField = value
            End Set
        End Property
        
        Public Property Tag() As String
            Get
                Return Me.tagField
            End Get
            Set
                Me.tagField = value
            End Set
        End Property
        
        Public Property ParentGoid() As String
            Get
                Return Me.parentGoidField
            End Get
            Set
                Me.parentGoidField = value
            End Set
        End Property
        
        ''' <summary>
        ''' With no item name given, each entry is written under its class name: a
        ''' ParticipantActivities wrapper holding one ParticipantActivity element per entry that is
        ''' not Nothing, so two entries yield two child elements.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Property ParticipantActivities() As ParticipantActivity()
            Get
                Return Me.participantActivitiesField
            End Get
            Set
                Me.participantActivitiesField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Follows the same rule: a ContentActivities wrapper with one ContentActivity element per
        ''' entry, and no wrapper at all while the array is Nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Property ContentActivities() As ContentActivity()
            Get
                Return Me.contentActivitiesField
            End Get
            Set
                Me.contentActivitiesField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One participant's activity within a meeting instance. Its string members are left out of the
    ''' XML while Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class ParticipantActivity
        ''' <summary>
        ''' Nothing here enforces that Id is unique within the array, so duplicate entries pass
        ''' through as given.
        ''' </summary>
        Private idField As String
        
        ''' <summary>
        ''' Free text; its link to any participant identity is not checked here.
        ''' </summary>
        Private createdByField As String
        
        Private startTimeField As String
        
        Private endTimeField As String
        
        Private clientVersionField As String
        
        Private roleField As ParticipantActivityRole
        
        Private mediaTypeField As ParticipantActivityMediaType
        
        Private mediaDetailsField As String
        
        Public Property Id() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        Public Property CreatedBy() As String
            Get
                Return Me.createdByField
            End Get
            Set
                Me.createdByField = value
            End Set
        End Property
        
        ''' <summary>
        ''' StartTime and EndTime are independent strings; nothing checks that either is present or
        ''' that the end follows the start.
        ''' </summary>
        Public Property StartTime() As String
            Get
                Return Me.startTimeField
            End Get
            Set
                Me.startTimeField = value
            End Set
        End Property
        
        Public Property EndTime() As String
            Get
                Return Me.endTimeField
            End Get
            Set
                Me.endTimeField = value
            End Set
        End Property
        
        Public Property ClientVersion() As String
            Get
                Return Me.clientVersionField
            End Get
            Set
                Me.clientVersionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Unlike MeetingSpaceType.Type, Role has no Specified companion, so whether it is written
        ''' depends only on the value it holds.
        ''' </summary>
        Public Property Role() As ParticipantActivityRole
            Get
                Return Me.roleField
            End Get
            Set
                Me.roleField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Like Role, this has no Specified flag that could mark it as absent.
        ''' </summary>
        Public Property MediaType() As ParticipantActivityMediaType
            Get
                Return Me.mediaTypeField
            End Get
            Set
                Me.mediaTypeField = value
            End Set
        End Property
        
        Public Property MediaDetails() As String
            Get
                Return Me.mediaDetailsField
            End Get
            Set
                Me.mediaDetailsField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One shared-content activity, with the same optional string times as ParticipantActivity,
    ''' plus a location, a type, a media type and an access setting.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class ContentActivity
        Private idField As String
        
        Private sharedByField As String
        
        ''' <summary>
        ''' Stored as raw text; this class does not resolve or check the location.
        ''' </summary>
        Private contentLocationField As String
        
        Private startTimeField As String
        
        Private endTimeField As String
        
        Private typeField As ContentActivityType
        
        Private mediaTypeField As ContentActivityMediaType
        
        Private aclField As ContentActivityAcl
        
        Public Property Id() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        Public Property SharedBy() As String
            Get
                Return Me.sharedByField
            End Get
            Set
                Me.sharedByField = value
            End Set
        End Property
        
        Public Property ContentLocation() As String
            Get
                Return Me.contentLocationField
            End Get
            Set
                Me.contentLocationField = value
            End Set
        End Property
        
        ''' <summary>
        ''' As in ParticipantActivity, the times are unvalidated text with no ordering check between
        ''' start and end.
        ''' </summary>
        Public Property StartTime() As String
            Get
                Return Me.startTimeField
            End Get
            Set
                Me.startTimeField = value
            End Set
        End Property
        
        Public Property EndTime() As String
            Get
                Return Me.endTimeField
            End Get
            Set
                Me.endTimeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Bracketed because Type is a keyword; the XML element is still named Type.
        ''' </summary>
        Public Property [Type]() As ContentActivityType
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
        
        Public Property MediaType() As ContentActivityMediaType
            Get
                Return Me.mediaTypeField
            End Get
            Set
                Me.mediaTypeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Holds a single ContentActivityAcl value per activity, not an array, so one activity
        ''' cannot carry several of them here.
        ''' </summary>
        Public Property Acl() As ContentActivityAcl
            Get
                Return Me.aclField
            End Get
            Set
                Me.aclField = value
            End Set
        End Property
    End Class
    
End Namespace
