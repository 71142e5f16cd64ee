' Chooses a base shape for preview items plus extra extended properties; BaseShape is always
' written because it lacks a Specified flag.
Imports System.Xml.Serialization

Namespace EWS
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class PreviewItemResponseShapeType

        Private baseShapeField As PreviewItemBaseShapeType

        ''' <summary>
        ''' Unlike the persona and attachment shapes, this array is typed to PathToExtendedFieldType
        ''' and writes each entry as an ExtendedFieldURI element, so indexed or unindexed field
        ''' paths cannot be added here.
        ''' </summary>
        Private additionalPropertiesField() As PathToExtendedFieldType

        '''<remarks/>
        Public Property BaseShape() As PreviewItemBaseShapeType
            Get
                Return Me.baseShapeField
            End Get
            Set(ByVal value As PreviewItemBaseShapeType)
                Me.baseShapeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("ExtendedFieldURI", IsNullable:=False)> _
        Public Property AdditionalProperties() As PathToExtendedFieldType()
            Get
                Return Me.additionalPropertiesField
            End Get
            Set(ByVal value() As PathToExtendedFieldType)
                Me.additionalPropertiesField = value
            End Set
        End Property
    End Class
End Namespace
