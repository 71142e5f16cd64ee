' Describes one custom search scope with three parts: a mailbox identifier kept as a plain string,
' a folder scope, and a deep-traversal flag. The string is passed through unparsed, so its format
' is never checked here.
Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

Namespace EWS

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class CustomSearchScopeType

        ''' <summary>
        ''' If this is Nothing, the MailboxGuid element is left out entirely.
        ''' </summary>
        Private mailboxGuidField As String

        Private folderScopeField As SearchFolderScopeType

        ''' <summary>
        ''' This flag has no Specified companion, so XmlSerializer always writes it. An instance
        ''' whose flag was never set still sends IsDeepTraversal as false.
        ''' </summary>
        Private isDeepTraversalField As Boolean

        Public Property MailboxGuid() As String
            Get
                Return Me.mailboxGuidField
            End Get
            Set(ByVal value As String)
                Me.mailboxGuidField = value
            End Set
        End Property

        Public Property FolderScope() As SearchFolderScopeType
            Get
                Return Me.folderScopeField
            End Get
            Set(ByVal value As SearchFolderScopeType)
                Me.folderScopeField = value
            End Set
        End Property

        Public Property IsDeepTraversal() As Boolean
            Get
                Return Me.isDeepTraversalField
            End Get
            Set(ByVal value As Boolean)
                Me.isDeepTraversalField = value
            End Set
        End Property
    End Class
End Namespace
