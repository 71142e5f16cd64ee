' Loads translated text tokens for an application namespace and language from tab- or
' space-separated .map files, and looks them up. Files are gathered into a three-level map:
' namespace, then language, then token dictionary. That map is held in the shared
' LanguageNamespaces.Items library or in an instance's LanguageManager. An instance can instead
' keep one language in LanguageTokenDictionary, or scan its token file on every lookup. The shared
' Initialize fills the library and sets LanguageNamespaces.UseLibrary, which changes the source
' that later instance lookups read. SerialiseLanguage and AddTranslation write one language's
' tokens as brace-wrapped "key":"value" text.
Imports System.IO

Imports CylaTia.Administration
Imports System.Text

<CLSCompliant(True)> _
Public Class LanguageTokens
    ' File we are managing
    Private sTokenFile As String
    ''' <summary>
    ''' When set, lookups read LanguageTokenDictionary, which is loaded from sTokenFile, instead of
    ''' scanning the file line by line.
    ''' </summary>
    Private bUseDictonary As Boolean
    ''' <summary>
    ''' Both may be empty; the dictionary lookups and GetAllTokens then fall back to "Webmail" and
    ''' "en" and store those values back here.
    ''' </summary>
    Public sCurrentNamespace, sCurrentLanguage As String
    ' For each string, maintain a dictionary of key/value pairs for the current language
    Private LanguageTokenDictionary As Dictionary(Of String, String)
    ' For each language, the entire set of tokens in memory
    Public LanguageManager As Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String))) = Nothing

    ''' <summary>
    ''' The library is loaded before UseLibrary is set, so instance lookups switch to the shared map
    ''' only once it holds this namespace. A second call for the same namespace fails, because
    ''' LoadApplicationLanguages adds the namespace with Dictionary.Add.
    ''' </summary>
    Public Shared Sub Initialize(sNamespace As String)
        ' This will reference the static dictionary
        LoadApplicationLanguages(sNamespace)
        LanguageNamespaces.UseLibrary = True
    End Sub
    Public Shared Function AddLanguageNamespace(ByRef oLanguages As Dictionary(Of String, Dictionary(Of String, String)), sLang As String, ByRef oDict As Dictionary(Of String, String), Optional sNamespace As String = "WebMail") As Boolean
        AddLanguageNamespace = True

        Try
            ' Dictionary.Add throws on a language key that is already present; the catch turns
            ' that into False and keeps the first dictionary.
            oLanguages.Add(sLang, oDict)
        Catch ex As Exception
            AddLanguageNamespace = False
        End Try
    End Function
    Public Shared Function AddLanguageDictionary(ByRef oLanguages As Dictionary(Of String, Dictionary(Of String, String)), sLang As String, ByRef oDict As Dictionary(Of String, String), Optional sNamespace As String = "WebMail") As Boolean
        AddLanguageDictionary = True

        Try
            ' A duplicate language keeps the first dictionary loaded. For example, two files whose
            ' names both fall back to "en" leave only the first one read.
            oLanguages.Add(sLang, oDict)
        Catch ex As Exception
            AddLanguageDictionary = False
        End Try
    End Function
    Public Shared Function LoadLanguages(ByRef oLanguages As Dictionary(Of String, Dictionary(Of String, String)), sRootLanguageFolder As String, Optional sFileMask As String = "*-tokens-*.map") As Boolean
        Dim oDict As Dictionary(Of String, String)
        Dim sLang As String
        Dim sFileName, sFilePath As String

        Try
            ' Any exception, such as a missing folder, is swallowed and stops the remaining files
            ' from loading.
            For Each sFileName In System.IO.Directory.GetFiles(sRootLanguageFolder, sFileMask)
                sFilePath = Path.GetFileName(sFileName)

                sLang = LanguageTokens.GetLanguageFromFileName(sFilePath, "en")

                ' Each language gets its own case-insensitive dictionary, so token lookups ignore
                ' case.
                oDict = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

                If LanguageTokens.LoadDictionary(oDict, sFileName, False) Then
                    AddLanguageDictionary(oLanguages, sLang, oDict)
                End If
            Next
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Unlike the overload above, this one fills the library entry for sNamespace, creating the
    ''' entry first if it is absent, rather than a map the caller passes in.
    ''' </summary>
    Public Shared Function LoadLanguages(sRootLanguageFolder As String, Optional sNamespace As String = "", Optional sFileMask As String = "WebMail-Mondo.net-tokens-*.map") As Boolean
        Dim oLanguages As Dictionary(Of String, Dictionary(Of String, String)), oDict As Dictionary(Of String, String)
        Dim sLang As String
        Dim sFileName, sFilePath As String

        Try
            oLanguages = Nothing

            If Not LanguageNamespaces.Items.TryGetValue(sNamespace, oLanguages) Then
                oLanguages = New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
                LanguageNamespaces.Items.Add(sNamespace, oLanguages)
            End If

            For Each sFileName In System.IO.Directory.GetFiles(sRootLanguageFolder, sFileMask)
                sFilePath = Path.GetFileName(sFileName)

                sLang = LanguageTokens.GetLanguageFromFileName(sFilePath, "en")

                oDict = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

                If LanguageTokens.LoadDictionary(oDict, sFileName, False) Then
                    AddLanguageDictionary(oLanguages, sLang, oDict)
                End If
            Next
        Catch ex As Exception

        End Try

    End Function
    Public Function AddApplicationLanguageDictionary(ByRef LanguageNamespaces As Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String))), sNamespace As String, sLang As String, ByRef oDict As Dictionary(Of String, String)) As Boolean
        Dim oLanguages As Dictionary(Of String, Dictionary(Of String, String))

        oLanguages = Nothing

        ' Creates the namespace entry on first use, so callers can add languages without setting
        ' the namespace up beforehand.
        If Not LanguageNamespaces.TryGetValue(sNamespace, oLanguages) Then
            oLanguages = New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
            LanguageNamespaces.Add(sNamespace, oLanguages)
        End If

        Return AddLanguageDictionary(oLanguages, sLang, oDict)
    End Function
    Public Function AddApplicationLanguageDictionary(sNamespace As String, sLang As String, ByRef oDict As Dictionary(Of String, String)) As Boolean
        Return AddApplicationLanguageDictionary(LanguageNamespaces.Items, sNamespace, sLang, oDict)
    End Function
    Public Function GetTokenValue(ByRef oLanguages As Dictionary(Of String, Dictionary(Of String, String)), sLang As String, sToken As String) As String
        GetTokenValue = ""

        Try
            Dim oDict As Dictionary(Of String, String) : oDict = Nothing
            Dim sTokenValue As String : sTokenValue = Nothing


            ' Returns "" when either the language or the token is absent, and never falls back to
            ' the token text.
            If oLanguages.TryGetValue(sLang, oDict) Then
                If oDict.TryGetValue(sToken, sTokenValue) Then
                    GetTokenValue = sTokenValue
                End If
            End If
        Catch ex As Exception
            GetTokenValue = ""
        End Try

    End Function
    ' New Token loader
    Public Function GetTokenValue(sLang As String, sToken As String) As String
        Dim oLanguages As Dictionary(Of String, Dictionary(Of String, String)) = Nothing

        ' Reads only the shared library under sCurrentNamespace; an instance's LanguageManager is
        ' not consulted here.
        If LanguageNamespaces.Items.TryGetValue(sCurrentNamespace, oLanguages) Then
            GetTokenValue = GetTokenValue(oLanguages, sLang, sToken)
        Else
            GetTokenValue = ""
        End If
    End Function
    Public Sub New()

    End Sub

    Public Sub New(sFilename As String, Optional ByVal UseDictonary As Boolean = False)
        Dim sBaseName As String
        sBaseName = Path.GetFileName(sFilename)
        sCurrentLanguage = GetLanguageFromFileName(sBaseName, "en")
        ' The match ignores case. For example, "WEBMAIL-x.map" gives the namespace "WebMail",
        ' while any name without "webmail-" gives "WebAdmin".
        If sBaseName.ToLower.Contains("webmail-") Then
            sCurrentNamespace = "WebMail"
        Else
            sCurrentNamespace = "WebAdmin"
        End If

        sTokenFile = sFilename
        bUseDictonary = UseDictonary

        ' Without the dictionary option, lookups scan sTokenFile on every call through
        ' GetTokenValueFromFile.
        If bUseDictonary Then
            Me.LoadDictionary()
        End If
    End Sub
    Public Sub New(sApplication As String, sLanguage As String, Optional ByVal UseDictonary As Boolean = False)
        bUseDictonary = UseDictonary
        sCurrentNamespace = sApplication
        ' Resolves to the instance Initialize, which may build the token file path and load the
        ' dictionary.
        Me.Initialize(sApplication, sLanguage)
    End Sub
    ''' <summary>
    ''' Takes the second dot-separated part of the name, then the text after "tokens-" within it.
    ''' For example, "App-x.y-tokens-de.map" splits into "App-x", "y-tokens-de" and "map", which
    ''' gives "de". A name with no dot before "tokens-", such as "App-tokens-fr.map", yields "map"
    ''' as its second part; that part has no "tokens-", so the index fails and sDefault is returned.
    ''' </summary>
    Public Shared Function GetLanguageFromFileName(sFileName As String, Optional sDefault As String = "en") As String
        Dim sFields() As String : sFields = Nothing
        Dim sFilenameFields() As String : sFilenameFields = Nothing

        Try
            sFields = Split(sFileName, ".")
            sFilenameFields = Split(sFields(1), "tokens-")

            Return sFilenameFields(1)
        Catch ex As Exception
            Return sDefault
        End Try
    End Function
    Public Function GetTokenFileName(sApplication As String, sLanguage As String) As String
        GetTokenFileName = ""

        GetTokenFileName = sApplication
        GetTokenFileName &= "-Mondo.net-tokens-"
        GetTokenFileName &= sLanguage & ".map"
    End Function
    Public Shared Function GetTokenFileFolder(sNamespace As String) As String
        ' Every namespace shares this one registry folder; sNamespace does not affect the result.
        Return CylaTia.Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory", "", "")
    End Function
    Public Function GetTokenFileFullPath(sApplication As String, sLanguage As String) As String
        GetTokenFileFullPath = GetTokenFileFolder(sApplication) & "\"
        GetTokenFileFullPath &= GetTokenFileName(sApplication, sLanguage)
    End Function
    ''' <summary>
    ''' Builds and loads a file path only when the shared library is off and no token file has been
    ''' set. A file given to the constructor is therefore kept.
    ''' </summary>
    Public Function Initialize(sApplication As String, sLanguage As String) As Boolean
        sCurrentNamespace = sApplication
        sCurrentLanguage = sLanguage

        If Not LanguageNamespaces.UseLibrary Then
            If String.IsNullOrEmpty(sTokenFile) Then
                sTokenFile = GetTokenFileFullPath(sApplication, sLanguage)

                If bUseDictonary Then ' Use the standard dictionary lookup instead of defaults
                    Me.LoadDictionary()
                End If
            End If
        End If
    End Function
    Public Function SetFilePath(Optional sFilePath As String = "") As Boolean
        If Not String.IsNullOrEmpty(sFilePath) Then sTokenFile = sFilePath
    End Function
    ''' <summary>
    ''' Writes each entry as key TAB value, joining lines with CRLF and adding no trailing newline,
    ''' in UTF-8. LoadDictionary reads this same format back. Nothing is written when no dictionary
    ''' has been loaded.
    ''' </summary>
    Public Function Save(Optional sFilePath As String = "") As Boolean
        If LanguageTokenDictionary Is Nothing Then Exit Function

        SetFilePath(sFilePath)

        Dim keyValue As KeyValuePair(Of String, String)

        Dim sOutput As String : sOutput = ""
        For Each keyValue In LanguageTokenDictionary
            If Not String.IsNullOrEmpty(sOutput) Then sOutput &= vbCrLf
            sOutput &= keyValue.Key & vbTab & keyValue.Value
        Next

        File.WriteAllText(sTokenFile, sOutput, Encoding.UTF8)
    End Function
    Private Shared Function GetTokenValueFromDictionary(ByRef dict As Dictionary(Of String, String), sToken As String, Optional ByVal UseDefault As Boolean = True) As String
        GetTokenValueFromDictionary = ""

        ' An empty dictionary is treated as not yet loaded.
        If dict.Count = 0 Then
            LoadDictionary(dict)
        End If

        ' A missing token falls back to the token text with "[ME_TXT-" and "]" removed. For
        ' example, "[ME_TXT-Login]" becomes "Login". With UseDefault off, a missing token gives
        ' "".
        If Not dict.TryGetValue(sToken, GetTokenValueFromDictionary) Then
            If UseDefault Then
                GetTokenValueFromDictionary = sToken.Replace("[ME_TXT-", "").Replace("]", "")
            Else
                GetTokenValueFromDictionary = ""
            End If
        End If

    End Function
    Public Shared Function LoadApplicationLanguages(ByRef LanguageNamespaceManager As Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String))), sNamespace As String) As Dictionary(Of String, Dictionary(Of String, String))
        LoadApplicationLanguages = Nothing
        LoadApplicationLanguages = New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        ' Only files named for this namespace match the mask, so one folder can hold several
        ' applications' token files.
        Dim sMask As String = sNamespace & "-Mondo.net-tokens-*.map"
        LoadLanguages(LoadApplicationLanguages, GetTokenFileFolder(sNamespace), sMask)

        ' Dictionary.Add throws if the namespace is already present, so each namespace can be
        ' loaded this way only once per manager.
        LanguageNamespaceManager.Add(sNamespace, LoadApplicationLanguages)
        Return LoadApplicationLanguages
    End Function
    Public Shared Function LoadApplicationLanguages(sNamespace As String) As Dictionary(Of String, Dictionary(Of String, String))
        Return LoadApplicationLanguages(LanguageNamespaces.Items, sNamespace)
    End Function

    Private Function GetTokenValueFromDictionary(ByRef LanguageNamespaceManager As Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String))), sToken As String, Optional ByVal UseDefault As Boolean = True) As String
        GetTokenValueFromDictionary = ""

        Try
            If String.IsNullOrEmpty(sCurrentNamespace) Then sCurrentNamespace = "Webmail"
            If String.IsNullOrEmpty(sCurrentLanguage) Then sCurrentLanguage = "en"

            Dim oLangs As Dictionary(Of String, Dictionary(Of String, String)), oDict As Dictionary(Of String, String)

            oDict = Nothing : oLangs = Nothing

            ' When the namespace is known but the language is not, the result stays "" and nothing
            ' is reloaded.
            If LanguageNamespaceManager.TryGetValue(sCurrentNamespace, oLangs) Then

                If oLangs.TryGetValue(sCurrentLanguage, oDict) Then
                    GetTokenValueFromDictionary = GetTokenValueFromDictionary(oDict, sToken, UseDefault)
                End If

                Exit Function
            End If

            ' An unknown namespace is loaded into the shared library, not into the manager passed
            ' in. Any exception makes the lookup return the raw token.
            oLangs = LoadApplicationLanguages(sCurrentNamespace)

            If oLangs.TryGetValue(sCurrentLanguage, oDict) Then
                GetTokenValueFromDictionary = GetTokenValueFromDictionary(oDict, sToken, UseDefault)
            End If
        Catch ex As Exception
            GetTokenValueFromDictionary = sToken
        End Try

    End Function

    Private Function GetTokenValueFromDictionary(sToken As String, Optional ByVal UseDefault As Boolean = True) As String
        GetTokenValueFromDictionary = ""

        ' The shared library wins over the instance dictionary. With neither available, the result
        ' is "".
        If LanguageNamespaces.UseLibrary Then
            GetTokenValueFromDictionary = GetTokenValueFromDictionary(LanguageNamespaces.Items, sToken, UseDefault)
        Else
            If LanguageTokenDictionary IsNot Nothing Then
                GetTokenValueFromDictionary = GetTokenValueFromDictionary(LanguageTokenDictionary, sToken, UseDefault)
            End If
        End If
    End Function

    ''' <summary>
    ''' An empty argument means the instance's sTokenFile. With bClear on, earlier entries are
    ''' dropped before the file is read.
    ''' </summary>
    Public Function LoadDictionary(Optional sTargetTokenFile As String = "", Optional bClear As Boolean = True) As Boolean
        Dim sFile As String = ""

        LoadDictionary = True

        If Not String.IsNullOrEmpty(sTargetTokenFile) Then
            sFile = sTargetTokenFile
        Else
            sFile = sTokenFile
        End If

        If LanguageTokenDictionary Is Nothing Then
            LanguageTokenDictionary = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        End If

        Return LoadDictionary(LanguageTokenDictionary, sFile, bClear)
    End Function
    ''' <summary>
    ''' The result is True whether or not the file exists. LoadLanguages therefore adds a dictionary
    ''' for every matching file.
    ''' </summary>
    Public Shared Function LoadDictionary(ByRef dict As Dictionary(Of String, String), Optional sTargetTokenFile As String = "", Optional bClear As Boolean = True) As Boolean
        LoadDictionary = True

        If bClear Then
            dict.Clear()
        End If

        Dim cultureEn As Globalization.CultureInfo = Globalization.CultureInfo.CreateSpecificCulture("EN")

        If File.Exists(sTargetTokenFile) Then
            Dim oFile As StreamReader : oFile = Nothing
            Dim sLine As String, sFields() As String

            oFile = File.OpenText(sTargetTokenFile)

            If oFile Is Nothing Then
                Exit Function
            End If

            While oFile.Peek <> -1
                sLine = oFile.ReadLine
                Try
                    ' A line without a tab is split at its first space only. For example, "hello
                    ' Hello World" gives the key "hello" and the value "Hello World".
                    sFields = Split(sLine, vbTab)

                    If sFields.Length = 1 Then
                        sFields = Split(sLine, " ", 2)
                    End If

                    Try
                        ' Keys are lowercased with English casing rules. A line with no separator
                        ' has no sFields(1) and is skipped. A duplicate key throws on Add, so the
                        ' first value wins.
                        dict.Add(cultureEn.TextInfo.ToLower(sFields(0)), sFields(1))
                    Catch ex As Exception
                    End Try
                Catch argEx As ArgumentException
                Catch ex As Exception
                End Try
            End While

            oFile.Close()

            LoadDictionary = True
        End If
    End Function
    ''' <summary>
    ''' Reads the file on every call and stops at the first line whose key matches the token,
    ''' ignoring case. Only tab is treated as a separator here.
    ''' </summary>
    Public Function GetTokenValueFromFile(sToken As String) As String
        ' ME_TXT-Botton-Login
        Dim sLine As String, sFields() As String
        Dim soReader As StreamReader : soReader = Nothing

        Try
            GetTokenValueFromFile = ""
            If File.Exists(sTokenFile) Then
                soReader = File.OpenText(sTokenFile)
                If Not soReader Is Nothing Then
                    While soReader.Peek <> -1
                        sLine = soReader.ReadLine
                        sFields = Split(sLine, vbTab)
                        If LCase(sToken) = LCase(sFields(0)) Then
                            GetTokenValueFromFile = sFields(1)
                            Exit While
                        End If
                    End While
                    soReader.Close()
                End If
            End If
            ' A token that is not found, or an unreadable file, returns the token itself rather
            ' than "".
            If GetTokenValueFromFile.Length = 0 Then
                GetTokenValueFromFile = sToken
            End If
        Catch ex As Exception
            Err.Number = 0
            GetTokenValueFromFile = sToken
        End Try


    End Function
    Public Shared Function GetTokenValue(ByRef dict As Dictionary(Of String, String), sToken As String, Optional ByVal UseDefault As Boolean = True) As String
        Return GetTokenValueFromDictionary(dict, sToken, UseDefault)
    End Function
    ''' <summary>
    ''' Sources are tried in a fixed order: the instance's LanguageManager, then the shared library,
    ''' then the instance dictionary, then a scan of the token file.
    ''' </summary>
    Public Function GetTokenValue(sToken As String, Optional ByVal UseDefault As Boolean = True) As String
        If LanguageManager IsNot Nothing Then
            Return GetTokenValueFromDictionary(LanguageManager, sToken, UseDefault)
        Else
            Try
                If LanguageNamespaces.UseLibrary Then
                    Return GetTokenValueFromDictionary(sToken, UseDefault)
                End If

                If bUseDictonary Then
                    Return GetTokenValueFromDictionary(sToken, UseDefault)
                End If

                Return GetTokenValueFromFile(sToken)

            Catch ex As Exception
                Return ""
            End Try
        End If

    End Function

    Public Function GetAllTokens(ByRef LanguageNamespaceManager As Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String)))) As Dictionary(Of String, String)
        If String.IsNullOrEmpty(sCurrentNamespace) Then sCurrentNamespace = "Webmail"
        If String.IsNullOrEmpty(sCurrentLanguage) Then sCurrentLanguage = "en"

        Dim oLangs As Dictionary(Of String, Dictionary(Of String, String))
        oLangs = Nothing

        ' An unknown namespace is loaded into the shared library. The result is Nothing when the
        ' language has no dictionary.
        If LanguageNamespaceManager.TryGetValue(sCurrentNamespace, oLangs) Then
        Else
            oLangs = LoadApplicationLanguages(sCurrentNamespace)
        End If


        Dim oDict As Dictionary(Of String, String)
        oDict = Nothing

        If oLangs.TryGetValue(sCurrentLanguage, oDict) Then
            ' Returns the stored dictionary itself, so changes the caller makes show up in later
            ' lookups.
            Return oDict
        End If

        Return Nothing

    End Function

    Public Function GetAllTokens() As Dictionary(Of String, String)
        Dim sResult As Dictionary(Of String, String) : sResult = Nothing

        If LanguageNamespaces.UseLibrary Then
            If LanguageManager IsNot Nothing Then
                sResult = GetAllTokens(LanguageManager)
            Else
                sResult = GetAllTokens(LanguageNamespaces.Items)
            End If
        Else
            If LanguageTokenDictionary IsNot Nothing Then
                ' The instance dictionary is copied, so callers cannot change it through the
                ' result.
                sResult = New Dictionary(Of String, String)(LanguageTokenDictionary)
            Else
                sResult = Nothing
            End If
        End If

        Return sResult
    End Function
    '
    ' Converts all translations to JSON
    '
    '   TokenSet can be blank/null in which case, the entire language file will be returned
    '   otherwise, just the pertinent tokens will be included.
    '
    Public Shared Function SerialiseLanguage(sTargetLanguage As String, LanguageManager As Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String))), TokenSet As String, Optional bIsJSON As Boolean = False) As String
        SerialiseLanguage = "{"

        ' Setting LanguageManager before GetAllTokens makes the given map the source while the
        ' shared library is on. While the library is off, the tokens come from the instance's own
        ' file.
        Dim oTokens As New LanguageTokens("Webmail", sTargetLanguage, True)
        Dim sResult As String

        oTokens.LanguageManager = LanguageManager

        Dim sText As Dictionary(Of String, String) = oTokens.GetAllTokens

        If String.IsNullOrEmpty(TokenSet) Then
            For Each kvTokenSetEntry As KeyValuePair(Of String, String) In sText
                AddTranslation(SerialiseLanguage, kvTokenSetEntry.Key, kvTokenSetEntry.Value, bIsJSON)
            Next
        Else
            ' Tokens are matched exactly as written between the commas, including any spaces.
            ' Tokens not found are left out of the output.
            Dim Tokens() As String = TokenSet.Split(","c)

            For Each sToken As String In Tokens
                sResult = String.Empty

                If sText.TryGetValue(sToken, sResult) Then
                    AddTranslation(SerialiseLanguage, sToken, sResult, bIsJSON)
                End If
            Next
        End If

        SerialiseLanguage &= "}"

    End Function

    Private Shared Sub AddTranslation(ByRef sOutput As String, Token As String, Translation As String, bIsJSON As Boolean)
        Dim sEOL As String = System.Environment.NewLine

        If bIsJSON Then
            ' Each entry is added as "token":"text" followed by a newline, with a leading comma
            ' unless the output still ends with "{". In JSON mode the key is lowercased and
            ' stripped of apostrophes and double quotes, and quotes in the text become \".
            sOutput = sOutput & String.Format("{1}""{2}"":""{3}""{0}", sEOL, IIf(sOutput.EndsWith("{"), String.Empty, ","), Token.Replace("'", "").Replace(Chr(34), "").ToLowerInvariant, Translation.Replace(Chr(34), "\"""))
        Else
            ' The other mode keeps the key's case and also escapes apostrophes in the text as \'.
            sOutput = sOutput & String.Format("{1}""{2}"":""{3}""{0}", sEOL, IIf(sOutput.EndsWith("{"), String.Empty, ","), Token.Replace("'", "").Replace(Chr(34), ""), Translation.Replace("'", "\'").Replace(Chr(34), "\"""))
        End If
    End Sub
End Class
