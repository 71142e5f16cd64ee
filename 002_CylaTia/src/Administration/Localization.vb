' Chooses locale and culture codes for the calendar and the user interface. GetCalendarLocale
' reads the mailbox's stored culture through a Mailbox object and normalises it against a fixed
' list of supported calendar locales. If that fails it tries the session language id, and then
' falls back to "en". GetCultureCodeFromLangId is separate: it turns a short session language id
' into a full culture name, defaulting to en-US.
Namespace Administration
''' <summary>
''' Summary description for Localization.
''' </summary>
Public Class Localization
    ''' <summary>
    ''' Returns the lower-cased id if it is on the supported list, and an empty string otherwise,
    ''' which callers treat as unsupported. Matching ignores case, so "DE-AT" gives "de-at". Only
    ''' the listed regional forms are accepted, so a full culture such as "en-US" or "de-DE" gives
    ''' an empty string rather than its base language.
    ''' </summary>
    Public Shared Function GetCalendarLocaleById(ByVal sId As String) As String
        Dim sLocale As String

        If Not String.IsNullOrEmpty(sId) Then
            Select Case sId.ToLowerInvariant()
                Case "ar"
                    sLocale = "ar"
                Case "ar-dz"
                    sLocale = "ar-dz"
                Case "ar-kw"
                    sLocale = "ar-kw"
                Case "ar-ly"
                    sLocale = "ar-ly"
                Case "ar-ma"
                    sLocale = "ar-ma"
                Case "ar-sa"
                    sLocale = "ar-sa"
                Case "ar-tn"
                    sLocale = "ar-tn"
                Case "bg"
                    sLocale = "bg"
                Case "bs"
                    sLocale = "bs"
                Case "ca"
                    sLocale = "ca"
                Case "cs"
                    sLocale = "cs"
                Case "de"
                    sLocale = "de"
                Case "de-at"
                    sLocale = "de-at"
                Case "de-ch"
                    sLocale = "de-ch"
                ' This is the only case that changes the id: the code "dk" is returned as "da".
                Case "dk", "da"
                    sLocale = "da"
                Case "el"
                    sLocale = "el"
                Case "en"
                    sLocale = "en"
                Case "en-au"
                    sLocale = "en-au"
                Case "en-ca"
                    sLocale = "en-ca"
                Case "en-gb"
                    sLocale = "en-gb"
                Case "en-ie"
                    sLocale = "en-ie"
                Case "en-nz"
                    sLocale = "en-nz"
                Case "es"
                    sLocale = "es"
                Case "es-us"
                    sLocale = "es-us"
                Case "es-do"
                    sLocale = "es-do"
                Case "et"
                    sLocale = "et"
                Case "eu"
                    sLocale = "eu"
                Case "fa"
                    sLocale = "fa"
                Case "fi"
                    sLocale = "fi"
                Case "fr"
                    sLocale = "fr"
                Case "fr-ca"
                    sLocale = "fr-ca"
                Case "fr-ch"
                    sLocale = "fr-ch"
                Case "gl"
                    sLocale = "gl"
                Case "he"
                    sLocale = "he"
                Case "hi"
                    sLocale = "hi"
                Case "hr"
                    sLocale = "hr"
                Case "hu"
                    sLocale = "hu"
                Case "id"
                    sLocale = "id"
                Case "is"
                    sLocale = "is"
                Case "it"
                    sLocale = "it"
                Case "ja"
                    sLocale = "ja"
                Case "ka"
                    sLocale = "ka"
                Case "kk"
                    sLocale = "kk"
                Case "ko"
                    sLocale = "ko"
                Case "lb"
                    sLocale = "lb"
                Case "lt"
                    sLocale = "lt"
                Case "lv"
                    sLocale = "lv"
                Case "mk"
                    sLocale = "mk"
                Case "ms"
                    sLocale = "ms"
                Case "ms-my"
                    sLocale = "ms-my"
                Case "nb"
                    sLocale = "nb"
                Case "nl"
                    sLocale = "nl"
                Case "nl-be"
                    sLocale = "nl-be"
                Case "nn"
                    sLocale = "nn"
                Case "pl"
                    sLocale = "pl"
                Case "pt"
                    sLocale = "pt"
                Case "pt-br"
                    sLocale = "pt-br"
                Case "ro"
                    sLocale = "ro"
                Case "ru"
                    sLocale = "ru"
                Case "sk"
                    sLocale = "sk"
                Case "sl"
                    sLocale = "sl"
                Case "sq"
                    sLocale = "sq"
                Case "sr"
                    sLocale = "sr"
                Case "sr-cyrl"
                    sLocale = "sr-cyrl"
                Case "sv"
                    sLocale = "sv"
                Case "th"
                    sLocale = "th"
                Case "tr"
                    sLocale = "tr"
                Case "uk"
                    sLocale = "uk"
                Case "vi"
                    sLocale = "vi"
                Case "zh"
                    sLocale = "zh"
                Case "zh-tw"
                    sLocale = "zh-tw"
                Case Else
                    sLocale = ""
            End Select
        Else
            ' Null or empty input gives the same empty result as an unknown id, so callers need
            ' one check for both.
            sLocale = ""
        End If
        Return sLocale
    End Function

    ''' <summary>
    ''' Using disposes the Mailbox after GetCulture has run. The string returned is whatever the
    ''' mailbox reports, and is not checked against any list here.
    ''' </summary>
    Public Shared Function GetMailboxCulture(ByVal sMailbox As String, ByVal sPostoffice As String) As String
        Dim sCulture As String

        Using oMailbox As New Mailbox
            oMailbox.Postoffice = sPostoffice
            oMailbox.MailboxName = sMailbox

            sCulture = oMailbox.GetCulture
        End Using
        Return sCulture
    End Function

    ''' <summary>
    ''' Upper-cases the session id and maps it to a language-region culture, so "dk" gives "da-DK"
    ''' and "el" gives "el-GR". Unlisted or empty ids, including regional ones such as "en-gb" that
    ''' become "EN-GB", fall back to "en-US".
    ''' </summary>
    Public Shared Function GetCultureCodeFromLangId(ByVal sLangSession As String) As String
        Dim sReturn As String

        sReturn = "en-US"
        Select Case UCase(sLangSession)
            Case "EN"
                sReturn = "en-US"
            Case "DE"
                sReturn = "de-DE"
            Case "DK"
                sReturn = "da-DK"
            Case "ES"
                sReturn = "es-ES"
            Case "FR"
                sReturn = "fr-FR"
            Case "IT"
                sReturn = "it-IT"
            Case "NL"
                sReturn = "nl-NL"
            Case "PT"
                sReturn = "pt-PT"
            Case "PT-BR"
                sReturn = "pt-BR"
            Case "RU"
                sReturn = "ru-RU"
            Case "EL"
                sReturn = "el-GR"
            Case "JA"
                sReturn = "ja-JP"
            Case "KO"
                sReturn = "ko-KR"
            Case "ZH"
                sReturn = "zh-CN"
            Case "ZH-TW"
                sReturn = "zh-TW"
            Case "TR"
                sReturn = "tr-TR"
            Case Else
                sReturn = "en-US"
        End Select
        GetCultureCodeFromLangId = sReturn
    End Function

    ''' <summary>
    ''' Precedence is the mailbox culture, then the session language, then "en". For example, a
    ''' mailbox culture of "fr-CA" gives "fr-ca". A mailbox culture of "en-US" is not on the list,
    ''' so a session id of "de" is tried next and gives "de". If that also fails, the result is
    ''' "en".
    ''' </summary>
    Public Shared Function GetCalendarLocale(ByVal sLangId As String, ByVal sMailbox As String, ByVal sPostoffice As String) As String
        Dim sMailboxCulture As String
        Dim sLocale As String

        ' The mailbox is always read, even when a session language is given, so the mailbox's own
        ' setting wins whenever it is supported.
        sMailboxCulture = GetMailboxCulture(sMailbox, sPostoffice)
        sLocale = GetCalendarLocaleById(sMailboxCulture)

        If String.IsNullOrEmpty(sLocale) Then
            sLocale = GetCalendarLocaleById(sLangId)
        End If
        If String.IsNullOrEmpty(sLocale) Then
            sLocale = "en"
        End If
        Return sLocale
    End Function
End Class
End Namespace
