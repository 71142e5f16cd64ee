' Holds one folder reference, and XmlSerializer writes it under an element name chosen by the
' reference's runtime type.
Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

Namespace EWS

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class SearchFolderScopeType

        Private itemField As BaseFolderIdType

        ''' <summary>
        ''' A DistinguishedFolderIdType is written as WellKnownFolder and a FolderIdType as
        ''' FolderId. When reading, the element name decides which of the two types is created, so
        ''' callers must type-check Item before using it.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("WellKnownFolder", GetType(DistinguishedFolderIdType)), _
         System.Xml.Serialization.XmlElementAttribute("FolderId", GetType(FolderIdType))> _
        Public Property Item() As BaseFolderIdType
            Get
                Return Me.itemField
            End Get
            Set(ByVal value As BaseFolderIdType)
                Me.itemField = value
            End Set
        End Property
    End Class
End Namespace
