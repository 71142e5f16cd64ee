Imports System.Globalization
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports System.Collections.Generic

Namespace Administration
<CLSCompliant(True)> Public Class Login
    Inherits Providers.ProviderAdapterBase

    <StructLayout(LayoutKind.Sequential)> Private Structure IAUTHENTRYTYPE
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64), VBFixedString(64)> Public UserName As String
        Public Status As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64), VBFixedString(64)> Public Password As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128), VBFixedString(128)> Public Account As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128), VBFixedString(128)> Public Rights As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1024), VBFixedString(1024)> Public Description As String
        Public LoginAttempts As Integer
        Public LastAttempt As Integer
        Public LastSuccessfulLogin As Integer
    End Structure

    Public Enum AuthResult
        Failure = 0
        Success = 1
        Prompt = 2
    End Enum

    Public Enum TwoFactorAuthenticationModel
        None = 0
        EveryTime = 1
        Country = 2
        IPAddress = 3
    End Enum

    Public Enum TwoFactorValidationResult
        Failure = 0
        Success = 1
        Expired = 2
        Reset = 3
    End Enum

    Private UserNameVal As String
    Private StatusVal As Long
    Private PasswordVal As String
    Private AccountVal As String
    Private DescriptionVal As String
    Private LoginAttemptsVal As Long
    Private LastAttemptVal As Long
    Private LastSuccessfulLoginVal As Long
    Private RightsVal As String
    Private HostVal As String
    Private sEncryptionKey As String = Nothing


#Region "API Declarations"

    Private Declare Function GetLastProviderErrorCode Lib "MEAIAU.DLL" Alias "GetLastErrorCode" () As Integer

    Private Declare Function LoginGet Lib "MEAIAU.DLL" (ByRef lpLogin As IAUTHENTRYTYPE) As Integer

    Private Declare Function LoginFindFirst Lib "MEAIAU.DLL" (ByRef lpLogin As IAUTHENTRYTYPE) As Integer

    Private Declare Function LoginFindNext Lib "MEAIAU.DLL" (ByRef lpLogin As IAUTHENTRYTYPE) As Integer

    Private Declare Function LoginAdd Lib "MEAIAU.DLL" (ByRef lpLogin As IAUTHENTRYTYPE) As Integer

    Private Declare Function LoginEdit Lib "MEAIAU.DLL" (ByRef TargetLogin As IAUTHENTRYTYPE, ByRef NewLogin As IAUTHENTRYTYPE) As Integer

    Private Declare Function LoginRemove Lib "MEAIAU.DLL" (ByRef lpLogin As IAUTHENTRYTYPE) As Integer

    Private Declare Function SetCurrentHost Lib "MEAIAU.DLL" (ByVal CurrentHost As String) As Integer

    Public Declare Function LoadAuthConfiguration Lib "MEAIAU.DLL" Alias "LoadConfiguration" () As Integer

    Private Declare Function LoginValidate Lib "MEAIAU.DLL" (ByRef lpLogin As IAUTHENTRYTYPE) As Integer


#End Region

    Private Function GetEncryptionKey() As String
        If sEncryptionKey Is Nothing Then
            sEncryptionKey = GetEncryptionKey(HostVal)
        End If

        Return sEncryptionKey
    End Function

    Public Overrides Sub ProviderInit()
        If ProviderObject Is Nothing Then
            ProviderObject = New Configuration.Providers.Login(Nothing, Host)
        End If
    End Sub

    ' -------------------------------------------------------------------------------------------------------------
    ' This method returns an ColumnMatchingRules object which represents the current set of match values
    ' to be used when querying the datastore
    ' -------------------------------------------------------------------------------------------------------------
    Private Function GetMatchingRules() As Configuration.AdapterBase.ColumnMatchingRules
        Dim oColumnRules As Configuration.AdapterBase.ColumnMatchingRules
        Dim oColumnRule As Configuration.AdapterBase.ColumnMatchingRule

        oColumnRules = New Configuration.AdapterBase.ColumnMatchingRules()

        If (Not (String.IsNullOrEmpty(Me.Account))) Then
            oColumnRules.AddRule(Configuration.Providers.Login.LoginColumns.Account, Me.Account, False, True, False)
        End If

        If (Not (String.IsNullOrEmpty(Me.UserName))) Then
            oColumnRules.AddRule(Configuration.Providers.Login.LoginColumns.LoginName, Configuration.Providers.Login.GetQualifiedUserName(Me.UserName), False, True, False)
        End If

        If (Not (String.IsNullOrEmpty(Me.Password))) Then
            oColumnRules.AddRule(Configuration.Providers.Login.LoginColumns.LoginPassword, Me.Password, False, True, False)
        End If

        If (Not (String.IsNullOrEmpty(Me.Rights))) Then
            oColumnRules.AddRule(Configuration.Providers.Login.LoginColumns.AccessRights, Me.Rights, False, True, False)
        End If

        If (Me.Status <> -1) Then
            oColumnRules.AddRule(Configuration.Providers.Login.LoginColumns.Status, Me.Status, False, True)
        End If

        If (oColumnRules.Count = 0) Then
            oColumnRules = Nothing
        End If

        Return (oColumnRules)
    End Function

    ' -------------------------------------------------------------------------------------------------------------
    ' This method returns an ColumnValues object which represents the current set of non-empty values
    ' which can be used in an Update or insert operation
    ' -------------------------------------------------------------------------------------------------------------
    Private Function GetColumnValues() As Configuration.AdapterBase.ColumnValues
        Dim oColumns As Configuration.AdapterBase.ColumnValues

        Try
            oColumns = New Configuration.AdapterBase.ColumnValues()
            oColumns.AddValue(Configuration.Providers.Login.LoginColumns.Account, Me.Account, False, True)
            oColumns.AddValue(Configuration.Providers.Login.LoginColumns.Status, Me.Status, False, True)
            oColumns.AddValue(Configuration.Providers.Login.LoginColumns.Description, Me.Description, False, True)

            oColumns.AddValue(Configuration.Providers.Login.LoginColumns.LoginName, Me.UserName, False, True)
            oColumns.AddValue(Configuration.Providers.Login.LoginColumns.LoginPassword, Me.Password, False, True)
            oColumns.AddValue(Configuration.Providers.Login.LoginColumns.AccessRights, Me.Rights, False, True)
        Catch ex As Exception
            oColumns = Nothing
        End Try

        Return (oColumns)
    End Function

    Private Function GetProperties() As Boolean
        Dim bReturn As Boolean = True
        Dim oLogin As Configuration.Providers.Login

        oLogin = ProviderObject

        Try
            Me.Account = oLogin.GetPropertyAsString(Configuration.Providers.Login.LoginColumns.Account, "")
            Me.Description = oLogin.GetPropertyAsString(Configuration.Providers.Login.LoginColumns.Description, "")
            Me.Status = oLogin.GetPropertyAsString(Configuration.Providers.Login.LoginColumns.Status, "")
            Me.UserName = oLogin.GetPropertyAsString(Configuration.Providers.Login.LoginColumns.LoginName, "")
            Me.Password = oLogin.GetPropertyAsString(Configuration.Providers.Login.LoginColumns.LoginPassword, "")
            Me.Rights = oLogin.GetPropertyAsString(Configuration.Providers.Login.LoginColumns.AccessRights, "")
        Catch ex As Exception
            bReturn = False
        End Try


        Return (bReturn)
    End Function


    ' -------------------------------------------------------------------------------------------------------------------------
    ' This will load the encryption key from the registry of the given host.
    ' -------------------------------------------------------------------------------------------------------------------------
    '
    Public Shared Function GetEncryptionKey(shost As String) As String
        Dim sKey As String

        sKey = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\providers\authentication", "Encryption Key", "", shost)

        Return (sKey)
    End Function


    Public Shared Function SetEncryptionKey(sKey As String) As Boolean
        Dim bResult As Boolean = False


        Try
            RegistryAccess.SetRegistryString("SOFTWARE\cylatia\cylatia\providers\authentication", "Encryption Key", sKey, 0 - &H7FFFFFFE)
            bResult = True
        Catch ex As System.Exception
            bResult = False
        End Try

        Return (bResult)
    End Function


    Public Sub UpdateCypher(sKey As String)
        Dim oLogin As Configuration.Providers.Login

        If (CylaTia.Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() <> CylaTia.Administration.Providers.ProviderAdapterBase.Platform.LegacyPlatform) Then
            ProviderInit()

            oLogin = Me.ProviderObject

            oLogin.SetCypher(sKey)
        End If

    End Sub

    ' -------------------------------------------------------------------------------------------------------------------------
    ' Returns the local error code
    ' -------------------------------------------------------------------------------------------------------------------------
    '
    Public Function GetLastErrorCode() As Integer
        GetLastErrorCode = GetLastProviderErrorCode()
    End Function

    Public Function ValidateLogin() As Long
        Dim oLoginInfo As IAUTHENTRYTYPE

        oLoginInfo.UserName = ConvertUserNameToIDN(Me.UserName)
        oLoginInfo.Password = Me.Password
        oLoginInfo.Status = Me.Status
        oLoginInfo.Account = Me.Account
        oLoginInfo.Description = Me.Description
        oLoginInfo.Rights = Me.Rights

        ValidateLogin = LoginValidate(oLoginInfo)
        Me.UserName = oLoginInfo.UserName
        Me.Password = oLoginInfo.Password
        Me.Status = oLoginInfo.Status
        Me.Account = oLoginInfo.Account
        Me.Description = oLoginInfo.Description
        Me.Rights = oLoginInfo.Rights

    End Function


    '    This will convert a username with an international domain name to an ascii domain
    '    This ensures that the RFC822 string for the mailbox name is parsable as per RFC822
    Public Shared Function ConvertUserNameToIDN(UserName As String) As String
        Dim sParts As String()
        Dim oIdn As IdnMapping

        Try
            If (Not (String.IsNullOrEmpty(UserName))) Then
                sParts = UserName.Split(New Char() {"@"c})
                If (sParts.Length = 2) Then
                    If (sParts(1).Contains(".")) Then
                        oIdn = New IdnMapping
                        sParts(1) = oIdn.GetAscii(sParts(1))

                        'Return - "." is not allowed at the end of the domain, so mailbox@example.com. is invalid
                        Return (sParts(0) & "@" & sParts(1))
                    End If
                End If

                Return (UserName)
            Else
                Return (UserName)
            End If
        Catch ex As Exception
            Return (UserName)
        End Try
    End Function

    ' -------------------------------------------------------------------------------------------------------------------------
    ' This will set the current host (IP address of the server) for the legacy provider
    ' -------------------------------------------------------------------------------------------------------------------------
    '
    Public Function SetHost() As Integer

        If (CylaTia.Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() <> CylaTia.Administration.Providers.ProviderAdapterBase.Platform.LegacyPlatform) Then
            Return 1
        End If

        SetHost = SetCurrentHost(Me.Host)
    End Function


    ' -------------------------------------------------------------------------------------------------------------------------
    ' This will clone the current login object
    ' -------------------------------------------------------------------------------------------------------------------------
    '
    Public Function Clone() As Login
        Return (DirectCast(Me.MemberwiseClone(), Login))
    End Function

    Private Shared Function SetMailboxCredentials(ByRef oMailbox As Mailbox, sUserName As String, Optional sAccount As String = "") As Boolean
        Dim sParts As String()

        If (Not String.IsNullOrEmpty(sUserName)) Then
            sParts = sUserName.Split(New [Char]() {"@"c})
            sUserName = sParts(0)

            If (String.IsNullOrEmpty(sAccount)) Then
                If (sParts.Length >= 2) Then
                    sAccount = sParts(1)
                Else

                    'Default postoffice will only match agent provider
                    If (Postoffice.GetDefaultPostofficeStatus() <> Providers.ProviderAdapterBase.Platform.LegacyPlatform) Then
                        sAccount = Postoffice.GetDefaultPostoffice()
                    End If
                End If
            End If
        End If

        If (Not [String].IsNullOrEmpty(sUserName) And Not [String].IsNullOrEmpty(sAccount)) Then
            oMailbox.Postoffice = sAccount
            oMailbox.MailboxName = sUserName
            Return (True)
        End If

        Return (False)
    End Function

    ''' <summary>
    ''' Clears the current login key value which clears the webmail timeout
    ''' </summary>
    ''' <param name="TwoFactorKey">The key value to match</param>
    ''' <param name="sUserName">The username to verify</param>
    ''' <param name="sAccount">The account to verify</param>
    ''' <returns>True if the login key is valid for the nominated user, else return false</returns>
    Public Shared Function ClearLoginKey(TwoFactorKey As String, sUserName As String, Optional sAccount As String = "") As Boolean
        Using oMailbox As New Mailbox()
            If (SetMailboxCredentials(oMailbox, sUserName, sAccount)) Then
                oMailbox.SetMailboxStringValue("TwoFactorKey", "")
                oMailbox.SetMailboxStringValue("TwoFactorKeyExpiry", "")
                Return (True)
            Else
                Return (False)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Sets a mailbox property which indicates whether two factor authentication is enabled
    ''' </summary>
    ''' <param name="TwoFactorModel">The two factor type <see cref="TwoFactorAuthenticationModel"/></param>
    ''' <param name="sUserName">The mailbox name</param>
    ''' <param name="sAccount">The mailbox postoffice</param>
    ''' <returns>True if two factor authentication type was set, else false</returns>
    Public Shared Function SetTwoFactorAuthenticationModel(TwoFactorModel As TwoFactorAuthenticationModel, sUserName As String, Optional sAccount As String = "") As Boolean
        Using oMailbox As New Mailbox()
            If (SetMailboxCredentials(oMailbox, sUserName, sAccount)) Then
                Try
                    oMailbox.SetMailboxStringValue("TwoFactorModel", (CInt(TwoFactorModel)).ToString())
                Catch ex As Exception
                    oMailbox.SetMailboxStringValue("TwoFactorModel", "0")
                End Try
                SetTwoFactorAuthenticationModel = True
            End If
        End Using
    End Function

    ''' <summary>
    ''' A simpler Set function for just the 2F stuffs
    ''' </summary>
    ''' <param name="TwoFactorModel">The two factor type <see cref="TwoFactorAuthenticationModel"/></param>
    ''' <param name="sUserName">The mailbox name</param>
    ''' <param name="sAccount">The mailbox postoffice</param>
    ''' <returns>True if two factor authentication type was set, else false</returns>
    Public Shared Function SetTwoFactorOptions(TwoFactorModel As TwoFactorAuthenticationModel, TwoFactorAddressType As String, TwoFactorAddress As String, sUserName As String, Optional sAccount As String = "") As Object
        Dim BResult As Boolean = False

        Using oMailbox As New Mailbox()
            If (SetMailboxCredentials(oMailbox, sUserName, sAccount)) Then
                Try
                    oMailbox.SetMailboxStringValue("TwoFactorModel", (CInt(TwoFactorModel)).ToString())
                Catch ex As Exception
                    oMailbox.SetMailboxStringValue("TwoFactorModel", "0")
                End Try
                oMailbox.SetMailboxStringValue("TwoFactorAddressType", TwoFactorAddressType.ToString())
                oMailbox.SetMailboxStringValue("TwoFactorAddress", TwoFactorAddress.ToString())
                BResult = True
            End If
        End Using

        Return (BResult)
    End Function

    ''' <summary>
    ''' Gets the two factor authentication type as configured for the nominated mailbox
    ''' </summary>
    ''' <param name="sMailboxName">The mailbox address</param>
    ''' <param name="sAccount">The postoffice</param>
    ''' <returns>TOTP or SMS</returns>
    Public Shared Function GetTwoFactorAuthenticationType(sMailboxName As String, Optional sAccount As String = "") As String
        Dim sType As String = String.Empty

        Using oMailbox As New Mailbox()
            oMailbox.MailboxName = sMailboxName
            oMailbox.Postoffice = sAccount
            sType = oMailbox.GetMailboxStringValue("TwoFactorAddressType", "", True)
        End Using

        Return (sType)
    End Function

    ''' <summary>
    ''' Returns true if two factor authentication is enabled for webmail (MEWC)
    ''' </summary>
    ''' <param name="Postoffice">The postoffice</param>
    Public Shared Function TwoFactorIsEnabled(Optional Postoffice As String = "", Optional sHost As String = "") As Boolean
        Dim sReg As String

        TwoFactorIsEnabled = (RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Providers\Authentication",
                                                        "Two Factor Status", 0, "") = 1)

        If (TwoFactorIsEnabled And Not (String.IsNullOrEmpty(Postoffice))) Then
            sReg = CylaTia.Administration.Postoffice.GetPostofficeStringValue(Postoffice,
                                                       "Two Factor Status", "0", sHost)
            TwoFactorIsEnabled = (sReg = "1")
        End If

        Return (TwoFactorIsEnabled)
    End Function

    ''' <summary>
    ''' GetTwoFactorAuthenticationModel
    ''' </summary>
    ''' <param name="sUserName">The mailbox name</param>
    ''' <param name="sAccount">The mailbox postoffice</param>
    ''' <returns>A value from the <see cref="TwoFactorAuthenticationModel"/> enumeration</returns>
    Public Shared Function GetTwoFactorAuthenticationModel(sUserName As String, Optional sAccount As String = "") As TwoFactorAuthenticationModel
        Using oMailbox As New Mailbox()
            Dim TwoFactorModelSelectString As String
            Dim TwoFactorAddressType As String

            GetTwoFactorAuthenticationModel = TwoFactorAuthenticationModel.None

            If (SetMailboxCredentials(oMailbox, sUserName, sAccount)) Then
                TwoFactorModelSelectString = oMailbox.GetMailboxStringValue("TwoFactorModel", "", True)
                If (Not String.IsNullOrEmpty(TwoFactorModelSelectString) AndAlso TwoFactorModelSelectString <> "0") Then
                    TwoFactorAddressType = GetTwoFactorAuthenticationType(oMailbox.MailboxName, oMailbox.Postoffice)

                    If Not String.IsNullOrEmpty(TwoFactorAddressType) Then
                        Dim TwoFactorTypes As String = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Authentication", "TwoFactorAddressTypes", "TOTP SMTP", "")
                        If Not TwoFactorTypes.Contains(TwoFactorAddressType) Then
                            Return (TwoFactorAuthenticationModel.None)
                        End If
                    End If

                End If

                Select Case TwoFactorModelSelectString
                    Case "1"
                        Return (TwoFactorAuthenticationModel.EveryTime)
                    Case "3"
                        Return (TwoFactorAuthenticationModel.IPAddress)
                    Case "2"
                        Return (TwoFactorAuthenticationModel.Country)
                End Select
            End If

        End Using
    End Function

    ''' <summary>
    ''' Gets the login expiry threshold value, for two factor authentication
    ''' </summary>
    ''' <returns>Number of seconds used to expire a dispatched login key</returns>
    Public Shared Function GetTwoFactorExpiryThreshold() As Integer
        Return CInt(RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Providers\Authentication", "Two Factor Expiry Threshold", 300, ""))
    End Function

    ''' <summary>
    ''' Returns a list of two factor authentication models
    ''' </summary>
    ''' <param name="sLanguageId">The language ID used for translations, 0 for english and
    ''' 1 for international
    ''' </param>
    Public Shared Function ListTwoFactorAuthenticationModels(Optional sLanguageId As String = "") As List(Of KeyValuePair(Of Integer, String))
        Dim oResult As New List(Of KeyValuePair(Of Integer, String))
        oResult.Add(New KeyValuePair(Of Integer, String)(TwoFactorAuthenticationModel.None, "Never Prompt"))
        oResult.Add(New KeyValuePair(Of Integer, String)(TwoFactorAuthenticationModel.EveryTime, "Prompt Always"))
        oResult.Add(New KeyValuePair(Of Integer, String)(TwoFactorAuthenticationModel.IPAddress, "Prompt For New IP Address"))
        oResult.Add(New KeyValuePair(Of Integer, String)(TwoFactorAuthenticationModel.Country, "Prompt For New Country"))

        Return (oResult)
    End Function

    ''' <summary>
    ''' Gets a TOTP secret code from the nominated mailbox, and if the bGenerate flag is specified
    ''' then the secret code is generated (if it's not already present)
    ''' </summary>
    ''' <param name="sMailboxName">The mailbox name</param>
    ''' <param name="sAccount">The mailbox postoffice</param>
    ''' <param name="bGenerate">Flag which indicates if we should generate the key or not if it
    ''' doesn't exist. True to generate if not present, else false for no generation
    ''' when no key is present.
    ''' </param>
    ''' <returns>The key when present, else an empty string</returns>
    Public Shared Function GetTOTPCode(sMailboxName As String, Optional sAccount As String = "", Optional bGenerate As Boolean = False) As String
        Dim sCode As String = ""

        Using oMailbox As New Mailbox()
            With oMailbox
                .MailboxName = sMailboxName
                .Postoffice = sAccount
                sCode = .GetMailboxStringValue("TwoFactorOTPSecretKey", "", True)
                If (bGenerate AndAlso String.IsNullOrEmpty(sCode)) Then
                    sCode = TOTPClient.GenerateSecretKey()
                    .SetMailboxStringValue("TwoFactorOTPSecretKey", sCode)
                End If
            End With
        End Using

        Return (sCode)
    End Function

    ''' <summary>
    ''' Returns true if a two factor login key is configured for the nominated mailbox
    ''' </summary>
    ''' <param name="sUserName">The mailbox name</param>
    ''' <param name="sAccount">The mailbox postoffice</param>
    ''' <returns>True if key is configured, else false</returns>
    Public Shared Function LoginKeyIsConfigured(sUserName As String, Optional sAccount As String = "") As Boolean
        Dim sType As String = ""

        LoginKeyIsConfigured = True

        Try
            sType = GetTwoFactorAuthenticationType(sUserName, sAccount).ToUpper()
        Catch ex As Exception

            sType = ""
        End Try

        'If the type is google authenticator, then check for a secret code,otherwise just return true;
        If (Not String.IsNullOrEmpty(sType)) Then
            If (sType = "TOTP") Then
                Using oMailbox As New Mailbox()
                    Dim OTPKey As String
                    If (SetMailboxCredentials(oMailbox, sUserName, sAccount)) Then
                        OTPKey = oMailbox.GetMailboxStringValue("TwoFactorOTPSecretKey", "", True)
                        If (Not String.IsNullOrEmpty(OTPKey)) Then
                            Return (True)
                        Else
                            Return (False)
                        End If
                    End If

                    Return (False)
                End Using
            Else
                Return (True)
            End If
        End If
    End Function

    ''' <summary>
    ''' Validates a supplied TwoFactorKey against a mailbox's current key value
    ''' </summary>
    ''' <param name="TwoFactorKey">The key value to match</param>
    ''' <param name="sUserName">The username to verify</param>
    ''' <param name="sAccount">The account to verify</param>
    ''' <returns>True if the login key is valid for the nominated user, else return false</returns>
    Public Shared Function ValidateLoginKey(TwoFactorKey As String, sUserName As String, Optional sAccount As String = "") As TwoFactorValidationResult
        If Not (String.IsNullOrEmpty(TwoFactorKey)) Then
            Dim sType As String = ""

            Try
                sType = GetTwoFactorAuthenticationType(sUserName, sAccount).ToUpper()
            Catch ex As Exception

                sType = ""
            End Try

            Using oMailbox As New Mailbox()
                Dim sKey As String
                Dim sExpiry As String
                Dim nExpiryThreshold As Integer
                Dim nExpiry As Integer
                Dim nCurrentTime As Integer

                If (SetMailboxCredentials(oMailbox, sUserName, sAccount)) Then
                    If sType = "TOTP" Then
                        Dim sSecret As String
                        'Then use Google Authenticator's code validation infrastructure
                        sSecret = oMailbox.GetMailboxStringValue("TwoFactorOTPSecretKey", "", True)
                        If Not String.IsNullOrEmpty(sSecret) Then
                            If TOTPClient.ValidateOneTimePassword(sSecret, TwoFactorKey, Now) Then
                                Return (TwoFactorValidationResult.Success)
                            Else
                                Return (TwoFactorValidationResult.Failure)
                            End If
                        Else

                            'Reset to force providing the QR Code and TOTP secret for configuration
                            Return (TwoFactorValidationResult.Reset)
                        End If
                    Else
                        sKey = oMailbox.GetMailboxStringValue("TwoFactorKey", "", True)
                        If (sKey = TwoFactorKey) Then

                            'There is a match, but if the expiry has expired (from a timeout)
                            'then we need to validate the expiry
                            sExpiry = oMailbox.GetMailboxStringValue("TwoFactorKeyExpiry", "", True)
                            nExpiryThreshold = GetTwoFactorExpiryThreshold()
                            Try
                                If Not (String.IsNullOrEmpty(sExpiry)) Then

                                    'We have an expiry time. so we need to check that it hasn't expired
                                    nCurrentTime = CInt(System.DateTime.UtcNow.Subtract(New System.DateTime(1970, 1, 1, 0, 0, 0)).TotalSeconds)
                                    nExpiry = CInt(sExpiry)

                                    'Compare the difference between now and the expiry threshold
                                    If (nCurrentTime - nExpiry) > nExpiryThreshold Then

                                        'Expired
                                        Return (TwoFactorValidationResult.Expired)
                                    End If
                                End If

                                Return (TwoFactorValidationResult.Success)
                            Catch ex As Exception
                                Return (TwoFactorValidationResult.Expired)
                            End Try

                        End If
                    End If

                End If

                Return (TwoFactorValidationResult.Failure)
            End Using
        End If
        Return (TwoFactorValidationResult.Failure)
    End Function

    Private Shared Function DispatchLoginKey(sUserName As String, sAccount As String, sTargetAddress As String, sKey As String, Optional sExpiry As String = "", Optional TargetAddressType As String = "SMS") As Boolean
        Dim sFrom As String = Mailbox.GetDefaultAddress(sAccount, sUserName)
        Dim sSubject As String = "Verification Code: " + sKey
        Dim sTargetType As String = ""
        Dim sMsgID As String
        Dim sConnInboundMessage As String
        Dim sConnInboundMessageStage As String

        If (TargetAddressType = "SMS") Then
            sTargetType = "[SMS:" & sTargetAddress & "]"
        Else
            sTargetType = "[SMTP:" & sTargetAddress & "]"
        End If

        'Create the message ID
        sMsgID = System.Guid.NewGuid.ToString().ToUpper()
        sMsgID = Replace(sMsgID, "-", "")

        'We don't need to add @POSTOFFICE because that gets done when the trigger is executed
        Dim sMsg = modLibrary.GenerateSystemMessageBody(sTargetAddress, sFrom, sSubject, "The verification code to log into webmail is: " & sKey, sMsgID)
        Dim sCommand = modLibrary.GenerateCommandMessage(sTargetType, sFrom, sMsgID, sAccount, sSubject)

        'Write it to a file
        sConnInboundMessage = modTrackMessage.GetConnectorQueueDirectory("SF", "Inbound") & "\" & sMsgID & ".MAI"
        sConnInboundMessageStage = modTrackMessage.GetConnectorQueueDirectory("SF", "Inbound") & "\Messages\" & sMsgID & ".MAI"

        'Write the files
        Try
            File.WriteAllText(sConnInboundMessageStage, sMsg)
            File.WriteAllText(sConnInboundMessage, sCommand)

        Catch ex As Exception
            File.Delete(sConnInboundMessageStage)
            File.Delete(sConnInboundMessage)
        End Try
    End Function

    ''' <summary>
    ''' Returns True if a two factor exception is found for a user, given the two factor model
    ''' and the exception being one of A country code or an IP Address.
    ''' </summary>
    ''' <param name="oModel">The two factor model used in the chech</param>
    ''' <param name="sExceptionQuery">The exception value (country or IP address)</param>
    ''' <param name="sUserName">The mailbox id</param>
    ''' <param name="sAccount">The postoffice</param>
    ''' <returns>True if the exception is found, else return false</returns>
    Public Shared Function TwoFactor_Exception_Exists(oModel As Login.TwoFactorAuthenticationModel, sExceptionQuery As String, sUserName As String, Optional sAccount As String = "") As Boolean
        If Not (String.IsNullOrEmpty(sExceptionQuery)) Then
            Using oMailbox As New Mailbox()
                Dim bResult As Boolean = False
                sExceptionQuery = sExceptionQuery.ToLower()

                If (SetMailboxCredentials(oMailbox, sUserName, sAccount)) Then
                    Select Case oModel
                        Case TwoFactorAuthenticationModel.Country
                            Dim sExceptions As String() = oMailbox.GetMailboxStringValue("TwoFactor_CountryException", "", True).Split("|"c)
                            Return (Not String.IsNullOrEmpty(Array.Find(sExceptions, Function(s) s.ToLower().Contains(sExceptionQuery))))
                        Case TwoFactorAuthenticationModel.IPAddress
                            Dim sExceptions As String() = oMailbox.GetMailboxStringValue("TwoFactor_IPException", "", True).Split("|"c)
                            Return (Not String.IsNullOrEmpty(Array.Find(sExceptions, Function(s) s.ToLower().Contains(sExceptionQuery))))
                    End Select

                End If

                Return (False)
            End Using
        Else
            Return (False)
        End If
    End Function

    ''' <summary>
    ''' Adds a country or ip address allow value for a given mailbox. The country or ip address
    ''' must be one of 2 character country code, or a dotted IP address
    ''' </summary>
    ''' <param name="oModel">The two factor model to modify</param>
    ''' <param name="sException">The allow value</param>
    ''' <param name="sUserName">mailbox id</param>
    ''' <param name="sAccount">the postoffice id</param>
    ''' <returns>True if the exception could be added, else return false</returns>
    Public Shared Function TwoFactor_Exception_Allow(oModel As Login.TwoFactorAuthenticationModel, sException As String, sUserName As String, Optional sAccount As String = "") As Boolean
        Dim bReturn As Boolean = True
        Dim sExceptions As String()

        If Not (String.IsNullOrEmpty(sException)) Then
            Using oMailbox As New Mailbox()
                sException = sException.ToLower()

                If (SetMailboxCredentials(oMailbox, sUserName, sAccount)) Then
                    Select Case oModel
                        Case TwoFactorAuthenticationModel.Country
                            sExceptions = oMailbox.GetMailboxStringValue("TwoFactor_CountryException", "", True).Split("|"c)
                            sExceptions = AddToArray(sExceptions, sException)
                            oMailbox.SetMailboxStringValue("TwoFactor_CountryException", SerialzeArray(sExceptions, ","))
                        Case TwoFactorAuthenticationModel.IPAddress
                            sExceptions = oMailbox.GetMailboxStringValue("TwoFactor_IPException", "", True).Split("|"c)
                            sExceptions = AddToArray(sExceptions, sException)
                            oMailbox.SetMailboxStringValue("TwoFactor_IPException", SerialzeArray(sExceptions, ","))
                    End Select
                Else
                    bReturn = False
                End If

            End Using
        Else
            bReturn = False
        End If

        Return (bReturn)
    End Function

    ''' <summary>
    ''' Evaluates whether or not the mailbox user should be prompted to enter a 2F key
    ''' </summary>
    ''' <returns>True if the user should be prompted for the key, else return false</returns>
    Public Shared Function RequireTwoFactorKey(sMailbox As String, sAccount As String, sKey As String, sCountryCode As String, sIPAddress As String, Optional ByRef oLoginResult As LoginResult = Nothing, Optional sURLBaseFormat As String = Nothing) As Boolean
        Dim bResult As Boolean = False
        Dim bConfigureKey As Boolean = False

        If (TwoFactorIsEnabled(sAccount)) Then
            Dim oTwoFactorModel As Login.TwoFactorAuthenticationModel = GetTwoFactorAuthenticationModel(sMailbox, sAccount)

            If (oTwoFactorModel = Login.TwoFactorAuthenticationModel.None) Then
                bResult = False
            ElseIf (oTwoFactorModel = Login.TwoFactorAuthenticationModel.Country AndAlso TwoFactor_Exception_Exists(oTwoFactorModel, sCountryCode, sMailbox, sAccount)) Then
                bResult = False
            ElseIf (oTwoFactorModel = Login.TwoFactorAuthenticationModel.IPAddress AndAlso TwoFactor_Exception_Exists(oTwoFactorModel, sIPAddress, sMailbox, sAccount)) Then
                bResult = False
            ElseIf (Not String.IsNullOrEmpty(sKey)) Then

                'Now we can validate the key of 2f has been disabled in the configuration
                Dim nKeyCheckResult As Login.TwoFactorValidationResult = Login.TwoFactorValidationResult.Failure

                nKeyCheckResult = ValidateLoginKey(sKey, sMailbox, sAccount)
                If (nKeyCheckResult = Login.TwoFactorValidationResult.Success) Then
                    If (oTwoFactorModel = Login.TwoFactorAuthenticationModel.Country) Then
                        TwoFactor_Exception_Allow(oTwoFactorModel, sCountryCode, sMailbox, sAccount)
                    ElseIf (oTwoFactorModel = Login.TwoFactorAuthenticationModel.IPAddress) Then
                        TwoFactor_Exception_Allow(oTwoFactorModel, sIPAddress, sMailbox, sAccount)
                    End If
                    bResult = False
                Else
                    If Not (oLoginResult Is Nothing) Then
                        oLoginResult.FailureCode = LoginResultCodes.InvalidVerificationCode
                    End If

                    bResult = True
                End If
            Else

                'Here we check if a key is configured for this model. If so there is a value we can be prompted for.
                bConfigureKey = Not LoginKeyIsConfigured(sMailbox, sAccount)
                If (bConfigureKey) Then
                    If Not (oLoginResult Is Nothing) Then
                        Dim sMbxName As String = sMailbox
                        oLoginResult.FailureCode = LoginResultCodes.ConfigureVerificationCode
                        If Not (String.IsNullOrEmpty(sAccount)) Then
                            sMbxName &= "@"
                            sMbxName &= sAccount
                        End If

                        oLoginResult.TOTPCode = GetTOTPCode(sMailbox, sAccount, True)
                        oLoginResult.QRCodeURL = TOTPClient.GetQRCodeUTL(sMbxName, oLoginResult.TOTPCode, sURLBaseFormat, Nothing)
                    End If
                Else
                    If Not (oLoginResult Is Nothing) Then
                        oLoginResult.FailureCode = LoginResultCodes.VerificationCodeRequired
                    End If
                End If

                bResult = True
            End If
        End If

        If (Not oLoginResult Is Nothing) Then
            oLoginResult.bPromptForKey = bResult
            oLoginResult.bKeyRequiresReset = bConfigureKey
            oLoginResult.SystemDescription = oLoginResult.FailureCode.ToString()
        End If

        Return (bResult)
    End Function

    ''' <summary>
    ''' Clears all two factor authentication exception values for a given user
    ''' </summary>
    ''' <param name="sUserName">The mailbox name</param>
    ''' <param name="sAccount">The postoffice</param>
    Public Shared Function TwoFactor_Clear(sUserName As String, Optional sAccount As String = "", Optional ByVal bResetSecrets As Boolean = False) As Boolean
        Using oMailbox As New Mailbox()
            Dim Result As Boolean = False

            If (SetMailboxCredentials(oMailbox, sUserName, sAccount)) Then
                oMailbox.SetMailboxStringValue("TwoFactor_CountryException", "")
                oMailbox.SetMailboxStringValue("TwoFactor_IPException", "")
                If (bResetSecrets) Then
                    oMailbox.SetMailboxStringValue("TwoFactorOTPSecretKey", "")
                End If

                Result = False
            Else
                Result = True
            End If
        End Using

        Return (True)
    End Function

    ''' <summary>
    ''' Revoke a country or ip address allow value for a given mailbox. The country or ip address
    ''' must be one of 2 character country code, or a dotted IP address
    ''' </summary>
    ''' <param name="oModel">The two factor model to modify</param>
    ''' <param name="sException">The allow value</param>
    ''' <param name="sUserName">mailbox id</param>
    ''' <param name="sAccount">the postoffice id</param>
    Public Shared Function TwoFactor_Exception_Revoke(oModel As Login.TwoFactorAuthenticationModel, sException As String, sUserName As String, Optional sAccount As String = "") As Boolean
        Dim sExceptions As String()

        Using oMailbox As New Mailbox()
            sException = sException.ToLower()

            If (SetMailboxCredentials(oMailbox, sUserName, sAccount)) Then
                Select Case oModel
                    Case TwoFactorAuthenticationModel.Country
                        sExceptions = oMailbox.GetMailboxStringValue("TwoFactor_CountryException", "", True).Split("|"c)
                        sExceptions = RemoveFromArray(sExceptions, sException)
                        oMailbox.SetMailboxStringValue("TwoFactor_CountryException", SerialzeArray(sExceptions, ","))
                    Case TwoFactorAuthenticationModel.IPAddress
                        sExceptions = oMailbox.GetMailboxStringValue("TwoFactor_IPException", "", True).Split("|"c)
                        sExceptions = RemoveFromArray(sExceptions, sException)
                        oMailbox.SetMailboxStringValue("TwoFactor_IPException", SerialzeArray(sExceptions, ","))
                End Select

            End If

        End Using
    End Function

    ''' <summary>
    ''' List all the two factor authentication types configured on this system
    ''' </summary>
    ''' <param name="bListAll">True to return all possible values, false to return the
    ''' configured values (and none if there aren't any)</param>
    ''' <param name="sLanguageId">The language ID to format the types</param>
    ''' <returns>A list of KVP's, where key is type and Value is the type's description</returns>
    Public Shared Function ListTwoFactorProviders(Optional bListAll As Boolean = False, Optional sLanguageId As String = "") As List(Of KeyValuePair(Of String, String))
        Dim oResult As New List(Of KeyValuePair(Of String, String))
        Dim bSmsIsAvailable As Boolean = True
        Dim oTypes As List(Of String)

        'Get the allowable types from configuration
        Dim sTypes As String = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Authentication", "TwoFactorAddressTypes", "TOTP SMTP", "")
        If (sTypes.Contains(",")) Then
            oTypes = New List(Of String)(sTypes.Split(","))
        Else
            oTypes = New List(Of String)(sTypes.Split(" "))
        End If

        If Services.SMSConnectorIsConfigured() AndAlso (bListAll Or oTypes.Contains("SMS")) Then
            oResult.Add(New KeyValuePair(Of String, String)("SMS", "SMS Address"))
        End If

        If (bListAll Or oTypes.Contains("TOTP")) Then
            oResult.Add(New KeyValuePair(Of String, String)("TOTP", "Google Authenticator (or other TOTP Client)"))
        End If

        If (bListAll Or oTypes.Contains("SMTP")) Then
            oResult.Add(New KeyValuePair(Of String, String)("SMTP", "SMTP Address"))
        End If

        Return (oResult)
    End Function

    ''' <summary>
    ''' Generates a login key value for two factor authentication for a given mailbox, and
    ''' if the bDispatch flag is true, then dispatch the value to the mailbox using the nominated
    ''' address type (SMTP or SMS).
    ''' If the login  key value can not be set, then an empty string is returned
    ''' </summary>
    ''' <param name="sUserName">The user to generate and dispatch the key</param>
    ''' <param name="sAccount">The domain for the user</param>
    ''' <param name="bDispatch">True to dispatch using the configured address type and address</param>
    ''' <returns>The login key (a 4 digit number)</returns>
    ''' <remarks>Login Key expiry time can be determined from the
    ''' Two Factor Expiry Time registry key value. This is specified in seconds</remarks>
    Public Shared Function GenerateLoginKey(sUserName As String, Optional sAccount As String = "", Optional bDispatch As Boolean = True) As String
        Using oMailbox As New Mailbox()
            If (SetMailboxCredentials(oMailbox, sUserName, sAccount)) Then
                ' Generate a random 4 digit number and lookup mailbox
                Dim nRange As Long = 9999 - 1000
                Dim nNumberSeconds As Integer
                Dim nKey As Integer

                Using oRng As New System.Security.Cryptography.RNGCryptoServiceProvider()
                    Dim bRandom(3) As Byte
                    oRng.GetBytes(bRandom)
                    nKey = CInt(BitConverter.ToUInt32(bRandom, 0) Mod nRange) + 1000
                End Using

                nNumberSeconds = CInt(System.DateTime.UtcNow.Subtract(New System.DateTime(1970, 1, 1, 0, 0, 0)).TotalSeconds)

                'We will also add an expiration time. For now, its set in a global
                'has registry key and defaults to 5 minutes.
                oMailbox.SetMailboxStringValue("TwoFactorKey", nKey.ToString())
                oMailbox.SetMailboxStringValue("TwoFactorKeyExpiry", nNumberSeconds)

                If (bDispatch) Then
                    Dim sAddress = oMailbox.GetMailboxStringValue("TwoFactorAddress", "", True)
                    Dim sAddressType As String

                    If (Not (String.IsNullOrEmpty(sAddress))) Then
                        sAddressType = oMailbox.GetMailboxStringValue("TwoFactorAddressType", "", True)
                        If (sAddressType = "SMS" Or (sAddressType = "SMTP")) Then
                            DispatchLoginKey(sUserName, sAccount, sAddress, nKey.ToString(), nNumberSeconds.ToString(), sAddressType)
                        End If

                        Return (nKey.ToString())
                    Else
                        Return ("")
                    End If
                Else
                    Return (nKey.ToString())
                End If
            Else 'SetMailboxCredentials
                Return ("")
            End If
        End Using
    End Function

    Public Function GetLogin() As Integer

        If (CylaTia.Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() <> CylaTia.Administration.Providers.ProviderAdapterBase.Platform.LegacyPlatform) Then
            ProviderInit()

            If (ProviderObject.GetFirst(GetMatchingRules())) Then
                GetProperties()
                GetLogin = 1
            Else
                GetLogin = 0
            End If

            ProviderObject.QueryConnectionClose()
            Exit Function
        End If

        Dim loginInfo As IAUTHENTRYTYPE

        loginInfo.UserName = ConvertUserNameToIDN(Me.UserName)
        loginInfo.Password = Me.Password
        loginInfo.Status = Me.Status
        loginInfo.Account = Me.Account
        loginInfo.Description = Me.Description
        loginInfo.Rights = Me.Rights

        GetLogin = LoginGet(loginInfo)
        Me.UserName = loginInfo.UserName
        Me.Password = loginInfo.Password
        Me.Status = loginInfo.Status
        Me.Account = loginInfo.Account
        Me.Description = loginInfo.Description
        Me.Rights = loginInfo.Rights
        Me.LastSuccessfulLogin = loginInfo.LastSuccessfulLogin

    End Function
    Public Function FindFirstLogin() As Integer
        If (CylaTia.Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() <> CylaTia.Administration.Providers.ProviderAdapterBase.Platform.LegacyPlatform) Then
            ProviderInit()

            If (ProviderObject.FindFirst(GetMatchingRules())) Then
                GetProperties()
                Return (1)
            Else
                Return (0)
            End If

        End If

        Dim loginInfo As IAUTHENTRYTYPE

        loginInfo.UserName = Me.UserName
        loginInfo.Password = Me.Password
        loginInfo.Status = Me.Status
        loginInfo.Account = Me.Account
        loginInfo.Description = Me.Description
        loginInfo.Rights = Me.Rights

        FindFirstLogin = LoginFindFirst(loginInfo)
        Me.UserName = loginInfo.UserName
        Me.Password = loginInfo.Password
        Me.Status = loginInfo.Status
        Me.Account = loginInfo.Account
        Me.Description = loginInfo.Description
        Me.Rights = loginInfo.Rights
        Me.LastSuccessfulLogin = loginInfo.LastSuccessfulLogin
    End Function
    Public Function FindNextLogin() As Integer
        If (CylaTia.Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() <> CylaTia.Administration.Providers.ProviderAdapterBase.Platform.LegacyPlatform) Then
            ProviderInit()

            If (ProviderObject.FindNext()) Then
                GetProperties()
                Return (1)
            Else
                Return (0)
            End If

        End If

        Dim loginInfo As IAUTHENTRYTYPE

        loginInfo.UserName = Me.UserName
        loginInfo.Password = Me.Password
        loginInfo.Status = Me.Status
        loginInfo.Account = Me.Account
        loginInfo.Description = Me.Description
        loginInfo.Rights = Me.Rights

        FindNextLogin = LoginFindNext(loginInfo)
        Me.UserName = loginInfo.UserName
        Me.Password = loginInfo.Password
        Me.Status = loginInfo.Status
        Me.Account = loginInfo.Account
        Me.Description = loginInfo.Description
        Me.Rights = loginInfo.Rights
        Me.LastSuccessfulLogin = loginInfo.LastSuccessfulLogin
    End Function
    Public Function AddLogin() As Integer

        If (CylaTia.Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() <> CylaTia.Administration.Providers.ProviderAdapterBase.Platform.LegacyPlatform) Then
            Dim oCfg As Configuration.Providers.Login

            ProviderInit()
            oCfg = ProviderObject

            If (oCfg.Add(Me.UserName, Me.Password, Me.Account, Me.Rights, Me.Status)) Then
                Return (1)
            Else
                Return (0)
            End If

        End If 'Legacy Provider


        Dim loginInfo As IAUTHENTRYTYPE

        loginInfo.UserName = Me.UserName
        loginInfo.Password = Me.Password
        loginInfo.Status = Me.Status
        loginInfo.Account = Me.Account
        loginInfo.Description = Me.Description
        loginInfo.Rights = Me.Rights

        AddLogin = LoginAdd(loginInfo)
        Me.UserName = loginInfo.UserName
        Me.Password = loginInfo.Password
        Me.Status = loginInfo.Status
        Me.Account = loginInfo.Account
        Me.Description = loginInfo.Description
        Me.Rights = loginInfo.Rights
    End Function
    Public Function RemoveLogin() As Integer

        If (CylaTia.Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() <> CylaTia.Administration.Providers.ProviderAdapterBase.Platform.LegacyPlatform) Then
            ProviderInit()

            If (ProviderObject.Delete(Me.GetMatchingRules(), False, True)) Then
                Return (1)
            Else
                Return (0)
            End If

        End If 'Legacy Provider


        Dim loginInfo As IAUTHENTRYTYPE

        loginInfo.UserName = Me.UserName
        loginInfo.Password = Me.Password
        loginInfo.Status = Me.Status
        loginInfo.Account = Me.Account
        loginInfo.Description = Me.Description
        loginInfo.Rights = Me.Rights

        RemoveLogin = LoginRemove(loginInfo)
    End Function

    Public Function EditLogin(NewUserName As String, NewStatus As Long, NewPassword As String, NewAccount As String, NewDescription As String, NewLoginAttempts As Long, NewLastAttempt As Long, NewLastSuccessfulLogin As Long, NewRights As String) As Integer

        If (CylaTia.Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() <> CylaTia.Administration.Providers.ProviderAdapterBase.Platform.LegacyPlatform) Then
            Dim oColumns As Configuration.AdapterBase.ColumnValues

            ProviderInit()
            oColumns = New Configuration.AdapterBase.ColumnValues()

            If (Not String.IsNullOrEmpty(NewAccount)) Then
                oColumns.AddValue(Configuration.Providers.Login.LoginColumns.Account, NewAccount, False, True)
            End If

            If (Not String.IsNullOrEmpty(NewUserName)) Then
                oColumns.AddValue(Configuration.Providers.Login.LoginColumns.LoginName, NewUserName, False, True)
            End If

            If (Not String.IsNullOrEmpty(NewPassword)) Then
                oColumns.AddValue(Configuration.Providers.Login.LoginColumns.LoginPassword, NewPassword, False, True)
            End If

            If (NewStatus <> -1) Then
                oColumns.AddValue(Configuration.Providers.Login.LoginColumns.Status, NewStatus, False, True)
            End If

            If (Not String.IsNullOrEmpty(NewDescription)) Then
                oColumns.AddValue(Configuration.Providers.Login.LoginColumns.Description, NewDescription, False, True)
            End If

            If (Not String.IsNullOrEmpty(NewRights)) Then
                oColumns.AddValue(Configuration.Providers.Login.LoginColumns.AccessRights, NewRights, False, True)
            End If

            If (ProviderObject.Edit(Me.GetMatchingRules(), oColumns, True)) Then
                EditLogin = 1
            Else
                EditLogin = 0
            End If

            ProviderObject.QueryConnectionClose()

        Else  'Legacy Provider

            Dim loginInfo As IAUTHENTRYTYPE
            Dim NewLoginInfo As IAUTHENTRYTYPE

            loginInfo.UserName = Me.UserName
            loginInfo.Password = Me.Password
            loginInfo.Status = Me.Status
            loginInfo.Account = Me.Account
            loginInfo.Description = Me.Description
            loginInfo.Rights = Me.Rights

            NewLoginInfo.UserName = NewUserName
            NewLoginInfo.Password = NewPassword
            NewLoginInfo.Status = NewStatus
            NewLoginInfo.Account = NewAccount
            NewLoginInfo.Description = NewDescription
            NewLoginInfo.Rights = NewRights

            EditLogin = LoginEdit(loginInfo, NewLoginInfo)
        End If

        If (EditLogin = 1) Then
            Me.UserName = NewUserName
            Me.Password = NewPassword
            Me.Status = NewStatus
            Me.Account = NewAccount
            Me.Description = NewDescription
            Me.Rights = NewRights
        End If

    End Function

    Public Function Exists(sUsername As String) As Boolean
        Dim lpLogin As IAUTHENTRYTYPE

        If (CylaTia.Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() <> CylaTia.Administration.Providers.ProviderAdapterBase.Platform.LegacyPlatform) Then
            Dim oRules As New Configuration.AdapterBase.ColumnMatchingRules()
            oRules.AddRule(Configuration.Providers.Login.LoginColumns.LoginName, Configuration.Providers.Login.GetQualifiedUserName(sUsername), False, True, False)
            ProviderInit()
            Exists = ProviderObject.GetFirst(oRules)
            ProviderObject.QueryConnectionClose()
            Exit Function
        End If

        lpLogin.UserName = CString(sUsername)
        lpLogin.Password = CString("")
        lpLogin.Status = -1
        lpLogin.Account = CString("")
        lpLogin.Description = CString("")
        lpLogin.Rights = CString("")

        Exists = (LoginGet(lpLogin) = 1)
    End Function

    Private Sub AddDataTableColumns(ByRef oTable As System.Data.DataTable)
        oTable.Columns.Add("Username", GetType(System.String))
        oTable.Columns.Add("Status", GetType(System.Int64))
        oTable.Columns.Add("Rights", GetType(System.String))
        oTable.Columns.Add("Description", GetType(System.String))
    End Sub

    Public Function GetFilteredListDataView(Postoffice As String,
                                            Filter As String,
                                            Optional sFieldList As String = "DisplayName") As System.Data.DataView
        Dim bAddValue As Boolean
        Dim bUseFields As Boolean = Not String.IsNullOrEmpty(sFieldList)
        Dim sTable As New System.Data.DataTable("Logins")
        Dim sView As System.Data.DataView
        Dim nRow As System.Data.DataRow
        Dim FirstName As String = ""

        Me.Account = Postoffice
        Me.LastAttempt = -1
        Me.LastSuccessfulLogin = -1
        Me.LoginAttempts = -1
        Me.Password = ""
        Me.Rights = ""
        Me.Host = ""
        Me.Status = -1
        Me.UserName = ""
        Me.Description = ""

        AddDataTableColumns(sTable)

        Using oSysOption As New SystemOption()
            oSysOption.Scope = SystemOption.SystemOptionRegistryScope.Login
            oSysOption.ValueName = "DisplayName"

            If (Me.FindFirstLogin() = 1) Then
                Do
                    bAddValue = False
                    FirstName = ""

                    If (bUseFields) Then
                        Try
                            oSysOption.Query = (Postoffice & "/" & Split(Me.UserName, "@")(0))

                            If (oSysOption.GetOption() = 1) Then
                                FirstName = oSysOption.Value()
                            End If

                        Catch ex As Exception
                            FirstName = ""
                        End Try
                    End If

                    If (Len(Filter) > 0) Then

                        If (InStr(1, Me.UserName, Filter, CompareMethod.Text) > 0) Then
                            bAddValue = True
                        End If

                        If (bAddValue Or InStr(1, Me.Description, Filter, CompareMethod.Text) > 0) Then
                            bAddValue = True
                        End If

                        If (bUseFields) Then
                            If (bAddValue Or InStr(1, FirstName, Filter, CompareMethod.Text) > 0) Then
                                bAddValue = True
                            End If
                        End If

                    Else
                        bAddValue = True
                    End If

                    If (bAddValue) Then
                        nRow = sTable.NewRow()
                        nRow("Username") = Me.UserName
                        nRow("Status") = Me.Status
                        nRow("Rights") = Me.Rights
                        nRow("Description") = FirstName
                        sTable.Rows.Add(nRow)
                    End If

                    Me.Account = Postoffice
                    Me.LastAttempt = -1
                    Me.LastSuccessfulLogin = -1
                    Me.LoginAttempts = -1
                    Me.Password = ""
                    Me.Rights = ""
                    Me.Status = -1
                    Me.UserName = ""
                    Me.Description = ""
                Loop While (Me.FindNextLogin() = 1)
            End If

            Me.FindClose()
        End Using

        sView = New System.Data.DataView(sTable)

        Return (sView)
    End Function

    Public Property UserName() As String
        Get
            UserName = UserNameVal
        End Get
        Set(Value As String)
            UserNameVal = Value
        End Set
    End Property

    Public Property Status() As Long
        Get
            Status = StatusVal
        End Get
        Set(Value As Long)
            StatusVal = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Password = PasswordVal
        End Get
        Set(Value As String)
            PasswordVal = Value
        End Set
    End Property

    Public Property Account() As String
        Get
            Account = AccountVal
        End Get
        Set(Value As String)
            AccountVal = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Description = DescriptionVal
        End Get
        Set(Value As String)
            DescriptionVal = Value
        End Set
    End Property

    Public Property LoginAttempts() As Long
        Get
            LoginAttempts = LoginAttemptsVal
        End Get
        Set(Value As Long)
            LoginAttemptsVal = Value
        End Set
    End Property

    Public Property LastAttempt() As Long
        Get
            LastAttempt = LastAttemptVal
        End Get
        Set(Value As Long)
            LastAttemptVal = Value
        End Set
    End Property

    Public Property LastSuccessfulLogin() As Long
        Get
            LastSuccessfulLogin = LastSuccessfulLoginVal
        End Get
        Set(Value As Long)
            LastSuccessfulLoginVal = Value
        End Set
    End Property

    Public Property Rights() As String
        Get
            Rights = RightsVal
        End Get
        Set(Value As String)
            RightsVal = Value
        End Set
    End Property

    Public Property Host() As String
        Get
            Host = HostVal
        End Get
        Set(Value As String)
            HostVal = Value
        End Set
    End Property

    ' This utility function allows you to strip the domain component of the login id
    Public Shared Function GetMailboxID(LoginID As String) As String
        Dim nAmP As Integer

        nAmP = InStr(1, LoginID, "@")
        If (nAmP > 1) Then
            GetMailboxID = Mid(LoginID, 1, nAmP - 1)
        Else
            GetMailboxID = LoginID
        End If

    End Function


    ' -------------------------------------------------------------------------------------------------------------------------
    '  Determines whether a user password is stored as UTF8
    '  This is detected by converting the UTF8 to ASCII7 and checking if the original and converted forms of the password are
    '  the same. If so, its not UTF8, else is UTF8
    ' -------------------------------------------------------------------------------------------------------------------------
    Public Shared Function IsValidPassword(sInputPassword As String, Optional sSourceEncoding As String = "UTF8") As Boolean
        Dim bResult As Boolean = False

        Try
            Dim sourceEncoding As Encoding = Encoding.UTF8
            Dim destinationEncoding As Encoding = Encoding.ASCII

            If (String.Compare(sSourceEncoding, "UTF8", True) <> 0) AndAlso (String.Compare(sSourceEncoding, "UTF-8", True) <> 0) Then
                sourceEncoding = Encoding.GetEncoding(sSourceEncoding)
            End If

            Dim sourceString As Byte() = sourceEncoding.GetBytes(sInputPassword)
            Dim newString As Byte() = Encoding.Convert(sourceEncoding, destinationEncoding, sourceString)
            Dim destString As New String(sourceEncoding.GetChars(newString))

            bResult = sInputPassword = destString
            Return bResult ' There were no chars that were converted
        Catch ex As Exception
            bResult = True
        End Try

        Return (bResult)
    End Function

End Class
End Namespace
