Imports System.Text

Namespace Global.PriraTo

    ''' <summary>
    ''' Quoted-printable (RFC 2045) encoding over strings that hold one byte per character.
    ''' </summary>
    Public Module modQuotedPrintable

        ''' <summary>Decodes quoted-printable text; with IsHeader, "_" stands for a space.</summary>
        Public Function QPDecode(ByVal Text As String, Optional ByVal IsHeader As Boolean = False) As String
            If String.IsNullOrEmpty(Text) Then Return ""
            Dim sb As New StringBuilder(Text.Length)
            Dim i As Integer = 0
            While i < Text.Length
                Dim c As Char = Text(i)
                If c = "="c Then
                    If i + 1 < Text.Length AndAlso (Text(i + 1) = vbCr OrElse Text(i + 1) = vbLf) Then
                        i += 1
                        If Text(i) = vbCr AndAlso i + 1 < Text.Length AndAlso Text(i + 1) = vbLf Then i += 1
                    ElseIf i + 2 < Text.Length AndAlso Uri.IsHexDigit(Text(i + 1)) AndAlso Uri.IsHexDigit(Text(i + 2)) Then
                        sb.Append(ChrW(Convert.ToInt32(Text.Substring(i + 1, 2), 16)))
                        i += 2
                    Else
                        sb.Append(c)
                    End If
                ElseIf c = "_"c AndAlso IsHeader Then
                    sb.Append(" "c)
                Else
                    sb.Append(c)
                End If
                i += 1
            End While
            Return sb.ToString()
        End Function

        Public Function QuotedPrintableDecode(ByVal Text As String, ByVal IsHeader As Boolean) As String
            Return QPDecode(Text, IsHeader)
        End Function

        ''' <summary>Encodes bytes as quoted-printable; with IsHeader, spaces and "?" "_" are encoded too and lines are not split.</summary>
        Public Function QuotedPrintableEncode(ByVal Data() As Byte, ByVal IsHeader As Boolean) As String
            If Data Is Nothing Then Return ""
            Dim sb As New StringBuilder(Data.Length * 2)
            For i As Integer = 0 To Data.Length - 1
                Dim b As Byte = Data(i)
                If b = 13 AndAlso Not IsHeader AndAlso i + 1 < Data.Length AndAlso Data(i + 1) = 10 Then
                    sb.Append(vbCrLf)
                    i += 1
                ElseIf b = 61 OrElse b > 126 OrElse (b < 32 AndAlso b <> 9) OrElse (IsHeader AndAlso (b = 32 OrElse b = 63 OrElse b = 95 OrElse b = 9)) Then
                    sb.Append("="c).Append(b.ToString("X2"))
                Else
                    sb.Append(ChrW(b))
                End If
            Next
            Return sb.ToString()
        End Function

        ''' <summary>Splits each line of quoted-printable text at WrapLine characters with soft line breaks.</summary>
        Public Function QuotedPrintableSplitBody(ByVal Text As String, ByVal WrapLine As Integer) As String
            If String.IsNullOrEmpty(Text) OrElse WrapLine < 4 Then Return If(Text, "")
            Dim sb As New StringBuilder(Text.Length + Text.Length \ WrapLine * 3)
            Dim aLines() As String = Text.Split(New String() {vbCrLf}, StringSplitOptions.None)
            For l As Integer = 0 To aLines.Length - 1
                Dim sLine As String = aLines(l)
                While sLine.Length > WrapLine
                    Dim iCut As Integer = WrapLine - 1
                    ' Don't cut through an =XX escape.
                    If sLine(iCut - 1) = "="c Then
                        iCut -= 1
                    ElseIf sLine(iCut - 2) = "="c Then
                        iCut -= 2
                    End If
                    sb.Append(sLine.Substring(0, iCut)).Append("=").Append(vbCrLf)
                    sLine = sLine.Substring(iCut)
                End While
                sb.Append(sLine)
                If l < aLines.Length - 1 Then sb.Append(vbCrLf)
            Next
            Return sb.ToString()
        End Function

    End Module

End Namespace
