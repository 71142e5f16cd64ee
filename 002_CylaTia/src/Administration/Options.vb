Imports CylaTia.Administration.Providers
Imports CylaTia.Administration.Settings
Imports CylaTia.Configuration.Exceptions

Namespace Administration
    ''' <summary>
	''' Summary of Options.
	''' </summary>
    Public Class Options

        ''' <summary>
        ''' Option scopes below the global one: a plan is a postoffice.
        ''' </summary>
        Public Enum Scope
            PLAN = Configuration.Schemas.OptionsScope.Postoffice
            MAILBOX = Configuration.Schemas.OptionsScope.Mailbox
        End Enum
        ''' <summary>
        ''' Only WebMail, WebAdmin and Mobile keep their options in an "\Options" subkey, matched
        ''' without regard to case. Every other name maps straight to its service key. Example:
        ''' "WebMail" gives "SOFTWARE\cylatia\cylatia\Services\WebMail\Options".
        ''' </summary>
        Private Shared Function GetRegistrySettingsContainer(Optional ByVal ApplicationName As String = "WebMail") As String
            'Registry container for storing system options
            Dim szContainer As String = "SOFTWARE\cylatia\cylatia\Services\" & ApplicationName

            Dim szAppName As String = ApplicationName.ToLower
            If szAppName = "webmail" Or szAppName = "webadmin" Or szAppName = "mobile" Then
                szContainer = szContainer & "\Options"
            End If
            GetRegistrySettingsContainer = szContainer

        End Function

        ''' <summary>
        ''' Reads only the global HKLM value, and a missing value gives 0. Account and User do not
        ''' affect the result.
        ''' </summary>
        Public Shared Function GetSystemOptionStatus(ByVal OptionName As String, ByVal Account As String, ByVal User As String, Optional ByVal ApplicationName As String = "WebMail") As Integer
            Dim lValue As Integer

            lValue = modRegistry.GetRegistryLong(GetRegistrySettingsContainer(ApplicationName), OptionName, 0, modRegistry.HKEY_LOCAL_MACHINE)

            'No value found, default to disabled
            GetSystemOptionStatus = lValue
        End Function

        ''' <summary>
        ''' Gets the value of a mailbox scoped option, or the supplied default if the mailbox has no value for it.
        ''' </summary>
        ''' <param name="sOption">The option.</param>
        ''' <param name="oSO">An existing system option object. If this is not passed, a new system option object is created.</param>
        ''' <returns></returns>
        Public Shared Function GetMailboxOption(ByRef oSO As SystemOption, ByVal Postoffice As String, ByVal Mailbox As String, ByVal sOption As String, Optional ByVal sValue As String = "", Optional ByVal SearchAllPossibilities As Boolean = False) As String
            ' A caller-supplied SystemOption is reused: its Value, Scope, ValueName and Query are
            ' overwritten, and the caller still owns and disposes it.
            If oSO IsNot Nothing Then
                ' Value is preset to the default before the lookup, so if GetOption leaves Value
                ' unchanged the default comes back either way.
                oSO.Value = sValue
                oSO.Scope = Scope.MAILBOX  'Mailbox scope
                oSO.ValueName = sOption
                ' The mailbox query takes the form "Postoffice/Mailbox".
                oSO.Query = Postoffice & "/" & Mailbox

                oSO.GetOption()

                'We will use the specified value, or if a user hasnt specified this, the postoffice default
                If Not String.IsNullOrEmpty(oSO.Value) Then
                    Return oSO.Value
                Else
                    Return sValue
                End If
            Else
                ' The temporary object is disposed once the recursive call returns. This overload
                ' never reads SearchAllPossibilities.
                Using oNewSO As New SystemOption
                    Return GetMailboxOption(oNewSO, Postoffice, Mailbox, sOption, sValue, SearchAllPossibilities)
                End Using
            End If

        End Function


        ''' <summary>
        ''' Gets the value of a mailbox option.
        ''' </summary>
        ''' <param name="sOption">The option.</param>
        ''' <param name="SearchAllPossibilities">
        ''' If set, the value is resolved through the global, plan and mailbox settings, using sValue as the global default.
        ''' </param>
        Public Shared Function GetMailboxOption(ByVal Postoffice As String, ByVal Mailbox As String, ByVal sOption As String, Optional ByVal sValue As String = "", Optional ByVal SearchAllPossibilities As Boolean = False) As String

            ' sValue serves as the global default here and must parse as a Long. Empty or
            ' non-numeric text becomes 0, so "1" gives 1 and "abc" gives 0.
            If SearchAllPossibilities Then
                'If we can't match on anything, we default to plan or global
                Dim lResult As Long = 0
                If Not String.IsNullOrEmpty(sValue) Then
                    If Not Long.TryParse(sValue, lResult) Then
                        lResult = 0
                    End If
                End If
                ' Always resolves against the WebMail container with no plan default. The Integer
                ' result comes back as text, such as "0" or "1".
                Return GetOptionValue(sOption, Postoffice, Mailbox, lResult, "WebMail", -1, Nothing)

            Else
                Using oSO As New SystemOption
                    Return GetMailboxOption(oSO, Postoffice, Mailbox, sOption, sValue, SearchAllPossibilities)
                End Using
            End If

        End Function

        Public Shared Function GetRegistryOption(ByVal sOption As String, Optional ByVal ldefault As Long = 0, Optional ByVal sApplicationName As String = "WebMail") As Long
            Return RegistryAccess.GetRegistryLong(GetRegistrySettingsContainer(sApplicationName), sOption, ldefault, "")
        End Function

        Public Shared Function EntLicensed() As Boolean
            Return Licensing.IsFeatureLicensed(Licensing.Feature.Enterprise)
        End Function

        ''' <summary>
        ''' Without the enterprise license this returns "0" whatever is stored, so registry or
        ''' advanced config edits cannot switch on an enterprise feature.
        ''' </summary>
        Public Shared Function GetLicensedMailboxOption(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sOption As String, Optional ByVal sValue As String = "", Optional ByVal SearchAllPossibilities As Boolean = False) As String
            Using oMailbox As New Mailbox
                oMailbox.Postoffice = sPostoffice
                oMailbox.MailboxName = sMailbox
                'If the user doesn't have an Enterprise DB license, force all enterprise functions to disabled.
                'This may seem counter intuitive but it is so that just in case they try to hack the registry /
                'advanced config to enable something they haven't paid for it will not work without the correct license.
                If EntLicensed() Then
                    Return GetMailboxOption(oMailbox.Postoffice, oMailbox.MailboxName, sOption, sValue, SearchAllPossibilities)
                Else
                    Return "0"
                End If
            End Using
        End Function

        ''' <summary>
        ''' As with the mailbox variant, an unlicensed server always gets 0 here.
        ''' </summary>
        Public Shared Function GetLicensedRegistryOption(ByVal sOption As String) As Long
            GetLicensedRegistryOption = 0
            'If the user doesn't have an Enterprise DB license, force all enterprise functions to disabled.
            'This may seem counter intuitive but it is so that just in case they try to hack the registry /
            'advanced config to enable something they haven't paid for it will not work without the correct license.
            If EntLicensed() Then
                GetLicensedRegistryOption = GetRegistryOption(sOption, 0, "WebMail")
            Else
                GetLicensedRegistryOption = 0
            End If
        End Function

        ''' <summary>
        ''' Gets the option value according to global, plan, or mailbox settings.
        ''' 
        ''' If lPostofficeDefault is not left as default value (-1), it is used when no plan value has been defined.
        ''' 
        ''' </summary>
        ''' <param name="OptionName"></param>
        ''' <param name="Account"></param>
        ''' <param name="User"></param>
        ''' <param name="lGlobalDefault"></param>
        ''' <param name="ApplicationName"></param>
        ''' <param name="lPostofficeDefault">If not -1, the value used when no plan value has been defined.</param>
        ''' <returns>1 if enabled, 0 if disabled, or the global value if the option is not controlled by plan.</returns>
        Public Shared Function GetOptionValue(ByVal OptionName As String, ByVal Account As String, ByVal User As String,
                                              Optional ByVal lGlobalDefault As Long = 0,
                                              Optional ByVal ApplicationName As String = "WebMail",
                                              Optional ByVal lPostofficeDefault As Long = -1,
                                              Optional oSO As SystemOption = Nothing) As Integer
            ' A failing lookup does not throw. Execution resumes at the next statement, so a
            ' failed assignment leaves the variable at its previous value.
            On Error Resume Next

            Dim sValue As String
            Dim lGlobalValue As Integer
            Dim sContainer As String


            Dim szAppName As String


            sContainer = GetRegistrySettingsContainer(ApplicationName)

            sValue = ""

            'See for a global option value
            If OptionName = "Status" Then
                ' "Status" is stored under the bare application name. Other options use the
                ' application name, a hyphen and the option name with spaces as hyphens, so
                ' "WebMail" and "Spam Filter" give "WebMail-Spam-Filter".
                szAppName = ApplicationName
            Else
                szAppName = ApplicationName & "-" & Replace(OptionName, " ", "-")
            End If
            ' A global value of 0 or 1 is returned as is. Only 2 hands control to the plan.
            ' lGlobalDefault applies when the value is missing.
            lGlobalValue = modRegistry.GetRegistryLong(sContainer, OptionName, lGlobalDefault, modRegistry.HKEY_LOCAL_MACHINE)

            If lGlobalValue = 2 Then
                Dim ScopeMode As String = "1"

                ' This lookup is by account alone, at plan level. Scope "2" below queries
                ' "Account/User".
                sValue = SystemOption.GetSystemOption(ScopeMode, Account, szAppName, "", "", oSO)

                ' -1 means no plan default was supplied. The Long becomes text, so passing 2 makes
                ' an unset plan defer to the mailbox.
                If lPostofficeDefault <> -1 And sValue = "" Then
                    sValue = lPostofficeDefault
                End If

                ' A plan value of "1" enables the option for every mailbox without a mailbox
                ' lookup.
                If sValue = "1" Then
                    'Enabled in all plans
                    Return 1
                End If

                If sValue = "2" Then
                    'Use the mailbox value
                    ScopeMode = "2"

                    ' Under plan "2" anything but "0", including an empty mailbox value, counts as
                    ' enabled.
                    sValue = SystemOption.GetSystemOption(ScopeMode, Account & "/" & User, szAppName, "", "", oSO)

                    'Return a value based on whether its == 0 or not. Do this because some code still searches for a value of "1"
                    If sValue = "0" Then
                        Return 0
                    End If
                    'The mailbox option is not disabled, so its automatically enabled
                    Return 1
                End If

                ' With no plan value, only an explicit mailbox "1" enables the option.
                If sValue = "" Then
                    'Search for the new value type
                    ScopeMode = "2"

                    sValue = SystemOption.GetSystemOption(ScopeMode, Account & "/" & User, szAppName, "", "", oSO)

                    If sValue = "1" Then
                        Return 1
                    End If
                End If
                ' Any other plan value, such as "0", disables it.
                Return 0
            Else
                'The option is either globally 1 or 0
                Return lGlobalValue
            End If
        End Function

        ''' <summary>
        ''' Falls back from mailbox to plan to the global registry value, and an empty string at any
        ''' level counts as unset. Unlike GetOptionValue, the global value does not gate the lookup.
        ''' Returns "" when nothing is found.
        ''' </summary>
        Public Shared Function GetStringOptionValue(ByVal OptionName As String, ByVal Account As String, ByVal User As String, Optional ByVal ApplicationName As String = "WebMail") As String

            Dim sValue As String
            Dim ScopeMode As String
            Dim sValueName As String, sQuery As String
            Dim sContainer As String

            ScopeMode = Scope.MAILBOX
            'See if a mailbox option exists
            sValueName = ApplicationName & "-" & Replace(OptionName, " ", "-")

            sQuery = Account & "/" & User

            sValue = SystemOption.GetSystemOption(ScopeMode, sQuery, sValueName, "", "", Nothing)

            'Not found. Fallback to plan
            If sValue = "" Then
                'on not found check the plan
                ScopeMode = Scope.PLAN
                'See if a plan option exists
                sValueName = ApplicationName & "-" & Replace(OptionName, " ", "-")

                'Plan search is only on account not user
                sValue = SystemOption.GetSystemOption(ScopeMode, Account, sValueName, "", "", Nothing)

                ' Not found. Fallback to global
                If sValue = "" Then
                    ' The registry lookup uses the bare OptionName, not the application-prefixed
                    ' name.
                    sContainer = GetRegistrySettingsContainer(ApplicationName)
                    sValue = RegistryAccess.GetRegistryString(sContainer, OptionName, "", "")
                End If
            End If

            Return sValue

        End Function

        '************************************************************************************
        '* Function:  GetOptionString
        '*
        '* Purpose :  Gets a string option value from the application's registry container
        '*
        '* Inputs  :  OptionName - The name of the value to get
        '*            ApplicationName - The application the option belongs to (optional)
        '*
        '* Outputs :
        '************************************************************************************
        Public Shared Function GetOptionString(ByVal OptionName As String, ByVal Account As String, ByVal User As String, Optional ByVal ApplicationName As String = "WebMail") As String
            ' If the read throws, the Return is skipped and the function yields Nothing. Account
            ' and User are not used.
            On Error Resume Next
            Dim sContainer As String
            sContainer = GetRegistrySettingsContainer(ApplicationName)

            Return RegistryAccess.GetRegistryString(sContainer, OptionName, "", "")

        End Function

        '************************************************************************************
        '* Function:  Get
        '*
        '* Purpose :  Retrieves a value from the control options. This is legacy COM support
        '*            in order to keep COM clients working correctly.
        '*
        '* Inputs  :  sHost - Optional host address or ip address
        '*            lScope - The scope the value should be retrieved from
        '*            sQuery - A query descriptor that must be matched
        '*            ValueName - The identifier to retrieve (ie: a specific value)
        '*            sValue - the value to return.
        '*
        '* Outputs :  Success or failure
        '************************************************************************************
        Public Shared Function GetOption(ByRef sHost As String, ByRef lScope As Integer, ByRef sQuery As String, ByRef sValueName As String, ByRef sValue As String) As Integer

            Dim lResult As Integer

            ' Of the ByRef arguments only sValue is written. It is cleared and 0 returned when
            ' GetOption reports 0, otherwise it gets the value and 1 is returned.
            GetOption = 0

            Using oConfigurationManager As New SystemOption
                With oConfigurationManager
                    .Host = sHost
                    ' Host is assigned before SetHost so the call sees the requested host.
                    .SetHost()
                    .Scope = lScope
                    .Query = sQuery
                    .ValueName = sValueName
                    lResult = .GetOption()
                    If lResult = 0 Then
                        sValue = ""
                        GetOption = 0
                    Else
                        sValue = .Value
                        GetOption = 1
                    End If

                End With
            End Using

        End Function

        '************************************************************************************
        '* Function:  Set
        '*
        '* Purpose :  Sets an option based on the input parameters. This is used for COM
        '*            support and legacy clients may still use this.
        '*
        '* Inputs  :  sHost - Optional host address or ip address
        '*            lScope - The scope the value should be retrieved from
        '*            sQuery - A query descriptor that must be matched
        '*            ValueName - The identifier to retrieve (ie: a specific value)
        '*            sValue - the value to return.
        '*
        '* Outputs :  Success or failure
        '************************************************************************************
        Public Shared Function SetOption(ByRef sHost As String, ByRef lScope As Integer, ByRef sQuery As String, ByRef sValueName As String, ByRef sValue As String) As Integer

            Using oConfigurationManager As New SystemOption
                With oConfigurationManager
                    .Host = sHost
                    .SetHost()
                    .Scope = lScope
                    .Query = sQuery
                    .ValueName = sValueName
                    .Value = sValue
                    SetOption = .SetOption()
                End With
            End Using
        End Function
    End Class
End Namespace
