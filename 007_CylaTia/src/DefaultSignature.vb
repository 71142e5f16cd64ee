''' <summary>
''' Represents a mailbox's default signature. Its display name is fixed to "[DEFAULT]" whatever is
''' passed. Its text is read from, and written to, the signature stored for the Postoffice and
''' Mailbox pair, through a Mailbox object that lives only for that call. Plain-text reads strip
''' HTML tags from the stored text, while SetText passes the text on unchanged.
''' </summary>
Public Class DefaultSignature : Inherits Signature
    Public Overrides Function GetDisplayName() As String
        Return "[DEFAULT]"
    End Function

    Public Overrides Function SetDisplayName(ByVal DisplayName As String) As Long
        Me.DisplayName = "[DEFAULT]"
        Return 1
    End Function

    Public Overrides Function GetText(Optional IsHTML As Boolean = False) As String
        Dim strSig As String = ""
        Using oMB As New Mailbox
            strSig = oMB.GetSignature(Me.Postoffice, Me.Mailbox)
            If IsHTML = False Then
                strSig = PriraTo.modStrings.StripTags(strSig, True)
            End If
        End Using
        Return strSig
    End Function

    Public Overrides Function SetText(ByVal Text As String, Optional IsHTML As Boolean = False) As Long
        Dim intRet As Long
        Using oMB As New Mailbox
            intRet = oMB.SetSignature(Me.Postoffice, Me.Mailbox, Text)
        End Using
        Return intRet
    End Function
End Class
