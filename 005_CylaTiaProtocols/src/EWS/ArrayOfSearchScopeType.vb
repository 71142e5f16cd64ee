' Groups the search scopes a query can cover into one XML object: six single-valued scope slots
' and one repeatable custom-scope list. XmlSerializer writes each property as a child element
' named after the property. Any slot left as Nothing produces no element, so a caller fills only
' the scopes it wants and leaves the rest empty. None of the accessors validates what it is given.
Option Strict Off
Option Explicit On

Namespace EWS

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class ArrayOfSearchScopeType

        ''' <summary>
        ''' Each single-scope field here stays Nothing until it is set, and that is what keeps its
        ''' element out of the output.
        ''' </summary>
        Private primaryMailboxSearchScopeField As PrimaryMailboxSearchScopeType

        Private largeArchiveSearchScopeField As LargeArchiveSearchScopeType

        Private groupSearchScopeField As GroupSearchScopeType

        ''' <summary>
        ''' Backing store for the only repeatable scope. The property keeps the caller's array
        ''' reference, so later changes to that array are visible through this object.
        ''' </summary>
        Private customSearchScopeField() As CustomSearchScopeType

        Private oneDriveSearchScopeField As OneDriveSearchScopeType

        Private singleLargeArchiveSearchScopeField As SingleLargeArchiveSearchScopeType

        Private delveSearchScopeField As DelveSearchScopeType

        Public Property PrimaryMailboxSearchScope() As PrimaryMailboxSearchScopeType
            Get
                Return Me.primaryMailboxSearchScopeField
            End Get
            Set(ByVal value As PrimaryMailboxSearchScopeType)
                Me.primaryMailboxSearchScopeField = value
            End Set
        End Property

        Public Property LargeArchiveSearchScope() As LargeArchiveSearchScopeType
            Get
                Return Me.largeArchiveSearchScopeField
            End Get
            Set(ByVal value As LargeArchiveSearchScopeType)
                Me.largeArchiveSearchScopeField = value
            End Set
        End Property

        Public Property GroupSearchScope() As GroupSearchScopeType
            Get
                Return Me.groupSearchScopeField
            End Get
            Set(ByVal value As GroupSearchScopeType)
                Me.groupSearchScopeField = value
            End Set
        End Property

        ''' <summary>
        ''' No XmlArray wrapper is declared, so each entry becomes a sibling element named
        ''' CustomSearchScope directly inside this object. An array of three entries yields three
        ''' CustomSearchScope elements, and Nothing or an empty array yields none.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("CustomSearchScope")> _
        Public Property CustomSearchScope() As CustomSearchScopeType()
            Get
                Return Me.customSearchScopeField
            End Get
            Set(ByVal value As CustomSearchScopeType())
                Me.customSearchScopeField = value
            End Set
        End Property

        Public Property OneDriveSearchScope() As OneDriveSearchScopeType
            Get
                Return Me.oneDriveSearchScopeField
            End Get
            Set(ByVal value As OneDriveSearchScopeType)
                Me.oneDriveSearchScopeField = value
            End Set
        End Property

        Public Property SingleLargeArchiveSearchScope() As SingleLargeArchiveSearchScopeType
            Get
                Return Me.singleLargeArchiveSearchScopeField
            End Get
            Set(ByVal value As SingleLargeArchiveSearchScopeType)
                Me.singleLargeArchiveSearchScopeField = value
            End Set
        End Property

        Public Property DelveSearchScope() As DelveSearchScopeType
            Get
                Return Me.delveSearchScopeField
            End Get
            Set(ByVal value As DelveSearchScopeType)
                Me.delveSearchScopeField = value
            End Set
        End Property
    End Class
End Namespace
