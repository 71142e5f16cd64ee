' Represents the reply to fetching instant-messaging items and defines the types nested inside it.
' The reply holds an ImItemListType, which holds arrays of ImGroupType and PersonaType, and each
' group may hold a wrapper of extended properties. The array and item attributes decide how each
' collection is laid out in the XML, so changing them changes the wire format.
Option Strict Off
Option Explicit On

Imports System
Imports System.Diagnostics
Imports System.Web.Services
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace EWS
    
    ''' <summary>
    ''' Carries the same payload type as the item-list reply; only the outer XML type name differs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")>  _
    Public Class GetImItemsResponseMessageType
        Inherits ResponseMessageType
        Private imItemListField As ImItemListType
        
        Public Property ImItemList() As ImItemListType
            Get
                Return Me.imItemListField
            End Get
            Set
                Me.imItemListField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Either array may be Nothing when its wrapper element is missing from the reply, so callers
    ''' must check both before iterating.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class ImItemListType
        Private groupsField() As ImGroupType
        
        Private personasField() As PersonaType
        
        ''' <summary>
        ''' Written as a Groups wrapper holding one ImGroup element per entry. Nothing entries are
        ''' skipped rather than emitted as nil elements, so an array of two groups and one Nothing
        ''' yields two ImGroup elements.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("ImGroup", IsNullable:=false)>  _
        Public Property Groups() As ImGroupType()
            Get
                Return Me.groupsField
            End Get
            Set
                Me.groupsField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Follows the same layout rule as Groups: a Personas wrapper with one Persona element per
        ''' entry that is not Nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("Persona", IsNullable:=false)>  _
        Public Property Personas() As PersonaType()
            Get
                Return Me.personasField
            End Get
            Set
                Me.personasField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One instant-messaging group. Its string, array and wrapper members are left out of the XML
    ''' while Nothing, and no member is validated here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class ImGroupType
        Private displayNameField As String
        
        Private groupTypeField As String
        
        Private exchangeStoreIdField As ItemIdType
        
        Private memberCorrelationKeyField() As ItemIdType
        
        Private extendedPropertiesField As NonEmptyArrayOfExtendedPropertyType
        
        Private smtpAddressField As String
        
        Public Property DisplayName() As String
            Get
                Return Me.displayNameField
            End Get
            Set
                Me.displayNameField = value
            End Set
        End Property
        
        Public Property GroupType() As String
            Get
                Return Me.groupTypeField
            End Get
            Set
                Me.groupTypeField = value
            End Set
        End Property
        
        Public Property ExchangeStoreId() As ItemIdType
            Get
                Return Me.exchangeStoreIdField
            End Get
            Set
                Me.exchangeStoreIdField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Serialized as a MemberCorrelationKey wrapper containing one ItemId element per entry. An
        ''' empty array still yields an empty wrapper, while Nothing yields none.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("ItemId", IsNullable:=false)>  _
        Public Property MemberCorrelationKey() As ItemIdType()
            Get
                Return Me.memberCorrelationKeyField
            End Get
            Set
                Me.memberCorrelationKeyField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Holds the wrapper class below rather than a bare array, which keeps an
        ''' ExtendedProperties element around the repeated items.
        ''' </summary>
        Public Property ExtendedProperties() As NonEmptyArrayOfExtendedPropertyType
            Get
                Return Me.extendedPropertiesField
            End Get
            Set
                Me.extendedPropertiesField = value
            End Set
        End Property
        
        Public Property SmtpAddress() As String
            Get
                Return Me.smtpAddressField
            End Get
            Set
                Me.smtpAddressField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' A wrapper whose only member is a flat array, so the serializer emits the enclosing element
    ''' plus repeated ExtendedProperty children with no inner array element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class NonEmptyArrayOfExtendedPropertyType
        Private itemsField() As ExtendedPropertyType
        
        ''' <summary>
        ''' XmlElement on an array removes the inner wrapper: three entries become three sibling
        ''' ExtendedProperty elements directly inside ExtendedProperties.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("ExtendedProperty")>  _
        Public Property Items() As ExtendedPropertyType()
            Get
                Return Me.itemsField
            End Get
            Set
                Me.itemsField = value
            End Set
        End Property
    End Class
    
End Namespace
