Imports System.Text.RegularExpressions

Namespace Global.PriraTo

    ''' <summary>
    ''' String helpers the store code calls: list items, sub strings, address parts, tags and XML text.
    ''' </summary>
    Public Module modStrings

        ''' <summary>The ItemNumber'th (1-based) item of a Delimiter separated list, or "".</summary>
        Public Function GetListItem(ByVal ItemList As String, ByVal Delimiter As String, ByVal ItemNumber As Integer) As String
            If String.IsNullOrEmpty(ItemList) OrElse String.IsNullOrEmpty(Delimiter) OrElse ItemNumber < 1 Then Return ""
            Dim aItems() As String = Split(ItemList, Delimiter)
            If ItemNumber > aItems.Length Then Return ""
            Return aItems(ItemNumber - 1)
        End Function

        ''' <summary>As GetListItem, with the delimiter matched in any letter case.</summary>
        Public Function GetListItemEx(ByVal ItemList As String, ByVal Delimiter As String, ByVal ItemNumber As Integer) As String
            If String.IsNullOrEmpty(ItemList) OrElse String.IsNullOrEmpty(Delimiter) OrElse ItemNumber < 1 Then Return ""
            Dim aItems() As String = Split(ItemList, Delimiter, -1, CompareMethod.Text)
            If ItemNumber > aItems.Length Then Return ""
            Return aItems(ItemNumber - 1)
        End Function

        Public Function GetFieldCount(ByVal ItemList As String, ByVal Delimiter As String) As Integer
            If String.IsNullOrEmpty(ItemList) Then Return 0
            If String.IsNullOrEmpty(Delimiter) Then Return 1
            Return Split(ItemList, Delimiter).Length
        End Function

        ''' <summary>The text between StartText and the next EndText (letter case ignored), or "" when either is missing.</summary>
        Public Function GetSubString(ByVal Source As String, ByVal StartText As String, ByVal EndText As String) As String
            Return SubStringBetween(Source, StartText, EndText, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>As GetSubString with the markers matched exactly.</summary>
        Public Function GetSubStringEx(ByVal Source As String, ByVal StartText As String, ByVal EndText As String) As String
            Return SubStringBetween(Source, StartText, EndText, StringComparison.Ordinal)
        End Function

        Private Function SubStringBetween(ByVal Source As String, ByVal StartText As String, ByVal EndText As String, ByVal Comparison As StringComparison) As String
            If String.IsNullOrEmpty(Source) OrElse String.IsNullOrEmpty(StartText) Then Return ""
            Dim iStart As Integer = Source.IndexOf(StartText, Comparison)
            If iStart < 0 Then Return ""
            iStart += StartText.Length
            If String.IsNullOrEmpty(EndText) Then Return Source.Substring(iStart)
            Dim iEnd As Integer = Source.IndexOf(EndText, iStart, Comparison)
            If iEnd < 0 Then Return ""
            Return Source.Substring(iStart, iEnd - iStart)
        End Function

        ''' <summary>"Name &lt;user@host&gt;" gives "user@host"; a bare address is returned trimmed.</summary>
        Public Function GetAddressPart(ByVal Address As String) As String
            If String.IsNullOrEmpty(Address) Then Return ""
            Dim iStart As Integer = Address.LastIndexOf("<"c)
            If iStart >= 0 Then
                Dim iEnd As Integer = Address.IndexOf(">"c, iStart)
                If iEnd > iStart Then Return Address.Substring(iStart + 1, iEnd - iStart - 1).Trim()
            End If
            Return Address.Trim()
        End Function

        ''' <summary>"Name &lt;user@host&gt;" gives "Name"; without a name part the address is returned.</summary>
        Public Function GetAddressAliasPart(ByVal Address As String) As String
            If String.IsNullOrEmpty(Address) Then Return ""
            Dim iStart As Integer = Address.LastIndexOf("<"c)
            If iStart > 0 Then
                Dim sAlias As String = Address.Substring(0, iStart).Trim().Trim(""""c).Trim()
                If sAlias.Length > 0 Then Return sAlias
            End If
            Return GetAddressPart(Address)
        End Function

        ''' <summary>A new MIME boundary string.</summary>
        Public Function GetBoundary() As String
            Return "----=_NextPart_" & Guid.NewGuid().ToString("N").ToUpperInvariant()
        End Function

        ''' <summary>The value of header FieldName (given with its colon) in a MIME header block, unfolded, or "".</summary>
        Public Function GetMimeSectionFieldFromBuffer(ByVal Buffer As String, ByVal FieldName As String) As String
            If String.IsNullOrEmpty(Buffer) OrElse String.IsNullOrEmpty(FieldName) Then Return ""
            Dim aLines() As String = Buffer.Replace(vbCrLf, vbLf).Split(ChrW(10))
            For i As Integer = 0 To aLines.Length - 1
                If aLines(i).StartsWith(FieldName, StringComparison.OrdinalIgnoreCase) Then
                    Dim sValue As String = aLines(i).Substring(FieldName.Length)
                    Dim j As Integer = i + 1
                    While j < aLines.Length AndAlso aLines(j).Length > 0 AndAlso (aLines(j)(0) = " "c OrElse aLines(j)(0) = vbTab)
                        sValue &= " " & aLines(j).Trim()
                        j += 1
                    End While
                    Return sValue.Trim()
                End If
                If aLines(i).Length = 0 Then Exit For
            Next
            Return ""
        End Function

        ''' <summary>Plain text of an HTML string; with LineBreaks, block ends become new lines.</summary>
        Public Function StripTags(ByVal HTML As String, Optional ByVal LineBreaks As Boolean = True) As String
            If String.IsNullOrEmpty(HTML) Then Return ""
            Dim s As String = StripOutScriptBlocks(HTML)
            If LineBreaks Then s = Regex.Replace(s, "<(br|/p|/div|/tr|/h[1-6]|/li)\b[^>]*>", vbCrLf, RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "<[^>]*>", "")
            Return System.Net.WebUtility.HtmlDecode(s)
        End Function

        Public Function StripLineFeeds(ByVal Text As String) As String
            If Text Is Nothing Then Return ""
            Return Text.Replace(vbCr, "").Replace(vbLf, "")
        End Function

        ''' <summary>Removes script and style blocks with their content.</summary>
        Public Function StripOutScriptBlocks(ByVal HTML As String) As String
            If String.IsNullOrEmpty(HTML) Then Return ""
            Return Regex.Replace(HTML, "<(script|style)\b[^>]*>.*?</\1\s*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        End Function

        ''' <summary>HTML-encodes Text; with LineBreaks, new lines become &lt;br&gt;.</summary>
        Public Function HTMLEncode(ByVal Text As String, ByVal LineBreaks As Boolean) As String
            If Text Is Nothing Then Return ""
            Dim s As String = System.Web.HttpUtility.HtmlEncode(Text)
            If LineBreaks Then s = s.Replace(vbCrLf, "<br>").Replace(vbLf, "<br>")
            Return s
        End Function

        ''' <summary>Plain text as HTML: encoded, new lines as &lt;br&gt;.</summary>
        Public Function HTMLFormatText(ByVal Text As String) As String
            Return HTMLEncode(Text, True)
        End Function

        ''' <summary>True when Value matches Pattern: * and ? wildcards, otherwise a contains test; letter case ignored.</summary>
        Public Function PatternMatches(ByVal Value As Object, ByVal Pattern As String) As Boolean
            If Value Is Nothing OrElse IsDBNull(Value) Then Return False
            Dim sValue As String = CStr(Value)
            If String.IsNullOrEmpty(Pattern) Then Return True
            If Pattern.IndexOfAny({"*"c, "?"c}) < 0 Then Return sValue.IndexOf(Pattern, StringComparison.OrdinalIgnoreCase) >= 0
            Return LCase(sValue) Like LCase(Pattern)
        End Function

        ''' <summary>The bytes of a string that holds one byte per character.</summary>
        Public Function ConvertStringToByteArrayEx(ByVal Text As String) As Byte()
            If Text Is Nothing Then Return New Byte() {}
            Dim b(Text.Length - 1) As Byte
            For i As Integer = 0 To Text.Length - 1
                b(i) = CByte(AscW(Text(i)) And &HFF)
            Next
            Return b
        End Function

        ''' <summary>Reads a one-byte-per-character string in CharSet and returns it as a Unicode string.</summary>
        Public Function LocalizeStringToUTFString(ByVal CharSet As String, ByVal Text As String) As String
            Return CylaTia.Common.MakeUTF8ResponseString(ConvertStringToByteArrayEx(Text), CharSet)
        End Function

        Public Function BoolToString(ByVal Value As Boolean) As String
            Return If(Value, "TRUE", "FALSE")
        End Function

        Public Function BoolFromString(ByVal Value As Object) As Boolean
            If Value Is Nothing OrElse IsDBNull(Value) Then Return False
            Select Case UCase(Trim(CStr(Value)))
                Case "TRUE", "1", "YES", "-1", "ON" : Return True
                Case Else : Return False
            End Select
        End Function

        Public Function SafeStringToLong(ByVal Value As Object) As Long
            If Value Is Nothing OrElse IsDBNull(Value) Then Return 0
            Dim l As Long
            If Long.TryParse(Trim(CStr(Value)), l) Then Return l
            Return CLng(Val(CStr(Value)))
        End Function

        ''' <summary>An XML element: the value in a CDATA section when UseCDATA, XML-escaped when Encode.</summary>
        Public Function WriteElement(ByVal Name As String, ByVal Value As String, ByVal UseCDATA As Boolean, ByVal Encode As Boolean) As String
            If Value Is Nothing Then Value = ""
            If Encode AndAlso Not UseCDATA Then Value = System.Security.SecurityElement.Escape(Value)
            If UseCDATA Then Value = TransferEncoding.CDATA(Value)
            Return "<" & Name & ">" & Value & "</" & Name & ">"
        End Function

        ''' <summary>Value as an XPath string literal.</summary>
        Public Function FixXPath(ByVal Value As String) As String
            If Value Is Nothing Then Value = ""
            If Not Value.Contains("'") Then Return "'" & Value & "'"
            If Not Value.Contains("""") Then Return """" & Value & """"
            Return "concat('" & Value.Replace("'", "', ""'"", '") & "')"
        End Function

    End Module

End Namespace
