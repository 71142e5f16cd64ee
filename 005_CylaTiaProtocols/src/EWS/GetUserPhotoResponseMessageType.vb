' Represents the reply to a user-photo request. It carries a change flag and the raw picture bytes
' on top of the ResponseMessageType fields.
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
    Public Class GetUserPhotoResponseMessageType
        Inherits ResponseMessageType
        Private hasChangedField As Boolean
        
        Private pictureDataField() As Byte
        
        ''' <summary>
        ''' A plain Boolean with no Specified companion, so it is always written, and an absent
        ''' element reads back as False.
        ''' </summary>
        Public Property HasChanged() As Boolean
            Get
                Return Me.hasChangedField
            End Get
            Set
                Me.hasChangedField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Travels as base64 text, which the serializer turns into this byte array, and it stays
        ''' Nothing when the element is missing. Every 3 bytes become 4 characters, so a 300-byte
        ''' picture travels as 400 characters.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")>  _
        Public Property PictureData() As Byte()
            Get
                Return Me.pictureDataField
            End Get
            Set
                Me.pictureDataField = value
            End Set
        End Property
    End Class
    
End Namespace
