' Wraps one arbitrary XML element that passes through without typed mapping, because XmlAnyElement
' places the child element into Item as a raw XmlElement.
Imports System.Xml.Serialization

Namespace EWS
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class ConfigurationRequestDetailsType

        ''' <summary>
        ''' A single XmlElement rather than an array; whatever is assigned is written back out under
        ''' its own name and namespace.
        ''' </summary>
        Private itemField As Global.System.Xml.XmlElement

        '''<remarks/>
        <System.Xml.Serialization.XmlAnyElementAttribute()> _
        Public Property Item() As Global.System.Xml.XmlElement
            Get
                Return Me.itemField
            End Get
            Set(ByVal value As Global.System.Xml.XmlElement)
                Me.itemField = value
            End Set
        End Property
    End Class
End Namespace
