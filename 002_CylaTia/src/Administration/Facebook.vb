Imports System.Collections.Specialized
Imports System.Text.RegularExpressions
Imports System.Web

Namespace Administration
    ''' <summary>
    ''' A facebook token entry
    ''' </summary>
    <CLSCompliant(True)> _
    Public Class AuthTokenEntry
        ''' <summary>
        ''' The security token for the authenticated user
        ''' </summary>
        Public SecurityToken As String
        ''' <summary>
        ''' The Application Id for the associate application
        ''' </summary>
        Public ApplicationId As String
        ''' <summary>
        ''' The current expiry of the Security Token
        ''' </summary>
        Public Expiry As String
        ''' <summary>
        ''' The Email Address for the associated account
        ''' </summary>
        Public EmailAddress As String
        ''' <summary>
        ''' The Facebook user_id
        ''' </summary>
        Public AuthId As String
        ''' <summary>
        ''' The associated Social Networking Platform
        ''' </summary>
        Public Platform As String

        ''' <summary>
        ''' The associated Postoffice
        ''' </summary>
        Public Postoffice As String

        ''' <summary>
        ''' The Mailbox
        ''' </summary>
        Public Mailbox As String

        ''' <summary>
        ''' Arguments come in a different order from the fields: postoffice, mailbox, platform, auth
        ''' id, token, expiry, application id, email.
        ''' </summary>
        Public Sub New(sPostoffice As String, sMailbox As String, sPlatform As String, sAuthId As String, sSecurityToken As String, sExpiry As String, sApplicationId As String, sEmailAddress As String)
            Me.SecurityToken = sSecurityToken
            Me.AuthId = sAuthId
            ' Expiry is kept as text and is never parsed or checked in this file.
            Me.Expiry = sExpiry
            Me.ApplicationId = sApplicationId
            Me.EmailAddress = sEmailAddress
            Me.Platform = sPlatform
            Me.Postoffice = sPostoffice
            Me.Mailbox = sMailbox
        End Sub

        ''' <summary>
        ''' XmlSerializer needs this parameterless constructor and the public fields. Field names
        ''' become the element names in stored files, so renaming one stops older files from loading
        ''' that value.
        ''' </summary>
        Public Sub New()

        End Sub
    End Class

    <CLSCompliant(True)> _
    Public Class AuthToken

        Public Class ApplicatonToken

            Public ApplicationId As String
            Public ApplicationSecret As String
            Public Token As String
            Public Expiry As String

            Public Sub New()

            End Sub
        End Class

        Public Sub New()

        End Sub

        Private Shared Sub CheckPathSegment(sName As String)
            If sName Is Nothing Then
                Return
            End If
            If sName = "." OrElse sName = ".." OrElse sName.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then
                Throw New ArgumentException("Invalid name: " + sName)
            End If
        End Sub

        Public Shared Function GetProviderPath(Entry As AuthTokenEntry) As String

            Dim WebMailDir, sTargetDir As String

            WebMailDir = modConfig.GetMailConfigDirectory("")

            If String.IsNullOrEmpty(Entry.Platform) Then
                ' This default is written back into the caller's Entry. After Save, Load or
                ' RevokeToken reach this point, Platform is never empty, and later names built
                ' from it, such as "FacebookAuthId", use the defaulted value.
                Entry.Platform = "Facebook"
            End If

            ' Rejecting ".", ".." and invalid file name characters, which include both slashes,
            ' keeps each part inside the Auth folder. Nothing is let through unchecked.
            CheckPathSegment(Entry.Platform)
            CheckPathSegment(Entry.ApplicationId)
            CheckPathSegment(Entry.AuthId)

            sTargetDir = WebMailDir + "\Auth"
            Try
                ' MkDir throws when the folder already exists, which is the normal case after the
                ' first save. A real failure shows up later, when the file itself is opened.
                MkDir(sTargetDir)
            Catch ex As Exception

            End Try

            sTargetDir = sTargetDir + "\" + Entry.Platform
            Try
                MkDir(sTargetDir)
            Catch ex As Exception

            End Try

            ' The layout is <config>\Auth\<Platform>\[<ApplicationId>\]<AuthId>.xml, for example
            ' Auth\Facebook\123\456.xml. An entry saved with an application id is not found by a
            ' lookup without one, and the other way round.
            If Not String.IsNullOrEmpty(Entry.ApplicationId) Then
                sTargetDir = sTargetDir + "\" + Entry.ApplicationId
                Try
                    MkDir(sTargetDir)
                Catch ex As Exception

                End Try
            End If

            ' An empty AuthId still yields a path ending in "\.xml", which is why RevokeToken
            ' checks AuthId first.
            sTargetDir = sTargetDir + "\" + Entry.AuthId + ".xml"

            GetProviderPath = sTargetDir

        End Function

        ''' <summary>
        ''' Saves the Facebook access token
        ''' </summary>
        ''' <param name="Entry">The AccessTokenEntry</param>
        ''' <returns>True if successful</returns>
        Public Shared Function Save(Entry As AuthTokenEntry) As Boolean

            Dim oSerializer As Xml.Serialization.XmlSerializer
            Dim ConfigFile As String
            Dim bRet As Boolean

            bRet = True

            Try
                ConfigFile = AuthToken.GetProviderPath(Entry)
                oSerializer = New Xml.Serialization.XmlSerializer(GetType(AuthTokenEntry))
                ' StreamWriter overwrites an existing file, so saving again for the same AuthId
                ' replaces the earlier token.
                Using oStreamWriter As IO.TextWriter = New IO.StreamWriter(ConfigFile)
                    oSerializer.Serialize(oStreamWriter, Entry)
                    oStreamWriter.Close()
                End Using
            Catch ex As Exception
                ' Any exception, including an invalid name from CheckPathSegment, is reduced to
                ' False.
                bRet = False
            End Try

            Return bRet
        End Function
        ''' <summary>
        ''' Loads a Facebook access token 
        ''' </summary>
        ''' <param name="Entry">The form to load the entry into</param>
        ''' <returns>True if successful</returns>
        Public Shared Function Load(ByRef Entry As AuthTokenEntry) As Boolean

            Dim ConfigFile As String
            Dim oSerializer As Xml.Serialization.XmlSerializer
            Dim reader As IO.TextReader
            Dim bRet As Boolean

            bRet = True

            Try

                ConfigFile = AuthToken.GetProviderPath(Entry)
                oSerializer = New Xml.Serialization.XmlSerializer(GetType(AuthTokenEntry))
                reader = New IO.StreamReader(ConfigFile)

                ' Entry is replaced by the whole stored object, including the Postoffice and
                ' Mailbox held in the file. On failure the caller's object is kept.
                Entry = DirectCast(oSerializer.Deserialize(reader), AuthTokenEntry)

                reader.Close()

            Catch ex As Exception
                bRet = False
            End Try

            Return bRet
        End Function
        ''' <summary>
        ''' Fetches the client access token from a local store 
        ''' </summary>
        ''' <param name="Entry">The AuthTokenEntry with the AuthId and optional ApplicationId set</param>
        ''' <returns>True if successful</returns>
        Public Shared Function FetchToken(ByRef Entry As AuthTokenEntry) As Boolean

            Dim bRet As Boolean
            ' Entry must already carry AuthId and, if the token was saved with one, the same
            ' ApplicationId.
            bRet = Load(Entry)

            Return bRet

        End Function

        Private Shared Function DoWebRequest(sUrl As String, Optional sMethod As String = "GET", Optional ByRef StatusDescription As String = Nothing) As String

            ' Create sits outside the Try, so a malformed URL throws to the caller instead of
            ' returning "".
            Dim request As Net.WebRequest = Net.WebRequest.Create(sUrl)
            DoWebRequest = ""

            Try

                request.Method = sMethod

                request.Credentials = Net.CredentialCache.DefaultCredentials

                Dim response As Net.HttpWebResponse = CType(request.GetResponse(), Net.HttpWebResponse)
                ' The status is reported only if the caller seeded StatusDescription with a
                ' non-Nothing value. The default Nothing means it is not wanted.
                If Not StatusDescription Is Nothing Then
                    StatusDescription = response.StatusDescription
                End If
                Dim dataStream As IO.Stream = response.GetResponseStream()
                Dim reader As New IO.StreamReader(dataStream)
                Dim responseFromServer As String = reader.ReadToEnd()
                reader.Close()
                dataStream.Close()
                response.Close()
                ' Any failure leaves the result as "", which callers test with Length > 0.
                DoWebRequest = responseFromServer
            Catch ex As Exception
                If Not StatusDescription Is Nothing Then
                    StatusDescription = ex.Message
                End If
            End Try

        End Function

        ''' <summary>
        ''' Retrieves an application token for a given facebook app
        ''' </summary>
        ''' <param name="oToken">The Application Id and Secret</param>
        ''' <param name="Postoffice">The Postoffice to reference</param>
        ''' <returns>True if successful</returns>
        Public Shared Function GetApplicationToken(ByRef oToken As ApplicatonToken, Optional Postoffice As String = "") As Boolean

            Dim bRet As Boolean
            Dim sTargetUrl As String
            Dim sFormat As String
            Dim sServerResponse, sResponse As String
            Dim tokenVals As NameValueCollection

            bRet = False

            ' Both id and secret are required. If either is missing, no request is made and False
            ' is returned.
            If Not String.IsNullOrEmpty(oToken.ApplicationId) And Not String.IsNullOrEmpty(oToken.ApplicationSecret) Then
                sFormat = "{0}?client_id={1}&client_secret={2}&grant_type={3}"

                sTargetUrl = String.Format(sFormat, "https://graph.facebook.com/oauth/access_token", oToken.ApplicationId, oToken.ApplicationSecret, "client_credentials")

                sServerResponse = ""
                sResponse = DoWebRequest(sTargetUrl, "GET", sServerResponse)

                If sResponse.Length > 0 Then
                    tokenVals = HttpUtility.ParseQueryString(sResponse)
                    ' The reply is parsed as form-encoded pairs. In VB a comparison with Nothing
                    ' treats Nothing as "", so an empty access_token counts as missing too.
                    If tokenVals("access_token") <> Nothing Then
                        oToken.Token = tokenVals("access_token")
                        bRet = True
                    End If
                End If
            End If

            Return bRet

        End Function

        Public Shared Function ExtractJSONKeyPairValues(JSONString As String) As Dictionary(Of String, String)

            ' Returns Key and Value pairs in JSON Key Pair values
            Dim KeyPairValues As New Dictionary(Of String, String)
            ' Only quoted or bare values made of letters, digits, + - , . $ or true/false are
            ' captured, and a nested object or array gives an empty value. Keys at every depth are
            ' collected, so nesting is flattened. Example:
            ' {"data":{"app_id":"12","is_valid":true}} yields data="", app_id="12",
            ' is_valid="true".
            Dim regexp As New Regex("(?:\""|\')(?<key>[^""]*)(?:\""|\')(?=:)(?:\:\s*)(?:\""|\')?(?<value>true|false|[0-9a-zA-Z\+\-\,\.\$]*)")
            Dim mc As MatchCollection = regexp.Matches(JSONString)

            For Each m As Match In mc
                ' Dictionary.Add throws on a repeated key, and the exception is not caught here or
                ' in IsValidUserToken.
                KeyPairValues.Add(m.Groups("key").Value, m.Groups("value").Value)
            Next

            Return KeyPairValues

        End Function

        ''' <summary>
        ''' Validates whether an acccess token is valid for an Auth Id and Application Id combination
        ''' </summary>
        ''' <param name="Entry">The token entry to check</param>
        ''' <returns>True if successful</returns>
        Public Shared Function IsValidUserToken(Entry As AuthTokenEntry, Optional ApplicationId As String = "", Optional ApplicationSecret As String = "", Optional ByRef ServerResponse As String = Nothing) As Boolean

            Dim bRet As Boolean
            Dim oToken As AuthToken.ApplicatonToken
            Dim bFound As Boolean

            bRet = False
            oToken = New AuthToken.ApplicatonToken()

            oToken.ApplicationId = ApplicationId
            oToken.ApplicationSecret = ApplicationSecret

            bFound = True
            Dim sTargetUrl As String
            Dim sServerResponse As String
            Dim sResponse As String = ""

            ' The application access token is the id and secret joined by "|", so no separate
            ' token request is made here. With both arguments empty the token is just "|".
            oToken.Token = oToken.ApplicationId + "|" + ApplicationSecret
            If bFound Then
                sTargetUrl = String.Format("{0}?input_token={1}&access_token={2}", "https://graph.facebook.com/debug_token", Entry.SecurityToken, oToken.Token)
                sServerResponse = ""
                sResponse = DoWebRequest(sTargetUrl, "GET", sServerResponse)

                If sResponse.Length > 0 Then

                    Dim TokenDic As Dictionary(Of String, String) = ExtractJSONKeyPairValues(sResponse)
                    Dim tokenUserId As String = ""
                    Dim tokenappId As String = ""
                    Dim tokenexpiresAt As String = ""
                    Dim tokenisValid As String = ""

                    TokenDic.TryGetValue("user_id", tokenUserId)
                    TokenDic.TryGetValue("app_id", tokenappId)
                    TokenDic.TryGetValue("expires_at", tokenexpiresAt)
                    TokenDic.TryGetValue("is_valid", tokenisValid)
                    ' A token passes only when is_valid is "true" and a non-empty user_id equals
                    ' Entry.AuthId.
                    If tokenisValid = "true" Then
                        ' Must have the valid token and the user is passed in.
                        If Not String.IsNullOrEmpty(tokenUserId) Then
                            If Entry.AuthId = tokenUserId Then
                                bRet = True
                            End If
                        End If
                    End If
                Else
                    sResponse = "[CylaTia: No Response received from: https://graph.facebook.com/debug_token"
                    If Not String.IsNullOrEmpty(sServerResponse) Then
                        sResponse = sResponse + ", Status= " + sServerResponse
                        sResponse = sResponse + ", Suggest= Please ensure the Facebook AppId and AppSecret are correct"
                    End If
                    sResponse = sResponse + "]"
                End If
            Else
                sResponse = "[CylaTia: Unable to generate Application Access Token]"
            End If

            ' ServerResponse is written only when the caller passes a non-Nothing value such as
            ' "". When a reply arrived it carries the raw JSON text; otherwise it carries the
            ' bracketed message.
            If Not ServerResponse Is Nothing Then
                ServerResponse = sResponse
            End If

            IsValidUserToken = bRet
        End Function
        ''' <summary>
        ''' Retrieves the Facebook Application Id for the applicable social networking platform 
        ''' </summary>
        ''' <returns>The Facebook Application Id if success, empty otherwise</returns>
        Public Shared Function GetApplicationId(sPlatform As String, sPostoffice As String) As String

            Dim sAppId As String
            If String.IsNullOrEmpty(sPlatform) Then
                sPlatform = "Facebook"
            End If
            sAppId = ""

            ' The per-postoffice id is used only when the option "<Platform>Status" equals "1".
            ' For example, "FacebookStatus" must be "1" for "FacebookAppID" to be read. An empty
            ' postoffice goes straight to the registry.
            If Not String.IsNullOrEmpty(sPostoffice) Then
                Const SERVER_PARENT_ID = "1"
                Dim sOption As String
                Dim sServerSetting As String
                sOption = sPlatform + "Status"
                sServerSetting = SystemOption.GetSystemOption(SERVER_PARENT_ID, sPostoffice, sOption, "", "", Nothing)

                If sServerSetting = "1" Then
                    Dim sParentGroup As String
                    sParentGroup = "1"
                    sOption = sPlatform + "AppID"
                    sAppId = SystemOption.GetSystemOption(sParentGroup, sPostoffice, sOption, "", "", Nothing)
                End If
            End If

            ' Then, try and locate the settings for the server
            If Not String.IsNullOrEmpty(sPostoffice) Then
                Const SERVER_PARENT_ID = "1"
                Dim sOption As String
                Dim sServerSetting As String
                Dim sParentGroup As String

                sParentGroup = "1"
                sOption = sPlatform + "Status"
                sServerSetting = SystemOption.GetSystemOption(sParentGroup, sPostoffice, sOption, "", "", Nothing)

                If sServerSetting = "1" Then
                    sOption = sPlatform + "AppID"
                    sAppId = SystemOption.GetSystemOption(SERVER_PARENT_ID, sPostoffice, sOption, "", "", Nothing)
                End If
            End If

            ' The code goes this far only if either:
            ' (a) it can't find the user setting (which will reference the Postoffice), or
            ' (b) the Facebook service is disabled

            If String.IsNullOrEmpty(sAppId) Then
                sAppId = RegistryAccess.GetRegistryString("Software\CylaTia\CylaTia\Providers\Authentication", sPlatform + "AppID", "", "")
                If String.IsNullOrEmpty(sAppId) Then
                    ' To force issues, set to a dummy
                    sAppId = "000000000000"
                End If
            End If
            ' This function never returns an empty string, so callers cannot use empty to detect a
            ' missing setting.
            Return sAppId

        End Function
        ''' <summary>
        ''' Retrieves the secret for a particular Application Id
        ''' </summary>
        ''' <returns>The secret for the ApplicationId</returns>
        Public Shared Function GetApplicationSecret(sPlatform As String, sPostoffice As String) As String

            Dim sAppSecret As String

            If String.IsNullOrEmpty(sPlatform) Then
                sPlatform = "Facebook"
            End If

            sAppSecret = ""

            Const SERVER_PARENT_ID = "1"
            Dim sOption As String
            Dim sServerSetting As String
            sOption = sPlatform + "Status"
            ' Unlike GetApplicationId, an empty postoffice is still passed to the option lookup.
            ' No placeholder is used either, so the result can be empty.
            sServerSetting = SystemOption.GetSystemOption(SERVER_PARENT_ID, sPostoffice, sOption, "", "", Nothing)

            If sServerSetting = "1" Then
                Dim sParentGroup As String
                sParentGroup = "1"
                sOption = sPlatform + "AppSecret"
                sAppSecret = SystemOption.GetSystemOption(sParentGroup, sPostoffice, sOption, "", "", Nothing)
            End If

            ' The code goes this far only if either:
            ' (a) it can't find the user setting (which will reference the Postoffice), or
            ' (b) the Facebook service is disabled

            If String.IsNullOrEmpty(sAppSecret) Then
                sAppSecret = RegistryAccess.GetRegistryString("Software\CylaTia\CylaTia\Providers\Authentication", sPlatform + "AppSecret", "", "")
            End If
            Return sAppSecret
        End Function

        ''' <summary>
        ''' Grants an Auth Token for the given auth Id
        ''' </summary>
        ''' <param name="Entry">The Entry to add</param>
        ''' <returns>True if success, False otherwise</returns>
        Public Shared Function GrantToken(Entry As AuthTokenEntry) As Boolean

            Dim bRet As Boolean
            bRet = False

            If Not String.IsNullOrEmpty(Entry.Postoffice) And Not String.IsNullOrEmpty(Entry.Mailbox) Then

                ' The application id is settled before Save because it is part of the file path.
                ' RevokeToken resolves it the same way, so both reach the same file.
                If String.IsNullOrEmpty(Entry.ApplicationId) Then
                    Entry.ApplicationId = AuthToken.GetApplicationId(Entry.Platform, Entry.Postoffice)
                End If

                ' Save also fills an empty Platform, so the option name below is built from the
                ' defaulted value.
                bRet = AuthToken.Save(Entry)

                ' If this is ok, then assign to the underlying mailbox
                If bRet Then
                    Dim sParentGroup, sValue As String
                    sParentGroup = "2"
                    sValue = Entry.Postoffice + "/" + Entry.Mailbox
                    ' The mailbox link lives in option group "2" under "Postoffice/Mailbox". For
                    ' example, "PO1/Box1" gets option "FacebookAuthId". It is written only after
                    ' the file has been saved.
                    SystemOption.SetSystemOption(sParentGroup, sValue, Entry.Platform + "AuthId", Entry.AuthId, "")
                End If
            End If

            Return bRet

        End Function

        ''' <summary>
        ''' Revokes an Auth Token for the given auth Id
        ''' </summary>
        ''' <param name="Entry">The Entry to revoke</param>
        ''' <returns>True if success, False otherwise</returns>
        Public Shared Function RevokeToken(Entry As AuthTokenEntry) As Boolean

            Dim bRet As Boolean
            Dim sTargetDir As String
            Dim ex As Exception
            Dim ex2 As Exception

            bRet = True

            If String.IsNullOrEmpty(Entry.AuthId) And Not String.IsNullOrEmpty(Entry.Postoffice) And Not String.IsNullOrEmpty(Entry.Mailbox) Then
                ' Fetch the PostOffice/Mailbox settings
                Dim sParentGroup, sValue As String
                sParentGroup = "2"
                sValue = Entry.Postoffice + "/" + Entry.Mailbox
                ' A missing AuthId is recovered from the mailbox option that GrantToken writes.
                Entry.AuthId = SystemOption.GetSystemOption(sParentGroup, sValue, Entry.Platform + "AuthId", "", "", Nothing)
            End If

            If String.IsNullOrEmpty(Entry.ApplicationId) Then
                Entry.ApplicationId = AuthToken.GetApplicationId(Entry.Platform, Entry.Postoffice)
            End If

            ' Will not delete without an Auth Id
            If Not String.IsNullOrEmpty(Entry.AuthId) Then
                Try
                    sTargetDir = AuthToken.GetProviderPath(Entry)

                    Try
                        ' File.Delete does not fail on a missing file. Other delete errors are
                        ' ignored, so the mailbox link is still cleared.
                        IO.File.Delete(sTargetDir)
                    Catch ex
                        ' Don't report on the deletion errors
                    End Try
                    If Not String.IsNullOrEmpty(Entry.Postoffice) And Not String.IsNullOrEmpty(Entry.Mailbox) Then
                        Dim sParentGroup, sValue As String
                        sParentGroup = "2"
                        sValue = Entry.Postoffice + "/" + Entry.Mailbox
                        SystemOption.SetSystemOption(sParentGroup, sValue, Entry.Platform + "AuthId", "", "")
                    End If

                Catch ex2
                    ' Only an invalid path part or a failing option write reports False here. A
                    ' token file that was never there still counts as revoked.
                    bRet = False
                End Try
            Else
                bRet = False
            End If

            Return bRet

        End Function

    End Class
End Namespace

Namespace Administration
#Region "Password Policy"
    ''' <summary>
    ''' Password policy class.  
    ''' This class contains the password policy configuration and violation information.
    ''' It is not classed as a configuration object, as it is entirely in the registry.
    ''' </summary>
    Public Class PasswordPolicy
        Public Class PasswordPolicyViolations
            Inherits Generic.List(Of PasswordPolicyReason)

        End Class
        ''' <summary>
        ''' Members have implicit values 0 to 9 in this order. Inserting or reordering one changes
        ''' the number of every later member.
        ''' </summary>
        Public Enum PasswordPolicyReason
            MinimumLengthViolation
            NotPassword
            NotTest
            NotPass
            NotMailboxName
            NotPostofficeName
            NotMixedCase
            NotContainsNumber
            NotContainsLetter
            NotContainsSymbol
        End Enum

        ' The configuration of the password policy
        Public mPasswordPolicy_MinimumLength As Integer
        ''' <summary>
        ''' These flags enable a rule only when they are exactly 1. Any other value, including the
        ''' default 0, turns the rule off.
        ''' </summary>
        Public mPasswordPolicy_MixedCase As Integer
        Public mPasswordPolicy_ContainsNumeric As Integer
        Public mPasswordPolicy_ContainsLetter As Integer
        Public mPasswordPolicy_ContainsSymbol As Integer

        ''' <summary>
        ''' Checks to see whether the password policy is active.  
        ''' </summary>
        ''' <returns>True if password policy is active. False otherwise.</returns>
        ''' <remarks>The function returns the current state of the password policy.</remarks>
        Public Shared Function PasswordPolicyStatus() As Boolean
            Dim Result As Integer

            ' Get the current value of the password policy status.
            Result = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\providers\authentication", "Auth Policy Status", 0, "")

            ' 1 means that the password policy is active.  Every other value means that it is inactive.
            If Result = 1 Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Function to get the minimum password length.
        ''' </summary>
        ''' <returns>The minimum length of the password, 0 if the password policy is not active.</returns>
        Public Shared Function GetPasswordPolicy_MiminumLength() As Integer
            Return RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\providers\authentication", "Minimum Password Length", 0, "")
        End Function

        ''' <summary>
        ''' Determines whether the password policy requires a mix Lower / Upper case.  
        ''' </summary>
        ''' <returns>True if mixed case is required.  Otherwise false.</returns>
        Public Shared Function GetPasswordPolicy_MixedCase() As Integer
            ' Returns the raw registry number, not a Boolean. Only 1 is treated as required.
            Return RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\providers\authentication", "Password Policy Mixed Case", 0, "")
        End Function

        ''' <summary>
        ''' Checks if the password policy requires a numeric value.
        ''' </summary>
        ''' <returns>True if the password policy requires Numeric values.</returns>
        Public Shared Function GetPasswordPolicy_HasNumeric() As Integer
            Return RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\providers\authentication", "Password Policy Contains Numeric", 0, "")
        End Function

        ''' <summary>
        ''' Checks if the password policy requires a letter value.
        ''' </summary>
        ''' <returns>True if the password policy requires letters</returns>
        Public Shared Function GetPasswordPolicy_HasLetter() As Integer
            Return RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\providers\authentication", "Password Policy Contains Letter", 0, "")
        End Function

        ''' <summary>
        ''' Checks if the password policy requires a Symbol.
        ''' </summary>
        ''' <returns>True if the password policy requires Symbols.</returns>
        ''' <remarks>Symbols are defined as:-
        ''' All Punctuation: (33 to 47 inclusive) i.e. !"#$%&amp;'()*+,-./
        ''' All Punctuation: (58 to 64 inclusive) i.e. :;&lt;=&gt;?@
        ''' All Symbols: (91 to 96 inclusive) i.e. [\]^_`
        ''' All Symbols: (123 to 126 inclusive) i.e. {|}~
        ''' </remarks>
        Public Shared Function GetPasswordPolicy_HasSymbol() As Integer
            Return RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\providers\authentication", "Password Policy Contains Symbol", 0, "")
        End Function


        ''' <summary>
        ''' Loads the password policy from the registry.
        ''' </summary>
        ''' <returns>True if successful.</returns>
        Public Function Load() As Boolean
            ' Every rule stays disabled until Load runs, because all fields start at 0. Each read
            ' passes 0 as its default.
            mPasswordPolicy_MinimumLength = GetPasswordPolicy_MiminumLength()
            mPasswordPolicy_MixedCase = GetPasswordPolicy_MixedCase()
            mPasswordPolicy_ContainsNumeric = GetPasswordPolicy_HasNumeric()
            mPasswordPolicy_ContainsLetter = GetPasswordPolicy_HasLetter()
            mPasswordPolicy_ContainsSymbol = GetPasswordPolicy_HasSymbol()
            Return True
        End Function


        ''' <summary>
        ''' Used to verify the password against the password policy.
        ''' </summary>
        ''' <param name="sPassword">The Password text (as a string)</param>
        ''' <param name="sPostoffice">The name of the Postoffice to which the mailbox belongs.</param>
        ''' <param name="sMailbox">The name of the mailbox.  Can be empty string if verifying without mailbox.</param>
        ''' <returns>Collection of PasswordPolicyReasons constructed for easy implementation.</returns>
        ''' <remarks>Check that you have properly loaded the password policy before using this function.</remarks>
        Public Function ValidatePasswordPolicy(ByVal sPassword As String, ByVal sPostoffice As String, ByVal sMailbox As String) As PasswordPolicyViolations
            Dim PasswordPolicyViolationsList As New PasswordPolicyViolations
            Dim PasswordControlAscii As Integer

            ' variables used to track the composition of the password
            Dim HasLowerCase As Boolean
            Dim HasUpperCase As Boolean
            Dim HasNumeric As Integer
            Dim HasLetter As Integer
            Dim HasSymbol As Integer

            ' The length of the password must be at least minimum.
            If mPasswordPolicy_MinimumLength > 0 And Len(sPassword) < mPasswordPolicy_MinimumLength Then
                PasswordPolicyViolationsList.Add(PasswordPolicyReason.MinimumLengthViolation)
            End If

            ' Check that the password is not a silly password such as: Password, Test, Pass
            If LCase(sPassword) = "password" Then
                PasswordPolicyViolationsList.Add(PasswordPolicyReason.NotPassword)
            End If
            If LCase(sPassword) = "test" Then
                PasswordPolicyViolationsList.Add(PasswordPolicyReason.NotTest)
            End If
            If LCase(sPassword) = "pass" Then
                PasswordPolicyViolationsList.Add(PasswordPolicyReason.NotPass)
            End If

            ' The password must not match the mailbox name.
            If Len(sMailbox) > 0 Then
                ' This tests containment, not equality, and ignores case: mailbox "sales" flags
                ' "MySales1". An empty name is skipped because InStr with an empty search string
                ' returns the start position, which would flag every password.
                If InStr(1, sPassword, sMailbox, vbTextCompare) >= 1 Then
                    PasswordPolicyViolationsList.Add(PasswordPolicyReason.NotMailboxName)
                End If
            End If

            ' The password must not match the postoffice name.
            If Len(sPostoffice) > 0 Then
                If InStr(1, sPassword, sPostoffice, vbTextCompare) >= 1 Then
                    PasswordPolicyViolationsList.Add(PasswordPolicyReason.NotPostofficeName)
                End If
            End If

            ' Check for Mixed Case Characters.
            ' Check for Symbols.
            ' Check for Numeric Characters.
            For i As Integer = 1 To Len(sPassword)
                ' Classes are decided by character code within 33 to 126 only. A space, a control
                ' character or any code outside that range counts as none of letter, digit or
                ' symbol.
                PasswordControlAscii = Asc(Mid(sPassword, i, 1))

                ' Determine the content of the password.
                If PasswordControlAscii >= 97 And PasswordControlAscii <= 122 Then
                    HasLowerCase = True
                    HasLetter = 1
                ElseIf PasswordControlAscii >= 65 And PasswordControlAscii <= 90 Then
                    HasUpperCase = True
                    HasLetter = 1
                ElseIf (PasswordControlAscii >= 48 And PasswordControlAscii <= 57) Then
                    HasNumeric = 1
                ElseIf (PasswordControlAscii >= 33 And PasswordControlAscii <= 47) Or (PasswordControlAscii >= 58 And PasswordControlAscii <= 64) Or (PasswordControlAscii >= 91 And PasswordControlAscii <= 96) Or (PasswordControlAscii >= 123 And PasswordControlAscii <= 126) Then
                    ' If the character is a symbol.
                    HasSymbol = 1
                End If
            Next

            ' Checks for violations of Mixed Case.
            If (mPasswordPolicy_MixedCase = 1 And (HasLowerCase = False Or HasUpperCase = False)) Then
                ' Mixed case needs both a code in 97 to 122 and one in 65 to 90, so accented
                ' letters do not count.
                PasswordPolicyViolationsList.Add(PasswordPolicyReason.NotMixedCase)
            End If
            ' Check that a Numeric is Contained.
            If mPasswordPolicy_ContainsNumeric = 1 Then
                If HasNumeric = 0 Then
                    PasswordPolicyViolationsList.Add(PasswordPolicyReason.NotContainsNumber)
                End If
            End If
            ' Check that a Letter is Contained.
            If mPasswordPolicy_ContainsLetter = 1 Then
                If HasLetter = 0 Then
                    PasswordPolicyViolationsList.Add(PasswordPolicyReason.NotContainsLetter)
                End If
            End If
            ' Check that a Symbol is Contained.
            If mPasswordPolicy_ContainsSymbol = 1 Then
                If HasSymbol = 0 Then
                    PasswordPolicyViolationsList.Add(PasswordPolicyReason.NotContainsSymbol)
                End If
            End If


            ' Several reasons can be returned together, in the order checked. An empty list means
            ' the password meets the policy.
            Return PasswordPolicyViolationsList
        End Function
    End Class
#End Region
End Namespace
