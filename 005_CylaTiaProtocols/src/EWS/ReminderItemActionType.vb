' Pairs a reminder action kind with the item it targets and a new reminder time. ActionType is
' always written because it has no Specified flag. ItemId and NewReminderTime are omitted when
' Nothing.
Imports System.Xml.Serialization

Namespace EWS
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class ReminderItemActionType

        Private actionTypeField As ReminderActionType

        Private itemIdField As ItemIdType

        ''' <summary>
        ''' Stored and sent as plain text; the class does no date parsing or format checking, so the
        ''' caller supplies the string exactly as it should appear.
        ''' </summary>
        Private newReminderTimeField As String

        '''<remarks/>
        Public Property ActionType() As ReminderActionType
            Get
                Return Me.actionTypeField
            End Get
            Set(ByVal value As ReminderActionType)
                Me.actionTypeField = value
            End Set
        End Property

        '''<remarks/>
        Public Property ItemId() As ItemIdType
            Get
                Return Me.itemIdField
            End Get
            Set(ByVal value As ItemIdType)
                Me.itemIdField = value
            End Set
        End Property

        '''<remarks/>
        Public Property NewReminderTime() As String
            Get
                Return Me.newReminderTimeField
            End Get
            Set(ByVal value As String)
                Me.newReminderTimeField = value
            End Set
        End Property
    End Class
End Namespace
