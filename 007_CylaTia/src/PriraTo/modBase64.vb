Imports System.Text

Namespace Global.PriraTo

    ''' <summary>
    ''' Base64 of UTF-16 text as modified UTF-7 (RFC 3501 mailbox names) writes it: big-endian, no padding.
    ''' </summary>
    Public Module modBase64

        Public Function BI_B64Encode(ByVal Text As String) As String
            Return Convert.ToBase64String(Encoding.BigEndianUnicode.GetBytes(If(Text, ""))).TrimEnd("="c)
        End Function

        Public Function BI_B64Decode(ByVal Data As String) As String
            If String.IsNullOrEmpty(Data) Then Return ""
            Dim s As String = Data.PadRight(Data.Length + (4 - Data.Length Mod 4) Mod 4, "="c)
            Return Encoding.BigEndianUnicode.GetString(Convert.FromBase64String(s))
        End Function

        Public Function IsB64Char(ByVal c As Integer) As Boolean
            Return (c >= 65 AndAlso c <= 90) OrElse (c >= 97 AndAlso c <= 122) OrElse (c >= 48 AndAlso c <= 57) OrElse c = 43 OrElse c = 47
        End Function

    End Module

End Namespace
