' Turns a message body into a UTF-8 string and hands it to the external HTML processor. FilterHTML
' decodes the source, from quoted-printable or from its email charset, and then passes the result
' to RemoveScriptAndStyleTags. RemoveScriptAndStyleTags only forwards every argument to
' ARPDev.HTMLProcessor.
Option Strict On

Imports PriraTo.HTMLProcessor


Public Module HTTPMessage
    Public Function RemoveScriptAndStyleTags(ByRef sBuffer As String, ByRef sPathToGetContentPage As String, ByRef sMessageID As String, _
                                             ByRef sFLD As String, ByRef sCharset As String, ByVal sAlternateMailToRef As String, ByVal bReadOnlyMode As Boolean, ByVal bNoRemoteImages As Boolean, _
                                             Optional ByVal bRemoveScript As Boolean = True, Optional ByVal bRemoveStyle As Boolean = True, Optional ByVal bRemoveComments As Boolean = True, Optional ByVal sTargetInstance As String = "") As String
        ' Pure pass-through: the optional flags default to True and the target instance to an
        ' empty string when callers omit them.
        Return ARPDev.HTMLProcessor.RemoveScriptAndStyleTags(sBuffer, sPathToGetContentPage, sMessageID, sFLD, sCharset, sAlternateMailToRef, bReadOnlyMode, bNoRemoteImages, bRemoveScript, bRemoveStyle, bRemoveComments, sTargetInstance)
    End Function

    ''' <summary>
    ''' Returns the HTML source decoded into a UTF-8 string with script and style tags removed.
    ''' </summary>
    ''' <param name="sSource">The HTML source to decode.</param>
    ''' <returns>The filtered HTML source.</returns>
    Public Function FilterHTML(ByRef sSource As String, ByRef bQuotedPrintable As Boolean, ByRef sMessageID As String, _
                                             ByRef sFLD As String, ByRef sCharset As String, ByVal sGetContentPagePath As String, _
                                             ByVal sAlternateMailToRef As String, ByVal bReadOnlyMode As Boolean, ByVal bNoRemoteImages As Boolean, ByVal bIsHTML As Boolean, ByVal sEmailCharset As String) As String
        Dim sBuffer As String = ""

        ' Quoted-printable text is decoded first, with bIsHTML passed to the decoder, and
        ' converted to bytes without a charset. Plain text is converted to bytes using
        ' sEmailCharset. Both branches then build the UTF-8 string with sCharset.
        If bQuotedPrintable Then
            sBuffer = Common.MakeUTF8ResponseString(ARPDev.modStrings.ConvertStringToByteArrayEx(ARPDev.modQuotedPrintable.QPDecode(sSource, bIsHTML)), sCharset)
        Else
            sBuffer = Common.MakeUTF8ResponseString(Common.ConvertStringToByteArray(sSource, sEmailCharset), sCharset)
        End If

        ' The optional arguments are omitted, so the script, style and comment flags are all True
        ' and no target instance is given.
        Return RemoveScriptAndStyleTags(sBuffer, sGetContentPagePath, sMessageID, sFLD, sCharset, sAlternateMailToRef, bReadOnlyMode, bNoRemoteImages)
    End Function

End Module
