' Represents the reply to installing an app: whether this was the first install, plus a
' description of the installed extension, added to the ResponseMessageType fields. WasFirstInstall
' is paired with a Specified flag so that a missing element can be told apart from False.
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
    Public Class InstallAppResponseType
        Inherits ResponseMessageType
        Private wasFirstInstallField As Boolean
        
        Private wasFirstInstallFieldSpecified As Boolean
        
        Private extensionField As InstalledAppType
        
        ''' <summary>
        ''' Read this only after checking WasFirstInstallSpecified; while that flag is False, the
        ''' value is just the Boolean default.
        ''' </summary>
        Public Property WasFirstInstall() As Boolean
            Get
                Return Me.wasFirstInstallField
            End Get
            Set
                Me.wasFirstInstallField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Kept off the wire itself. The serializer sets it to True on reading a WasFirstInstall
        ''' element and writes that element only while it is True.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property WasFirstInstallSpecified() As Boolean
            Get
                Return Me.wasFirstInstallFieldSpecified
            End Get
            Set
                Me.wasFirstInstallFieldSpecified = value
            End Set
        End Property
        
        Public Property Extension() As InstalledAppType
            Get
                Return Me.extensionField
            End Get
            Set
                Me.extensionField = value
            End Set
        End Property
    End Class
    
End Namespace
