' Sets the primary-mailbox part of a search scope: a starting folder scope and a deep-traversal
' flag. Unlike CustomSearchScopeType and SingleLargeArchiveSearchScopeType, this class gives
' IsDeepTraversal a Specified companion, so the flag can be left out of the XML entirely.
Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

Namespace EWS

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class PrimaryMailboxSearchScopeType

        Private folderScopeField As SearchFolderScopeType

        Private isDeepTraversalField As Boolean

        Private isDeepTraversalFieldSpecified As Boolean

        ''' <summary>
        ''' If this is Nothing, the FolderScope element is omitted.
        ''' </summary>
        Public Property FolderScope() As SearchFolderScopeType
            Get
                Return Me.folderScopeField
            End Get
            Set(ByVal value As SearchFolderScopeType)
                Me.folderScopeField = value
            End Set
        End Property

        ''' <summary>
        ''' For example, IsDeepTraversal = True with IsDeepTraversalSpecified still False writes no
        ''' IsDeepTraversal element, so the True value is never sent.
        ''' </summary>
        Public Property IsDeepTraversal() As Boolean
            Get
                Return Me.isDeepTraversalField
            End Get
            Set(ByVal value As Boolean)
                Me.isDeepTraversalField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property IsDeepTraversalSpecified() As Boolean
            Get
                Return Me.isDeepTraversalFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.isDeepTraversalFieldSpecified = value
            End Set
        End Property
    End Class
End Namespace
