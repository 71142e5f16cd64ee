' Defines XML-serializable data classes for EWS response objects and sharing-message actions.
' XmlSerializer reads and writes them under the EWS types namespace set on each class. The classes
' form inheritance chains from ResponseObjectType, such as SmartResponseBaseType to
' SmartResponseType to ReplyToItemType. The XmlInclude attributes on the base classes let the
' serializer recognize a derived instance held in a base-typed reference and mark it with
' xsi:type. Every property simply wraps a field with no validation, and each value-type property
' is paired with an XmlIgnore'd Specified flag that decides whether its element is written at all,
' so setting a value without its flag sends nothing.
Option Strict Off
Option Explicit On

Imports System
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace EWS

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class SharingMessageType
    Inherits Global.CylaTia.Protocols.EWS.MessageType
    
    ''' <summary>
    ''' Reference-typed, so XmlSerializer writes a SharingMessageAction element only when this is
    ''' non-null; a newly constructed SharingMessageType emits neither this child nor
    ''' SharingMessageActions.
    ''' </summary>
    Private sharingMessageActionField As SharingMessageActionType
    
    ''' <summary>
    ''' Members serialize in declaration order after the inherited MessageType members, so this
    ''' element always follows SharingMessageAction in the output; swapping the two property
    ''' declarations would swap the element order.
    ''' </summary>
    Private sharingMessageActionsField As ArrayOfSharingMessageActionType
    
    '''<remarks/>
    Public Property SharingMessageAction() As SharingMessageActionType
        Get
            Return Me.sharingMessageActionField
        End Get
        Set
            ' The caller's instance is stored by reference, so later changes to that object appear
            ' in whatever this message serializes afterwards.
            Me.sharingMessageActionField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property SharingMessageActions() As ArrayOfSharingMessageActionType
        Get
            ' Returns Nothing until a value is assigned or one is read from XML, so callers
            ' walking a deserialized message must check for Nothing before reaching into
            ' SharingMessageAction.
            Return Me.sharingMessageActionsField
        End Get
        Set
            Me.sharingMessageActionsField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class SharingMessageActionType
    
    ''' <summary>
    ''' Enum fields start at the enum's zero value, so the Specified companion below, not this
    ''' value, decides whether Importance appears in the XML.
    ''' </summary>
    Private importanceField As SharingActionImportance
    
    ''' <summary>
    ''' XmlSerializer sets this to True when it reads an Importance element and checks it on write;
    ''' while it is False the element is omitted, even if importanceField was assigned.
    ''' </summary>
    Private importanceFieldSpecified As Boolean
    
    Private actionTypeField As SharingActionType
    
    ''' <summary>
    ''' Each flag is independent; for example, ActionTypeSpecified = True with the other two left
    ''' False writes only an ActionType child.
    ''' </summary>
    Private actionTypeFieldSpecified As Boolean
    
    Private actionField As SharingAction
    
    ''' <summary>
    ''' The serializer links this flag to Action purely through the Specified suffix on the property
    ''' name, so renaming ActionSpecified would make Action serialize unconditionally.
    ''' </summary>
    Private actionFieldSpecified As Boolean
    
    '''<remarks/>
    Public Property Importance() As SharingActionImportance
        Get
            Return Me.importanceField
        End Get
        Set
            Me.importanceField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ImportanceSpecified() As Boolean
        Get
            ' After deserialization this reports whether the incoming XML carried the element,
            ' which separates an absent Importance from one equal to the enum's default value.
            Return Me.importanceFieldSpecified
        End Get
        Set
            ' Callers building a request must set this to True themselves, because assigning
            ' Importance does not change it.
            Me.importanceFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ActionType() As SharingActionType
        Get
            Return Me.actionTypeField
        End Get
        Set
            Me.actionTypeField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ActionTypeSpecified() As Boolean
        Get
            ' Read this before trusting ActionType on a received object; when it is False,
            ' ActionType holds only the enum default.
            Return Me.actionTypeFieldSpecified
        End Get
        Set
            ' Setting this to False after ActionType was assigned drops the element from the next
            ' serialization while keeping the stored value.
            Me.actionTypeFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Action() As SharingAction
        Get
            Return Me.actionField
        End Get
        Set
            Me.actionField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ActionSpecified() As Boolean
        Get
            ' For Action, as for the other two values, this flag is the only signal of whether the
            ' XML actually contained the element.
            Return Me.actionFieldSpecified
        End Get
        Set
            ' Setting only Action, without this flag, produces a SharingMessageAction element with
            ' no Action child.
            Me.actionFieldSpecified = value
        End Set
    End Property
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Diagnostics.DebuggerStepThroughAttribute()>  _
Partial Public Class ArrayOfSharingMessageActionType
    
    ''' <summary>
    ''' This is a single reference, not a collection, so the wrapper serializes as one
    ''' SharingMessageAction child, or as an empty wrapper element when this is Nothing.
    ''' </summary>
    Private sharingMessageActionField As SharingMessageActionType
    
    '''<remarks/>
    Public Property SharingMessageAction() As SharingMessageActionType
        Get
            Return Me.sharingMessageActionField
        End Get
        Set
            ' Assigning Nothing here empties the wrapper but keeps it in the output, as long as
            ' the owning SharingMessageActions reference is non-null.
            Me.sharingMessageActionField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(PostReplyItemType)),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class PostReplyItemBaseType
    Inherits Global.CylaTia.Protocols.EWS.ResponseObjectType
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class PostReplyItemType
    Inherits Global.CylaTia.Protocols.EWS.PostReplyItemBaseType
    
    ''' <summary>
    ''' When this is Nothing, NewBodyContent is left out of the XML, so a PostReplyItemType then
    ''' carries only the inherited ResponseObjectType members.
    ''' </summary>
    Private newBodyContentField As BodyType
    
    '''<remarks/>
    Public Property NewBodyContent() As BodyType
        Get
            Return Me.newBodyContentField
        End Get
        Set
            ' The BodyType instance is held by reference rather than copied.
            Me.newBodyContentField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class AddItemToMyCalendarType
    Inherits Global.CylaTia.Protocols.EWS.ResponseObjectType
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class RemoveItemType
    Inherits Global.CylaTia.Protocols.EWS.ResponseObjectType
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class ProposeNewTimeType
    Inherits Global.CylaTia.Protocols.EWS.ResponseObjectType
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(SuppressReadReceiptType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(AcceptSharingInvitationType))>  _
Partial Public Class ReferenceItemResponseType
    Inherits Global.CylaTia.Protocols.EWS.ResponseObjectType
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class AcceptSharingInvitationType
    Inherits Global.CylaTia.Protocols.EWS.ReferenceItemResponseType
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class SuppressReadReceiptType
    Inherits Global.CylaTia.Protocols.EWS.ReferenceItemResponseType
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(ReplyToItemType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(SmartResponseType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(ReplyAllToItemType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(ForwardItemType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(CancelCalendarItemType))>  _
Partial Public Class SmartResponseBaseType
    Inherits Global.CylaTia.Protocols.EWS.ResponseObjectType
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(ReplyToItemType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(ReplyAllToItemType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(ForwardItemType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(CancelCalendarItemType))>  _
Partial Public Class SmartResponseType
    Inherits Global.CylaTia.Protocols.EWS.SmartResponseBaseType
    
    ''' <summary>
    ''' Through inheritance this field also serves ReplyToItemType, ReplyAllToItemType,
    ''' ForwardItemType and CancelCalendarItemType, and each of them writes a NewBodyContent element
    ''' whenever it is set.
    ''' </summary>
    Private newBodyContentField As BodyType
    
    '''<remarks/>
    Public Property NewBodyContent() As BodyType
        Get
            Return Me.newBodyContentField
        End Get
        Set
            ' Setting this to Nothing removes NewBodyContent from the serialized reply or forward
            ' without affecting the inherited members.
            Me.newBodyContentField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class CancelCalendarItemType
    Inherits Global.CylaTia.Protocols.EWS.SmartResponseType
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class ForwardItemType
    Inherits Global.CylaTia.Protocols.EWS.SmartResponseType
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class ReplyAllToItemType
    Inherits Global.CylaTia.Protocols.EWS.SmartResponseType
    
    ''' <summary>
    ''' Boolean defaults to False, but this element is written only when the flag below is True, so
    ''' the XML never carries an explicit False unless that flag is also set.
    ''' </summary>
    Private isSpecificMessageReplyField As Boolean
    
    ''' <summary>
    ''' Works with isSpecificMessageReplyField; for example, IsSpecificMessageReply = True with this
    ''' left False produces a ReplyAllToItem with no IsSpecificMessageReply child.
    ''' </summary>
    Private isSpecificMessageReplyFieldSpecified As Boolean
    
    '''<remarks/>
    Public Property IsSpecificMessageReply() As Boolean
        Get
            Return Me.isSpecificMessageReplyField
        End Get
        Set
            Me.isSpecificMessageReplyField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property IsSpecificMessageReplySpecified() As Boolean
        Get
            ' On a deserialized object, False means the element was absent and
            ' IsSpecificMessageReply holds only its default of False.
            Return Me.isSpecificMessageReplyFieldSpecified
        End Get
        Set
            ' Set this to True together with IsSpecificMessageReply whenever the value must reach
            ' the XML, including when that value is False.
            Me.isSpecificMessageReplyFieldSpecified = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class ReplyToItemType
    Inherits Global.CylaTia.Protocols.EWS.SmartResponseType
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class DeclineItemType
    Inherits Global.CylaTia.Protocols.EWS.MeetingRegistrationResponseObjectType
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class TentativelyAcceptItemType
    Inherits Global.CylaTia.Protocols.EWS.MeetingRegistrationResponseObjectType
End Class

End Namespace
