' Represents the reply to updating a meeting space. XmlSerializer fills MeetingSpace with the
' shared MeetingSpaceType, on top of the ResponseMessageType fields.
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
    Public Class UpdateMeetingSpaceResponseMessageType
        Inherits ResponseMessageType
        Private meetingSpaceField As MeetingSpaceType
        
        ''' <summary>
        ''' Nothing when the reply omits the element, and its Type value counts only while
        ''' TypeSpecified is True.
        ''' </summary>
        Public Property MeetingSpace() As MeetingSpaceType
            Get
                Return Me.meetingSpaceField
            End Get
            Set
                Me.meetingSpaceField = value
            End Set
        End Property
    End Class
    
End Namespace
