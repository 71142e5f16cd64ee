' Provides the installer's helper routines: configuring the web server's application sites,
' setting file and directory permissions, granting rights to Windows accounts, reading registry
' and COM+ catalog entries, and running external commands. The web-server routines follow one
' pattern. When ConfigurableWebServerIsAvailable returns true, they get a manager from
' GetWebServerManagerFactory, find the site or applications for an alias, change them, and call
' CommitChanges. A COMException whose message says the service has not been started is logged and
' swallowed, and any other is rethrown. The permission routines check existing access first, and
' call FailSafeCaclsGrant or a CACLS command only when access is missing or a reset is forced. The
' privilege routines chain SetRight calls so that the first result other than 1 stops the chain.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports MTSAdmin
Imports Microsoft.Win32
Imports CylaTia.Administration.Web.Servers
Imports CylaTia.Administration.Web
Imports CylaTia.Platform
Imports CylaTia.Administration

Module modMain
    ''' <summary>
    ''' Access right passed to OpenProcess by ShellSynchronousA, which only needs to know whether
    ''' the process can still be opened.
    ''' </summary>
    Private Const SYNCHRONIZE = &H100000
    ''' <summary>
    ''' Used in two ways: as the exit code a running process reports in
    ''' ShellSynchronousWithExitCode, and as the RegEnumKeyEx return value that ends the subkey
    ''' loops in FixAVKeys and FixAntiSpamKeys.
    ''' </summary>
    Private Const STILL_ACTIVE = &H103 '(and 259 decimal).
    Private Const PROCESS_QUERY_INFORMATION = &H400

    Private Declare Function GetModuleUsage Lib "Kernel" (ByVal hModule As Short) As Short

    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

    Private Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Integer) As Integer

    Private Declare Function OpenProcess Lib "kernel32" (ByVal dwAccess As Integer, ByVal fInherit As Short, ByVal hObject As Integer) As Integer
    Private Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As Integer, ByRef lpExitCode As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer

    ''' <summary>
    ''' Decides that the mobile component is installed only from the presence of its web.config
    ''' under the application directory; no other file or registry entry is checked.
    ''' </summary>
    Public Function MobileInstalled() As Boolean
        Dim sPath As String
        sPath = GetApplicationDirectory("") & "\NetMobile\web.config"
        MobileInstalled = FileExists(sPath)
    End Function

    ''' <summary>
    ''' Same presence test as MobileInstalled, applied to the NetProtocol folder's web.config.
    ''' </summary>
    Public Function ProtocolRouterInstalled() As Boolean
        Dim sPath As String
        sPath = GetApplicationDirectory("") & "\NetProtocol\web.config"
        ProtocolRouterInstalled = FileExists(sPath)
    End Function

    ''' <summary>
    ''' Returns False when no configurable web server is available and when the web service is
    ''' stopped, so False covers both "no site" and "could not check".
    ''' </summary>
    Public Function SiteAliasExists(ByRef AliasName As String) As Boolean
        ' this does not try to create the site; checks only
        SiteAliasExists = False

        ' For Webserver 2.0 consider the site does not exist only if the alias is not found.
        ' It doesn't matter if the application pool is stopped.

        If ConfigurableWebServerIsAvailable() Then
            Try
                Using manager As IWebServerManager = GetWebServerManagerFactory.InstantiateManager()
                    ' The False argument takes the slot that SetApplicationWebSiteProxyAccount
                    ' fills from bAllowCreation, so this lookup does not create a missing site.
                    Dim appSite As IWebSite = GetCylaTiaAppSite(manager, AliasName, False)
                    SiteAliasExists = Not appSite Is Nothing
                End Using
            Catch ex As COMException

                ' If the service is not started, this exception occurs.
                ' Nothing to do, but we do want to log the fact.
                If ex.Message.Contains("The service has not been started.") Then
                    LogActivity(0, String.Format("IIS is not running; it cannot be configured. Detail: {0}", ex.ToString))
                Else
                    ' Throw; cannot be resolved by the installer.
                    Throw
                End If
            End Try
        End If
    End Function

    ''' <summary>
    ''' Unlike SiteAliasExists, this passes True to GetCylaTiaAppSite, so the site may be created.
    ''' It then sets the root application's proxy user to IME_USER and saves.
    ''' </summary>
    Public Sub EnsureWebSiteExists(ByRef AliasName As String, ByRef InstallPassword As String, ByRef bForceAppCreate As Boolean)
        If ConfigurableWebServerIsAvailable() Then
            Try
                Using manager As IWebServerManager = GetWebServerManagerFactory.InstantiateManager()
                    Dim appSite As IWebSite = GetCylaTiaAppSite(manager, AliasName, True)
                    If appSite Is Nothing Then

                    Else
                        SetWebProxyUserAccount(appSite.RootApplication, "IME_USER", InstallPassword, bForceAppCreate)
                        ' The proxy account change is committed before SetDefaultFooter is called,
                        ' so the footer step starts from saved configuration.
                        manager.CommitChanges()
                        SetDefaultFooter(appSite, False)
                    End If
                End Using
            Catch ex As COMException

                ' If the service is not started, this exception occurs.
                ' Nothing to do, but we do want to log the fact.
                If ex.Message.Contains("The service has not been started.") Then
                    LogActivity(0, String.Format("IIS is not running; it cannot be configured. Detail: {0}", ex.ToString))
                Else
                    ' Throw; cannot be resolved by the installer.
                    Throw
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sets the proxy user only on the site's root application. bAllowCreation decides whether a
    ''' missing site may be created. With the default of True, a call with just the three required
    ''' arguments can create the site.
    ''' </summary>
    Public Sub SetApplicationWebSiteProxyAccount(ByRef AliasName As String, ByRef InstallPassword As String, ByRef bForceAppCreate As Boolean, Optional ByRef IIS6Installed As Boolean = False, Optional ByRef IIS5UserAccount As String = "", Optional ByRef IIS5UserPassword As String = "", Optional ByRef bAllowCreation As Boolean = True)
        If ConfigurableWebServerIsAvailable() Then
            Dim user As String = "IME_USER"
            Try
                Using manager As IWebServerManager = GetWebServerManagerFactory.InstantiateManager()
                    ' The null check means a factory that returns no manager makes the whole call
                    ' a silent no-op.
                    If manager IsNot Nothing Then
                        Dim appSite As IWebSite = GetCylaTiaAppSite(manager, AliasName, bAllowCreation)
                        If Not appSite Is Nothing Then
                            LogActivity(0, String.Format("(SetApplicationWebSiteProxyAccount): Setting CylaTia Site=""{0}"" to Authenticate as Proxy User: {1}", appSite.Name, user))

                            SetWebProxyUserAccount(appSite.RootApplication, user, InstallPassword, bForceAppCreate)
                            manager.CommitChanges()

                        End If
                    End If
                End Using
            Catch ex As COMException
                ' If the service is not started, this exception occurs.
                ' Nothing to do, but we do want to log the fact.
                If ex.Message.Contains("The service has not been started.") Then
                    LogActivity(0, String.Format("IIS is not running; it cannot be configured. Detail: {0}", ex.ToString))
                Else
                    ' Throw; cannot be resolved by the installer.
                    Throw
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Applies the proxy user to every application that FindApplications returns for the alias, not
    ''' just the root. A single CommitChanges after the loop saves them together, so an exception
    ''' partway through saves none of them.
    ''' </summary>
    Public Sub SetAllWebSiteProxyAccounts(ByRef AliasName As String, ByRef InstallPassword As String, ByRef bForceAppCreate As Boolean, Optional ByRef IIS6Installed As Boolean = False, Optional ByRef IIS5UserAccount As String = "", Optional ByRef IIS5UserPassword As String = "", Optional ByRef bAllowCreation As Boolean = True)
        If ConfigurableWebServerIsAvailable() Then
            Dim user As String = "IME_USER"
            Try
                Using manager As IWebServerManager = GetWebServerManagerFactory.InstantiateManager()
                    LogActivity(0, String.Format("(SetAllWebSiteProxyAccounts): Setting proxy user for ROOT/{0} to {1}", AliasName, user))
                    For Each app As IApplication In modIISLibrary.FindApplications(manager, AliasName, True)
                        SetWebProxyUserAccount(app, user, InstallPassword, bForceAppCreate)
                    Next
                    manager.CommitChanges()
                End Using
            Catch ex As COMException
                ' If the service is not started, this exception occurs.
                ' Nothing to do, but we do want to log the fact.
                If ex.Message.Contains("The service has not been started.") Then
                    LogActivity(0, String.Format("IIS is not running; it cannot be configured. Detail: {0}", ex.ToString))
                Else
                    ' Throw; cannot be resolved by the installer.
                    Throw
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' sFWVersion is ByRef and is also an output. If the caller passes "", it is filled from the
    ''' first application whose pool exists, and then reused for every later application.
    ''' </summary>
    Public Sub UpdateAllVirtualDirectoryNetVersion(ByVal AliasName As String, ByRef sFWVersion As String)
        If ConfigurableWebServerIsAvailable() Then
            Try
                LogActivity(0, "Updating all web site virtual directory script maps for " & AliasName)

                Using manager As IWebServerManager = GetWebServerManagerFactory.InstantiateManager()
                    For Each app As IApplication In FindApplications(manager, AliasName, True)
                        If manager.ApplicationPools.ContainsKey(app.ApplicationPoolName) Then
                            ' Example: the caller passes "", the first application's pool reports
                            ' "v4.0", and the second application's pool reports something else.
                            ' Both applications are configured with "v4.0", and the caller's
                            ' variable holds "v4.0" afterwards.
                            If sFWVersion = "" Then
                                Dim pool As IApplicationPool = manager.ApplicationPools(app.ApplicationPoolName)
                                sFWVersion = pool.ManagedRuntimeVersion
                            End If
                        End If
                        ' This runs even when the pool lookup failed, so an application without a
                        ' known pool gets whatever version is current, possibly "".
                        ConfigureVirtualDirectoryFrameworkSiteMaps(manager, app, sFWVersion)
                    Next
                End Using

            Catch ex As COMException
                ' If the service is not started, this exception occurs.
                ' Nothing to do, but we do want to log the fact.
                If ex.Message.Contains("The service has not been started.") Then
                    LogActivity(0, String.Format("IIS is not running; it cannot be configured. Detail: {0}", ex.ToString))
                Else
                    ' Throw; cannot be resolved by the installer.
                    Throw
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' PathName must be a volume root such as "C:\" for GetVolumeInformation to describe the
    ''' volume. Any runtime error jumps to the handler and leaves the default False.
    ''' </summary>
    Public Function IsNTFS(ByRef PathName As String) As Boolean
        On Error GoTo ErrorHandler

        Dim sBuf As New String(Chr(0), 255), sFileSysBuf As New String(Chr(0), 255)
        Dim retVal As Integer, volSerialNum As Integer, x As Integer
        Dim maxFilenameLen As Integer, flags As Integer

        retVal = GetVolumeInformation(PathName, sBuf, 256, volSerialNum, _
                                        maxFilenameLen, flags, sFileSysBuf, 256)

        ' The file system name is null-terminated inside a null-filled buffer. If the call fails,
        ' the buffer stays all nulls, x is 1, Left returns "", and the result is False.
        x = InStr(1, sFileSysBuf, Chr(0))
        If x > 0 Then
            ' The comparison ignores case: "ntfs" and "NTFS" both give True, and "FAT32" gives
            ' False.
            IsNTFS = (UCase(Left(sFileSysBuf, x - 1)) = "NTFS")
        Else
            IsNTFS = False
        End If

        Exit Function
ErrorHandler:
    End Function

    Private Function TestFunc(ByVal lVal As Integer) As Short
        If (lVal And &H8000) = 0 Then
            TestFunc = lVal And &HFFFF
        Else
            TestFunc = &H8000 Or (lVal And &H7FFF)
        End If
    End Function

    Public Function GetACLEditMode() As Integer
        GetACLEditMode = GetRegistryLong("SOFTWARE\CylaTia\CylaTia\System", "ACL Edit Mode", 0)
    End Function

    ''' <summary>
    ''' Blocks until the started process exits and returns its exit code. Exceptions from Start, for
    ''' example a missing executable, reach the caller.
    ''' </summary>
    Public Function ShellCommand(ByRef CommandLine As String) As Integer
        ' Runs the Process and Returns the Exit Code.

        Dim iSpaceLocation As Integer
        Dim iExitCode As Integer
        Dim pInstallFile As New Process
        ' Splits at the first space: the text before it is the program and the rest is the
        ' arguments. For "cmd /c echo y| CACLS ...", FileName is "cmd" and Arguments is "/c echo
        ' y| CACLS ...". A program path that contains a space is therefore split in the wrong
        ' place.
        iSpaceLocation = CommandLine.IndexOf(" ")
        ' A leading space gives an index of 0, so the whole line, space included, is used as the
        ' file name.
        If iSpaceLocation > 0 Then
            pInstallFile.StartInfo.FileName = CommandLine.Substring(0, iSpaceLocation)
            pInstallFile.StartInfo.Arguments = CommandLine.Substring(iSpaceLocation + 1)
        Else
            pInstallFile.StartInfo.FileName = CommandLine
        End If
        pInstallFile.Start()
        pInstallFile.WaitForExit()
        iExitCode = pInstallFile.ExitCode
        Return iExitCode
    End Function

    ''' <summary>
    ''' Returns True whenever the file exists, whether a grant was made or was not needed. It
    ''' returns False when the file is missing or an exception is caught.
    ''' </summary>
    Public Function GrantFileOwnerReadAccess(ByRef Path As String, ByRef Owner As String, ByRef bForcePermissionReset As Boolean) As Boolean
        Try
            If File.Exists(Path) Then
                ' Or does not short-circuit, so HasAccessToFile runs even when
                ' bForcePermissionReset already forces the grant.
                If Not (HasAccessToFile(Owner, Path, FileSystemRights.Read, True)) Or bForcePermissionReset Then
                    LogActivity(0, "Grant Owner File Read Access: Granting " & Owner & " access to " & Path)
                    ' "R" requests read access. The False argument asks for no inheritance, which
                    ' fits a single file.
                    FailSafeCaclsGrant(Path, Owner, "R", False)
                Else
                    LogActivity(0, "Grant Owner File Read Access: " & Owner & " already has access to " & Path)
                End If
                GrantFileOwnerReadAccess = True
            Else
                LogActivity(0, "GrantFileOwnerReadAccess: File does not exist. Could not locate File " & Path)
                GrantFileOwnerReadAccess = False
            End If

        Catch ex As Exception
            LogActivity(0, "Error in GrantDirectoryOwnerFileReadAccess:" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates the directory if it is missing and ignores any creation failure here. The existence
    ''' check below turns such a failure into a False result.
    ''' </summary>
    Public Function GrantDirectoryOwnerReadAccess(ByRef Path As String, ByRef Owner As String, ByRef bForcePermissionReset As Boolean) As Boolean
        Try
            If Not IO.Directory.Exists(Path) Then
                IO.Directory.CreateDirectory(Path)
            End If
        Catch ex As Exception

        End Try
        Try
            If Not IO.Directory.Exists(Path) Then
                LogActivity(0, "GrantDirectoryOwnerReadAccess: Path does not exist. Could not locate path " & Path)
                GrantDirectoryOwnerReadAccess = False
                Exit Function
            Else
                LogActivity(0, "Grant Owner Read Access: Granting " & Owner & " access to " & Path)
                ' Read access is checked with the same flag values that GrantFileOwnerReadAccess
                ' uses. A forced reset re-applies the grant even when access is already present.
                If Not (HasAccessToDirectory(Owner, Path, FileSystemRights.Read, True)) Or bForcePermissionReset Then
                    ' True asks FailSafeCaclsGrant to let the read grant propagate into the
                    ' directory's contents.
                    FailSafeCaclsGrant(Path, Owner, "R", True)
                Else
                    LogActivity(0, "Grant Owner Read Access: " & Owner & " already has access to " & Path)
                End If
                GrantDirectoryOwnerReadAccess = True
            End If
        Catch ex As Exception
            LogActivity(0, "Error in GrantDirectoryOwnerReadAccess:" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accepts a file or a directory path. bForceReset defaults to True, so CACLS runs unless a
    ''' caller passes False and the owner lacks read access.
    ''' </summary>
    Public Function DenyDirectoryOwnerAccess(ByRef Path As String, ByRef Owner As String, Optional bForceReset As Boolean = True) As Boolean

        ' Resume Next covers only the existence checks. The handler set further down takes over
        ' for the rest, and on error the result stays False.
        On Error Resume Next
        Dim commandline As String

        If Not IO.Directory.Exists(Path) And Not File.Exists(Path) Then
            LogActivity(0, "DenyDirectoryOwnerAccess: Path does not exist. Could not locate path " & Path)
            DenyDirectoryOwnerAccess = False
            Exit Function
        End If

        On Error GoTo ErrorHandler

        LogActivity(0, "Deny Owner Read Access: Denying " & Owner & " access to " & Path)

        If HasAccessToDirectory(Owner, Path, FileSystemRights.Read, True) Or bForceReset Then
            ' "echo y|" answers CACLS's confirmation prompt. /t recurses, /e edits the existing
            ' ACL instead of replacing it, /c continues past errors, and /D adds a deny entry for
            ' Owner.
            commandline = "cmd /c echo y| CACLS " & Chr(34) & Path & Chr(34) & " /t /e /c /D " & Chr(34) & Owner & Chr(34)
            LogActivity(0, "Running:" & commandline)
            ' The exit code from ShellCommand is not inspected. A True result means the command
            ' was run or skipped, not that the deny entry was applied.
            ShellCommand(commandline)
        Else
            LogActivity(0, "Deny Owner Read Access: " & Owner & " is already denied access to " & Path)
        End If

        DenyDirectoryOwnerAccess = True
        Exit Function
ErrorHandler:
        LogActivity(0, "Error in DenyDirectoryOwnerAccess:" & Err.Number & " " & Err.Description)
    End Function

    ''' <summary>
    ''' Grants full control ("F") to Owner when Modify access is missing or a reset is forced. An
    ''' empty or null Owner returns False before anything is touched.
    ''' </summary>
    Public Function GrantOwnerAccess(ByRef Path As String, ByRef Owner As String, ByRef bForcePermissionReset As Boolean, Optional ByRef bPrompt As Boolean = False, Optional ByRef bCheckMask As Boolean = True, Optional bCreate As Boolean = True) As Boolean

        If String.IsNullOrEmpty(Owner) Then Exit Function

        Dim bPropInherit As Boolean = True
        Dim bPathIsFile As Boolean = File.Exists(Path)
        ' A file has no children, so propagation to inheriting objects is turned off for it.
        If bPathIsFile Then
            bPropInherit = False
        End If
        If Not IO.Directory.Exists(Path) And Not bPathIsFile Then
            ' Creation failures are ignored here. The existence check that follows reports them as
            ' False.
            If bCreate Then
                Try
                    MkDir(Path)
                Catch ex As Exception

                End Try
            End If
        End If

        If Not IO.Directory.Exists(Path) And Not File.Exists(Path) Then
            LogActivity(0, "GrantDirectoryOwnerAccess: Path does not exist. Could not locate path " & Path)
            GrantOwnerAccess = False
            Exit Function
        End If

        Try
            ' bCheckMask is passed through to HasAccessToDirectory and decides how strictly the
            ' existing access is compared.
            If Not HasAccessToDirectory(Owner, Path, FileSystemRights.Modify, bCheckMask) Or bForcePermissionReset Then
                If bPrompt Then
                    ' If the user answers anything other than Yes, the function returns False
                    ' without changing permissions.
                    If MsgBox("CylaTia MEInstaller is about to reset the permissions on messages and folders within the Message Store. This could take hours to execute depending on the size of the message store. Do you wish to reset these permissions?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.SystemModal) <> MsgBoxResult.Yes Then
                        Exit Function
                    End If
                End If
                FailSafeCaclsGrant(Path, Owner, "F", bPropInherit)
            Else
                LogActivity(0, "Grant Owner Access: " & Owner & " already has access to " & Path)
            End If
            GrantOwnerAccess = True
        Catch ex As Exception
            LogActivity(0, "Error in GrantDirectoryOwnerAccess:" & Err.Number & " " & Err.Description)
        End Try

    End Function

    ''' <summary>
    ''' Looks up the COM+ package named Packagename, shuts it down, and logs the ProgID of each of
    ''' its components. Any catalog error leaves the sub silently through the handler.
    ''' </summary>
    Public Sub ShowDLLsInPackage(ByVal Packagename As String)
        Dim vCat As New MTSAdmin.Catalog
        Dim vCatCollection As MTSAdmin.ICatalogCollection
        Dim vCatPackageCollection As MTSAdmin.ICatalogCollection
        Dim vCatUtil As Object
        Dim I As Integer
        Dim N As Integer
        Dim sAppId As String

        sAppId = ""

        On Error GoTo ErrorHandler

        vCatPackageCollection = vCat.GetCollection("Packages")
        vCatPackageCollection.Populate()

        ' The scan runs backwards and stops at the first match, so if two packages share a name,
        ' only the one nearer the end of the collection is used.
        For N = vCatPackageCollection.Count - 1 To 0 Step -1
            If vCatPackageCollection.Item(N).Value("Name") = Packagename Then
                sAppId = vCatPackageCollection.Item(N).Value("ID")

                vCatUtil = vCatPackageCollection.GetUtilInterface
                ' The package is shut down as soon as it is found, before its components are
                ' listed.
                Call vCatUtil.ShutdownPackage(vCatPackageCollection(N).Value("ID"))

                Exit For
            End If
        Next

        ' An empty sAppId means no package had that name. This case is logged as expected, not
        ' treated as an error.
        If Len(sAppId) > 0 Then
            vCatCollection = vCatPackageCollection.GetCollection("ComponentsInPackage", sAppId)
            vCatCollection.Populate()
            For I = vCatCollection.Count - 1 To 0 Step -1
                LogActivity(0, vCatCollection(I).Value("ProgID"))
            Next
        Else
            LogActivity(0, "Could not find package. This is expected.")
        End If

        vCatUtil = Nothing
        vCatCollection = Nothing
        vCatPackageCollection = Nothing
        Exit Sub

ErrorHandler:
        Exit Sub

    End Sub

    ''' <summary>
    ''' Collects the names of every subkey under the MTA Filters key into a comma-separated list and
    ''' passes it to SetAVProcessOrder. If the key cannot be opened, the list is "", and "" is still
    ''' passed on.
    ''' </summary>
    Public Sub FixAVKeys()
        On Error GoTo AVKeyErrorHandler

        Dim hKey As Integer, lAVAppsCount As Integer, lCurrentSubKey As Integer, lRetVal As Integer, sKeyName As String, tFiletime As modRegistry.FILETIME, sAVAppsKeyList As String

        sAVAppsKeyList = ""
        ' The final hKey argument receives the opened handle, and a return of 0 means success. The
        ' handle is closed after enumeration.
        lRetVal = RegOpenKeyEx(&H80000002, "SOFTWARE\CylaTia\CylaTia\Agents\MTA\Filters", 0, 63, hKey)

        If lRetVal = 0 Then
            ' Enum the keys
            lCurrentSubKey = 0
            lAVAppsCount = 255

            sKeyName = Space(255)
            ' RegEnumKeyEx uses lAVAppsCount as both input and output: the buffer size going in
            ' and the name length coming out. The loop ends only when the call returns 259, the
            ' value of STILL_ACTIVE, which Win32 uses to report no more items.
            Do While RegEnumKeyEx(hKey, lCurrentSubKey, sKeyName, lAVAppsCount, 0, vbNullString, 0, tFiletime) <> STILL_ACTIVE
                If Len(sAVAppsKeyList) = 0 Then
                    ' Left trims the space padding to the returned length. Subkeys "A" and "B"
                    ' produce the list "A,B".
                    sAVAppsKeyList = Left(sKeyName, lAVAppsCount)
                Else
                    sAVAppsKeyList = sAVAppsKeyList & "," & Left(sKeyName, lAVAppsCount)
                End If

                lCurrentSubKey = lCurrentSubKey + 1
                ' The buffer and the size are reset each pass because the previous call shrank
                ' lAVAppsCount to the last name's length.
                sKeyName = Space(255)
                lAVAppsCount = 255
            Loop

            RegCloseKey(hKey)
        Else
            ' key does not exist
        End If

        SetAVProcessOrder(sAVAppsKeyList)

        Exit Sub

AVKeyErrorHandler:

        Exit Sub
    End Sub
    ''' <summary>
    ''' Deletes the Security subkey under the main CylaTia key and returns True whatever the
    ''' deletion does.
    ''' </summary>
    Public Function RemoveCylaTia() As Boolean
        ' Remove older CylaTia Pre V201
        DeleteRegistryKey("SOFTWARE\CylaTia\CylaTia", "Security", 0)
        RemoveCylaTia = True
    End Function

    ''' <summary>
    ''' Same enumeration as FixAVKeys, run over the SMTP Reverse DNS Blacklist subkeys. The list is
    ''' passed to SetAntiSpamProcessOrder, and "" is passed when the key cannot be opened.
    ''' </summary>
    Public Sub FixAntiSpamKeys()
        On Error GoTo ASKeyErrorHandler

        Dim hKey As Integer, lASAppsCount As Integer, lCurrentSubKey As Integer, lRetVal As Integer, sKeyName As String, tFiletime As modRegistry.FILETIME, sASAppsKeyList As String

        sASAppsKeyList = ""
        lRetVal = RegOpenKeyEx(&H80000002, "SOFTWARE\CylaTia\CylaTia\Connectors\SMTP\Reverse DNS Blacklist", 0, 63, hKey)

        If lRetVal = 0 Then
            ' Enum the keys
            lCurrentSubKey = 0
            lASAppsCount = 255

            sKeyName = Space(255)
            Do While RegEnumKeyEx(hKey, lCurrentSubKey, sKeyName, lASAppsCount, 0, vbNullString, 0, tFiletime) <> STILL_ACTIVE
                If Len(sASAppsKeyList) = 0 Then
                    sASAppsKeyList = Left(sKeyName, lASAppsCount)
                Else
                    sASAppsKeyList = sASAppsKeyList & "," & Left(sKeyName, lASAppsCount)
                End If

                lCurrentSubKey = lCurrentSubKey + 1
                sKeyName = Space(255)
                lASAppsCount = 255
            Loop

            RegCloseKey(hKey)
        Else
            ' key does not exist
        End If

        SetAntiSpamProcessOrder(sASAppsKeyList)

        Exit Sub

ASKeyErrorHandler:

        Exit Sub
    End Sub

    ''' <summary>
    ''' Grants a fixed sequence of rights. Each step runs only if the previous SetRight returned 1,
    ''' so the first result other than 1 stops the chain. Example: if SeBatchLogonRight returns 0,
    ''' the rights after it are skipped.
    ''' </summary>
    Public Sub SetAdminPrivileges(ByVal WinAccount As String)
        Dim lResult As Long
        Dim lValue As Integer
        Dim oTest As clsOSDetails

        On Error GoTo GenNTEventLogError

        LogActivity(0, "Setting account privileges for " & WinAccount)

        lValue = SetRight(WinAccount, "SeTcbPrivilege")
        If lValue = 1 Then lValue = SetRight(WinAccount, "SeNetworkLogonRight")
        If lValue = 1 Then lValue = SetRight(WinAccount, "SeBatchLogonRight")
        If lValue = 1 Then lValue = SetRight(WinAccount, "SeCreateTokenPrivilege")
        ' SeInteractiveLogonRight is requested on this line and again on the next, so with the
        ' chain intact it is set twice.
        If lValue = 1 Then lValue = SetRight(WinAccount, "SeInteractiveLogonRight") 'requires trust user
        If lValue = 1 Then lValue = SetRight(WinAccount, "SeInteractiveLogonRight")
        If lValue = 1 Then lValue = SetRight(WinAccount, "SeIncreaseQuotaPrivilege")
        If lValue = 1 Then lValue = SetRight(WinAccount, "SeServiceLogonRight")
        If lValue = 1 Then lValue = SetRight(WinAccount, "SeAuditPrivilege")

        ' Added This line to resolve Bug 35730
        If lValue = 1 Then lValue = SetRight(WinAccount, "SeImpersonatePrivilege")

        ' added for win 2003
        ' Relax the rules here and hope for the best.
        ' create a new class to test windows versions
        oTest = New clsOSDetails
        ' This step runs whatever the chain's result was, so SeDenyRemoteInteractiveLogonRight is
        ' still attempted after a failed step.
        If oTest.IsPostWin2K Then
            LogActivity(0, "Setting logon right since OS " & oTest.OSName & " (" & oTest.OSMajorVersion & "." & oTest.OSMinorVersion & ")")
            lResult = SetRight(WinAccount, "SeDenyRemoteInteractiveLogonRight")

        Else
            LogActivity(0, "Did not set logon right since OS " & oTest.OSName & " (" & oTest.OSMajorVersion & "." & oTest.OSMinorVersion & ")")
        End If

        ' This will set the Service account as a possible user of the CylaTia system.
        If GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WebAdmin\Options", "System Admin Enabled", 0) = 1 Then
            SetRight(WinAccount, "ME_ALL")
        End If

        Exit Sub

GenNTEventLogError:
        LogActivity(0, "MEInstaller error:" & Err.Description)
        Exit Sub
    End Sub

    ''' <summary>
    ''' FLAGS = 1 selects a short path that grants only SeServiceLogonRight and then
    ''' SeAuditPrivilege, and returns before the OS-specific step. Any other value runs the full
    ''' chain below.
    ''' </summary>
    Public Sub SetServicePrivileges(ByVal WinAccount As String, Optional ByVal FLAGS As Integer = 0)
        Dim lResult As Long
        Dim lValue As Integer
        Dim oTest As clsOSDetails

        On Error GoTo GenNTEventLogError

        LogActivity(0, "Setting account Privileges for " & WinAccount)

        If FLAGS = 1 Then
            lValue = SetRight(WinAccount, "SeServiceLogonRight")
            If lValue = 1 Then lValue = SetRight(WinAccount, "SeAuditPrivilege")
            Exit Sub
        End If

        ' Unlike SetAdminPrivileges, this chain starts with SeServiceLogonRight and does not
        ' include SeImpersonatePrivilege or ME_ALL.
        lValue = SetRight(WinAccount, "SeServiceLogonRight")
        If lValue = 1 Then lValue = SetRight(WinAccount, "SeTcbPrivilege")
        If lValue = 1 Then lValue = SetRight(WinAccount, "SeNetworkLogonRight")
        If lValue = 1 Then lValue = SetRight(WinAccount, "SeBatchLogonRight")
        If lValue = 1 Then lValue = SetRight(WinAccount, "SeCreateTokenPrivilege")
        If lValue = 1 Then lValue = SetRight(WinAccount, "SeInteractiveLogonRight") 'requires trust user
        If lValue = 1 Then lValue = SetRight(WinAccount, "SeIncreaseQuotaPrivilege")

        If lValue = 1 Then lValue = SetRight(WinAccount, "SeAuditPrivilege")

        ' added for win 2003
        ' Relax the rules here and hope for the best.
        ' create a new class to test windows versions
        oTest = New clsOSDetails
        If oTest.IsPostWin2K Then
            LogActivity(0, "Setting logon right since OS " & oTest.OSName & " (" & oTest.OSMajorVersion & "." & oTest.OSMinorVersion & ")")
            lResult = SetRight(WinAccount, "SeDenyRemoteInteractiveLogonRight")
        Else
            LogActivity(0, "Did not set logon right since OS " & oTest.OSName & " (" & oTest.OSMajorVersion & "." & oTest.OSMinorVersion & ")")
        End If

        Exit Sub

GenNTEventLogError:
        LogActivity(0, "MEInstaller error:" & Err.Description)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Chains four rights with the same stop-on-first-failure rule. On systems after Windows 2000
    ''' it then also requests SeDenyRemoteInteractiveLogonRight, whatever the chain's result.
    ''' </summary>
    Public Sub SetUserPrivileges(ByVal WinAccount As String)
        Dim lResult As Long
        Dim lValue As Integer
        Dim oTest As clsOSDetails

        On Error GoTo GenNTEventLogError

        LogActivity(0, "Setting account Privileges for " & WinAccount)

        lValue = SetRight(WinAccount, "SeNetworkLogonRight")
        If lValue = 1 Then lValue = SetRight(WinAccount, "SeBatchLogonRight")
        If lValue = 1 Then lValue = SetRight(WinAccount, "SeInteractiveLogonRight")
        If lValue = 1 Then lValue = SetRight(WinAccount, "SeAuditPrivilege")

        ' added for win 2003
        ' Relax the rules here and hope for the best.
        ' create a new class to test windows versions
        oTest = New clsOSDetails
        If oTest.IsPostWin2K Then
            LogActivity(0, "Setting logon right since OS " & oTest.OSName & " (" & oTest.OSMajorVersion & "." & oTest.OSMinorVersion & ")")
            lResult = SetRight(WinAccount, "SeDenyRemoteInteractiveLogonRight")
        Else
            LogActivity(0, "Did not set logon right since OS " & oTest.OSName & " (" & oTest.OSMajorVersion & "." & oTest.OSMinorVersion & ")")
        End If

        Exit Sub

GenNTEventLogError:
        LogActivity(0, "MEInstaller error:" & Err.Description)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Shell returns the process ID. The loop keeps trying to open that ID and ends once
    ''' OpenProcess returns 0, meaning the process can no longer be opened. Meanwhile DoEvents keeps
    ''' the form responsive.
    ''' </summary>
    Public Sub ShellSynchronousA(ByVal sCMD As String)
        'this waits for process to finish
        Dim lProcessID As Integer

        lProcessID = Shell(Environ("comspec") & " /c " & sCMD, vbHide)
        Do Until OpenProcess(SYNCHRONIZE, True, lProcessID) = 0
            System.Windows.Forms.Application.DoEvents()     'allow other events to process, otherwise UI is unresponsive.
        Loop
    End Sub

    ''' <summary>
    ''' Starts JobToDo hidden and polls every 100 ms until the process has exited. An exit code of 1
    ''' is reported as 0, so an exit of 1 returns 0 and an exit of 2 returns 2.
    ''' </summary>
    Public Function ShellSynchronousWithExitCode(ByVal JobToDo As String) As Integer
        'this waits for process to finish.
        'It then returns its exit code, presumably which represents the success/failure status of the called app.
        Dim ExitCode As Integer = 0
        Dim ProcessHandle As Process
        ' Shell returns the process ID, and GetProcessById wraps it. If the process has already
        ' ended by the time of this lookup, GetProcessById throws to the caller.
        ProcessHandle = Process.GetProcessById(Shell(JobToDo, vbHide))
        ' This polls every 100 ms. While the process has not exited, ExitCode holds 259 (STILL_ACTIVE).
        Do
            ' While the process runs, the loop condition sees 259. After it exits, the real exit
            ' code ends the loop.
            ExitCode = If(ProcessHandle.HasExited, ProcessHandle.ExitCode, STILL_ACTIVE)
            System.Windows.Forms.Application.DoEvents() 'allow other events to process, otherwise UI is unresponsive.
            Call Threading.Thread.Sleep(100) 'interval between checks
        Loop While ExitCode = STILL_ACTIVE
        Call ProcessHandle.Close()
        'Take note of returned exit code and 'resolve' to 0 (success)
        If ExitCode = 1 Then ExitCode = 0

        Return ExitCode
    End Function

    ''' <summary>
    ''' Returns the last path component without touching the disk. "C:\a\b.txt" gives "b.txt", and a
    ''' path ending in a backslash gives "".
    ''' </summary>
    Public Function GetPathFilename(ByRef sPath As String) As String
        Dim fInfo As FileInfo = New FileInfo(sPath)
        Return fInfo.Name
    End Function

End Module
