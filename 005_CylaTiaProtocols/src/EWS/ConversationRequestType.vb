' Identifies a conversation by item id and carries a synchronization state as raw bytes, so the
' two can be sent together in one request.
Imports System.Xml.Serialization

Namespace EWS
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class ConversationRequestType

        Private conversationIdField As ItemIdType

        ''' <summary>
        ''' Serialized as base64 text through the base64Binary data type; the setter stores the
        ''' array reference, so later changes to that array appear in the next serialization.
        ''' </summary>
        Private syncStateField() As Byte

        '''<remarks/>
        Public Property ConversationId() As ItemIdType
            Get
                Return Me.conversationIdField
            End Get
            Set(ByVal value As ItemIdType)
                Me.conversationIdField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> _
        Public Property SyncState() As Byte()
            Get
                Return Me.syncStateField
            End Get
            Set(ByVal value() As Byte)
                Me.syncStateField = value
            End Set
        End Property
    End Class
End Namespace
