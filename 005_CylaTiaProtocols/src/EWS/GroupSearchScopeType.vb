' Holds one SearchScopeGroupsType value for the GroupSearchScope slot of ArrayOfSearchScopeType.
' The GroupTypes property stores and returns it unchanged and is written as a GroupTypes child
' element.
Option Strict Off
Option Explicit On

Namespace EWS

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class GroupSearchScopeType

        Private groupTypesField As SearchScopeGroupsType

        Public Property GroupTypes() As SearchScopeGroupsType
            Get
                Return Me.groupTypesField
            End Get
            Set(ByVal value As SearchScopeGroupsType)
                Me.groupTypesField = value
            End Set
        End Property
    End Class
End Namespace
