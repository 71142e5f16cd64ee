' Wraps the Windows service control manager through advapi32 calls so the installer can read,
' start, stop and re-account services by name. Each public function opens its own connection to
' the local manager, opens the named service with the rights it needs, acts on it and closes both
' handles before returning, so no handle is shared between calls. The status functions combine the
' current run state with the configured start type, so a disabled service reports "Disabled" or
' 999 instead of its run state. The account routines walk four registry branches under
' HKEY_LOCAL_MACHINE, read each subkey's ServiceName value and hand it to ChangeUsernameOfService.
Option Explicit On 

Public Module modServices

    ''' <summary>
    ''' Run states as found in SERVICE_STATUS.dwCurrentState; ServiceStatus turns them into words,
    ''' while ServiceStatusSimple returns them unchanged, so its callers compare against these
    ''' values.
    ''' </summary>
    Public Const SERVICE_STOPPED As Integer = &H1
    Public Const SERVICE_START_PENDING As Integer = &H2
    Public Const SERVICE_STOP_PENDING As Integer = &H3
    Public Const SERVICE_RUNNING As Integer = &H4
    Public Const SERVICE_CONTINUE_PENDING As Integer = &H5
    Public Const SERVICE_PAUSE_PENDING As Integer = &H6
    Public Const SERVICE_PAUSED As Integer = &H7

    Public Const SERVICE_ACCEPT_STOP As Integer = &H1
    Public Const SERVICE_ACCEPT_PAUSE_CONTINUE As Integer = &H2
    Public Const SERVICE_ACCEPT_SHUTDOWN As Integer = &H4

    ''' <summary>
    ''' The only right requested on the manager itself; it is enough for OpenService and
    ''' GetServiceDisplayName.
    ''' </summary>
    Public Const SC_MANAGER_CONNECT As Integer = &H1
    Public Const SERVICE_INTERROGATE As Integer = &H80
    ''' <summary>
    ''' The error the first, zero-sized configuration query is expected to produce before the buffer
    ''' is sized.
    ''' </summary>
    Public Const ERROR_INSUFFICIENT_BUFFER As Short = &H7A

    Public Const SERVICE_CONTROL_STOP As Integer = &H1
    Public Const SERVICE_CONTROL_PAUSE As Integer = &H2
    Public Const SERVICE_CONTROL_CONTINUE As Integer = &H3
    Public Const SERVICE_CONTROL_INTERROGATE As Integer = &H4
    Public Const SERVICE_CONTROL_SHUTDOWN As Integer = &H5
    Public Const SERVICE_CONTROL_PARAMCHANGE As Integer = &H6
    Public Const SERVICE_CONTROL_NETBINDADD As Integer = &H7
    Public Const SERVICE_CONTROL_NETBINDREMOVE As Integer = &H8
    Public Const SERVICE_CONTROL_NETBINDENABLE As Integer = &H9
    Public Const SERVICE_CONTROL_NETBINDDISABLE As Integer = &HA
    Public Const SERVICE_CONTROL_DEVICEEVENT As Integer = &HB
    Public Const SERVICE_CONTROL_HARDWAREPROFILECHANGE As Integer = &HC
    Public Const SERVICE_CONTROL_POWEREVENT As Integer = &HD

    ''' <summary>
    ''' As an Integer this is -1; ChangeUsernameOfService passes it for the numeric settings it
    ''' leaves as they are.
    ''' </summary>
    Public Const SERVICE_NO_CHANGE As Integer = &HFFFFFFFF
    ''' <summary>
    ''' Access rights for OpenService; StartAService and StopService combine two with Or, for
    ''' example SERVICE_START Or SERVICE_QUERY_STATUS gives &amp;H14.
    ''' </summary>
    Public Const SERVICE_QUERY_CONFIG As Integer = &H1
    Public Const SERVICE_CHANGE_CONFIG As Integer = &H2
    Public Const SERVICE_QUERY_STATUS As Integer = &H4
    Public Const SERVICE_ENUMERATE_DEPENDENTS As Integer = &H8
    Public Const SERVICE_START As Integer = &H10
    Public Const SERVICE_STOP As Integer = &H20
    Public Const SERVICE_PAUSE_CONTINUE As Integer = &H40
    Public Const SERVICE_USER_DEFINED_CONTROL As Integer = &H100

    ''' <summary>
    ''' Start types as found in QUERY_SERVICE_CONFIG.dwStartType; the status functions test only
    ''' SERVICE_DISABLED.
    ''' </summary>
    Private Const SERVICE_BOOT_START As Short = &H0
    ' /* A device driver started by the system loader. This value is valid only for driver services. */
    Private Const SERVICE_SYSTEM_START As Short = &H1
    ' /* A device driver started by the system loader. This value is valid only for driver services. */
    Private Const SERVICE_AUTO_START As Short = &H2
    ' /* A service started automatically by the service control manager during system startup. */
    Private Const SERVICE_DEMAND_START As Short = &H3
    ' /* A service started by the service control manager when a process calls StartService. */
    Private Const SERVICE_DISABLED As Short = &H4
    ' /* A service that cannot be started. Attempts to start the service result in the error code ERROR_SERVICE_DISABLED */

    Private Const MAX_BUFFER As Short = 255

    Private Declare Function CloseServiceHandle Lib "advapi32.dll" (ByVal hSCObject As Integer) As Integer
    Public Declare Function QueryServiceStatus Lib "advapi32.dll" (ByVal hService As Integer, ByRef lpServiceStatus _
            As SERVICE_STATUS) As Integer
    ''' <summary>
    ''' The A aliases are the ANSI entry points, so VB strings are marshalled as ANSI text.
    ''' </summary>
    Private Declare Function OpenService Lib "advapi32.dll" Alias "OpenServiceA" (ByVal hSCManager As Integer, ByVal lpServiceName As String, ByVal dwDesiredAccess As Integer) As Integer
    Private Declare Function OpenSCManager Lib "advapi32.dll" Alias "OpenSCManagerA" (ByVal lpMachineName As String, ByVal lpDatabaseName As String, ByVal dwDesiredAccess As Integer) As Integer
    Private Declare Function ControlService Lib "advapi32.dll" (ByVal hService As Integer, ByVal dwControl As Integer, ByRef pServiceStatus As SERVICE_STATUS) As Integer
    Private Declare Function StartService Lib "advapi32.dll" Alias "StartServiceA" (ByVal hService As Integer, ByVal dwNumServiceArgs As Integer, ByVal lpServiceArgVectors As Integer) As Integer
    Private Declare Function QueryServiceConfig Lib "advapi32.dll" Alias "QueryServiceConfigA" (ByVal hService As Integer, ByRef lpServiceConfig As QUERY_SERVICE_CONFIG, ByVal cbBufSize As Integer, ByRef pcbBytesNeeded As Integer) As Integer
    Private Declare Function lstrcpy Lib "kernel32" Alias "lstrcpyA" (ByVal lpString1 As String, ByVal lpString2 As Integer) As Integer
    Private Declare Function GetServiceDisplayName Lib "advapi32.dll" Alias "GetServiceDisplayNameA" (ByVal hSCManager _
            As Integer, ByVal lpServiceName As String, ByVal lpDisplayName As String, ByRef lpcchBuffer As Integer) As Integer
    Public Declare Function ChangeServiceConfig Lib "advapi32" Alias "ChangeServiceConfigA" (ByVal hService As Integer, _
            ByVal dwServiceType As Integer, ByVal dwStartType As Integer, ByVal dwErrorControl As Integer, _
            ByVal EXEPath As String, ByVal LoadOrderGroup As String, ByVal TagID As Integer, _
            ByVal Dependencies As String, ByVal ServiceStartName As String, _
            ByVal Password As String, _
            ByVal DisplayName As String) As Integer

    ''' <summary>
    ''' Fixed header of the configuration data, nine Integers or 36 bytes; the lp fields are
    ''' addresses of strings that the API writes after the header in the same buffer, which is why
    ''' the buffer is sized from the byte count the API reports rather than from this structure
    ''' alone.
    ''' </summary>
    Private Structure QUERY_SERVICE_CONFIG
        Dim dwServiceType As Integer
        Dim dwStartType As Integer
        Dim dwErrorControl As Integer
        Dim lpBinaryPathName As Integer
        Dim lpLoadOrderGroup As Integer
        Dim dwTagId As Integer
        Dim lpDependencies As Integer
        Dim lpServiceStartName As Integer
        Dim lpDisplayName As Integer
    End Structure

    ''' <summary>
    ''' Seven Integers filled by QueryServiceStatus and ControlService; the code here reads only
    ''' dwCurrentState.
    ''' </summary>
    Public Structure SERVICE_STATUS
        Dim dwServiceType As Integer
        Dim dwCurrentState As Integer
        Dim dwControlsAccepted As Integer
        Dim dwWin32ExitCode As Integer
        Dim dwServiceSpecificExitCode As Integer
        Dim dwCheckPoint As Integer
        Dim dwWaitHint As Integer
    End Structure


    ''' <summary>
    ''' Returns the display name for a service key name, or "Error - " with the Win32 code when the
    ''' manager cannot be opened. The API writes into a preallocated 255-space string, with
    ''' lpcchBuffer giving that capacity in characters, and the padding is trimmed off.
    ''' </summary>
    Public Function GetDisplayName(ByRef sService As String) As String
        Dim lhService As Integer
        Dim lhSCM As Integer
        Dim lpDisplayName As String
        Dim lpcchBuffer As Integer
        Dim lRet As Integer

        lhSCM = OpenSCManager(vbNullString, vbNullString, SC_MANAGER_CONNECT)

        If lhSCM = 0 Then
            GetDisplayName = "Error - " & Err.LastDllError
            Exit Function
        End If

        lpDisplayName = Space(MAX_BUFFER)
        lpcchBuffer = Len(lpDisplayName)
        lRet = GetServiceDisplayName(lhSCM, sService, lpDisplayName, lpcchBuffer)

        GetDisplayName = Trim(lpDisplayName)
    End Function

    

    ''' <summary>
    ''' Returns the run state of a service as a word, or "Disabled" when its start type is disabled,
    ''' whatever it is doing. Failure to open the manager, open the service or query its status
    ''' yields "Error - " plus the Win32 code. The configuration is read in two passes: a zero-sized
    ''' call learns how many bytes are needed, then a buffer of that size is passed.
    ''' </summary>
    Public Function ServiceStatus(ByRef sService As String) As String

        Dim lhSCM As Integer, lhService As Integer
        Dim lret As Integer, lBytesReq As Integer
        Dim lpServiceConfig As QUERY_SERVICE_CONFIG()
        Dim cbBufSize As Integer, iCount As Integer
        Dim uServiceStatus As SERVICE_STATUS
        Dim sStatus As String = ""

        Dim tAlloc As QUERY_SERVICE_CONFIG ' Memory estimation

        lhSCM = OpenSCManager(vbNullString, vbNullString, SC_MANAGER_CONNECT)

        If lhSCM = 0 Then
            ServiceStatus = "Error - " & Err.LastDllError
            Exit Function
        End If

        lhService = OpenService(lhSCM, sService, &H80000000)
        If lhService = 0 Then
            ServiceStatus = "Error - " & Err.LastDllError & ": " & Err.LastDllError
        Else
            lret = QueryServiceStatus(lhService, uServiceStatus)
            If lret = 0 Then
                ServiceStatus = "Error - " & Err.LastDllError
            Else
                ' A state outside these seven leaves sStatus empty, so the function returns an
                ' empty string.
                Select Case uServiceStatus.dwCurrentState
                    Case SERVICE_STOPPED
                        sStatus = "Stopped"
                    Case SERVICE_START_PENDING
                        sStatus = "Starting"
                    Case SERVICE_STOP_PENDING
                        sStatus = "Stopping"
                    Case SERVICE_RUNNING
                        sStatus = "Running"
                    Case SERVICE_CONTINUE_PENDING
                        sStatus = "Continuing"
                    Case SERVICE_PAUSE_PENDING
                        sStatus = "Pausing"
                    Case SERVICE_PAUSED
                        sStatus = "Paused"
                End Select

                Dim lrc As Integer, ldwNTBytesReq As Integer
                ' // Code for allocating memory for the query method came from VB6 Documentation (as at VB6SP5)
                ' / Code that must work in WinNT 4.0 when locale is German.
                ' Try buffer size of 0. This will fail in this case.
                tAlloc = New QUERY_SERVICE_CONFIG

                ' Passing a size of 0 makes the call report the needed byte count in ldwNTBytesReq
                ' without filling anything.
                lret = QueryServiceConfig(lhService, tAlloc, 0, ldwNTBytesReq)

                If lret = 0 And Err.LastDllError <> ERROR_INSUFFICIENT_BUFFER Then
                End If

                ' Converts bytes into a count of 36-byte entries plus one, rounding as the Double
                ' result is stored; for 200 bytes, 200 / 36 + 1 = 6.56 becomes 7 entries, or 252
                ' bytes, which covers the 200.
                cbBufSize = ldwNTBytesReq / System.Runtime.InteropServices.Marshal.SizeOf(GetType(QUERY_SERVICE_CONFIG)) + 1

                ' The array gives cbBufSize contiguous entries; element 0 is passed as the start
                ' of the block and lBytesReq tells the API its full size in bytes.
                ReDim lpServiceConfig(0 To cbBufSize - 1)
                lBytesReq = cbBufSize * System.Runtime.InteropServices.Marshal.SizeOf(GetType(QUERY_SERVICE_CONFIG))
                lret = QueryServiceConfig(lhService, lpServiceConfig(0), lBytesReq, ldwNTBytesReq)

                ' Only the header's start type is read; a disabled service has its run-state word
                ' replaced.
                Select Case lpServiceConfig(0).dwStartType
                    Case SERVICE_DISABLED
                        sStatus = "Disabled"
                End Select

                ServiceStatus = sStatus
            End If
        End If

        ' Both handles are closed on every path that got past the manager check.
        Call CloseServiceHandle(lhService)
        Call CloseServiceHandle(lhSCM)

    End Function

    ''' <summary>
    ''' Same steps as ServiceStatus but returns numbers: the raw dwCurrentState (1 to 7), 0 when the
    ''' manager, the service or the status query fails, and 999 when the start type is disabled.
    ''' </summary>
    Public Function ServiceStatusSimple(ByRef sService As String) As Integer

        Dim lhSCM As Integer, lhService As Integer
        Dim lret As Integer, lBytesReq As Integer
        Dim lpServiceConfig As QUERY_SERVICE_CONFIG()
        Dim cbBufSize As Integer, iCount As Integer
        Dim tAlloc As QUERY_SERVICE_CONFIG ' Memory estimation
        Dim uServiceStatus As SERVICE_STATUS
        Dim sStatus As String = ""


        lhSCM = OpenSCManager(vbNullString, vbNullString, SC_MANAGER_CONNECT)

        If lhSCM = 0 Then
            ServiceStatusSimple = 0
            Exit Function
        End If

        lhService = OpenService(lhSCM, sService, &H80000000)
        If lhService = 0 Then
            ServiceStatusSimple = 0
        Else
            lret = QueryServiceStatus(lhService, uServiceStatus)
            If lret = 0 Then
                ServiceStatusSimple = 0
            Else
                ServiceStatusSimple = uServiceStatus.dwCurrentState

                Dim lrc As Integer, ldwNTBytesReq As Integer

                tAlloc = New QUERY_SERVICE_CONFIG
                ' Code that must work in WinNT 4.0 when locale is German.
                lret = QueryServiceConfig(lhService, tAlloc, 0, ldwNTBytesReq)
                If (lret = 0 And Err.LastDllError <> ERROR_INSUFFICIENT_BUFFER) Then
                End If
                ' Same sizing as in ServiceStatus: needed bytes divided by 36, plus one entry.
                cbBufSize = ldwNTBytesReq / System.Runtime.InteropServices.Marshal.SizeOf(GetType(QUERY_SERVICE_CONFIG)) + 1

                ReDim lpServiceConfig(0 To cbBufSize - 1)
                lBytesReq = cbBufSize * System.Runtime.InteropServices.Marshal.SizeOf(GetType(QUERY_SERVICE_CONFIG))
                lret = QueryServiceConfig(lhService, lpServiceConfig(0), lBytesReq, ldwNTBytesReq)

                Select Case lpServiceConfig(0).dwStartType
                    Case SERVICE_DISABLED
                        ServiceStatusSimple = 999
                End Select
            End If
        End If


        Call CloseServiceHandle(lhService)
        Call CloseServiceHandle(lhSCM)

    End Function
    ''' <summary>
    ''' Returns 1 without trying when ServiceStatus reports "Disabled", 0 when the manager, the
    ''' service or StartService fails, and otherwise the value of the service handle, which is
    ''' already closed by the time the caller sees it, so it serves only as a nonzero success flag.
    ''' </summary>
    Public Function StartAService(ByRef sService As String) As Integer
        Dim lhService As Integer
        Dim lhSCM As Integer
        Dim lret As Integer
        Dim sStatus As String

        ' ServiceStatus opens and closes its own manager connection before the one below is made.
        sStatus = ServiceStatus(sService)

        If sStatus = "Disabled" Then
            StartAService = 1
            Exit Function
        End If

        lhSCM = OpenSCManager(vbNullString, vbNullString, SC_MANAGER_CONNECT)

        If lhSCM = 0 Then
            StartAService = 0
            Exit Function
        End If

        lhService = OpenService(lhSCM, sService, SERVICE_START Or SERVICE_QUERY_STATUS)
        If lhService = 0 Then
            StartAService = 0
        Else
            ' No start arguments are passed: a count of 0 and a null argument vector.
            lret = StartService(lhService, 0, 0)
            If lret = 0 Then
                StartAService = 0
            Else
                StartAService = lhService
            End If
        End If

        Call CloseServiceHandle(lhService)
        Call CloseServiceHandle(lhSCM)

    End Function


    ''' <summary>
    ''' Sends the stop control to the named service and returns 0 on failure or the closed service
    ''' handle's value on success. Unlike StartAService it does not check for a disabled service
    ''' first, and the status filled in by ControlService is not passed back.
    ''' </summary>
    Public Function StopService(ByRef sService As String) As Integer
        Dim lhService As Integer
        Dim lhSCM As Integer
        Dim lret As Integer
        Dim uServiceStatus As SERVICE_STATUS

        lhSCM = OpenSCManager(vbNullString, vbNullString, SC_MANAGER_CONNECT)

        If lhSCM = 0 Then
            StopService = 0
            Exit Function
        End If

        lhService = OpenService(lhSCM, sService, SERVICE_STOP Or SERVICE_QUERY_STATUS)
        If lhService = 0 Then
            StopService = 0
        Else
            lret = ControlService(lhService, SERVICE_CONTROL_STOP, uServiceStatus)
            If lret = 0 Then
                StopService = 0
            Else
                StopService = lhService
            End If
        End If

        Call CloseServiceHandle(lhService)
        Call CloseServiceHandle(lhSCM)

    End Function
    ''' <summary>
    ''' Applies one account to every service listed under the four branches, in the order Agents,
    ''' Connectors, Providers, Services; the account name is passed as given, without the domain
    ''' prefix the exclusion variant adds.
    ''' </summary>
    Public Sub ChangeUsernameofServices(ByRef sUser As String, ByRef sPassword As String)
        ChangeServiceRegistryBranch("SOFTWARE\CylaTia\CylaTia\Agents", sUser, sPassword)
        ChangeServiceRegistryBranch("SOFTWARE\CylaTia\CylaTia\Connectors", sUser, sPassword)
        ChangeServiceRegistryBranch("SOFTWARE\CylaTia\CylaTia\Providers", sUser, sPassword)
        ChangeServiceRegistryBranch("SOFTWARE\CylaTia\CylaTia\Services", sUser, sPassword)
    End Sub

    ''' <summary>
    ''' Same walk as ChangeUsernameofServices, but it skips services named in ExclusionMask and
    ''' makes sure the account carries a domain part.
    ''' </summary>
    Public Sub ChangeUsernameofServicesWithExclusion(ByRef sUserAccount As String, ByRef sPassword As String, ByRef ExclusionMask As String)
        Dim sUser As String

        ' Make sure we have a valid domain prefix
        If InStr(1, sUserAccount, "\") = 0 Then
            ' An account without a backslash gets the local-machine prefix, so "svcuser" becomes
            ' ".\svcuser"; "DOMAIN\svcuser" is passed unchanged.
            sUser = ".\" + sUserAccount
        Else
            sUser = sUserAccount
        End If

        ChangeServiceRegistryBranchWithExclusions("SOFTWARE\CylaTia\CylaTia\Agents", sUser, sPassword, ExclusionMask)
        ChangeServiceRegistryBranchWithExclusions("SOFTWARE\CylaTia\CylaTia\Connectors", sUser, sPassword, ExclusionMask)
        ChangeServiceRegistryBranchWithExclusions("SOFTWARE\CylaTia\CylaTia\Providers", sUser, sPassword, ExclusionMask)
        ChangeServiceRegistryBranchWithExclusions("SOFTWARE\CylaTia\CylaTia\Services", sUser, sPassword, ExclusionMask)
    End Sub

    ''' <summary>
    ''' Enumerates the subkeys of one HKEY_LOCAL_MACHINE branch by index until ERROR_NO_MORE_ITEMS,
    ''' reads each subkey's ServiceName value and changes that service's account; subkeys with an
    ''' empty name are skipped, and nothing happens when the branch cannot be opened.
    ''' </summary>
    Private Sub ChangeServiceRegistryBranch(ByRef sSubKey As String, ByRef sUser As String, ByRef sPassword As String)
        Dim lRegResult As Integer
        Dim lvRegResult As String
        Dim lphKey As Integer
        Dim i As Integer
        Dim iMaxKeySize As Integer
        Dim sKeyName As String
        Dim sServiceName As String
        Dim lpftLastWriteTime As FILETIME

        lRegResult = RegOpenKeyEx(HKEY_LOCAL_MACHINE, sSubKey, 0, &H3F, lphKey)

        If lRegResult = ERROR_SUCCESS Then
            i = 0
            iMaxKeySize = 255

            Dim sName As String = Space(255)
            lpftLastWriteTime = New FILETIME

            While RegEnumKeyEx(lphKey, i, sName, iMaxKeySize, 0, vbNullString, 0, _
                                lpftLastWriteTime) <> ERROR_NO_MORE_ITEMS

                ' iMaxKeySize goes in as the buffer capacity and comes back as the name's length,
                ' so Left cuts the name out of the padded buffer.
                sKeyName = Left(sName, iMaxKeySize)

                sServiceName = GetRegistryString(sSubKey & "\" & sKeyName, "ServiceName", 0)

                If Len(sServiceName) > 0 Then
                    ChangeUsernameOfService(sServiceName, sUser, sPassword)
                End If

                i = i + 1
                ' The buffer and its capacity are reset because the previous call overwrote both.
                sName = Space(255)
                iMaxKeySize = 255
            End While

            lRegResult = RegCloseKey(lphKey)
        End If

    End Sub

    ''' <summary>
    ''' Same enumeration as ChangeServiceRegistryBranch with an added exclusion test before each
    ''' account change.
    ''' </summary>
    Private Sub ChangeServiceRegistryBranchWithExclusions(ByRef sSubKey As String, ByRef sUser As String, ByRef sPassword As String, ByRef ExclusionMask As String)
        Dim lRegResult As Integer
        Dim lvRegResult As String
        Dim lphKey As Integer
        Dim i As Integer
        Dim iMaxKeySize As Integer
        Dim sKeyName As String
        Dim sServiceName As String
        Dim lpftLastWriteTime As FILETIME

        lRegResult = RegOpenKeyEx(HKEY_LOCAL_MACHINE, sSubKey, 0, &H3F, lphKey)

        If lRegResult = ERROR_SUCCESS Then
            i = 0
            iMaxKeySize = 255

            Dim sName As String = Space(255)
            lpftLastWriteTime = New FILETIME

            While RegEnumKeyEx(lphKey, i, sName, iMaxKeySize, 0, vbNullString, 0, _
                                lpftLastWriteTime) <> ERROR_NO_MORE_ITEMS

                sKeyName = Left(sName, iMaxKeySize)

                sServiceName = GetRegistryString(sSubKey & "\" & sKeyName, "ServiceName", 0)

                If Len(sServiceName) > 0 Then
                    ' A substring test: a service is skipped when its name appears anywhere in the
                    ' mask, so a mask of "SvcA;SvcB" skips "SvcA" and also "Svc"; InStr returns 0
                    ' when the name is not found.
                    If InStr(1, ExclusionMask, sServiceName) <= 0 Then
                        ChangeUsernameOfService(sServiceName, sUser, sPassword)
                    End If
                End If

                i = i + 1
                sName = Space(255)
                iMaxKeySize = 255
            End While

            lRegResult = RegCloseKey(lphKey)
        End If

    End Sub

    ''' <summary>
    ''' Sets the log-on account and password of one service through ServiceControlManager's calls.
    ''' It returns False when the manager or the service cannot be opened, and reports a failed
    ''' configuration change in a message box carrying the Win32 error code.
    ''' </summary>
    Public Function ChangeUsernameOfService(ByRef sService As String, ByRef sUser As String, ByRef sPassword As String) As Boolean
        Dim lhService As Integer
        Dim lhSCM As Integer
        Dim lret As Integer
        Dim sNoChange As String

        sNoChange = CString("")

        lhSCM = ServiceControlManager.OpenSCManager(vbNullString, vbNullString, SC_MANAGER_CONNECT)

        If lhSCM = 0 Then
            ChangeUsernameOfService = False
            Exit Function
        End If

        lhService = ServiceControlManager.OpenService(lhSCM, sService, &H40000000)
        If lhService = 0 Then
            ChangeUsernameOfService = False
        Else
            ' SERVICE_NO_CHANGE for the three numeric settings and vbNullString for path, load
            ' order group, dependencies and display name leave those settings as they are; only
            ' the account and password, passed through CString, are supplied.
            lret = ServiceControlManager.ChangeServiceConfig(lhService, SERVICE_NO_CHANGE, SERVICE_NO_CHANGE, _
                SERVICE_NO_CHANGE, vbNullString, vbNullString, 0, vbNullString, _
                CString(sUser), CString(sPassword), vbNullString)

            If lret = 0 Then
                MsgBox("Could not put the " + sService + " under the Windows user " & sUser & ". Error " + CStr(Err.LastDllError))
            End If
        End If

        Call ServiceControlManager.CloseServiceHandle(lhService)
        Call ServiceControlManager.CloseServiceHandle(lhSCM)

    End Function

End Module
