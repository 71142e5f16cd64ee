Imports System.Text.RegularExpressions

Namespace Global.PriraTo

    ''' <summary>
    ''' Makes a message's HTML safe to show inside the web mail page.
    ''' </summary>
    Public Module HTMLProcessor

        ''' <summary>
        ''' Removes script, style and comments as asked; "cid:" images are pointed at sPathToGetContentPage
        ''' for the message; remote images are blanked when bNoRemoteImages; mailto: links go through
        ''' sAlternateMailToRef (its EmailAddress placeholder takes the address); links open in sTargetInstance
        ''' (a new window when it is empty).
        ''' </summary>
        Public Function RemoveScriptAndStyleTags(ByRef sBuffer As String, ByRef sPathToGetContentPage As String, ByRef sMessageID As String,
                                                 ByRef sFLD As String, ByRef sCharset As String, ByVal sAlternateMailToRef As String, ByVal bReadOnlyMode As Boolean, ByVal bNoRemoteImages As Boolean,
                                                 ByVal bRemoveScript As Boolean, ByVal bRemoveStyle As Boolean, ByVal bRemoveComments As Boolean, ByVal sTargetInstance As String) As String
            If String.IsNullOrEmpty(sBuffer) Then Return ""
            Dim s As String = sBuffer
            Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            If bRemoveComments Then s = Regex.Replace(s, "<!--.*?-->", "", Opts)
            If bRemoveScript Then
                s = Regex.Replace(s, "<script\b[^>]*>.*?</script\s*>", "", Opts)
                s = Regex.Replace(s, "\son[a-z]+\s*=\s*(""[^""]*""|'[^']*'|[^\s>]+)", "", Opts)
                s = Regex.Replace(s, "(href|src)\s*=\s*([""']?)\s*javascript:[^""'>\s]*\2", "$1=$2#$2", Opts)
            End If
            If bRemoveStyle Then
                s = Regex.Replace(s, "<style\b[^>]*>.*?</style\s*>", "", Opts)
                s = Regex.Replace(s, "<link\b[^>]*>", "", Opts)
            End If
            Dim sContentPage As String = If(sPathToGetContentPage, "")
            Dim sMsg As String = System.Web.HttpUtility.UrlEncode(If(sMessageID, ""))
            Dim sFolder As String = System.Web.HttpUtility.UrlEncode(If(sFLD, ""))
            s = Regex.Replace(s, "src\s*=\s*([""']?)cid:([^""'>\s]+)\1",
                              Function(m) "src=""" & sContentPage & "?MSGID=" & sMsg & "&FLD=" & sFolder & "&CID=" & System.Web.HttpUtility.UrlEncode(m.Groups(2).Value) & """", Opts)
            If bNoRemoteImages Then
                s = Regex.Replace(s, "(<img\b[^>]*?)src\s*=\s*([""']?)https?://[^""'>\s]*\2", "$1src=""""", Opts)
                s = Regex.Replace(s, "background\s*=\s*([""']?)https?://[^""'>\s]*\1", "", Opts)
            End If
            If Not String.IsNullOrEmpty(sAlternateMailToRef) AndAlso Not bReadOnlyMode Then
                s = Regex.Replace(s, "href\s*=\s*([""']?)mailto:([^""'>\s?]*)[^""'>\s]*\1",
                                  Function(m) "href=""javascript:" & sAlternateMailToRef.Replace("EmailAddress", m.Groups(2).Value).Replace("""", "&quot;") & """", Opts)
            End If
            Dim sTarget As String = If(String.IsNullOrEmpty(sTargetInstance), "_blank", sTargetInstance)
            s = Regex.Replace(s, "<a\b(?![^>]*\btarget\s*=)([^>]*\bhref\s*=\s*[""']?https?:)", "<a target=""" & sTarget & """$1", Opts)
            Return s
        End Function

        ''' <summary>An item with surrounding spaces, quotes and a trailing ";" removed.</summary>
        Public Function TrimItem(ByVal Item As String) As String
            If Item Is Nothing Then Return ""
            Return Item.Trim().TrimEnd(";"c).Trim().Trim(""""c, "'"c).Trim()
        End Function

    End Module

End Namespace
