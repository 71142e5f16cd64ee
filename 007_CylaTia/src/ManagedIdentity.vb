' Implements the overridable identity accessors by reading and writing the object's own properties
' directly, without validation or persistence. Every setter and Update returns 1 unconditionally.
Imports System

Partial Public Class ManagedIdentity
    Inherits Identity

    Public Overrides Function GetDisplayName() As String
        Return Me.DisplayName
    End Function

    Public Overrides Function SetDisplayName(ByVal DisplayName As String) As Long
        Me.DisplayName = DisplayName
        Return 1
    End Function

    Public Overrides Function GetReplyToAddress() As String
        Return Me.ReplyToAddress
    End Function

    Public Overrides Function SetReplyToAddress(ByVal Address As String) As Long
        ' A Nothing reply-to address is stored as an empty string, so GetReplyToAddress returns ""
        ' rather than Nothing after this call.
        If Address Is Nothing Then Address = ""
        Me.ReplyToAddress = Address
        Return 1
    End Function

    Public Overrides Function GetSignatureID() As String
        Return Me.SignatureID
    End Function

    Public Overrides Function SetSignatureID(ByVal ID As String) As Long
        Me.SignatureID = ID
        Return 1
    End Function

    Public Overrides Function GetEmail() As String
        Return Me.EmailAddress
    End Function

    Public Overrides Function SetEmail(ByVal Email As String) As Long
        Me.EmailAddress = Email
        Return 1
    End Function

    ''' <summary>
    ''' This assigns all four values as given, without the empty-string substitution that
    ''' SetReplyToAddress applies.
    ''' </summary>
    Public Overrides Function Update(ByVal DisplayName As String, ByVal EmailAddress As String, ByVal ReplyToAddress As String, ByVal SignatureID As String) As Long
        Me.DisplayName = DisplayName
        Me.EmailAddress = EmailAddress
        Me.ReplyToAddress = ReplyToAddress
        Me.SignatureID = SignatureID
        Return 1
    End Function
End Class
