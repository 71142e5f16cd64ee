Imports System.Text
Imports System.Text.RegularExpressions

Namespace Global.PriraTo

    ''' <summary>
    ''' Header (RFC 2047) and text encodings: MimeKit does the RFC 2047 work.
    ''' </summary>
    Public Module TransferEncoding

        ''' <summary>Decodes RFC 2047 encoded words in a header value.</summary>
        Public Function DecodeMIMEHeader(ByVal Header As String, Optional ByVal CharSet As String = "", Optional ByVal StripQuotes As Boolean = False, Optional ByVal Reserved As Boolean = False) As String
            If String.IsNullOrEmpty(Header) Then Return ""
            If Header.IndexOf("=?", StringComparison.Ordinal) < 0 Then Return Header
            Dim bytes() As Byte = If(Header.Any(Function(c) AscW(c) > 255), Encoding.UTF8.GetBytes(Header), modStrings.ConvertStringToByteArrayEx(Header))
            Dim sResult As String = MimeKit.Utils.Rfc2047.DecodeText(bytes)
            If StripQuotes Then sResult = sResult.Replace("""", "")
            Return sResult
        End Function

        ''' <summary>Encodes Text as RFC 2047 words in CharSet when it needs encoding.</summary>
        Public Function EncodeMIMEHeader(ByVal Text As String, Optional ByVal CharSet As String = "UTF-8", Optional ByVal Reserved1 As Boolean = False, Optional ByVal Reserved2 As Boolean = False) As String
            If String.IsNullOrEmpty(Text) OrElse Not StringNeedsEncoding(Text) Then Return If(Text, "")
            Dim oEncoding As Encoding
            Try
                oEncoding = Encoding.GetEncoding(If(String.IsNullOrEmpty(CharSet), "UTF-8", CharSet))
            Catch ex As ArgumentException
                oEncoding = Encoding.UTF8
            End Try
            Return Encoding.ASCII.GetString(MimeKit.Utils.Rfc2047.EncodeText(oEncoding, Text))
        End Function

        Public Function HasExtendedChars(ByVal Text As String) As Boolean
            If String.IsNullOrEmpty(Text) Then Return False
            For Each c As Char In Text
                If AscW(c) > 127 Then Return True
            Next
            Return False
        End Function

        ''' <summary>True when Text holds characters that can't stand in a header as they are.</summary>
        Public Function StringNeedsEncoding(ByVal Text As String) As Boolean
            If String.IsNullOrEmpty(Text) Then Return False
            For Each c As Char In Text
                If AscW(c) > 126 OrElse (AscW(c) < 32 AndAlso c <> vbTab) Then Return True
            Next
            Return False
        End Function

        ''' <summary>Text in a CDATA section; a "]]>" inside is split across two sections.</summary>
        Public Function CDATA(ByVal Text As String, Optional ByVal Reserved1 As Boolean = False, Optional ByVal Reserved2 As Boolean = False) As String
            If Text Is Nothing Then Text = ""
            Return "<![CDATA[" & Text.Replace("]]>", "]]]]><![CDATA[>") & "]]>"
        End Function

        ''' <summary>The bytes of base64 text (line breaks and spaces allowed); empty for text that is not base64.</summary>
        Public Function ConvertFromBase64String(ByVal Data As String) As Byte()
            If String.IsNullOrEmpty(Data) Then Return New Byte() {}
            Try
                Return Convert.FromBase64String(Data.Replace(vbCr, "").Replace(vbLf, "").Replace(" ", ""))
            Catch ex As FormatException
                Return New Byte() {}
            End Try
        End Function

        ''' <summary>Text escaped for a JavaScript string literal.</summary>
        Public Function EncodeJSSafeString(ByVal Text As String) As String
            If String.IsNullOrEmpty(Text) Then Return ""
            Return System.Web.HttpUtility.JavaScriptStringEncode(Text)
        End Function

    End Module

End Namespace
