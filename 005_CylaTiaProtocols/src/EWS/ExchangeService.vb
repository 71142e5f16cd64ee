' Defines object models for search filters, change notifications and several service responses,
' which XmlSerializer maps to and from XML in two schema namespaces: one for types and one for
' messages. Filters form a tree. An abstract search-expression base is specialized into negation,
' containment, exclusion, existence and two-operand comparison nodes, each of which points at a
' field path and, where needed, a constant. Notification responses carry NotificationType records
' whose event list is an array paired by index with a parallel array of element-name choices.
' Optional value-type members follow the Specified-flag pattern, so callers must set both the
' value and its flag before serializing, and must check the flag after reading to tell an absent
' value from a default one.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace EWS
    
    ''' <summary>
    ''' Models a containment test: Item names the field to search, Constant supplies the text to
    ''' look for, and two optional attributes tune how the match is made. The class attributes place
    ''' the type in the types namespace, allow runtime serialization, let the debugger step over its
    ''' accessors and keep designers in code view. Every class below carries the same set.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class ContainsExpressionType
        Inherits CylaTia.Protocols.EWS.SearchExpressionType
        
        Private itemField As BasePathToElementType
        
        Private constantField As ConstantValueType
        
        Private containmentModeField As ContainmentModeType
        
        ''' <summary>
        ''' Presence flag for containmentModeField. XmlSerializer writes the ContainmentMode
        ''' attribute only while this is True, and sets it to True when the attribute is read, so a
        ''' zero enum value stays distinguishable from a missing attribute.
        ''' </summary>
        Private containmentModeFieldSpecified As Boolean
        
        Private containmentComparisonField As ContainmentComparisonType
        
        ''' <summary>
        ''' Same presence-flag role for containmentComparisonField: leaving it False omits the
        ''' attribute even if a comparison value was assigned.
        ''' </summary>
        Private containmentComparisonFieldSpecified As Boolean
        
        ''' <summary>
        ''' Element name and type are bound in both directions. A PathToIndexedFieldType instance is
        ''' written as IndexedFieldURI, and reading a FieldURI element yields a
        ''' PathToUnindexedFieldType. Assigning a path object of any other subtype makes
        ''' serialization throw, because no element name is mapped to it. Code reading this back
        ''' should test the runtime type, for example with TypeOf, before casting.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("ExtendedFieldURI", GetType(PathToExtendedFieldType)),  _
         System.Xml.Serialization.XmlElementAttribute("IndexedFieldURI", GetType(PathToIndexedFieldType)),  _
         System.Xml.Serialization.XmlElementAttribute("FieldURI", GetType(PathToUnindexedFieldType))>  _
        Public Property Item() As BasePathToElementType
            Get
                Return Me.itemField
            End Get
            Set
                Me.itemField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Has no serialization attribute, so it is written as a Constant child element after the
        ''' path element, following declaration order. A Nothing value leaves the element out.
        ''' </summary>
        Public Property Constant() As ConstantValueType
            Get
                Return Me.constantField
            End Get
            Set
                Me.constantField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Written as an XML attribute on the containing element rather than as a child, with the
        ''' enum member name as the attribute text.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property ContainmentMode() As ContainmentModeType
            Get
                Return Me.containmentModeField
            End Get
            Set
                Me.containmentModeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlIgnore keeps this flag out of the XML itself, but the serializer still consults it
        ''' through the Specified naming convention. For example, setting ContainmentMode alone and
        ''' serializing drops the attribute, while also setting this to True writes it.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ContainmentModeSpecified() As Boolean
            Get
                Return Me.containmentModeFieldSpecified
            End Get
            Set
                Me.containmentModeFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Second optional attribute, following the same rules as ContainmentMode, including its
        ''' own Specified flag below.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property ContainmentComparison() As ContainmentComparisonType
            Get
                Return Me.containmentComparisonField
            End Get
            Set
                Me.containmentComparisonField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ContainmentComparisonSpecified() As Boolean
            Get
                Return Me.containmentComparisonFieldSpecified
            End Get
            Set
                Me.containmentComparisonFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Wraps one literal as a Value attribute, so a constant appears as an element carrying that
    ''' attribute rather than as element text.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class ConstantValueType
        
        Private valueField As String
        
        ''' <summary>
        ''' Strings need no Specified flag because a Nothing value simply omits the attribute. The
        ''' text is stored as given and never parsed here.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property Value() As String
            Get
                Return Me.valueField
            End Get
            Set
                Me.valueField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Abstract root for every filter node; it adds no members. Each XmlInclude registers a derived
    ''' type with the serializer, so a property typed as this class can hold any of them and be
    ''' written with an xsi:type marker where no element-name mapping applies.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(OrType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NearType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(TwoOperandExpressionType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(MultipleOperandBooleanExpressionType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(AndType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ExistsType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ExcludesType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsEqualToType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsNotEqualToType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsGreaterThanType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsGreaterThanOrEqualToType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsLessThanType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsLessThanOrEqualToType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ContainsExpressionType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NotType)),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public MustInherit Class SearchExpressionType
    End Class
    
    ''' <summary>
    ''' Negates exactly one nested expression. That expression may itself be another NotType, so
    ''' filters can nest to any depth.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class NotType
        Inherits CylaTia.Protocols.EWS.SearchExpressionType
        
        ''' <summary>
        ''' Single child expression. When it is Nothing, the Not element is written with no child.
        ''' </summary>
        Private itemField As SearchExpressionType
        
        ''' <summary>
        ''' Fourteen element names map to distinct types, so the runtime type of the assigned object
        ''' alone picks the element. For example, assigning a new IsGreaterThanType writes
        ''' IsGreaterThan, and reading an Or element yields an OrType. Because Option Strict is off
        ''' and the property is typed as the base, any subclass compiles, but only the mapped ones
        ''' serialize.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("Or", GetType(OrType)),  _
         System.Xml.Serialization.XmlElementAttribute("Near", GetType(NearType)),  _
         System.Xml.Serialization.XmlElementAttribute("And", GetType(AndType)),  _
         System.Xml.Serialization.XmlElementAttribute("Contains", GetType(ContainsExpressionType)),  _
         System.Xml.Serialization.XmlElementAttribute("Excludes", GetType(ExcludesType)),  _
         System.Xml.Serialization.XmlElementAttribute("Exists", GetType(ExistsType)),  _
         System.Xml.Serialization.XmlElementAttribute("IsEqualTo", GetType(IsEqualToType)),  _
         System.Xml.Serialization.XmlElementAttribute("IsNotEqualTo", GetType(IsNotEqualToType)),  _
         System.Xml.Serialization.XmlElementAttribute("IsGreaterThan", GetType(IsGreaterThanType)),  _
         System.Xml.Serialization.XmlElementAttribute("IsGreaterThanOrEqualTo", GetType(IsGreaterThanOrEqualToType)),  _
         System.Xml.Serialization.XmlElementAttribute("IsLessThan", GetType(IsLessThanType)),  _
         System.Xml.Serialization.XmlElementAttribute("IsLessThanOrEqualTo", GetType(IsLessThanOrEqualToType)),  _
         System.Xml.Serialization.XmlElementAttribute("Not", GetType(NotType)),  _
         System.Xml.Serialization.XmlElementAttribute("SearchExpression", GetType(SearchExpressionType))>  _
        Public Property Item() As SearchExpressionType
            Get
                Return Me.itemField
            End Get
            Set
                Me.itemField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Pairs a field path with a Bitmask value. The mask travels as text inside ExcludesValueType
    ''' and is neither parsed nor checked here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class ExcludesType
        Inherits CylaTia.Protocols.EWS.SearchExpressionType
        
        Private itemField As BasePathToElementType
        
        Private bitmaskField As ExcludesValueType
        
        ''' <summary>
        ''' Uses the same three path mappings as ContainsExpressionType.Item. The path element is
        ''' written before Bitmask because serialization follows declaration order.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("ExtendedFieldURI", GetType(PathToExtendedFieldType)),  _
         System.Xml.Serialization.XmlElementAttribute("IndexedFieldURI", GetType(PathToIndexedFieldType)),  _
         System.Xml.Serialization.XmlElementAttribute("FieldURI", GetType(PathToUnindexedFieldType))>  _
        Public Property Item() As BasePathToElementType
            Get
                Return Me.itemField
            End Get
            Set
                Me.itemField = value
            End Set
        End Property
        
        Public Property Bitmask() As ExcludesValueType
            Get
                Return Me.bitmaskField
            End Get
            Set
                Me.bitmaskField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Carries the mask text in a Value attribute. It has the same shape as ConstantValueType but
    ''' is a separate type, so instances of the two are not interchangeable on their properties.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class ExcludesValueType
        
        Private valueField As String
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property Value() As String
            Get
                Return Me.valueField
            End Get
            Set
                Me.valueField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Holds only a field path, so the expression consists of the path element alone, with no
    ''' constant or mask.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class ExistsType
        Inherits CylaTia.Protocols.EWS.SearchExpressionType
        
        Private itemField As BasePathToElementType
        
        <System.Xml.Serialization.XmlElementAttribute("ExtendedFieldURI", GetType(PathToExtendedFieldType)),  _
         System.Xml.Serialization.XmlElementAttribute("IndexedFieldURI", GetType(PathToIndexedFieldType)),  _
         System.Xml.Serialization.XmlElementAttribute("FieldURI", GetType(PathToUnindexedFieldType))>  _
        Public Property Item() As BasePathToElementType
            Get
                Return Me.itemField
            End Get
            Set
                Me.itemField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Adds no members; only its type distinguishes it. That type is what selects the IsEqualTo
    ''' element name wherever expression properties map types to names.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class IsEqualToType
        Inherits CylaTia.Protocols.EWS.TwoOperandExpressionType
    End Class
    
    ''' <summary>
    ''' Abstract base for the six comparisons, holding a left field path in Item and a right operand
    ''' in FieldURIOrConstant. The XmlInclude list registers all six subclasses, so a reference
    ''' typed as this class can be serialized with xsi:type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsLessThanType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsLessThanOrEqualToType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsEqualToType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsNotEqualToType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsGreaterThanType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsGreaterThanOrEqualToType))>  _
    Public MustInherit Class TwoOperandExpressionType
        Inherits CylaTia.Protocols.EWS.SearchExpressionType
        
        Private itemField As BasePathToElementType
        
        ''' <summary>
        ''' Right-hand operand, wrapped in its own element, which in turn holds either a constant or
        ''' another field path.
        ''' </summary>
        Private fieldURIOrConstantField As FieldURIOrConstantType
        
        ''' <summary>
        ''' These mappings match those on ContainsExpressionType.Item, listed in a different order.
        ''' Order does not matter because the serializer chooses the name by the object's type.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("IndexedFieldURI", GetType(PathToIndexedFieldType)),  _
         System.Xml.Serialization.XmlElementAttribute("ExtendedFieldURI", GetType(PathToExtendedFieldType)),  _
         System.Xml.Serialization.XmlElementAttribute("FieldURI", GetType(PathToUnindexedFieldType))>  _
        Public Property Item() As BasePathToElementType
            Get
                Return Me.itemField
            End Get
            Set
                Me.itemField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Written as a FieldURIOrConstant child after the path element. Leaving it Nothing omits
        ''' the element, which leaves the comparison with one operand.
        ''' </summary>
        Public Property FieldURIOrConstant() As FieldURIOrConstantType
            Get
                Return Me.fieldURIOrConstantField
            End Get
            Set
                Me.fieldURIOrConstantField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Holds one operand typed as Object, so that either a ConstantValueType or a path object can
    ''' be stored. Callers must inspect the runtime type after reading.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class FieldURIOrConstantType
        
        Private itemField As Object
        
        ''' <summary>
        ''' Five element names are mapped. A ConstantValueType writes Constant, each path subtype
        ''' writes its own name, and the Path name is bound to the base path type itself. For
        ''' example, comparing a field with 5 means setting Item to a new ConstantValueType whose
        ''' Value is "5", which produces a Constant element carrying Value="5".
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("Constant", GetType(ConstantValueType)),  _
         System.Xml.Serialization.XmlElementAttribute("ExtendedFieldURI", GetType(PathToExtendedFieldType)),  _
         System.Xml.Serialization.XmlElementAttribute("FieldURI", GetType(PathToUnindexedFieldType)),  _
         System.Xml.Serialization.XmlElementAttribute("IndexedFieldURI", GetType(PathToIndexedFieldType)),  _
         System.Xml.Serialization.XmlElementAttribute("Path", GetType(BasePathToElementType))>  _
        Public Property Item() As Object
            Get
                Return Me.itemField
            End Get
            Set
                Me.itemField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Same shape as IsEqualToType; only the type, and therefore the element name chosen for it,
    ''' differs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class IsLessThanOrEqualToType
        Inherits CylaTia.Protocols.EWS.TwoOperandExpressionType
    End Class
    
    ''' <summary>
    ''' Another member-less comparison type, mapped to the IsLessThan element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class IsLessThanType
        Inherits CylaTia.Protocols.EWS.TwoOperandExpressionType
    End Class
    
    ''' <summary>
    ''' Member-less comparison type, mapped to the IsGreaterThanOrEqualTo element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class IsGreaterThanOrEqualToType
        Inherits CylaTia.Protocols.EWS.TwoOperandExpressionType
    End Class
    
    ''' <summary>
    ''' Member-less comparison type, mapped to the IsGreaterThan element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class IsGreaterThanType
        Inherits CylaTia.Protocols.EWS.TwoOperandExpressionType
    End Class
    
    ''' <summary>
    ''' Member-less comparison type, mapped to the IsNotEqualTo element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class IsNotEqualToType
        Inherits CylaTia.Protocols.EWS.TwoOperandExpressionType
    End Class
    
    ''' <summary>
    ''' Extends the multiple-operand boolean base with Distance and Ordered, both written as plain
    ''' child elements after the inherited members.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class NearType
        Inherits CylaTia.Protocols.EWS.MultipleOperandBooleanExpressionType
        
        Private distanceField As UInteger
        
        Private orderedField As Boolean
        
        ''' <summary>
        ''' UInteger maps to xs:unsignedInt, so negative distances cannot be represented. With no
        ''' Specified partner, Distance is always written, as 0 when never set.
        ''' </summary>
        Public Property Distance() As UInteger
            Get
                Return Me.distanceField
            End Get
            Set
                Me.distanceField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Also always written; an instance whose Ordered was never set sends false.
        ''' </summary>
        Public Property Ordered() As Boolean
            Get
                Return Me.orderedField
            End Get
            Set
                Me.orderedField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Adds nothing to its base; the type alone selects the Or element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class OrType
        Inherits CylaTia.Protocols.EWS.MultipleOperandBooleanExpressionType
    End Class
    
    ''' <summary>
    ''' Records a single folder by its FolderId. It sits outside the search-expression and event
    ''' hierarchies and has no base class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class SyncFolderHierarchyDeleteType
        
        Private folderIdField As FolderIdType
        
        Public Property FolderId() As FolderIdType
            Get
                Return Me.folderIdField
            End Get
            Set
                Me.folderIdField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Response in the messages namespace that extends ResponseMessageType with a Notification
    ''' element. That element is in the messages namespace, while its children come from
    ''' NotificationType and so are in the types namespace.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")>  _
    Public Class SendNotificationResponseMessageType
        Inherits CylaTia.Protocols.EWS.ResponseMessageType
        
        Private notificationField As NotificationType
        
        Public Property Notification() As NotificationType
            Get
                Return Me.notificationField
            End Get
            Set
                Me.notificationField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Groups SubscriptionId, PreviousWatermark, an optional MoreEvents flag and an ordered list of
    ''' events. The event list is the only part that needs two arrays kept in step.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class NotificationType
        
        Private subscriptionIdField As String
        
        Private previousWatermarkField As String
        
        Private moreEventsField As Boolean
        
        ''' <summary>
        ''' Controls whether MoreEvents is written. After reading, False means the element was
        ''' absent, and MoreEvents then holds False by default rather than a received value.
        ''' </summary>
        Private moreEventsFieldSpecified As Boolean
        
        ''' <summary>
        ''' Event objects, aligned by index with itemsElementNameField. Both arrays must have the
        ''' same length for serialization to pair them.
        ''' </summary>
        Private itemsField() As BaseNotificationEventType
        
        ''' <summary>
        ''' Entry i gives the element name used for entry i of itemsField.
        ''' </summary>
        Private itemsElementNameField() As ItemsChoiceType
        
        Public Property SubscriptionId() As String
            Get
                Return Me.subscriptionIdField
            End Get
            Set
                Me.subscriptionIdField = value
            End Set
        End Property
        
        Public Property PreviousWatermark() As String
            Get
                Return Me.previousWatermarkField
            End Get
            Set
                Me.previousWatermarkField = value
            End Set
        End Property
        
        Public Property MoreEvents() As Boolean
            Get
                Return Me.moreEventsField
            End Get
            Set
                Me.moreEventsField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property MoreEventsSpecified() As Boolean
            Get
                Return Me.moreEventsFieldSpecified
            End Get
            Set
                Me.moreEventsFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Several element names share one type. CreatedEvent, DeletedEvent, FreeBusyChangedEvent
        ''' and NewMailEvent all map to BaseObjectChangedEventType, and CopiedEvent and MovedEvent
        ''' both map to MovedCopiedEventType, so the type cannot pick the name. XmlChoiceIdentifier
        ''' makes the serializer take each name from the same index of ItemsElementName instead. For
        ''' example, a BaseObjectChangedEventType in Items(0) paired with the NewMailEvent choice in
        ''' ItemsElementName(0) writes a NewMailEvent element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("CopiedEvent", GetType(MovedCopiedEventType)),  _
         System.Xml.Serialization.XmlElementAttribute("CreatedEvent", GetType(BaseObjectChangedEventType)),  _
         System.Xml.Serialization.XmlElementAttribute("DeletedEvent", GetType(BaseObjectChangedEventType)),  _
         System.Xml.Serialization.XmlElementAttribute("FreeBusyChangedEvent", GetType(BaseObjectChangedEventType)),  _
         System.Xml.Serialization.XmlElementAttribute("ModifiedEvent", GetType(ModifiedEventType)),  _
         System.Xml.Serialization.XmlElementAttribute("MovedEvent", GetType(MovedCopiedEventType)),  _
         System.Xml.Serialization.XmlElementAttribute("NewMailEvent", GetType(BaseObjectChangedEventType)),  _
         System.Xml.Serialization.XmlElementAttribute("StatusEvent", GetType(BaseNotificationEventType)),  _
         System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")>  _
        Public Property Items() As BaseNotificationEventType()
            Get
                Return Me.itemsField
            End Get
            Set
                Me.itemsField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlIgnore keeps the name array out of the XML, since it only steers Items. On reading,
        ''' the serializer fills it in step with Items, so code can switch on ItemsElementName(i) to
        ''' learn whether Items(i) arrived as, say, a CreatedEvent or a DeletedEvent.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute(),  _
         System.Xml.Serialization.XmlElementAttribute("ItemsElementName")>  _
        Public Property ItemsElementName() As ItemsChoiceType()
            Get
                Return Me.itemsElementNameField
            End Get
            Set
                Me.itemsElementNameField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Adds an old identifier and old parent folder to the changed-event fields it inherits. The
    ''' inherited Item and this type's Item1 coexist on one object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class MovedCopiedEventType
        Inherits CylaTia.Protocols.EWS.BaseObjectChangedEventType
        
        Private item1Field As Object
        
        Private oldParentFolderIdField As FolderIdType
        
        ''' <summary>
        ''' Two names, two types: a FolderIdType writes OldFolderId and an ItemIdType writes
        ''' OldItemId. Base members serialize first, so these follow the inherited TimeStamp,
        ''' FolderId or ItemId, and ParentFolderId elements.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("OldFolderId", GetType(FolderIdType)),  _
         System.Xml.Serialization.XmlElementAttribute("OldItemId", GetType(ItemIdType))>  _
        Public Property Item1() As Object
            Get
                Return Me.item1Field
            End Get
            Set
                Me.item1Field = value
            End Set
        End Property
        
        Public Property OldParentFolderId() As FolderIdType
            Get
                Return Me.oldParentFolderIdField
            End Get
            Set
                Me.oldParentFolderIdField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Concrete rather than abstract, so it serves directly as the object for four of the event
    ''' names in NotificationType.Items. It is also the base for the modified and moved/copied event
    ''' types.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ModifiedEventType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(MovedCopiedEventType))>  _
    Public Class BaseObjectChangedEventType
        Inherits CylaTia.Protocols.EWS.BaseNotificationEventType
        
        ''' <summary>
        ''' A Date with no Specified flag, so it is always written. An unset value serializes as the
        ''' default Date rather than being left out.
        ''' </summary>
        Private timeStampField As Date
        
        Private itemField As Object
        
        Private parentFolderIdField As FolderIdType
        
        Public Property TimeStamp() As Date
            Get
                Return Me.timeStampField
            End Get
            Set
                Me.timeStampField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Typed as Object because it holds either a FolderIdType or an ItemIdType. The element
        ''' name read back, FolderId or ItemId, determines which.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("FolderId", GetType(FolderIdType)),  _
         System.Xml.Serialization.XmlElementAttribute("ItemId", GetType(ItemIdType))>  _
        Public Property Item() As Object
            Get
                Return Me.itemField
            End Get
            Set
                Me.itemField = value
            End Set
        End Property
        
        Public Property ParentFolderId() As FolderIdType
            Get
                Return Me.parentFolderIdField
            End Get
            Set
                Me.parentFolderIdField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Root of all events, carrying only Watermark, and used directly for StatusEvent entries. The
    ''' XmlInclude list lets a reference of this type carry any of the three derived event types.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(BaseObjectChangedEventType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(MovedCopiedEventType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ModifiedEventType))>  _
    Public Class BaseNotificationEventType
        
        Private watermarkField As String
        
        Public Property Watermark() As String
            Get
                Return Me.watermarkField
            End Get
            Set
                Me.watermarkField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Adds an optional UnreadCount to the inherited changed-event fields.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class ModifiedEventType
        Inherits CylaTia.Protocols.EWS.BaseObjectChangedEventType
        
        Private unreadCountField As Integer
        
        ''' <summary>
        ''' UnreadCount is written only while this is True. After reading, False means no count was
        ''' sent, and UnreadCount is then 0 by default rather than a real zero.
        ''' </summary>
        Private unreadCountFieldSpecified As Boolean
        
        Public Property UnreadCount() As Integer
            Get
                Return Me.unreadCountField
            End Get
            Set
                Me.unreadCountField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property UnreadCountSpecified() As Boolean
            Get
                Return Me.unreadCountFieldSpecified
            End Get
            Set
                Me.unreadCountFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Streaming response holding zero or more notification batches, a list of subscription ids
    ''' reported as failed, and an optional connection status.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")>  _
    Public Class GetStreamingEventsResponseMessageType
        Inherits CylaTia.Protocols.EWS.ResponseMessageType
        
        Private notificationsField() As NotificationType
        
        Private errorSubscriptionIdsField() As String
        
        Private connectionStatusField As ConnectionStatusType
        
        ''' <summary>
        ''' ConnectionStatus is written only while this is True. After reading, it tells whether the
        ''' status element was present.
        ''' </summary>
        Private connectionStatusFieldSpecified As Boolean
        
        ''' <summary>
        ''' XmlArrayItem wraps the array: a Notifications element in the messages namespace holds
        ''' one Notification element per entry, in the types namespace. IsNullable false means
        ''' entries are never written as xsi:nil elements. A Nothing array omits the wrapper
        ''' entirely.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("Notification", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types", IsNullable:=false)>  _
        Public Property Notifications() As NotificationType()
            Get
                Return Me.notificationsField
            End Get
            Set
                Me.notificationsField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Same wrapping rule: each string becomes a SubscriptionId element in the types namespace
        ''' inside an ErrorSubscriptionIds element.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("SubscriptionId", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types", IsNullable:=false)>  _
        Public Property ErrorSubscriptionIds() As String()
            Get
                Return Me.errorSubscriptionIdsField
            End Get
            Set
                Me.errorSubscriptionIdsField = value
            End Set
        End Property
        
        Public Property ConnectionStatus() As ConnectionStatusType
            Get
                Return Me.connectionStatusField
            End Get
            Set
                Me.connectionStatusField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ConnectionStatusSpecified() As Boolean
            Get
                Return Me.connectionStatusFieldSpecified
            End Get
            Set
                Me.connectionStatusFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Single-batch counterpart of the streaming response, with one Notification element that is
    ''' omitted when Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")>  _
    Public Class GetEventsResponseMessageType
        Inherits CylaTia.Protocols.EWS.ResponseMessageType
        
        Private notificationField As NotificationType
        
        Public Property Notification() As NotificationType
            Get
                Return Me.notificationField
            End Get
            Set
                Me.notificationField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Returns SubscriptionId and Watermark as two string child elements; each is omitted when
    ''' Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")>  _
    Public Class SubscribeResponseMessageType
        Inherits CylaTia.Protocols.EWS.ResponseMessageType
        
        Private subscriptionIdField As String
        
        Private watermarkField As String
        
        Public Property SubscriptionId() As String
            Get
                Return Me.subscriptionIdField
            End Get
            Set
                Me.subscriptionIdField = value
            End Set
        End Property
        
        Public Property Watermark() As String
            Get
                Return Me.watermarkField
            End Get
            Set
                Me.watermarkField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Holds its time zones through an ArrayOfTimeZoneDefinitionType wrapper object rather than
    ''' through an array property.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")>  _
    Public Class GetServerTimeZonesResponseMessageType
        Inherits CylaTia.Protocols.EWS.ResponseMessageType
        
        Private timeZoneDefinitionsField As ArrayOfTimeZoneDefinitionType
        
        Public Property TimeZoneDefinitions() As ArrayOfTimeZoneDefinitionType
            Get
                Return Me.timeZoneDefinitionsField
            End Get
            Set
                Me.timeZoneDefinitionsField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' The array carries XmlElement rather than XmlArray, so entries are written as repeated
    ''' TimeZoneDefinition elements directly inside the element for this wrapper, with no extra
    ''' nesting. The wrapper object itself supplies the outer TimeZoneDefinitions element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
    Public Class ArrayOfTimeZoneDefinitionType
        
        Private timeZoneDefinitionField() As TimeZoneDefinitionType
        
        <System.Xml.Serialization.XmlElementAttribute("TimeZoneDefinition")>  _
        Public Property TimeZoneDefinition() As TimeZoneDefinitionType()
            Get
                Return Me.timeZoneDefinitionField
            End Get
            Set
                Me.timeZoneDefinitionField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Expansion result plus five optional paging attributes on the response element, each guarded
    ''' by its own Specified flag.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")>  _
    Public Class ExpandDLResponseMessageType
        Inherits CylaTia.Protocols.EWS.ResponseMessageType
        
        Private dLExpansionField As ArrayOfDLExpansionType
        
        Private indexedPagingOffsetField As Integer
        
        Private indexedPagingOffsetFieldSpecified As Boolean
        
        Private numeratorOffsetField As Integer
        
        Private numeratorOffsetFieldSpecified As Boolean
        
        Private absoluteDenominatorField As Integer
        
        Private absoluteDenominatorFieldSpecified As Boolean
        
        Private includesLastItemInRangeField As Boolean
        
        Private includesLastItemInRangeFieldSpecified As Boolean
        
        Private totalItemsInViewField As Integer
        
        Private totalItemsInViewFieldSpecified As Boolean
        
        Public Property DLExpansion() As ArrayOfDLExpansionType
            Get
                Return Me.dLExpansionField
            End Get
            Set
                Me.dLExpansionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Written as an attribute, not an element. All five paging values follow this pattern, so
        ''' a reply built in code must set, for example, both TotalItemsInView = 42 and
        ''' TotalItemsInViewSpecified = True for the attribute to appear.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property IndexedPagingOffset() As Integer
            Get
                Return Me.indexedPagingOffsetField
            End Get
            Set
                Me.indexedPagingOffsetField = value
            End Set
        End Property
        
        ''' <summary>
        ''' When deserializing, True here is the only sign that IndexedPagingOffset came from the
        ''' XML. A value of 0 with this flag False means the attribute was missing.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property IndexedPagingOffsetSpecified() As Boolean
            Get
                Return Me.indexedPagingOffsetFieldSpecified
            End Get
            Set
                Me.indexedPagingOffsetFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Integer attribute stored as given. It pairs with AbsoluteDenominator, but the two values
        ''' are neither related nor range-checked by this type.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property NumeratorOffset() As Integer
            Get
                Return Me.numeratorOffsetField
            End Get
            Set
                Me.numeratorOffsetField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property NumeratorOffsetSpecified() As Boolean
            Get
                Return Me.numeratorOffsetFieldSpecified
            End Get
            Set
                Me.numeratorOffsetFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property AbsoluteDenominator() As Integer
            Get
                Return Me.absoluteDenominatorField
            End Get
            Set
                Me.absoluteDenominatorField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property AbsoluteDenominatorSpecified() As Boolean
            Get
                Return Me.absoluteDenominatorFieldSpecified
            End Get
            Set
                Me.absoluteDenominatorFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Boolean attribute written as true or false, and only while
        ''' IncludesLastItemInRangeSpecified is True; otherwise readers see no attribute at all.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property IncludesLastItemInRange() As Boolean
            Get
                Return Me.includesLastItemInRangeField
            End Get
            Set
                Me.includesLastItemInRangeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property IncludesLastItemInRangeSpecified() As Boolean
            Get
                Return Me.includesLastItemInRangeFieldSpecified
            End Get
            Set
                Me.includesLastItemInRangeFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Last of the five optional attributes. Its Specified flag below must be set for a
        ''' non-default count, or even a count of 0, to be sent.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property TotalItemsInView() As Integer
            Get
                Return Me.totalItemsInViewField
            End Get
            Set
                Me.totalItemsInViewField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property TotalItemsInViewSpecified() As Boolean
            Get
                Return Me.totalItemsInViewFieldSpecified
            End Get
            Set
                Me.totalItemsInViewFieldSpecified = value
            End Set
        End Property
    End Class

End Namespace
