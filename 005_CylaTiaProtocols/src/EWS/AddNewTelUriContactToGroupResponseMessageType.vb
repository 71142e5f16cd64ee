' Represents the reply to adding a contact identified by a telephone URI to a group. Its only data
' of its own is the Persona that XmlSerializer reads from the response.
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
    Public Class AddNewTelUriContactToGroupResponseMessageType
        Inherits ResponseMessageType
        Private personaField As PersonaType
        
        ''' <summary>
        ''' Uses the same PersonaType as the instant-messaging contact reply, so handling code can
        ''' be shared between the two; check for Nothing before use.
        ''' </summary>
        Public Property Persona() As PersonaType
            Get
                Return Me.personaField
            End Get
            Set
                Me.personaField = value
            End Set
        End Property
    End Class
    
End Namespace
