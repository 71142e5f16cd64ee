' Reads and writes the mail server's settings in the registry, mostly through RegistryAccess, and
' turns the stored values into directory paths, counts, edition names, version strings and access
' settings. Many getters read one value under a fixed key, fall back to a default when it is
' absent, and either return it or append sub-folders to it. The processor count, delivery trigger
' and product version are cached in module fields after their first read, so the registry is not
' read again on later calls. Space-separated extension lists are read, changed and written back as
' a single string. Other helpers check the OS version, whether the web application folders exist,
' and the text of e-mail addresses.
Imports System.IO

Namespace Administration
Public Module modConfig

#Region "Structures"

    Private Structure SYSTEM_INFO
        Dim dwOemID As Integer
        Dim dwPageSize As Integer
        Dim lpMinimumApplicationAddress As Integer
        Dim lpMaximumApplicationAddress As Integer
        Dim dwActiveProcessorMask As Integer
        Dim dwNumberOrfProcessors As Integer
        Dim dwProcessorType As Integer
        Dim dwAllocationGranularity As Integer
        Dim dwReserved As Integer
    End Structure

#End Region

#Region "Win32"
    Private Declare Ansi Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Int32) As Int32

    Private Declare Ansi Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, _
                                  ByVal nShowCmd As Integer) As Int32

#End Region


#Region "Live kernel notification"
    ''' <summary>
    ''' Declared as Ansi, so the three strings are marshalled as single-byte strings. The Int32
    ''' result is passed straight back to the caller.
    ''' </summary>
    Public Declare Ansi Function NotifyRemote Lib "MEAINFY.DLL" (ByVal ComputerName As String, ByVal ServiceName As String, ByVal Notification As String) As Int32

#End Region


    ''' <summary>
    ''' Cache Registry variables to ensure we minimize excessive hits to the registry
    ''' </summary>
    ''' <remarks></remarks>
    Private _RegistryCPUCount As Integer = -1 '(unknown)
    ''' <summary>
    ''' Holds -1 until GetDeliveryTrigger runs for the first time. After that it keeps the first
    ''' value read, whatever host later callers pass.
    ''' </summary>
    Private _DeliveryTrigger As Integer = -1 '(unknown)
    ''' <summary>
    ''' For an Integer, Nothing is 0, so 0 is the "not yet read" marker. A stored product version of
    ''' 0 is therefore read from the registry again on every call.
    ''' </summary>
    Private _ProductVersion As Integer = Nothing

    ''' <summary>
    ''' Reads and cachces the number of processors to use from the registry configuration
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRegistryCPUCount() As Integer
        ' The value is cached in _RegistryCPUCount, which starts at -1, so the registry is read
        ' only on the first call. The exception handler stores the OS count but does not write it
        ' back; because the field is no longer -1, later calls return that count without trying
        ' the registry again.
        Try
            ''Try to get the CPU count from the registry,
            ''Registry contains a user defined CPU count.
            If _RegistryCPUCount = -1 Then ''Read the registry if not set
                ' The -1 default lets a missing value be treated like a stored value of 0 or less.
                _RegistryCPUCount = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\System", "Processors", -1, "")
                ''Invalid value - always set value
                If _RegistryCPUCount <= 0 Then ''If no valid CPU count in the registry
                    ''Set a CPU count from the operating system
                    _RegistryCPUCount = Environment.ProcessorCount
                    ' Writes the OS count back so that later runs and other readers find a valid
                    ' value. Example: on an 8-core machine where the value is missing or 0, both
                    ' the registry and the cache become 8.
                    RegistryAccess.SetRegistryLong("SOFTWARE\CylaTia\CylaTia\System", "Processors", _RegistryCPUCount, &H80000002)
                End If
            End If
        Catch ex As Exception
            'default
            _RegistryCPUCount = Environment.ProcessorCount
        End Try

        Return _RegistryCPUCount
    End Function


    ''' <summary>
    ''' With the default argument the user-configured, cached count is returned. Passing False skips
    ''' the registry and returns the OS count on every call.
    ''' </summary>
    Public Function GetProcessorCount(Optional ByVal bUseRegistry As Boolean = True) As Integer
        If bUseRegistry Then
            Return GetRegistryCPUCount()
        Else
            'Read from the OS
            Return Environment.ProcessorCount
        End If
    End Function

    Public Function GetGUID() As String

        ' Format "N" gives 32 hex digits with no hyphens or braces.
        Return System.Guid.NewGuid.ToString("N")

    End Function

    Public Function GetMailRoot() As String

        ' Resume Next covers only the override read. If it fails, sTemp stays empty and the code
        ' goes on to the derived path.
        On Error Resume Next
        Dim sTemp As String

        'Pick up the mailroot if the user has overridden data & working directory
        sTemp = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Mail Root", "", "")
        ' A non-empty "Mail Root" value takes priority over the path built from the data
        ' directory.
        If (Len(sTemp) > 0) Then
            GetMailRoot = sTemp
            Exit Function
        End If

        'Else, use the default derived path 

        On Error GoTo L0
        ' If "Data Directory" is empty, the result is just "\POSTOFFICES". An error in this read
        ' jumps to L0, which returns an empty string.
        GetMailRoot = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Data Directory", "", "") & "\POSTOFFICES"
        Exit Function
L0:
        Err.Clear()
        On Error Resume Next
        GetMailRoot = ("")

    End Function

    Public Function WebAdminIsInstalled() As Boolean
        Dim bInstalled As Boolean

        Try

            ' Detects the install only by the presence of web.config under the application
            ' directory. Any exception, such as a bad path, counts as not installed.
            bInstalled = File.Exists(GetApplicationDirectory() & "\NetWebAdmin\web.config")
        Catch ex As Exception
            bInstalled = False
        End Try

        WebAdminIsInstalled = bInstalled

    End Function

    Public Function WebMailIsInstalled() As Boolean
        Dim bInstalled As Boolean

        Try

            bInstalled = File.Exists(GetApplicationDirectory() & "\NetWebMail\web.config")
        Catch ex As Exception
            bInstalled = False
        End Try

        WebMailIsInstalled = bInstalled
    End Function


    Public Function ProtocolSiteIsInstalled() As Boolean
        Dim bInstalled As Boolean

        Try

            bInstalled = File.Exists(GetApplicationDirectory() & "\NetProtocol\web.config")
        Catch ex As Exception
            bInstalled = False
        End Try

        ProtocolSiteIsInstalled = bInstalled
    End Function

    Public Function GetBadMailDirectory(Optional ByVal shost As String = "") As String

        On Error Resume Next

        ' The value is read for the given host. Any error is swallowed and the result stays unset.
        GetBadMailDirectory = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia", "Bad Mail Directory", "", shost)

    End Function

    Public Function GetQuarantineDirectory(Optional ByVal shost As String = "") As String

        On Error Resume Next

        GetQuarantineDirectory = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Quarantine Directory", "", shost)

    End Function


    Public Function GetDataDirectory() As String

        On Error GoTo L0
        ' An empty string is returned if the value is missing or the read raises an error.
        GetDataDirectory = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Data Directory", "", "")

        Exit Function
L0:
        Err.Clear()
        On Error Resume Next
        GetDataDirectory = ("")

    End Function


    Public Function GetMailConfigDirectory(Optional ByVal _Host As String = "") As String

        On Error GoTo L0
        Return RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Configuration Directory", "", _Host)
L0:
        Err.Clear()
        Return ("")

    End Function

    Public Function GetConnectorRootDirectory() As String

        On Error GoTo L0
        ' Reads the same value as GetQueueDirectory, but here a read error yields an empty string
        ' instead of being raised.
        GetConnectorRootDirectory = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Connectors", "Connector Root Directory", "", "")

        Exit Function
L0:
        Err.Clear()
        Return ("")

    End Function


    ''' <summary>
    ''' Checks each folder level of a path, adding a trailing backslash so that the last part is
    ''' also handled as a level. The lookup starts at character 4 so the root separator of a drive
    ''' path such as "C:\" is skipped.
    ''' </summary>
    Public Function GetLongFilename(ByVal sShortName As String) As String

        Dim iLastSlash As Short
        Dim sLongFilename As String
        Dim sCurrentDir As String

        sLongFilename = ""
        sShortName = sShortName & "\"
        iLastSlash = InStr(4, sShortName, "\")

        Do Until iLastSlash = 0

            sCurrentDir = sShortName.Substring(0, iLastSlash - 1)

            ' Any missing folder level makes the whole result an empty string.
            If Not IO.Directory.Exists(sCurrentDir) Then
                GetLongFilename = ""
                Exit Function
            End If

            sLongFilename = sLongFilename & "\" & sCurrentDir

            iLastSlash = InStr(iLastSlash + 1, sShortName, "\")

        Loop

        GetLongFilename = Left(sShortName, 2) & sLongFilename

    End Function

    Public Function GetWindowsDir() As String

        Dim sDir As String
        sDir = ""
        ' Returns the SystemRoot environment variable directly, so an unset variable gives
        ' Nothing.
        Return System.Environment.GetEnvironmentVariable("SystemRoot")
    End Function


    Public Function GetWindowsSystemDirectory() As String
        Return System.Environment.GetFolderPath(Environment.SpecialFolder.System)

    End Function

    Friend Function GetMinFrameworkVersion()
        Dim strFrameworkVersion As String = ""
        Const frameworkVersionKey As String = _
            "SOFTWARE\CylaTia\CylaTia"
        Const frameworkVersionAttribute As String = _
            "Framework Min Version"
        ' The registry value wins if it is non-empty. Otherwise the literal "v1.1.4322" is
        ' returned. The function has no As clause, so it returns Object.
        strFrameworkVersion = RegistryAccess.GetRegistryString(frameworkVersionKey, frameworkVersionAttribute, "", "")
        If strFrameworkVersion = "" Then
            Return "v1.1.4322"
        End If
        Return strFrameworkVersion
    End Function


    ''' <summary>
    ''' The decision uses only the platform and the major/minor version numbers. Platforms not
    ''' listed, and major-5 minor versions other than 0 to 2, leave the default False. Every major
    ''' version above 6 falls into Case Else and returns False.
    ''' </summary>
    Friend Function SupportsMultipleIISSites()
        Dim bSupportsMultipleIISSites As Boolean = False

        Dim OS As OperatingSystem = Environment.OSVersion

        With OS
            Select Case .Platform
                Case PlatformID.Win32S
                    bSupportsMultipleIISSites = False
                Case PlatformID.Win32Windows
                    bSupportsMultipleIISSites = False
                Case PlatformID.Win32NT
                    Select Case Environment.OSVersion.Version.Major
                        Case 3
                            bSupportsMultipleIISSites = False
                        Case 4
                            bSupportsMultipleIISSites = False
                        Case 5
                            Select Case Environment.OSVersion.Version.Minor
                                Case 0
                                    bSupportsMultipleIISSites = True 'Win2K
                                Case 1
                                    bSupportsMultipleIISSites = False 'WinXP
                                Case 2
                                    bSupportsMultipleIISSites = True 'Win2k3
                            End Select

                        Case 6
                            bSupportsMultipleIISSites = True '2008

                        Case Else
                            bSupportsMultipleIISSites = False

                    End Select
                Case PlatformID.WinCE
                    bSupportsMultipleIISSites = False
            End Select
        End With

        Return bSupportsMultipleIISSites

    End Function


    Public Function GetProductName(Optional ByVal sHost As String = "") As String
        Dim sProductName As String

        ' A stored "Product Name" always takes priority over the edition derived from the product
        ' code.
        sProductName = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Registration", "Product Name", "", sHost)

        'If no product name, use product code to create one
        If String.IsNullOrEmpty(sProductName) Then
            ' The "/" is floating-point division, and CLng rounds to the nearest integer with
            ' halves going to even. Examples: code 320 gives 3.2, then 3 (Enterprise); 270 gives
            ' 2.7, then 3 (Enterprise); 250 gives 2.5, then 2 (Professional); 350 gives 3.5, then
            ' 4 (Standard). The "" argument means the local code is used even when sHost names
            ' another machine.
            Select Case (CLng(GetInstalledProductCode("") / 100))
                Case 3
                    sProductName = ("Enterprise Edition")
                Case 2
                    sProductName = ("Professional Edition")
                Case 7
                    sProductName = ("Premium Edition")
                Case Else
                    sProductName = ("Standard Edition")
            End Select

        End If

        Return sProductName

    End Function


    Public Function GetInstalledProductCode(Optional ByVal sHost As String = "") As Integer

        ' Uses the cached registry reader, so repeated calls may not reach the registry. A missing
        ' value gives 0, which GetProductName maps to Standard Edition.
        Return RegistryAccess.GetCachedRegistryLong("SOFTWARE\CylaTia\CylaTia\Registration", "Product Code", 0, sHost)

    End Function

    ''' <summary>
    ''' Reads and caches the Delivery Trigger mode from the configuration
    ''' </summary>
    ''' <param name="sHost"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDeliveryTrigger(Optional ByVal sHost As String = "") As Integer
        ''The way the data delivery trigger is used in reality is different to how it is
        ''presented to the user. The user doesn't require this setting to be configured
        ''to be able to receive messages, yet the server needs this trigger registry key 
        ''to be correct to receive messages.

        ''Previously, the setting itself was static but when the setting was
        ''used, the interface made a relationship between the registry key
        ''and the advanced options for SMTP. In 2011 , this was changed 
        ''with the release of version 5.3. A new registry key
        ''called Delivery Trigger was introduced.
        ''This new change removed the static value and allows the
        ''administrator to change the intervals between file scans. To ensure backwards
        ''compatibility, the internal setting is forced to the correct state as required.
        If _DeliveryTrigger = -1 Then
            ' The default of 1 is used when the value is absent. The sHost of the first call
            ' decides the cached value for every later call.
            _DeliveryTrigger = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WebMail\Options", "Delivery Trigger", 1, sHost)
        End If
        Return _DeliveryTrigger
    End Function


    Public Function GetProductVersionString() As String
        Dim szTempVersion As String

        'First try getting it without trying to build the version number
        szTempVersion = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Registration", "Product Version String", "", "")

        ' Fallback order: the full version string first, then the enterprise, professional and
        ' standard version values. The first non-empty one is returned, and an empty string is
        ' returned if all are empty.
        If (String.IsNullOrEmpty(szTempVersion)) Then
            'We must be version 3 - create the version info

            szTempVersion = GetEnterpriseVersion()

            If (String.IsNullOrEmpty(szTempVersion)) Then
                'Next check pro and standard
                szTempVersion = GetProVersion()
                If (String.IsNullOrEmpty(szTempVersion)) Then
                    szTempVersion = GetStandardVersion()
                End If
            End If

        End If

        Return szTempVersion

    End Function

    Public Function GetStandardVersion() As String

        GetStandardVersion = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia", "Version", "", "")

    End Function

    Public Function GetProVersion() As String

        GetProVersion = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia", "Professional Version", "", "")

    End Function

    Public Function GetEnterpriseVersion() As String

        GetEnterpriseVersion = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia", "Enterprise Version", "", "")

    End Function

    Public Function GetProductVersion(Optional ByVal sHost As String = "") As Integer


        If (_ProductVersion = Nothing) Then
            ' The value is read with the sHost of the first call that finds the cache at 0. Later
            ' calls ignore their own sHost once a non-zero value has been cached.
            _ProductVersion = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Registration", "Product Version", 0, sHost)
        End If

        Return _ProductVersion
    End Function

    Public Function GetLoggingDirectory() As String
        ' This overload returns the raw activity log root, without the per-service sub-folder that
        ' the other overload adds.
        Return RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia", "Activity Log Directory", "", "")
    End Function

    Public Function GetLoggingDirectory(ByVal Service As String, ByVal LogType As String) As String

        Dim LogDirectory As String = String.Empty
        Dim LogLocation As String = String.Empty

        Try

            ' The match is exact and case-sensitive. A LogType outside the four listed leaves
            ' LogLocation empty, and the function returns an empty string.
            Select Case LogType
                Case "Activity"
                    LogLocation = "Activity Log Directory"

                Case "Debug"
                    LogLocation = "Debug Log File Directory"

                Case "W3C"
                    LogLocation = "W3C Logging Directory"

                Case "Report"
                    'Reports are always stored in the activity location
                    LogLocation = "Activity Log Directory"
            End Select

            If Not (String.IsNullOrEmpty(LogLocation)) Then

                'We will continue to support the locations in the registry for the
                'previous version of the service module, if the user has not adjusted
                'any of the log paths.
                'First, however, we need to see if the user has forced us to use the 
                'default log locations.
                If (RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Applications\METracker", "Force Log Locations", 0, "") = 0) Then
                    ' Looks up the per-service folder under that service's module key. This step
                    ' is skipped when "Force Log Locations" is non-zero, which sends every log
                    ' type to the shared default below.
                    LogDirectory = RegistryAccess.GetRegistryString(GetModuleRegistryRoot(Service), LogLocation, "", "")
                End If

                If String.IsNullOrEmpty(LogDirectory) Then
                    'Or we can just take the default location discovioned for logging.
                    'This single setting only applies to activitiy and Report logs  
                    'all the other logs are broken up into different settings.
                    LogDirectory = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Activity Log Directory", "", "") & "\" & Service
                End If

            End If
        Catch ex As Exception

        End Try

        ' Exceptions are swallowed, so the caller gets whatever was built before the failure,
        ' often an empty string.
        Return LogDirectory

    End Function


    Public Function GetQueueDirectory() As String

        ' Returns the connector root itself. The queue folder and the connector root are the same
        ' registry value.
        GetQueueDirectory = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Connectors", "Connector Root Directory", "", "")

    End Function

    Public Function GetConnectorInboundDirectory(ByVal sConnector As String, Optional ByVal sServer As String = "") As String
        ' Example: root "D:\Q" and connector "SMTP" give "D:\Q\SMTP\inbound". An empty root gives
        ' "\SMTP\inbound".
        GetConnectorInboundDirectory = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\connectors", "Connector Root Directory", "", sServer) & "\" & sConnector & "\inbound"

    End Function

    Public Function GetConnectorOutboundDirectory(ByVal sConnector As String, Optional ByVal sServer As String = "") As String
        Dim Path As String
        Path = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\connectors", "Connector Root Directory", "", sServer) & "\" & sConnector
        GetConnectorOutboundDirectory = Path & "\outgoing"

    End Function

    Public Function GetConnectorSpecialQueueDirectory(ByVal sConnector As String, ByVal sQueueSubName As String, Optional ByVal sServer As String = "") As String
        Dim Path As String
        ' Builds on the same "<root>\<connector>\Outgoing" base as GetConnectorOutboundDirectory.
        Path = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\connectors", "Connector Root Directory", "", sServer) & "\" & sConnector
        Path = Path & "\Outgoing"
        ' Example: root "D:\Q", connector "SMTP" and sub-name "Retry" give
        ' "D:\Q\SMTP\Outgoing\Retry". An empty sub-name returns the outgoing folder itself.
        If Not String.IsNullOrEmpty(sQueueSubName) Then
            Path = Path & "\" & sQueueSubName
        End If
        GetConnectorSpecialQueueDirectory = Path

    End Function

    Public Function GetEnabledExtensions(ByVal KeyPath As String, ByVal ValueName As String) As List(Of String)
        Dim AuthenicationMethods As String
        AuthenicationMethods = RegistryAccess.GetRegistryString(KeyPath, ValueName, "", "")
        ' The value is a space-separated list. RemoveEmptyEntries means repeated spaces add no
        ' blank items, and a missing value gives an empty list. Items keep their original case and
        ' any duplicates.
        Return New List(Of String)(AuthenicationMethods.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries))
    End Function

    Public Function GetEnabledSMTPProtocols() As List(Of String)
        Return GetEnabledExtensions("SOFTWARE\CylaTia\CylaTia\Connectors\SMTP\Extensions\AUTH", "Code")
    End Function

    Public Function GetEnabledIMAPExtensions() As List(Of String)
        Return GetEnabledExtensions("SOFTWARE\CylaTia\CylaTia\Services\IMAP", "Extensions")
    End Function

    Public Function GetEnabledPOPExtensions() As List(Of String)
        Return GetEnabledExtensions("SOFTWARE\CylaTia\CylaTia\Services\POP", "Extensions")
    End Function

    Public Function ExtensionEnabled(ByVal KeyPath As String, ByVal ValueName As String, ByVal Extension As String) As Boolean
        ' List.Contains compares whole items with exact, case-sensitive matching. So "plain" does
        ' not match a stored "PLAIN", and "AUTH" does not match "AUTH=PLAIN".
        Return GetEnabledExtensions(KeyPath, ValueName).Contains(Extension)
    End Function

    Public Function SMTPProtocol_Enabled(ByVal Protocol As String) As Boolean
        Return ExtensionEnabled("SOFTWARE\CylaTia\CylaTia\Connectors\SMTP\Extensions\AUTH", "Code", Protocol)
    End Function

    Public Function IMAPExtension_Enabled(ByVal Extension As String) As Boolean
        Return ExtensionEnabled("SOFTWARE\CylaTia\CylaTia\Services\IMAP", "Extensions", Extension)
    End Function

    Public Function IMAPAuthenticationExtension_Enabled(ByVal AuthenticationExtension As String) As Boolean
        ' Authentication mechanisms are stored in the IMAP list with an "AUTH=" prefix. Example:
        ' "PLAIN" is checked as "AUTH=PLAIN".
        Return IMAPExtension_Enabled("AUTH=" & AuthenticationExtension)
    End Function

    Public Function POPExtensionEnabled(ByVal Extension As String) As Boolean
        Return ExtensionEnabled("SOFTWARE\CylaTia\CylaTia\Services\POP", "Extensions", Extension)
    End Function

    Public Sub SetExtensionEnabled(ByVal KeyPath As String, ByVal ValueName As String, ByVal Extension As String, ByVal Enabled As Boolean)
        ' This is a read-modify-write of the whole list. Changes made by other writers between the
        ' read and the write are overwritten.
        Dim EnabledExtensions As List(Of String) = GetEnabledExtensions(KeyPath, ValueName)
        ' Adds only when the item is absent, so enabling twice stores it once. Remove deletes only
        ' the first match, so a duplicate already in the registry would stay.
        If Enabled And Not EnabledExtensions.Contains(Extension) Then
            EnabledExtensions.Add(Extension)
        ElseIf Not Enabled And EnabledExtensions.Contains(Extension) Then
            EnabledExtensions.Remove(Extension)
        End If
        ' The list is re-joined with single spaces, which also normalizes the spacing of the
        ' stored value. Example: "LOGIN  PLAIN" with "CRAM-MD5" enabled becomes "LOGIN PLAIN
        ' CRAM-MD5".
        Dim ExtensionString As String = String.Join(" ", EnabledExtensions.ToArray())
        ' The write goes through modRegistry, not RegistryAccess, and always targets the local
        ' root given by &H80000002; the read above also uses the local machine.
        modRegistry.SetRegistryString(KeyPath, ValueName, ExtensionString, &H80000002)
    End Sub

    Public Sub SetSMTPProtocolEnabled(ByVal Protocol As String, ByVal Enabled As Boolean)
        SetExtensionEnabled("SOFTWARE\CylaTia\CylaTia\Connectors\SMTP\Extensions\AUTH", "Code", Protocol, Enabled)
    End Sub

    Public Sub SetIMAPExtensionEnabled(ByVal Extension As String, ByVal Enabled As Boolean)
        SetExtensionEnabled("SOFTWARE\CylaTia\CylaTia\Services\IMAP", "Extensions", Extension, Enabled)
    End Sub

    Public Sub SetPlainEnabled(ByVal lEnabled As Integer, Optional ByVal sHost As String = "")
        RegistryAccess.SetRemoteRegistryLong("SOFTWARE\cylatia\cylatia\connectors\smtp", "Allow Plain Authentication", lEnabled, sHost)
    End Sub

    Public Sub SetCRAMMD5Enabled(ByVal lEnabled As Integer, Optional ByVal sHost As String = "")
        RegistryAccess.SetRemoteRegistryLong("SOFTWARE\cylatia\cylatia\connectors\smtp", "CRAM-MD5 Authentication Enabled", lEnabled, sHost)
    End Sub

    Public Sub SetIMAPAuthenticationExtensionEnabled(ByVal AuthenticationExtension As String, ByVal Enabled As Boolean)
        ' Adds the same "AUTH=" prefix that IMAPAuthenticationExtension_Enabled checks for, so
        ' reads and writes stay consistent.
        SetIMAPExtensionEnabled("AUTH=" & AuthenticationExtension, Enabled)
    End Sub

    Public Sub SetPOPExtensionEnabled(ByVal Extension As String, ByVal Enabled As Boolean)
        SetExtensionEnabled("SOFTWARE\CylaTia\CylaTia\Services\POP", "Extensions", Extension, Enabled)
    End Sub


    Public Function GetSMTPDefaultAccessAuthorization(ByVal sHost As String) As Integer

        GetSMTPDefaultAccessAuthorization = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\connectors\smtp", "Default Access Authorization", 0, sHost)

    End Function

    Public Sub SetSMTPDefaultAccessAuthorization(ByVal lSetting As Integer, ByVal sHost As String)

        RegistryAccess.SetRemoteRegistryLong("SOFTWARE\cylatia\cylatia\connectors\smtp", "Default Access Authorization", lSetting, sHost)

    End Sub

    Public Function GetDefaultRelayAccessAuthorization(ByVal sHost As String) As Integer

        GetDefaultRelayAccessAuthorization = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\connectors\smtp", "Default Relay Access Authorization", 0, sHost)

    End Function

    Public Sub SetDefaultRelayAccessAuthorization(ByVal lSetting As Integer, ByVal sHost As String)

        RegistryAccess.SetRemoteRegistryLong("SOFTWARE\cylatia\cylatia\connectors\smtp", "Default Relay Access Authorization", lSetting, sHost)

    End Sub

    Public Function GetPOPDefaultAccessAuthorization(ByVal sServer As String) As Long

        GetPOPDefaultAccessAuthorization = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\services\pop", "Default Access Authorization", 0, sServer)

    End Function

    Public Sub SetPOPDefaultAccessAuthorization(ByVal lSetting As Long, ByVal sServer As String)

        ' The stored value is written as an Integer. CInt throws OverflowException if lSetting is
        ' outside the Integer range.
        RegistryAccess.SetRemoteRegistryLong("SOFTWARE\cylatia\cylatia\services\pop", "Default Access Authorization", CInt(lSetting), sServer)

    End Sub

    Public Function GetDefaultAccessAuthorization(ByVal msType As String, ByVal msHost As String) As Integer

        GetDefaultAccessAuthorization = -1
        ' The match is case-insensitive through ToUpperInvariant, and a Nothing msType throws.
        ' Unknown types return -1 without reading the registry.
        Select Case msType.ToUpperInvariant()
            Case "SMTP"
                GetDefaultAccessAuthorization = GetSMTPDefaultAccessAuthorization(msHost)
            Case "POP"
                GetDefaultAccessAuthorization = CInt(GetPOPDefaultAccessAuthorization(msHost))
            Case "RELAY"
                GetDefaultAccessAuthorization = GetDefaultRelayAccessAuthorization(msHost)
        End Select


    End Function

    Public Sub SetDefaultAccessAuthorization(ByVal Auth As Integer, ByVal msType As String, ByVal msHost As String)

        ' Unknown types are silently ignored and nothing is written. For "POP" the Integer is
        ' widened to Long and narrowed back on write.
        Select Case msType.ToUpperInvariant()
            Case "SMTP"
                SetSMTPDefaultAccessAuthorization(Auth, msHost)
            Case "POP"
                SetPOPDefaultAccessAuthorization(Auth, msHost)
            Case "RELAY"
                SetDefaultRelayAccessAuthorization(Auth, msHost)
        End Select


    End Sub

    Public Function GetRight(ByVal msType As String) As String

        ' Unknown types return the string "-1". SMTP and POP both map to the same "CONNECT" right.
        GetRight = CStr(-1)
        Select Case msType.ToUpperInvariant()
            Case "SMTP"
                GetRight = "CONNECT"
            Case "POP"
                GetRight = "CONNECT"
            Case "RELAY"
                GetRight = "RELAY"
        End Select


    End Function

    Public Function GetSMTPAddress(ByRef sAddress As String) As String

        ' Strips an "[SMTP:...]" wrapper. Example: "[SMTP:a@b]" has length 10, so Mid takes 3
        ' characters from position 7 and returns "a@b". Any other text is returned unchanged.
        If Left(sAddress, 6) = "[SMTP:" And Right(sAddress, 1) = "]" Then
            GetSMTPAddress = Mid(sAddress, 7, Len(sAddress) - 7)
        Else
            GetSMTPAddress = sAddress
        End If

    End Function

    Public Function IsValidEmail(ByRef sEmail As String) As Boolean


        Dim i As Short
        Dim iAsc As Short

        IsValidEmail = True

        If String.IsNullOrEmpty(sEmail) Then
            IsValidEmail = False
        ElseIf InStr(1, sEmail, "@") < 2 Then 'ASC 64
            IsValidEmail = False
        Else
            For i = 1 To Len(sEmail)

                iAsc = Asc(Mid(sEmail, i, 1))
                'Test for invalid characters
                If iAsc >= 35 And iAsc <= 90 Then
                    If InStr(1, "(),:;<>*", Mid(sEmail, i, 1)) > 0 Then
                        IsValidEmail = False
                        Exit Function
                    End If
                ElseIf iAsc >= 94 And iAsc <= 126 Then
                    If InStr(1, "*[]\|`", Mid(sEmail, i, 1)) > 0 Then
                        IsValidEmail = False
                        Exit Function
                    End If
                Else
                    IsValidEmail = False
                    Exit Function
                End If

            Next

            ' A trailing "." makes the address invalid even if every character passed.
            If Right(sEmail, 1) = "." Then IsValidEmail = False

        End If

    End Function

    Public Function GetListItem(ByRef ItemList As String, ByRef Delimiter As String, ByRef ItemNumber As Integer) As String

        On Error Resume Next
        ' ItemNumber is 1-based. Example: "a;b;c" with ";" and 2 gives "b". An out-of-range number
        ' raises an error that Resume Next swallows, leaving the result unset.
        GetListItem = Split(ItemList, Delimiter)(ItemNumber - 1)

    End Function

    Public Function GetAuthLockoutMode(ByRef shost As String) As Integer

        On Error Resume Next
        GetAuthLockoutMode = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\providers\authentication", "Auth Lockout Mode", 0, shost)

    End Function

    Public Function GetAuthLockoutValue(ByRef shost As String) As Integer

        ' A missing value gives 3. Unlike GetAuthLockoutMode, this function has no error handler,
        ' so read errors reach the caller.
        GetAuthLockoutValue = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\providers\authentication", "Auth Lockout Value", 3, shost)

    End Function
End Module
End Namespace
