' Describes the reply to looking up a meeting space by its join URL and defines MeetingSpaceType,
' the meeting-space record that the create, get, find and update replies all embed. The reply
' class is mapped to the messages namespace while MeetingSpaceType is mapped to the types
' namespace, so the two serialize under different XML namespaces. The record only stores values
' with no checks, and its timestamps stay as text, so parsing or validating them is left to the
' caller.
Option Strict Off
Option Explicit On

Imports System
Imports System.Diagnostics
Imports System.Web.Services
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace EWS
    
    ''' <summary>
    ''' Beyond the inherited response fields, the only payload is the matched meeting space, which
    ''' stays Nothing when the reply has none.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")>  _
    Public Class FindMeetingSpaceByJoinUrlResponseMessageType
        Inherits ResponseMessageType
        Private meetingSpaceField As MeetingSpaceType
        
        Public Property MeetingSpace() As MeetingSpaceType
            Get
                Return Me.meetingSpaceField
            End Get
            Set
                Me.meetingSpaceField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Plain data holder for one meeting space: each property maps to a child element of the same
    ''' name, and the string members are left out of the output while Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class MeetingSpaceType
        Private idField As String
        
        Private changeKeyField As String
        
        ''' <summary>
        ''' Paired with typeFieldSpecified, and that flag, not the value held here, decides whether
        ''' Type travels on the wire.
        ''' </summary>
        Private typeField As MeetingSpaceTypeEnum
        
        Private typeFieldSpecified As Boolean
        
        Private versionField As String
        
        Private joinUrlField As String
        
        Private dateTimeCreatedField As String
        
        Private dateTimeModifiedField As String
        
        Private expiryTimeField As String
        
        Private meadataField As String
        
        Private tagField As String
        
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
        
        ''' <summary>
        ''' Bracketed because Type is a Visual Basic keyword; the XML element name stays Type.
        ''' </summary>
        Public Property [Type]() As MeetingSpaceTypeEnum
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlSerializer writes the Type element only while this is True and sets it to True when
        ''' it reads one. After deserialization, False therefore means the reply had no Type at all,
        ''' and setting Type without also setting this flag sends nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property TypeSpecified() As Boolean
            Get
                Return Me.typeFieldSpecified
            End Get
            Set
                Me.typeFieldSpecified = value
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
        
        ''' <summary>
        ''' Kept as a string, so the timestamp text passes through unparsed and unvalidated; callers
        ''' that convert it must handle its format themselves.
        ''' </summary>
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
        
        Public Property ExpiryTime() As String
            Get
                Return Me.expiryTimeField
            End Get
            Set
                Me.expiryTimeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The element name follows the property exactly as spelled, Meadata, so renaming the
        ''' property would change the XML name it reads and writes.
        ''' </summary>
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
    End Class
    
End Namespace
