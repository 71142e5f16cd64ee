' Sanitizes values taken from web requests according to an expected shape. The request and
' NameValueCollection overloads of ParseArgument look the key up and forward to the string
' overload. That overload starts from the caller's default and drops input that looks like script
' injection. It then applies a shape-specific filter built from FilterRequest, SecurePath,
' ValidFilename and the extension blacklist. Whenever a check fails or throws, the caller's
' default is returned instead of the raw input.
Option Strict On
Option Explicit On
Imports System.IO

<System.CLSCompliant(True)> _
Public Class SessionValidation

#Region "Filtering constants"
    ''' <summary>
    ''' Compared against the lowercased result of Path.GetExtension, which includes the leading dot,
    ''' so entries must be lowercase and dotted.
    ''' </summary>
    Private Shared ReadOnly BlacklistedExtensions() As String = New String() {".aspx", ".aspx", ".config", ".ascx", ".asp", ".ashx"}
    Private Shared ReadOnly WhitelistedItemTypeExtensions() As String = New String() {".mai", ".vcf", ".ics", ".tsk", ".cal", ".grp"}
#End Region

    ''' <summary>
    ''' Only some shapes have a branch in the string ParseArgument; others, such as Numeric, Date or
    ''' Password, get just the script check.
    ''' </summary>
    <System.CLSCompliant(True)> _
    Public Enum ArgumentShape
        [String] = 0            ' Arbitrary string
        ItemId = 1              ' Message ID or Folder ID
        Numeric = 2             ' Any number (integer, long, etc)
        LanguageId = 3          ' Any valid string defining Language Id value
        ResourceURI = 4         ' A valid Resource URI (typically entered between < and > characters)
        [Date] = 5              ' A valid date string
        Password = 6            ' Any string which may be used for password
        RelativeFolder = 7      ' Any relative (folder) path string (may have forward slash delimiters)
        BodyText = 8            ' Body text, or plaintext string data to be validated without filtering
        CommandVerb = 9         ' WebMail Command verb
        FilteredString = 10     ' Any string with HTML, single-quotes, etc removed, such as for user full name
        UserId = 11             ' User login ID
        FileName = 12           ' File name string (folder parts will be removed)
        Account = 13            ' Account name
        ContactItemId = 14      ' ID for contact item
        DomainName = 15         ' DNS / Email domain name
        ItemIdInstance = 16     ' A message ID, a pipe character, and an instance string
        EmailAddress = 17       ' Email Address

        UnSecureString = 100     ' Any arbitrary string presumed to be secure
    End Enum

    ''' <summary>
    ''' Rejects the whole value rather than stripping characters: "en-us" passes unchanged while
    ''' "O'Brien" becomes an empty string. Any exception, such as one from a null input, also yields
    ''' an empty string.
    ''' </summary>
    Public Shared Function FilterRequest(ByVal sItem As String) As String
        Try
            Dim Unacceptable() As Char = New Char() {"%"c, "'"c, ";"c, "\"c, "("c}
            For Each c As Char In sItem
                For Each Item As Char In Unacceptable
                    If c = Item Then
                        Return ""
                    End If
                Next
            Next
            Return sItem
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Null or empty input is returned unchanged; otherwise CR and LF are always removed, even when
    ''' both options are off.
    ''' </summary>
    Public Shared Function SecurePath(ByVal Path As String, Optional ByVal ReplaceParentPath As Boolean = True, Optional ByVal ReplacePathDelimiter As Boolean = True) As String
        If Not String.IsNullOrEmpty(Path) Then
            Path = Path.Replace(vbCr, "").Replace(vbLf, "") ' remove line feed
            If ReplaceParentPath Then
                ' Prevetion of ../ and ..\ in URL request
                SecurePath = Path
                ' A single Replace is not enough because matches don't overlap: "..." becomes
                ' "..", which the next pass turns into "."; likewise "../x" ends as "./x".
                Do While SecurePath.Contains("..")
                    SecurePath = SecurePath.Replace("..", ".")
                Loop
            Else
                SecurePath = Path
            End If

            If ReplacePathDelimiter Then
                'Replace back slashes with forward slash for further use
                SecurePath = SecurePath.Replace("\", "/")
            End If
        Else
            SecurePath = Path
        End If
    End Function

    ''' <summary>
    ''' Returns False for characters invalid in file names, line breaks, slashes of either kind or
    ''' any "..", so even "a..b.txt" fails; null or empty input returns bAllowEmpty.
    ''' </summary>
    Public Shared Function ValidFilename(ByVal Filename As String, ByVal bAllowEmpty As Boolean) As Boolean

        If Not String.IsNullOrEmpty(Filename) Then
            If Filename.IndexOfAny(Path.GetInvalidFileNameChars()) <> -1 _
                OrElse Filename.Contains(vbCr) _
                OrElse Filename.Contains(vbLf) _
                OrElse Filename.Contains("..") _
                OrElse Filename.Contains("/") _
                OrElse Filename.Contains("\") Then
                Return False
            End If
        Else
            If bAllowEmpty Then
                Return True
            Else
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' The HttpRequest indexer searches query string, form, cookies and server variables; a missing
    ''' key gives Nothing, which the string overload turns into DefaultValue.
    ''' </summary>
    Public Shared Function ParseArgument(ByVal oRequest As System.Web.HttpRequest, ByVal sKey As String, _
        Optional ByVal Shape As SessionValidation.ArgumentShape = SessionValidation.ArgumentShape.String, _
        Optional ByVal DefaultValue As String = "", Optional ByVal bSecurePaths As Boolean = True) As String
        Return ParseArgument(oRequest(sKey), Shape, DefaultValue, bSecurePaths)
    End Function

    ''' <summary>
    ''' A missing key yields Nothing and hence DefaultValue; a key sent several times arrives as its
    ''' values joined by commas.
    ''' </summary>
    Public Shared Function ParseArgument(ByVal Arguments As System.Collections.Specialized.NameValueCollection, ByVal sKey As String, _
        Optional ByVal Shape As SessionValidation.ArgumentShape = SessionValidation.ArgumentShape.String, _
        Optional ByVal DefaultValue As String = "", Optional ByVal bSecurePaths As Boolean = True) As String
        Return ParseArgument(Arguments(sKey), Shape, DefaultValue, bSecurePaths)
    End Function

    ''' <summary>
    ''' Lowercases and strips spaces, tabs and line breaks before searching, so "&lt; SCRIPT" or
    ''' "java script:" are still caught. The argument must not be Nothing; ParseArgument checks for
    ''' that before calling.
    ''' </summary>
    Public Shared Function StringIsMalicious(ByVal sArgument As String) As Boolean
        Dim sink As String = sArgument.ToLowerInvariant().Replace(" ", "").Replace(vbTab, "").Replace(vbCr, "").Replace(vbLf, "")
        Return sink.Contains("<script") OrElse sink.Contains("</script>") OrElse sink.Contains("javascript:")
    End Function

    ''' <summary>
    ''' The result is carried in the function name and starts as DefaultValue, so null or empty
    ''' input returns the default unchanged, and the default also passes through the shape filters
    ''' below.
    ''' </summary>
    Public Shared Function ParseArgument(ByVal sArgument As String, _
        Optional ByVal Shape As SessionValidation.ArgumentShape = SessionValidation.ArgumentShape.String, _
        Optional ByVal DefaultValue As String = "", Optional ByVal bSecurePaths As Boolean = True) As String
        ParseArgument = DefaultValue

        If Not String.IsNullOrEmpty(sArgument) Then
            Try

                ' Body text bypasses both the script check and every shape filter and is returned
                ' exactly as received.
                If Shape = SessionValidation.ArgumentShape.BodyText Then
                    Return sArgument
                End If

                ' Malicious input is not returned: the result stays DefaultValue, and the shape
                ' filters below then run on that default instead.
                If Not StringIsMalicious(sArgument) Then
                    ParseArgument = sArgument
                End If

                Select Case Shape
                    Case SessionValidation.ArgumentShape.LanguageId
                        ParseArgument = FilterRequest(ParseArgument)
                    Case SessionValidation.ArgumentShape.FilteredString
                        ParseArgument = FilterRequest(ParseArgument)
                    Case SessionValidation.ArgumentShape.EmailAddress
                        ParseArgument = FilterRequest(ParseArgument)
                    ' The Account and DomainName branches do nothing, so those shapes keep the
                    ' script-checked value as is.
                    Case SessionValidation.ArgumentShape.Account
                    Case SessionValidation.ArgumentShape.DomainName
                    Case SessionValidation.ArgumentShape.RelativeFolder
                        ParseArgument = SecurePath(ParseArgument, True, True)
                    Case SessionValidation.ArgumentShape.FileName
                        ' Example: "..\dir\x.txt" collapses to ".\dir\x.txt", becomes
                        ' "./dir/x.txt", and GetFileName keeps "x.txt".
                        ParseArgument = System.IO.Path.GetFileName(SecurePath(ParseArgument, True, True))
                    ' Unlike ItemId, the value does not go through SecurePath, since ValidFilename
                    ' already forbids separators and ".."; a failed name or a blacklisted
                    ' extension such as "c.ascx" gives DefaultValue.
                    Case SessionValidation.ArgumentShape.ContactItemId
                        If Not String.IsNullOrEmpty(ParseArgument) Then
                            If ValidFilename(ParseArgument, True) Then
                                Dim sExtension As String = System.IO.Path.GetExtension(ParseArgument)
                                If Not String.IsNullOrEmpty(sExtension) Then
                                    If Array.IndexOf(SessionValidation.BlacklistedExtensions, sExtension.ToLowerInvariant) >= 0 Then
                                        ParseArgument = DefaultValue
                                    End If
                                End If

                            Else
                                ParseArgument = DefaultValue
                            End If
                        End If
                    Case SessionValidation.ArgumentShape.ItemIdInstance
                        If Not String.IsNullOrEmpty(ParseArgument) Then
                            ' Only the first two pipe-separated parts are kept: "a\b.mai|3|x"
                            ' yields "a/b.mai|3", with the instance part left unfiltered.
                            Dim Vals() As String = ParseArgument.Split("|"c)
                            If Vals.Length > 1 Then
                                Dim sExtension As String = System.IO.Path.GetExtension(Vals(0))
                                If Array.IndexOf(SessionValidation.BlacklistedExtensions, sExtension.ToLowerInvariant) >= 0 Then
                                    ParseArgument = DefaultValue
                                Else
                                    ParseArgument = String.Concat(SecurePath(Vals(0), True, True), "|", Vals(1))
                                End If

                            Else
                                ' With no pipe, the whole value is path-secured but its extension
                                ' is not checked against the blacklist.
                                ParseArgument = SecurePath(ParseArgument, True, True)
                            End If
                        End If
                    ' Unlike ContactItemId, slashes are allowed here; the value is only collapsed
                    ' and normalized by SecurePath.
                    Case SessionValidation.ArgumentShape.ItemId
                        If Not String.IsNullOrEmpty(ParseArgument) Then
                            Dim sExtension As String = System.IO.Path.GetExtension(ParseArgument)
                            If Not String.IsNullOrEmpty(sExtension) Then
                                If Array.IndexOf(SessionValidation.BlacklistedExtensions, sExtension.ToLowerInvariant) >= 0 Then
                                    ParseArgument = DefaultValue
                                End If
                            End If
                            ' Runs even after a blacklist hit, so the default is path-secured too;
                            ' e.g. "x.aspx" with default "inbox\1" returns "inbox/1".
                            ParseArgument = SecurePath(ParseArgument, True, True)
                        End If
                End Select

            Catch ex As Exception
                ' Any exception thrown during the shape checks discards partial work and returns
                ' DefaultValue.
                ParseArgument = DefaultValue
            End Try
        End If

    End Function

End Class
