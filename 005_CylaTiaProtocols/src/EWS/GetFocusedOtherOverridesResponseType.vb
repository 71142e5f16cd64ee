' Extends the shared response base with one array of classification overrides read from the
' response XML.
Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

Namespace EWS

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class GetFocusedOtherOverridesResponseType
        Inherits BaseResponseMessageType

        Private overridesField() As InferenceClassificationOverrideType

        ''' <summary>
        ''' Read from an Overrides wrapper whose Override children sit in the types namespace,
        ''' unlike this class's messages namespace. The brackets only escape the VB keyword
        ''' Overrides. When the wrapper is absent the array stays Nothing, so callers need a null
        ''' check.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("Override", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types", IsNullable:=False)> _
        Public Property [Overrides]() As InferenceClassificationOverrideType()
            Get
                Return Me.overridesField
            End Get
            Set(ByVal value As InferenceClassificationOverrideType())
                Me.overridesField = value
            End Set
        End Property
    End Class
End Namespace
