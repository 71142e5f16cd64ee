' Represents the reply to creating an instant-messaging group. XmlSerializer reads the returned
' group into ImGroup, and the rest of the reply comes from ResponseMessageType.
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
    Public Class AddImGroupResponseMessageType
        Inherits ResponseMessageType
        Private imGroupField As ImGroupType
        
        ''' <summary>
        ''' When the reply has no ImGroup element, the property keeps its default of Nothing, so
        ''' callers must check it before use.
        ''' </summary>
        Public Property ImGroup() As ImGroupType
            Get
                Return Me.imGroupField
            End Get
            Set
                Me.imGroupField = value
            End Set
        End Property
    End Class
    
End Namespace
