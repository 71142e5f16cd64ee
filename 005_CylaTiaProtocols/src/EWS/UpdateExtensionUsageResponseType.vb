' Represents the reply to updating extension usage; it holds only what ResponseMessageType
' provides.
Option Strict Off
Option Explicit On

Imports System
Imports System.Diagnostics
Imports System.Web.Services
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace EWS
    
    ''' <summary>
    ''' A distinct empty subclass so the serializer can map this reply by its own XML type name in
    ''' the messages namespace.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")>  _
    Public Class UpdateExtensionUsageResponseType
        Inherits ResponseMessageType
    End Class
    
End Namespace
