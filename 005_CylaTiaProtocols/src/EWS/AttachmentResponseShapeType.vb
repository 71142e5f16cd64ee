' Describes how attachments are shaped in a response: whether MIME content is included, which body
' type is returned, whether HTML is filtered, and extra property paths. The three value-type
' options each have a companion XSpecified flag that XmlIgnore keeps out of the XML. The
' serializer writes an option only when its flag is True, so setting the value alone has no effect
' on the output. AdditionalProperties is a polymorphic array whose element names depend on each
' item's runtime type.
Imports System.Xml.Serialization

Namespace EWS
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class AttachmentResponseShapeType

        Private includeMimeContentField As Boolean

        ''' <summary>
        ''' Must be set True together with IncludeMimeContent; otherwise the element is omitted even
        ''' when IncludeMimeContent is True.
        ''' </summary>
        Private includeMimeContentFieldSpecified As Boolean

        Private bodyTypeField As BodyTypeResponseType

        ''' <summary>
        ''' BodyType always holds some enum member, so leaving this False is the only way to send no
        ''' BodyType element at all.
        ''' </summary>
        Private bodyTypeFieldSpecified As Boolean

        Private filterHtmlContentField As Boolean

        ''' <summary>
        ''' Same pairing for FilterHtmlContent; after deserialization it tells whether the element
        ''' was present, since an absent element and an explicit False both leave the value False.
        ''' </summary>
        Private filterHtmlContentFieldSpecified As Boolean

        ''' <summary>
        ''' Each entry is written under the name tied to its runtime type: PathToExtendedFieldType
        ''' as ExtendedFieldURI, PathToUnindexedFieldType as FieldURI, PathToIndexedFieldType as
        ''' IndexedFieldURI, and the base type as Path. A Nothing array omits the
        ''' AdditionalProperties element.
        ''' </summary>
        Private additionalPropertiesField() As BasePathToElementType

        '''<remarks/>
        Public Property IncludeMimeContent() As Boolean
            Get
                Return Me.includeMimeContentField
            End Get
            Set(ByVal value As Boolean)
                Me.includeMimeContentField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property IncludeMimeContentSpecified() As Boolean
            Get
                Return Me.includeMimeContentFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.includeMimeContentFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property BodyType() As BodyTypeResponseType
            Get
                Return Me.bodyTypeField
            End Get
            Set(ByVal value As BodyTypeResponseType)
                Me.bodyTypeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property BodyTypeSpecified() As Boolean
            Get
                Return Me.bodyTypeFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.bodyTypeFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property FilterHtmlContent() As Boolean
            Get
                Return Me.filterHtmlContentField
            End Get
            Set(ByVal value As Boolean)
                Me.filterHtmlContentField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property FilterHtmlContentSpecified() As Boolean
            Get
                Return Me.filterHtmlContentFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.filterHtmlContentFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("Path", IsNullable:=False), _
         System.Xml.Serialization.XmlArrayItemAttribute("ExtendedFieldURI", GetType(PathToExtendedFieldType), IsNullable:=False), _
         System.Xml.Serialization.XmlArrayItemAttribute("FieldURI", GetType(PathToUnindexedFieldType), IsNullable:=False), _
         System.Xml.Serialization.XmlArrayItemAttribute("IndexedFieldURI", GetType(PathToIndexedFieldType), IsNullable:=False)> _
        Public Property AdditionalProperties() As BasePathToElementType()
            Get
                Return Me.additionalPropertiesField
            End Get
            Set(ByVal value() As BasePathToElementType)
                Me.additionalPropertiesField = value
            End Set
        End Property
    End Class
End Namespace
