' Chooses a base set of properties plus extra property paths for persona results. BaseShape is an
' enum with no Specified flag, so it is always serialized. AdditionalProperties uses the same
' four-way element mapping as AttachmentResponseShapeType.
Imports System.Xml.Serialization

Namespace EWS
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class PersonaResponseShapeType

        Private baseShapeField As DefaultShapeNamesType

        ''' <summary>
        ''' Element names follow each item's runtime type: ExtendedFieldURI, FieldURI or
        ''' IndexedFieldURI for the three path subclasses, and Path for the base type; a Nothing
        ''' array omits the element.
        ''' </summary>
        Private additionalPropertiesField() As BasePathToElementType

        '''<remarks/>
        Public Property BaseShape() As DefaultShapeNamesType
            Get
                Return Me.baseShapeField
            End Get
            Set(ByVal value As DefaultShapeNamesType)
                Me.baseShapeField = value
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
