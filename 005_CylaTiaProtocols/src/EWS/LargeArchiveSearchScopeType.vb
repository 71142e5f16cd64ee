' Holds one SearchScopeArchivesType value for the LargeArchiveSearchScope slot of
' ArrayOfSearchScopeType. The ArchiveTypes property stores and returns it unchanged and is written
' as an ArchiveTypes child element.
Option Strict Off
Option Explicit On

Namespace EWS

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class LargeArchiveSearchScopeType

        Private archiveTypesField As SearchScopeArchivesType

        Public Property ArchiveTypes() As SearchScopeArchivesType
            Get
                Return Me.archiveTypesField
            End Get
            Set(ByVal value As SearchScopeArchivesType)
                Me.archiveTypesField = value
            End Set
        End Property
    End Class
End Namespace
