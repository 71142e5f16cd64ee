' Wraps a single DelveViewType value that fills the DelveSearchScope slot of
' ArrayOfSearchScopeType. The property only stores and returns the value, and XmlSerializer writes
' it as a DelveView child element.
Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

Namespace EWS

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class DelveSearchScopeType

        Private delveViewField As DelveViewType

        Public Property DelveView() As DelveViewType
            Get
                Return Me.delveViewField
            End Get
            Set(ByVal value As DelveViewType)
                Me.delveViewField = value
            End Set
        End Property
    End Class
End Namespace
