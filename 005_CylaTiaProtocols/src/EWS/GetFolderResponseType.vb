' Gives this operation's response its own XML type in the messages namespace; it adds no members,
' so all its content comes from BaseResponseMessageType.
Option Strict Off
Option Explicit On

Namespace EWS

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class GetFolderResponseType
        Inherits BaseResponseMessageType

    End Class
End Namespace
