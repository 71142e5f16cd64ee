''' <summary>
''' Base32 (RFC 4648) text of the TOTP secret keys, decoded by the Otp.NET package.
''' </summary>
Public Class Base32
    Public Shared Function FromBase32String(ByVal sValue As String) As Byte()
        Return OtpNet.Base32Encoding.ToBytes(sValue)
    End Function
End Class
