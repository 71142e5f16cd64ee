' Represents the reply that returns the instant-messaging item list. It adds one ImItemList
' element, holding groups plus personas, to the ResponseMessageType fields.
Option Strict Off
Option Explicit On

Imports System
Imports System.Diagnostics
Imports System.Web.Services
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace EWS
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")>  _
    Public Class GetImItemListResponseMessageType
        Inherits ResponseMessageType
        Private imItemListField As ImItemListType
        
        ''' <summary>
        ''' Shares ImItemListType with the get-items reply. Nothing means the reply carried no list
        ''' element at all, which differs from a list whose arrays are empty.
        ''' </summary>
        Public Property ImItemList() As ImItemListType
            Get
                Return Me.imItemListField
            End Get
            Set
                Me.imItemListField = value
            End Set
        End Property
    End Class
    
End Namespace
