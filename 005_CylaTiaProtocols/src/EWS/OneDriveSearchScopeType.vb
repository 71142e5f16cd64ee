' Holds one OneDriveViewType value for the OneDriveSearchScope slot of ArrayOfSearchScopeType. The
' OneDriveView property stores and returns it unchanged and is written as a OneDriveView child
' element.
Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

Namespace EWS

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class OneDriveSearchScopeType

        Private oneDriveViewField As OneDriveViewType

        Public Property OneDriveView() As OneDriveViewType
            Get
                Return Me.oneDriveViewField
            End Get
            Set(ByVal value As OneDriveViewType)
                Me.oneDriveViewField = value
            End Set
        End Property
    End Class
End Namespace
