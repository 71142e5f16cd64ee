' Holds setup's provider name and migration flags, writes database connection settings into the
' registry and reads them back. The Get functions read the current provider name and its
' credentials from the Address Map root alone. SetProvider and SetProviderCredentials write the
' same name and credentials under each subsystem's provider root, so the Address Map copy stands
' for all of them. The credential values written come from the global variables gUID, gPWD,
' gDatabase, gDriver, gServer and gIntegratedSecurity, read at call time.
Option Explicit On 

Public Module modProvider


    ' Database provider used by setup

    Public CurrentProvider As String

    ' Options which determine which modules are migrated by the install program

    Public gMigratePostoffices As Integer
    Public gMigrateGroups As Integer
    Public gMigrateGroupMembers As Integer
    Public gMigrateMailBoxes As Integer
    Public gMigrateLogins As Integer
    Public gMigrateAddressMaps As Integer
    Public gMigrateDirectory As Integer
    Public gLSMigrateLists As Integer
    Public gLSMigrateListMembers As Integer
    Public gPOPMigrateAccess As Integer
    Public gSMTPMigrateDomains As Integer
    Public gSMTPMigrateBlacklists As Integer
    Public gSMTPMigrateAccess As Integer
    Public gMigratePOPRetreiver As Integer
    Public gMigrateOptions As Integer

    ''' <summary>
    ''' Turns every migration flag on (1), so all modules are migrated unless a caller clears
    ''' individual flags afterwards.
    ''' </summary>
    Public Sub SetDefaultOptions()

        gMigratePostoffices = 1
        gMigrateGroups = 1
        gMigrateGroupMembers = 1
        gMigrateMailBoxes = 1
        gMigrateLogins = 1
        gMigrateAddressMaps = 1
        gMigrateDirectory = 1
        gLSMigrateLists = 1
        gLSMigrateListMembers = 1
        gPOPMigrateAccess = 1
        gSMTPMigrateDomains = 1
        gSMTPMigrateBlacklists = 1
        gSMTPMigrateAccess = 1
        gMigratePOPRetreiver = 1
        gMigrateOptions = 1

    End Sub

    Public Function GetCurrentProvider() As String
        Dim sProvider As String
        ' Returns whatever GetRegistryString yields for this one value; no fallback to the other
        ' provider roots is tried.
        sProvider = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Address Map", "Current Provider", 0)
        GetCurrentProvider = sProvider
    End Function


    ' Obtains current provider credentials
    '--------------------------------------------------------------

    Public Function GetCurrentTrustedConnection(ByVal ProviderName As String) As Integer
        ' SetProviderCredential stores Trusted Connection as a DWORD, hence the numeric read; CInt
        ' narrows the result to Integer.
        GetCurrentTrustedConnection = CInt(GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Providers\Address Map\" & ProviderName, "Trusted Connection", 0))
    End Function

    Public Function GetCurrentUserName(ByVal ProviderName As String) As String
        ' Registry value names are case-insensitive, so this reads the value that
        ' SetProviderCredential writes under the name Username.
        GetCurrentUserName = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Address Map\" & ProviderName, "UserName", 0)
    End Function

    Public Function GetCurrentPassword(ByVal ProviderName As String) As String
        ' Returned exactly as SetProviderCredential stored it from gPWD, as a REG_SZ string.
        GetCurrentPassword = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Address Map\" & ProviderName, "Password", 0)
    End Function

    Public Function GetCurrentDatabase(ByVal ProviderName As String) As String
        GetCurrentDatabase = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Address Map\" & ProviderName, "Database", 0)
    End Function

    Public Function GetCurrentHost(ByVal ProviderName As String) As String
        GetCurrentHost = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Address Map\" & ProviderName, "Host", 0)
    End Function

    Public Function GetCurrentDriver(ByVal ProviderName As String) As String
        GetCurrentDriver = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Address Map\" & ProviderName, "Driver", 0)
    End Function

    ' Sets provider credentials
    '--------------------------------------------------------------


    Public Sub SetProviderCredential(ByVal RegistryRoot As String, ByVal ProviderName As String)

        Dim RegistryKey As String
        ' Each provider gets its own subkey below the given root, holding DSN, user, password,
        ' database, driver, host and trusted connection values.
        RegistryKey = RegistryRoot & "\" & ProviderName

        ' For example, ProviderName "Prov" gives the DSN "CylaTia-Prov".
        SetRegistryString(RegistryKey, "DSN", "CylaTia-" & ProviderName, REG_SZ)
        SetRegistryString(RegistryKey, "Username", gUID, REG_SZ)
        SetRegistryString(RegistryKey, "Password", gPWD, REG_SZ)
        SetRegistryString(RegistryKey, "Database", gDatabase, REG_SZ)
        SetRegistryString(RegistryKey, "Driver", gDriver, REG_SZ)
        SetRegistryString(RegistryKey, "Host", gServer, REG_SZ)
        ' Type 4 is REG_DWORD, so this flag is stored as a number while the other values use
        ' REG_SZ.
        SetRegistryString(RegistryKey, "Trusted Connection", CStr(gIntegratedSecurity), 4)

    End Sub

    Public Sub SetProviderCredentials(ByRef ProviderName As String)

        ' Set credentials
        Call SetProviderCredential("SOFTWARE\CylaTia\CylaTia\Providers\Address Map", ProviderName)
        Call SetProviderCredential("SOFTWARE\CylaTia\CylaTia\Providers\Authentication", ProviderName)
        Call SetProviderCredential("SOFTWARE\CylaTia\CylaTia\Connectors\LS\Providers\Configuration", ProviderName)
        Call SetProviderCredential("SOFTWARE\CylaTia\CylaTia\Connectors\SF\Providers\Configuration", ProviderName)
        Call SetProviderCredential("SOFTWARE\CylaTia\CylaTia\Services\POP\Providers\Configuration", ProviderName)
        Call SetProviderCredential("SOFTWARE\CylaTia\CylaTia\Connectors\SMTP\Providers\Configuration", ProviderName)
        Call SetProviderCredential("SOFTWARE\CylaTia\CylaTia\Connectors\POP\Providers\Configuration", ProviderName)
        Call SetProviderCredential("SOFTWARE\CylaTia\CylaTia\Providers\System", ProviderName)
        Call SetProviderCredential("SOFTWARE\CylaTia\CylaTia\Providers\Directory", ProviderName)

    End Sub


    Public Sub SetProvider(ByRef CurrentProvider As String)
        ' Type 1 is REG_SZ. The parameter hides the module-level CurrentProvider field, so that
        ' field is not updated here; only the registry changes.
        SetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Address Map", "Current Provider", CurrentProvider, 1)
        SetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Authentication", "Current Provider", CurrentProvider, 1)
        SetRegistryString("SOFTWARE\CylaTia\CylaTia\Connectors\LS\Providers\Configuration", "Current Provider", CurrentProvider, 1)
        SetRegistryString("SOFTWARE\CylaTia\CylaTia\Connectors\SF\Providers\Configuration", "Current Provider", CurrentProvider, 1)
        SetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\POP\Providers\Configuration", "Current Provider", CurrentProvider, 1)
        SetRegistryString("SOFTWARE\CylaTia\CylaTia\Connectors\SMTP\Providers\Configuration", "Current Provider", CurrentProvider, 1)
        SetRegistryString("SOFTWARE\CylaTia\CylaTia\Connectors\POP\Providers\Configuration", "Current Provider", CurrentProvider, 1)
        SetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\System", "Current Provider", CurrentProvider, 1)
        SetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Directory", "Current Provider", CurrentProvider, 1)
        SetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\System", "Current Provider", CurrentProvider, 1)
    End Sub

End Module
