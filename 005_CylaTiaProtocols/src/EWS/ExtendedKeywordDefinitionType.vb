' Pairs a keyword string with a list of extended-property paths, serialized as a Keyword element
' followed by a Properties list.
Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

Namespace EWS

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class ExtendedKeywordDefinitionType

        Private keywordField As String

        Private propertiesField() As PathToExtendedFieldType

        Public Property Keyword() As String
            Get
                Return Me.keywordField
            End Get
            Set(ByVal value As String)
                Me.keywordField = value
            End Set
        End Property

        ''' <summary>
        ''' Written as a Properties wrapper element holding one ExtendedFieldURI child per entry.
        ''' Because IsNullable is False, a Nothing entry in the array is skipped rather than written
        ''' as a nil element.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("ExtendedFieldURI", IsNullable:=False)> _
        Public Property Properties() As PathToExtendedFieldType()
            Get
                Return Me.propertiesField
            End Get
            Set(ByVal value As PathToExtendedFieldType())
                Me.propertiesField = value
            End Set
        End Property
    End Class
End Namespace
