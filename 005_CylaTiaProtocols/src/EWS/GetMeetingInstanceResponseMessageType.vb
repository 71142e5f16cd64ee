' Represents the reply to reading a meeting instance. It adds to ResponseMessageType one
' MeetingInstance element shaped by the MeetingInstanceType declared with the update reply.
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
    Public Class GetMeetingInstanceResponseMessageType
        Inherits ResponseMessageType
        Private meetingInstanceField As MeetingInstanceType
        
        ''' <summary>
        ''' Nothing when the response has no MeetingInstance element, so check it before reading its
        ''' activities or identifiers.
        ''' </summary>
        Public Property MeetingInstance() As MeetingInstanceType
            Get
                Return Me.meetingInstanceField
            End Get
            Set
                Me.meetingInstanceField = value
            End Set
        End Property
    End Class
    
End Namespace
