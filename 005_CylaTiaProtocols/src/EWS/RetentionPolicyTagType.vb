' Describes one retention policy tag as an XML-serializable record in the types namespace: names
' and identifiers, a retention period and action, visibility and opt-in flags, and an optional
' priority. The class only stores values and checks no range or consistency, so a negative period
' passes through unchanged. Only Priority has a Specified companion, which makes it the only
' Integer or Boolean member whose absence can be detected after reading.
Option Strict Off
Option Explicit On

Imports System
Imports System.Diagnostics
Imports System.Web.Services
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace EWS
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class RetentionPolicyTagType
        Private displayNameField As String
        
        Private retentionIdField As String
        
        ''' <summary>
        ''' An Integer without a Specified flag, so it is always written, and a reply lacking it
        ''' reads back as 0.
        ''' </summary>
        Private retentionPeriodField As Integer
        
        Private typeField As ElcFolderType
        
        Private retentionActionField As RetentionActionType
        
        Private descriptionField As String
        
        ''' <summary>
        ''' IsVisible, OptedInto and IsArchive are plain Booleans, so each is always serialized, and
        ''' an omitted element cannot be told apart from False.
        ''' </summary>
        Private isVisibleField As Boolean
        
        Private optedIntoField As Boolean
        
        Private isArchiveField As Boolean
        
        Private parentLabelIdentityField As String
        
        Private priorityField As Integer
        
        Private priorityFieldSpecified As Boolean
        
        Public Property DisplayName() As String
            Get
                Return Me.displayNameField
            End Get
            Set
                Me.displayNameField = value
            End Set
        End Property
        
        Public Property RetentionId() As String
            Get
                Return Me.retentionIdField
            End Get
            Set
                Me.retentionIdField = value
            End Set
        End Property
        
        Public Property RetentionPeriod() As Integer
            Get
                Return Me.retentionPeriodField
            End Get
            Set
                Me.retentionPeriodField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Bracketed only because Type is a keyword; the element is still named Type.
        ''' </summary>
        Public Property [Type]() As ElcFolderType
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
        
        Public Property RetentionAction() As RetentionActionType
            Get
                Return Me.retentionActionField
            End Get
            Set
                Me.retentionActionField = value
            End Set
        End Property
        
        Public Property Description() As String
            Get
                Return Me.descriptionField
            End Get
            Set
                Me.descriptionField = value
            End Set
        End Property
        
        Public Property IsVisible() As Boolean
            Get
                Return Me.isVisibleField
            End Get
            Set
                Me.isVisibleField = value
            End Set
        End Property
        
        Public Property OptedInto() As Boolean
            Get
                Return Me.optedIntoField
            End Get
            Set
                Me.optedIntoField = value
            End Set
        End Property
        
        Public Property IsArchive() As Boolean
            Get
                Return Me.isArchiveField
            End Get
            Set
                Me.isArchiveField = value
            End Set
        End Property
        
        Public Property ParentLabelIdentity() As String
            Get
                Return Me.parentLabelIdentityField
            End Get
            Set
                Me.parentLabelIdentityField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Sent only when PrioritySpecified is True; setting Priority to 5 without that flag sends
        ''' no Priority element at all.
        ''' </summary>
        Public Property Priority() As Integer
            Get
                Return Me.priorityField
            End Get
            Set
                Me.priorityField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Hidden from the XML itself. The serializer sets it when a Priority element is read, so
        ''' False after reading means no priority was given rather than a priority of 0.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property PrioritySpecified() As Boolean
            Get
                Return Me.priorityFieldSpecified
            End Get
            Set
                Me.priorityFieldSpecified = value
            End Set
        End Property
    End Class
    
End Namespace
