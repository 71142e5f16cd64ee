' Holds a search query as a query-language string together with a parsed RestrictionType, and
' XmlSerializer writes both as child elements in the types namespace set on the class.
Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

Namespace EWS

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class AnalyzedQuery

        Private queryLanguageField As String

        Private searchRestrictionsField As RestrictionType

        Public Property QueryLanguage() As String
            Get
                Return Me.queryLanguageField
            End Get
            Set(ByVal value As String)
                Me.queryLanguageField = value
            End Set
        End Property

        ''' <summary>
        ''' A property left as Nothing produces no element, so an instance may carry only the query
        ''' text, only the restriction, or both.
        ''' </summary>
        Public Property SearchRestrictions() As RestrictionType
            Get
                Return Me.searchRestrictionsField
            End Get
            Set(ByVal value As RestrictionType)
                Me.searchRestrictionsField = value
            End Set
        End Property
    End Class
End Namespace
