' Install-time helpers that map web application names to install folders and display names, grant
' folder and registry access to service accounts, and register or remove the MMC snap-in COM
' files. They also clean snap-in registry keys, choose the ASP.NET worker identity from IIS
' version, OS and machine.config, grant account rights through an external tool, and set up IIS
' application pools. MMCClean, MMCRemove and MMCRegister share the same steps in different orders:
' MMCClean deletes keys, then unregisters and re-registers; MMCRemove unregisters, then deletes
' keys; MMCRegister only registers. FailSafeRegistryPerms depends on SetRegistryAccess returning 1
' to mean the grant may be treated as done.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports CylaTia.Administration
Imports System.IO
Imports CylaTia.Administration.Web.Servers


Module modAuto
    Public Const gc_WebMail_ASP As Short = 0
    Public Const gc_WebMail_NET As Short = 1
    ''' <summary>
    ''' The pool name is shared by the create and identity-reset calls in SetupNetEnv, so both
    ''' always address the same pool.
    ''' </summary>
    Public Const gcAppPool_EAS = "CylaTiaEASPool"
    Public gUID As String
    Public gPWD As String
    Public gDatabase As String
    Public gServer As String
    Public gIntegratedSecurity As Integer
    Public gDriver As String


    ''' <summary>
    ''' With On Error Resume Next in force, any failure leaves the default False. Only a GetOption
    ''' result of 1 with no pending error reads the value. Any nonzero number then means enabled,
    ''' for example "1" gives True and "0" gives False.
    ''' </summary>
    Public Function IntegratedAuthIsEnabled() As Boolean

        On Error Resume Next

        With New CylaTia.SystemOption
            .Query = "AUTH"
            .ValueName = "WindowsAuthenticationEnabled"
            .Scope = 0
            If (.GetOption = 1 And Err.Number = False) Then
                On Error Resume Next
                IntegratedAuthIsEnabled = CDbl(.Value) <> 0
            End If
        End With
    End Function


    'Provides the Installed Web Application path - we no longer use
    'a registry key for web application paths - leave us the option
    'to support IIS versions where multiple v-roots per site can exist.
    Public Function GetInstalledWebAppPath(ByVal ApplicationName As String) As String
        Dim sAppPath As String
        Dim sAppLocation As String

        'Change names if required
        If ApplicationName = "MEWebMail" Then
            ApplicationName = "WebMail"
        End If
        If ApplicationName = "MEAdmin" Then
            ApplicationName = "WebAdmin"
        End If
        If ApplicationName = "NetWebMail" Then
            ApplicationName = "WebMail"
        End If
        If ApplicationName = "NetWebAdmin" Then
            ApplicationName = "WebAdmin"
        End If


        'Get the App directory
        Dim AutoAppDir As String = ""
        ' Names outside the four mappings above pass through unchanged, so a caller may also pass
        ' the short name directly.
        sAppLocation = GetApplicationDirectory(AutoAppDir)

        ' With an application directory of C:\App, "NetWebMail" folds to "WebMail" and, in ASPX
        ' mode, becomes C:\App\NetWebMail again; in any other mode it becomes C:\App\WebMail.
        If GetWebApplicationType() = "ASPX" Then
            sAppPath = sAppLocation + "\Net" + ApplicationName

        Else
            sAppPath = sAppLocation + "\" + ApplicationName
        End If

        Return sAppPath
    End Function

    ''' <summary>
    ''' Uses the same name folding as GetInstalledWebAppPath, so "NetWebMail" becomes "CylaTia
    ''' WebMail". Keep the two lists in step.
    ''' </summary>
    Public Function GetInstalledWebAppFriendlyName(ByVal ApplicationName As String) As String
        'Change names if required
        If ApplicationName = "MEWebMail" Then
            ApplicationName = "WebMail"
        End If
        If ApplicationName = "MEAdmin" Then
            ApplicationName = "WebAdmin"
        End If
        If ApplicationName = "NetWebMail" Then
            ApplicationName = "WebMail"
        End If
        If ApplicationName = "NetWebAdmin" Then
            ApplicationName = "WebAdmin"
        End If
        ' An unmapped name is only prefixed, so "Reports" gives "CylaTia Reports".
        Dim Friendly = "CylaTia " + ApplicationName

        Return Friendly
    End Function

    Function FolderExists(ByVal sPath As String) As Boolean
        FolderExists = IO.Directory.Exists(sPath)
    End Function



    Public Sub GrantFullAccessToSkins(WebAppRoot As String, ByVal AccountName As String, ByVal bForcePermissionReset As Boolean)

        ' Only direct children of WebAppRoot that match the "*." pattern and contain a Skins
        ' folder are handed on; other folders and deeper levels are left alone.
        Dim dirInfo As New DirectoryInfo(WebAppRoot)
        Dim subDirInfo As DirectoryInfo

        'iterate through each of it's sub directories, processing any that has a skin subfolder.
        For Each subDirInfo In dirInfo.GetDirectories("*.")
            'Only process if the folder is not "now folder" or "parent folder", and only if a "skins" subfolder exists
            If Not subDirInfo.Name = "." And Not subDirInfo.Name = ".." Then
                If IO.Directory.Exists(subDirInfo.FullName + "\Skins") Then
                    Dim sDirectory As String = subDirInfo.FullName + "\Skins"
                    Dim bSecureTree As Boolean = False
                    Dim bRetainInheritedACL As Boolean = True

                    ' The named locals only label the positional flags for GrantOwnerAccess. The
                    ' same flag values are used for every Skins folder, and only
                    ' bForcePermissionReset comes from the caller.
                    Call GrantOwnerAccess(sDirectory, AccountName, bForcePermissionReset, bSecureTree, bRetainInheritedACL, True)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns 1 when the rule was written, or when the account does not exist on this Windows
    ''' version. Returns 0 when the key cannot be opened or any other exception occurs. Each outcome
    ''' is logged. The rule is an Allow rule that is inherited by subkeys and values.
    ''' </summary>
    Public Function SetRegistryAccess(ByRef Account As String, ByRef ComputerName As String, ByRef RegistryPath As String, Optional ByVal sAccess As String = "/read") As Integer

        Dim iError As Integer = 0
        Dim acl As AccessControlList
        Dim RegistryAccessRule As System.Security.AccessControl.RegistryAccessRule
        Dim rAccess As System.Security.AccessControl.RegistryRights

        Try
            ' RegistryPath is relative to HKEY_LOCAL_MACHINE and is opened writable. A missing key
            ' gives Nothing and takes the logged Else branch instead of throwing.
            Using rk As RegistryKey = Registry.LocalMachine.OpenSubKey(RegistryPath, True)

                If Not rk Is Nothing Then
                    rAccess = System.Security.AccessControl.RegistryRights.ExecuteKey
                    ' Only the exact string "/full" gives FullControl; "/read" and any other value
                    ' fall back to ExecuteKey.
                    If sAccess = "/full" Then rAccess = System.Security.AccessControl.RegistryRights.FullControl

                    RegistryAccessRule = New System.Security.AccessControl.RegistryAccessRule(Account, rAccess, System.Security.AccessControl.InheritanceFlags.ContainerInherit Or System.Security.AccessControl.InheritanceFlags.ObjectInherit, System.Security.AccessControl.PropagationFlags.None, System.Security.AccessControl.AccessControlType.Allow)
                    ' rk.Name is the full key name including the HKEY_LOCAL_MACHINE root. The ACL
                    ' is read, extended with the new rule and written back, so existing entries
                    ' stay in place.
                    acl = AccessControlList.GetAccessControl(rk.Name)
                    acl.AddAccessRule(RegistryAccessRule)
                    acl.SetAccessControl()

                    iError = 1

                    LogActivity(0, "Successfully granted account " + Account + " " + sAccess + " access to " + RegistryPath)

                Else
                    LogActivity(0, "Error granting account " + Account + " " + sAccess + " access to " + RegistryPath + ". Could not open registry path.")
                End If
            End Using

        Catch ex As System.Security.Principal.IdentityNotMappedException
            ' An account that cannot be mapped counts as success, so callers such as
            ' FailSafeRegistryPerms do not warn about accounts this system simply lacks.
            iError = 1
            Dim sMsg As String = "Did not grant account " + Account + " " + sAccess + " access to " + RegistryPath + ": This version of Windows does not have this account."
            LogActivity(0, sMsg)
        Catch ex As Exception
            LogActivity(0, "Error attempting to grant account " + Account + " " + sAccess + " access to " + RegistryPath + ": " + ex.Message)
        End Try

        Return iError
    End Function

    ''' <summary>
    ''' The grants run in a fixed order: read access on SOFTWARE\Classes for IME_ADMIN, then for the
    ''' proxy account, then full control on SOFTWARE\CylaTia for the service account. A failure in
    ''' either of the first two shows a warning and stops before the later grants. A failure in the
    ''' last one only warns.
    ''' </summary>
    Public Function FailSafeRegistryPerms(ByVal gcs_ASPIISProxyAccount As String) As Boolean

        'Setup registry privileges
        Dim sAccountName As String

        'Grant the explicit accounts access
        If SetRegistryAccess("IME_ADMIN", "", "SOFTWARE\Classes") <> 1 Then
            MsgBox("Warning: Unable to configure registry access permissions. CylaTia services may have issues accessing the registry. You should undo/soften the server and resolve this issue")
            Exit Function
        End If

        If SetRegistryAccess(gcs_ASPIISProxyAccount, "", "SOFTWARE\Classes") <> 1 Then
            MsgBox("Warning: Unable to configure registry access permissions. CylaTia services may have issues accessing the registry. You should undo/soften the server and resolve this issue")
            Exit Function
        End If


        ' A non-blank "Service Policy" value selects LOCALSYSTEM as the account. A missing or
        ' whitespace-only value selects IME_SYSTEM.
        If Trim(GetRegistryString("SOFTWARE\CylaTia\CylaTia\Security", "Service Policy", 0)) <> "" Then
            sAccountName = "LOCALSYSTEM"
        Else
            sAccountName = "IME_SYSTEM"
        End If
        If SetRegistryAccess(sAccountName, "", "SOFTWARE\CylaTia", "/full") <> 1 Then
            MsgBox("Warning: Unable to configure registry access permissions. CylaTia services may have issues accessing the registry. You should undo/soften the server and resolve this issue")
        End If


    End Function


    ''' <summary>
    ''' Removes every snap-in whose NameString contains "CylaTia", then unregisters and
    ''' re-registers the MEADMIN* COM files. Unregistering first clears any stale registration
    ''' before the fresh one.
    ''' </summary>
    Public Sub MMCClean()
        On Error GoTo CleanupError

        LogActivity(0, "BEGIN INSTALLATION - MMC SNAP-IN REGISTRATION")

        ' Remove CylaTia snapin from MMC console.
        Dim lErrCode As Integer
        Dim nIndex As Integer, nSize As Integer, nSizeValue As Integer
        Dim lKey As Integer, nType As Integer
        Dim BaseValue As FILETIME
        Dim sValue As String
        Dim sBaseValue As String
        Dim sPath As String
        Dim sError As String

        sBaseValue = ""
        ' The key is opened for reading only, and the enumeration handle is closed once the loop
        ' ends. If opening fails, the error is logged and no COM files are touched.
        lErrCode = RegOpenKeyEx(HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\MMC\SnapIns", 0, KEY_READ, lKey)
        If lErrCode <> 0 Then
            LogActivity(0, "Error opening registry key SOFTWARE\Microsoft\MMC\SnapIns (" & lErrCode & ")")
            Exit Sub
        End If

        nIndex = 0
        Do While True

            ' nSize is both the buffer length passed in and the name length returned. It must be
            ' reset to 2000 and the buffer rebuilt on every pass before the next enumeration call.
            nSize = 2000
            sValue = New String(vbNullChar, nSize)
            nSizeValue = 2000

            lErrCode = RegEnumKeyEx(lKey, nIndex, sValue, nSize, 0, sBaseValue, nType, BaseValue)
            ' Any return code other than 0 or 234 ends the enumeration, including running past the
            ' last subkey.
            If lErrCode <> 0 And lErrCode <> 234 Then
                Exit Do
            End If

            ' Left trims the null-padded buffer to the returned length, so the built path holds
            ' only the subkey name.
            sPath = "SOFTWARE\Microsoft\MMC\SnapIns\" + Left(sValue, nSize)

            If InStr(1, GetRegistryString(sPath, "NameString", 0), "CylaTia") <> 0 Then
                LogActivity(0, "MMCDeleteSnapIn - " & GetRegistryString(sPath, "NameString", 0))

                ' The index advances only in the Else branch. After a key is passed to
                ' MMCDeleteSnapIn, the same index is read again, so the key that now sits at that
                ' position is not skipped.
                sError = MMCDeleteSnapIn(Left(sValue, nSize), True)
            Else
                nIndex = nIndex + 1
            End If

        Loop
        RegCloseKey(lKey)

        ' Clean up file registration (COM)
        Dim sAppPath As String
        sAppPath = GetApplicationDirectory("")
        Dim appDir As New System.IO.DirectoryInfo(sAppPath)
        If appDir.Exists Then
            Dim fInfo As System.IO.FileInfo
            ' On Windows, file-name patterns match without regard to case, so MEAdmin.dll is also
            ' caught by this loop. fInfo.Name is a bare file name, while the explicit MEAdmin.dll
            ' calls pass a full path under sAppPath.
            For Each fInfo In appDir.GetFiles("MEADMIN*")
                If Execute(GetWindowsSystemDirectory() & "\regsvr32.exe /u /s """ & fInfo.Name & """", GetWindowsSystemDirectory, enumShowWindowMode.SW_HIDE, True, -1) = 0 Then
                    LogActivity(0, "MMCUnRegisteredSnapIn - " & fInfo.Name)
                Else
                    LogActivity(0, "Could not unregister " & fInfo.Name)
                End If
            Next
            'Unreg MEADMIN.DLL even though we may hit or miss
            If Execute(GetWindowsSystemDirectory() & "\regsvr32.exe /u /s """ & sAppPath & "\MEAdmin.dll""", GetWindowsSystemDirectory, enumShowWindowMode.SW_HIDE, True, -1) = 0 Then
                LogActivity(0, "MMCUnRegisteredSnapIn - Explicit - MEAdmin.dll")
            End If

            ' Exit code 0 from regsvr32 is the only result taken as success. The explicit
            ' MEAdmin.dll registration runs before the per-file loop below.
            If Execute(GetWindowsSystemDirectory() & "\regsvr32.exe /s """ & sAppPath & "\MEAdmin.dll""", GetWindowsSystemDirectory, enumShowWindowMode.SW_HIDE, True, -1) = 0 Then
                LogActivity(0, "MMCRegisteredSnapIn  - Explicit - MEAdmin.dll")
            End If

            ' The second pass over the same MEADMIN* files registers each one without /u, after
            ' every file has been unregistered above.
            For Each fInfo In appDir.GetFiles("MEADMIN*")
                If Execute(GetWindowsSystemDirectory() & "\regsvr32.exe /s """ & fInfo.Name & """", GetWindowsSystemDirectory, enumShowWindowMode.SW_HIDE, True, -1) = 0 Then
                    LogActivity(0, "MMCRegisteredSnapIn - " & fInfo.Name)
                Else
                    LogActivity(0, "Could not register " & fInfo.Name)
                End If
            Next
        Else
            LogActivity(0, "Path to application directory does not exist: " & sAppPath)
        End If

        ' Fix the property bag key to allow new snap-ins registration.
        FixPropertyBagKey()

        ' Ensure MSVBVM60.DLL is registered.
        If Execute(GetWindowsSystemDirectory() & "\regsvr32.exe /s """ & GetWindowsSystemDirectory() & "\MSVBVM60.DLL""", GetWindowsSystemDirectory, enumShowWindowMode.SW_HIDE, True, -1) = 0 Then
            LogActivity(0, "Registered - MSVBVM60.DLL")
        Else
            LogActivity(0, "Could not register MSVBVM60.DLL")
        End If

        LogActivity(0, "END INSTALLATION - MMC SNAP-IN REGISTRATION")

        Exit Sub

' Any runtime error jumps here and ends the routine silently, with no log line, so later steps
' such as FixPropertyBagKey are skipped.
CleanupError:

    End Sub

    ''' <summary>
    ''' Unregisters the COM files first, then deletes the CylaTia snap-in keys. Nothing is
    ''' re-registered here.
    ''' </summary>
    Public Sub MMCRemove()
        ' Same error handling as MMCClean: any runtime error ends the routine silently at
        ' CleanupError.
        On Error GoTo CleanupError

        LogActivity(0, "BEGIN INSTALLATION - MMC SNAP-IN REMOVAL")

        ' Remove CylaTia snapin from MMC console.
        Dim lErrCode As Integer
        Dim nIndex As Integer, nSize As Integer, nSizeValue As Integer
        Dim lKey As Integer, nType As Integer
        Dim BaseValue As FILETIME
        Dim sValue As String
        Dim sBaseValue As String
        Dim sPath As String
        Dim sError As String

        ' Always unregister the MMC snap-in during the pre-install clean process.

        ' Remove file registration (COM)
        Dim sAppPath As String
        ' COM unregistering comes first here. If the application directory is missing, that step
        ' is skipped without a log entry and key deletion still runs.
        sBaseValue = ""
        sAppPath = GetApplicationDirectory("")
        Dim appDir As New System.IO.DirectoryInfo(sAppPath)
        If appDir.Exists Then
            Dim fInfo As System.IO.FileInfo
            For Each fInfo In appDir.GetFiles("MEADMIN*")
                If Execute(GetWindowsSystemDirectory() & "\regsvr32.exe /u /s """ & fInfo.Name & """", GetWindowsSystemDirectory, enumShowWindowMode.SW_HIDE, True, -1) = 0 Then
                    LogActivity(0, "MMCUnRegisteredSnapIn - " & fInfo.Name)
                End If
            Next
            'Unreg MEADMIN.DLL even though we may hit or miss
            If Execute(GetWindowsSystemDirectory() & "\regsvr32.exe /u /s """ & sAppPath & "\MEAdmin.dll""", GetWindowsSystemDirectory, enumShowWindowMode.SW_HIDE, True, -1) = 0 Then
                LogActivity(0, "MMCUnRegisteredSnapIn - Explicit - MEAdmin.dll")
            End If
        End If

        lErrCode = RegOpenKeyEx(HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\MMC\SnapIns", 0, KEY_READ, lKey)
        If lErrCode <> 0 Then
            ' If the snap-in key cannot be opened, the routine exits without writing the END log
            ' line.
            Exit Sub
        End If

        nIndex = 0
        Do While True

            nSize = 2000
            sValue = New String(vbNullChar, nSize)
            nSizeValue = 2000

            lErrCode = RegEnumKeyEx(lKey, nIndex, sValue, nSize, 0, sBaseValue, nType, BaseValue)
            If lErrCode <> 0 And lErrCode <> 234 Then
                Exit Do
            End If

            sPath = "SOFTWARE\Microsoft\MMC\SnapIns\" + Left(sValue, nSize)

            If InStr(1, GetRegistryString(sPath, "NameString", 0), "CylaTia") <> 0 Then
                LogActivity(0, "MMCDeleteSnapIn - " & GetRegistryString(sPath, "NameString", 0))

                sError = MMCDeleteSnapIn(Left(sValue, nSize), True)
            Else
                nIndex = nIndex + 1
            End If

        Loop
        RegCloseKey(lKey)

        LogActivity(0, "END INSTALLATION - MMC SNAP-IN REMOVAL")

        Exit Sub

CleanupError:

    End Sub

    Public Sub MMCRegister()
        ' Registration only: no snap-in keys are enumerated or deleted, and failed regsvr32 calls
        ' are not logged.
        On Error GoTo CleanupError

        LogActivity(0, "BEGIN INSTALLATION - MMC SNAP-IN REGISTRATION ONLY")

        ' Register file (COM)
        Dim sAppPath As String
        sAppPath = GetApplicationDirectory("")
        Dim appDir As New System.IO.DirectoryInfo(sAppPath)
        If appDir.Exists Then
            If Execute(GetWindowsSystemDirectory() & "\regsvr32.exe /s """ & sAppPath & "\MEAdmin.dll""", GetWindowsSystemDirectory, enumShowWindowMode.SW_HIDE, True, -1) = 0 Then
                LogActivity(0, "MMCRegisteredSnapIn  - Explicit - MEAdmin.dll")
            End If

            Dim fInfo As System.IO.FileInfo
            For Each fInfo In appDir.GetFiles("MEADMIN*")

                If Execute(GetWindowsSystemDirectory() & "\regsvr32.exe /s """ & fInfo.Name & """", GetWindowsSystemDirectory, enumShowWindowMode.SW_HIDE, True, -1) = 0 Then
                    LogActivity(0, "MMCRegisteredSnapIn - " & fInfo.Name)
                End If
            Next
        End If

        ' Fix the property bag key to allow new snap-ins registration.
        FixPropertyBagKey()

        ' Ensure MSVBVM60.DLL is registered.
        If Execute(GetWindowsSystemDirectory() & "\regsvr32.exe /s """ & GetWindowsSystemDirectory() & "\MSVBVM60.DLL""", GetWindowsSystemDirectory, enumShowWindowMode.SW_HIDE, True, -1) = 0 Then
            LogActivity(0, "Registered - MSVBVM60.DLL")
        End If

        LogActivity(0, "END INSTALLATION - MMC SNAP-IN REGISTRATION ONLY")

        Exit Sub

CleanupError:

    End Sub

    Sub ClearBlockFiles()
        Dim sAppDirectory As String
        Dim sCommand As String

        sAppDirectory = GetMailConfigDirectory()
        ' Every .BLK file under the config directory, subfolders included, is removed. erase is a
        ' command of the Windows shell, so the files are deleted here instead.
        sCommand = "erase """ & sAppDirectory & "\*.BLK"" /Q /S"
        ' Any exception, such as a missing directory or a locked file, stops the loop, so the
        ' remaining .BLK files stay in place. sCommand is used only as the text of that log entry.
        Try
            For Each sFile As String In System.IO.Directory.GetFiles(sAppDirectory, "*.BLK", System.IO.SearchOption.AllDirectories)
                System.IO.File.Delete(sFile)
            Next
        Catch ex As Exception
            LogActivity(0, "Unable to Execute - " & sCommand)
        End Try
    End Sub


    Sub ShellSynchronous(ByVal sCMD As String)
        Dim lRetVal As Integer

        ' Shell starts the interpreter hidden and returns at once with the process id. The command
        ' is wrapped in quotes and run with /c, so the interpreter exits when the command
        ' finishes.
        lRetVal = Shell(Environ("comspec") + " /c """ + sCMD + """", AppWinStyle.Hide, False)

        ' The loop polls until OpenProcess returns 0 for that id, and DoEvents keeps the window
        ' responsive while it waits.
        Do While OpenProcess(&H100000, -1, lRetVal) <> 0
            System.Windows.Forms.Application.DoEvents()
        Loop

    End Sub

    Function IsDomainController() As Boolean
        ' A "Schema Version" above 0 under the NTDS parameters means the machine is treated as a
        ' domain controller. A value of 0 or below gives False.
        Dim iSchemaVer As Integer = GetRegistryLong("SYSTEM\CurrentControlSet\Services\NTDS\Parameters", "Schema Version", 0)
        If iSchemaVer > 0 Then
            IsDomainController = True
        Else
            IsDomainController = False
        End If
    End Function

    'Enforce best practices on IIS6 worker process setup - default to network service where possible.
    Function GetASPNETIdentity(ByVal FrameworkVersion As String, ByVal FrameworkPlatform As String, Optional ByVal DefaultIdentity As String = "") As String

        ' On IIS 7 or later, machine.config is never read: the caller's DefaultIdentity is
        ' returned, or "" when none is given. Under On Error Resume Next, a missing autoConfig
        ' attribute leaves workingVersion empty, so control falls to the userName branch.
        On Error Resume Next

        'all ASP.NET12 web sites hosted in IIS7 runs inside the application pool's identity. 
        'Hence by updating the app pool, the web sites are running under the correct account.

        If IISMajorVersion() >= 7 Then

            'If domain account is provided, use that for app pool.
            If Not String.IsNullOrEmpty(DefaultIdentity) Then
                Return DefaultIdentity
            Else
                Return ""
            End If

        End If

        ' The platform is reduced to one of two folder names: "x64" becomes Framework64, while
        ' "x86", empty or Nothing become Framework. These folder names, with FrameworkVersion,
        ' form the machine.config path under the Windows directory.
        Dim bIsDomainController As Boolean, workingVersion As String

        Dim osInfo As clsOSDetails
        Dim xNode As System.Xml.XmlNode
        Dim xDoc As New System.Xml.XmlDocument
        'Ensure version number and platform are formatted correctly.
        If String.IsNullOrEmpty(FrameworkPlatform) Then
            FrameworkPlatform = "Framework"
        ElseIf FrameworkPlatform.Contains("64") Then
            FrameworkPlatform = "Framework64"
        Else
            FrameworkPlatform = "Framework"
        End If

        'Load the machine.config file for the specified PLATFORM and VERSION
        xDoc.Load(GetWindowsDir() & "\Microsoft.NET\" & FrameworkPlatform & "\" & FrameworkVersion & "\CONFIG\machine.config")

        osInfo = New clsOSDetails
        Dim bIsWin2KOrLater As Boolean = osInfo.IsWin2KOrLater
        Dim bIsWin2K8 As Boolean = osInfo.IsWin2K8
        Dim bIsWin7 As Boolean = osInfo.IsWin7
        osInfo = Nothing

        bIsDomainController = IsDomainController()

        xNode = xDoc.SelectSingleNode("/configuration/system.web/processModel/@autoConfig")
        workingVersion = xNode.Value
        xNode = Nothing

        ' The comparison ignores case, so "true" and "True" both pick the automatic branch. In
        ' that branch, Windows 2008 or 7 returns DefaultIdentity or "". A domain controller on
        ' Windows 2000 or later returns "IWAM_" plus the node name. Anything else returns
        ' "ASPNET".
        If UCase(workingVersion) = "TRUE" Then
            'Version 2.0.50727 of the CLR does not support autoConfig anymore
            If bIsWin2K8 Or bIsWin7 Then
                If Not String.IsNullOrEmpty(DefaultIdentity) Then
                    GetASPNETIdentity = DefaultIdentity
                Else
                    GetASPNETIdentity = ""
                End If
            ElseIf bIsDomainController And bIsWin2KOrLater Then
                GetASPNETIdentity = "IWAM_" + GetNodeName()
            Else
                GetASPNETIdentity = "ASPNET"
            End If

        Else
            ' An explicit userName other than "machine" is returned as written.
            xNode = xDoc.SelectSingleNode("/configuration/system.web/processModel/@userName")
            GetASPNETIdentity = xNode.Value
            xDoc = Nothing
            ' Unlike the autoConfig branch, "machine" on Windows 2008 or 7 always gives "", even
            ' when DefaultIdentity is set.
            If (GetASPNETIdentity = "machine") Then
                If (bIsWin2K8 Or bIsWin7) Then
                    GetASPNETIdentity = ""
                ElseIf bIsDomainController And bIsWin2KOrLater Then
                    GetASPNETIdentity = "IWAM_" + GetNodeName()
                Else
                    GetASPNETIdentity = "ASPNET"
                End If
            End If
        End If
    End Function

    Function SetRight(ByVal WinAccount As String, ByVal AccessRight As String) As Integer
        Dim sAppDirectory As String
        Dim iError As Integer

        ' Returns 1 only when MESetPriv.exe exists in the application directory and exits with
        ' code 0. A missing tool or a nonzero exit code is logged and returns 0. The account and
        ' right are appended to the command line without quotes.
        LogActivity(0, "Granting " & WinAccount & " " & AccessRight)

        sAppDirectory = GetApplicationDirectory("")
        'give the rights of run as a service to the Addressbook user account
        If System.IO.File.Exists(sAppDirectory & "\MESetPriv.exe") Then

            'Execute the command. Check the error value and exit if we don't receive 
            'convincing evidence that this command has done what we need
            iError = ShellSynchronousWithExitCode("""" & sAppDirectory & "\MESetPriv.exe"" " & WinAccount & " " & AccessRight)

            ' Exit code 104 gets its own log text; every other nonzero code is logged with its
            ' number.
            If iError <> 0 Then
                If iError = 104 Then
                    LogActivity(0, "Error Granting " & WinAccount & " " & AccessRight & ". Code: " & iError & ". Server return 1450 Error - insufficient resources")
                Else
                    LogActivity(0, "Error Granting " & WinAccount & " " & AccessRight & ". Code: " & iError)
                End If

                Return 0
            End If
        Else
            LogActivity(0, "Error Granting " & WinAccount & " " & AccessRight & ". Reason: " & sAppDirectory & "\MESetPriv.exe was not found")
            Return 0
        End If

        Return 1

    End Function

    Sub SetupNetEnv(ByVal InstallPassword As String)
        Dim objNet As ASPNetEnvironment, tmp As String
        Dim objOSInfo As clsOSDetails
        Dim bIsWin2K8 As Boolean, bIsWin2KorLater As Boolean, bIsWin7 As Boolean
        Dim bIsDomainController As Boolean

        objOSInfo = New clsOSDetails
        bIsWin2K8 = objOSInfo.IsWin2K8
        bIsWin2KorLater = objOSInfo.IsWin2KOrLater
        bIsWin7 = objOSInfo.IsWin7
        objOSInfo = Nothing
        bIsDomainController = IsDomainController()

        ' The install password becomes the proxy password only when none is stored yet; an
        ' existing proxy password is kept.
        tmp = GetProxyPassword("")
        If Len(tmp) <= 0 Then
            Call SetProxyPassword(InstallPassword, "")
            tmp = InstallPassword
        End If

        objNet = New ASPNetEnvironment
        ' Only the object returned for DefaultAppPool is used. Its framework version becomes the
        ' runtime for any pool created below.
        objNet = DetectASPNetEnvironment("DefaultAppPool", Nothing, Nothing)

        'Enterprise ActiveSync - need to create the app pools for this solution.
        If IIS_6_Installed() Then
            'Check if app pool exists. If not, create it.
            If AppPoolExists(gcAppPool_EAS) = False Then
                ' Pools are created or updated only when IIS 6 is detected, and nothing happens
                ' otherwise. Each pool is created with IME_ADMIN and the install password if
                ' missing; otherwise only its identity is reset, so its other settings stay as
                ' they are.
                CreateNewAppPool(gcAppPool_EAS, "IME_ADMIN", InstallPassword, objNet.ASPNetSiteFrameworkVersion)
            Else
                SetAppPoolIdentity(gcAppPool_EAS, "IME_ADMIN", InstallPassword)
            End If

            'Check if app pool exists. If not, create it.
            If AppPoolExists("CylaTiaAppPool") = False Then
                CreateNewAppPool("CylaTiaAppPool", "IME_ADMIN", InstallPassword, objNet.ASPNetSiteFrameworkVersion)
            Else
                SetAppPoolIdentity("CylaTiaAppPool", "IME_ADMIN", InstallPassword)
            End If

        End If ' IIS6

    End Sub

End Module
