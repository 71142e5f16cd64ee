' Carries the four parts of a client access token request, an id, a token type, a scope and a
' resource URI, as child elements in the types namespace. The three strings are omitted from the
' XML when Nothing, while TokenType has no Specified flag and is always written.
Imports System.Xml.Serialization

Namespace EWS
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class ClientAccessTokenRequestType

        Private idField As String

        ''' <summary>
        ''' Enum-valued with no Specified companion, so even an unassigned request sends the enum's
        ''' default member.
        ''' </summary>
        Private tokenTypeField As ClientAccessTokenTypeType

        Private scopeField As String

        Private resourceUriField As String

        '''<remarks/>
        Public Property Id() As String
            Get
                Return Me.idField
            End Get
            Set(ByVal value As String)
                Me.idField = value
            End Set
        End Property

        '''<remarks/>
        Public Property TokenType() As ClientAccessTokenTypeType
            Get
                Return Me.tokenTypeField
            End Get
            Set(ByVal value As ClientAccessTokenTypeType)
                Me.tokenTypeField = value
            End Set
        End Property

        '''<remarks/>
        Public Property Scope() As String
            Get
                Return Me.scopeField
            End Get
            Set(ByVal value As String)
                Me.scopeField = value
            End Set
        End Property

        '''<remarks/>
        Public Property ResourceUri() As String
            Get
                Return Me.resourceUriField
            End Get
            Set(ByVal value As String)
                Me.resourceUriField = value
            End Set
        End Property
    End Class
End Namespace
