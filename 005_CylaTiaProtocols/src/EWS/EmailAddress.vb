' Holds a mailbox's display name, address and routing type as three optional string elements, each
' omitted when Nothing. MailboxData reuses this class for its Email element.
Imports System.Xml.Serialization

Namespace EWS
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class EmailAddress

        Private nameField As String

        Private addressField As String

        ''' <summary>
        ''' A free-form string rather than an enum, so any routing type text is passed through
        ''' without checking.
        ''' </summary>
        Private routingTypeField As String

        '''<remarks/>
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set(ByVal value As String)
                Me.nameField = value
            End Set
        End Property

        '''<remarks/>
        Public Property Address() As String
            Get
                Return Me.addressField
            End Get
            Set(ByVal value As String)
                Me.addressField = value
            End Set
        End Property

        '''<remarks/>
        Public Property RoutingType() As String
            Get
                Return Me.routingTypeField
            End Get
            Set(ByVal value As String)
                Me.routingTypeField = value
            End Set
        End Property
    End Class
End Namespace
