' Provisions and removes IIS virtual directories, application pools and host-header bindings for
' the web applications, and can also regenerate an ASP.NET session ID. The installed IIS version,
' read from the registry, decides which Servers.IISInterface implementation GetIISObject returns,
' and each operation asks for a fresh one and hands the IIS work to it. Before a directory or host
' header is added, the shared "CylaTiaAppPool" is created if it is missing, running as IME_ADMIN
' with the password from GetProxyPassword. On IIS 6, IME_ADMIN is also put into the IIS_WPG group
' first. Results are Long values where 0 means nothing was done or a step failed, and most errors
' are logged instead of being rethrown.
Imports System.Web.HttpContext
Imports System.DirectoryServices
Imports System.IO
Imports CylaTia.Administration.Web

Namespace Administration.Web
Public Class IISManagement

	''' <summary>
	''' True for IIS 6, or for IIS 7 and later only when the product's "IIS 7 Provisioning" flag is
	''' set, so IIS 5 paths never touch application pools.
	''' </summary>
	Private Function SupportsApplicationPools() As Boolean
		Return (IIS_6_Installed() Or IIS_7_Installed())
	End Function

	Private Shared Function IIS_5_Installed() As Boolean
		Dim ConfigLevel As Long = 0

		' MajorVersion defaults to 0 when it can't be read, so a machine without that value is
		' treated as having neither IIS 5 nor IIS 6.
		ConfigLevel = RegistryAccess.GetRegistryLong("SOFTWARE\Microsoft\InetStp", "MajorVersion", 0, "")

		If ConfigLevel = 5 Then
			Return True
		Else
			Return False
		End If
	End Function

	Private Shared Function IIS_6_Installed() As Boolean
		Dim ConfigLevel As Long = 0

		ConfigLevel = RegistryAccess.GetRegistryLong("SOFTWARE\Microsoft\InetStp", "MajorVersion", 0, "")

		If ConfigLevel = 6 Then
			Return True
		Else
			Return False
		End If
	End Function

	Private Shared Function IIS_7_Installed() As Boolean
		' Both conditions must hold: a MajorVersion of 7 or higher with the provisioning flag
		' absent or not 1 returns False.
		If RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "IIS 7 Provisioning", 0, "") = 1 AndAlso RegistryAccess.GetRegistryLong("SOFTWARE\Microsoft\InetStp", "MajorVersion", 0, "") >= 7 Then Return True Else Return False
	End Function

	' Get the virtual-directory for the application
	Private Function GetWebAppVDirName(ByVal MEApp As String) As String
		' Any name containing "Admin" maps to MEAdmin, and every other name, including "Mobile",
		' maps to MEWebMail.
		If InStr(1, MEApp, "Admin") > 0 Then
			Return "MEAdmin"
		Else
			Return "MEWebMail"
		End If
	End Function

	' Get the bin-folder for the application (ASPX VDirs vs ASP VDirs)
	Private Function GetWebAppBinFolderName(ByVal MEApp As String) As String
		Dim RootDirName As String = ""
		Dim spot1 As String = ""

		If InStr(1, MEApp, "Admin") > 0 Then
			RootDirName = "WebAdmin"
		Else
			RootDirName = "WebMail"
		End If

		' Example: "WebAdmin" with an ASPX application type gives "NETWebAdmin", and "WebMail"
		' with any other type stays "WebMail". ConfigureSite appends this to
		' GetApplicationDirectory() to form the physical path.
		If GetWebApplicationType() = "ASPX" Then
			spot1 = "NET" & RootDirName
		Else
			spot1 = RootDirName
		End If

		Return spot1
	End Function

	Private Shared Function GetIISObject() As Servers.IISInterface
		Dim spot1 As Servers.IISInterface = Nothing

		' Versions are tested in the order 5, 6, 7, and the first match wins. If none matches, for
		' example IIS 8 without the provisioning flag, the result is Nothing.
		If IIS_5_Installed() Then
			spot1 = New Servers.IIS5
		ElseIf IIS_6_Installed() Then
			spot1 = New Servers.IIS6
		ElseIf IIS_7_Installed() Then
			spot1 = New Servers.IIS7
		End If

		Return spot1
	End Function

	''' <summary>
	''' Returns ConfigureSite's result, which is 1 on success, or 0 if anything in the Try throws.
	''' The pool is made sure of before ConfigureSite, because the new directory is assigned to
	''' CylaTiaAppPool.
	''' </summary>
	Private Function AddWebDirectory(ByVal WebSiteID As String, ByVal AppName As String) As Long
		Dim ErrDetected As Integer = 0
		Dim lTemp As Long

		modLogging.LogActivity(ErrDetected, "Adding '" & AppName & "' web directory - Site ID: " & WebSiteID & vbCrLf)

		Dim IISObj As Servers.IISInterface = GetIISObject()

		Try
			If SupportsApplicationPools() Then
				Dim bAppPoolExists As Boolean = False
				Dim bIIS6 As Boolean = False
				bIIS6 = IIS_6_Installed()
				bAppPoolExists = IISObj.AppPoolExists("CylaTiaAppPool")
				' On IIS 6 worker processes run under accounts in IIS_WPG. Adding the user is
				' harmless when it is already a member, because AddUserToIIS_WPG then logs and
				' returns True without changing the group.
				If bIIS6 Then AddUserToIIS_WPG("IME_ADMIN")
				If SupportsApplicationPools() And (Not (bAppPoolExists)) Then IISObj.CreateNewAppPool("CylaTiaAppPool", "IME_ADMIN", GetProxyPassword())
			End If
			lTemp = ConfigureSite("IIS://localhost/w3svc/" & WebSiteID & "/ROOT", AppName)

		Catch Ex As Exception
			ErrDetected = 0
			LogActivity(ErrDetected, "An error occurred while trying to add '" & AppName & "' web directory; Site ID (" & "'" & WebSiteID & "'" & ")" & ": " & Ex.Message & vbCrLf)

			lTemp = 0
		End Try

		Return lTemp
	End Function

	Public Function AddWebmailDirectory(ByVal WebSiteID As String) As Long
		Return AddWebDirectory(WebSiteID, "WebMail")
	End Function

	Public Function AddWebAdminDirectory(ByVal WebSiteID As String) As Long
		Return AddWebDirectory(WebSiteID, "WebAdmin")
	End Function

	''' <summary>
	''' Shared, so it can be called without an instance. An empty site ID returns 0 before any IIS
	''' call is made, and otherwise the server object's result is returned unchanged.
	''' </summary>
	Public Shared Function RemoveWebDirectory(ByVal WebSiteID As String, ByVal WebDirectoryName As String) As Long
		Dim ErrDetected As Integer = 0

		LogActivity(ErrDetected, "Removing '" & WebDirectoryName & "' web directory - Site ID: " & WebSiteID & vbCrLf)

		Dim IISObj As Servers.IISInterface = GetIISObject()

		'
		' Delete the virtual site
		'

		If Len(WebSiteID) = 0 Then
			RemoveWebDirectory = 0
		Else
			RemoveWebDirectory = IISObj.RemoveWebDirectory("IIS://localhost/w3svc/" & WebSiteID & "/ROOT", WebDirectoryName)
		End If
	End Function

	Public Function RemoveWebmailDirectory(ByVal WebSiteID As String) As Long
		' These names correspond to the virtual-directory names GetWebAppVDirName assigns when the
		' directories are created.
		Return RemoveWebDirectory(WebSiteID, "mewebmail")
	End Function

	Public Function RemoveWebAdminDirectory(ByVal WebSiteID As String) As Long
		Return RemoveWebDirectory(WebSiteID, "meadmin")
	End Function

	Public Function GetSiteHostHeaders(ByVal WebSiteID As String) As List(Of String)
		Dim IISObj As Servers.IISInterface = GetIISObject()

		Return IISObj.GetSiteHostHeaders(WebSiteID)
	End Function

	Public Function AddHostHeader(ByVal AppType As MEWebAppType, ByVal IPAddress As String, ByVal Port As Long, ByVal HostName As String) As Long
		' An AppType that matches no Case falls out of the Select and returns the Long default of
		' 0.
		Select Case AppType
			Case MEWebAppType.WEBMAIL
				Return AddWebHostHeader(IPAddress, Port, HostName, "WebMail")
			Case MEWebAppType.WEBADMIN
				Return AddWebHostHeader(IPAddress, Port, HostName, "WebAdmin")
			Case MEWebAppType.MOBILE_WEBMAIL
				Return AddWebHostHeader(IPAddress, Port, HostName, "Mobile")
		End Select
	End Function

	Private Function AddWebHostHeader(ByVal IPAddress As String, ByVal Port As Long, ByVal HostName As String, ByVal AppName As String) As Long
		Dim ErrDetected As Integer = 0
		Dim sWebSite As String
		Dim lReturn As Long
		Dim bAppPoolExists As Boolean

		LogActivity(ErrDetected, "Adding '" & AppName & "' host header; Host Name ('" & HostName & "'), IP Address ('" & IPAddress & "'), Port ('" & Port & "')" & vbCrLf)

		' An empty IP address or host name, or port 0, returns 0 before any IIS object is created
		' or anything is logged as an error.
		If IPAddress.Length = 0 Or Port = 0 Or HostName.Length = 0 Then
			AddWebHostHeader = 0
			Exit Function
		End If

		sWebSite = ""
		lReturn = 0

		Dim IISObj As Servers.IISInterface = GetIISObject()

		Try
			Dim bIIS6 As Boolean = IIS_6_Installed()

			' Same order of pool steps as AddWebDirectory, so that the application's site has its
			' pool identity ready before a binding is added.
			If SupportsApplicationPools() Then bAppPoolExists = IISObj.AppPoolExists("CylaTiaAppPool")
			If bIIS6 Then AddUserToIIS_WPG("IME_ADMIN")
			If SupportsApplicationPools() And (Not (bAppPoolExists)) Then IISObj.CreateNewAppPool("CylaTiaAppPool", "IME_ADMIN", GetProxyPassword())

			' Get the application web site
			Dim iSiteID As Integer = IISObj.GetCylaTiaAppSite(AppName, True)

			If iSiteID > 0 Then
				sWebSite = "IIS://localhost/W3SVC/" & iSiteID
				Dim Temp As Long = IISObj.WebSite_AddBinding(sWebSite, IPAddress, Port, HostName)

				lReturn = Temp
			End If

			AddWebHostHeader = lReturn

		Catch Ex As Exception
			ErrDetected = 0
			LogActivity(ErrDetected, "An error occurred while attempting to add a host header for the website '" & sWebSite & "' - ErrMsg: " & Ex.Message & vbCrLf)
			Return lReturn
		End Try

	End Function

	''' <summary>
	''' Works through the local machine's WinNT directory provider. Computer, user and group lookups
	''' are wrapped separately so the log shows which one failed, and any failure returns False.
	''' Returns True both when the user is already a member and when it is added.
	''' </summary>
	Private Function AddUserToIIS_WPG(ByRef UserName As String) As Boolean
		Dim ComputerNameIn As String = System.Environment.MachineName
		Const GroupName As String = "IIS_WPG"
		Dim entComputer As DirectoryEntry
		Dim entGroup As DirectoryEntry
		Dim entNTUser As DirectoryEntry
		Dim ErrDetected As Integer = 0
		Dim blnFound As Boolean = False

		LogActivity(ErrDetected, "Adding account ('" & UserName & "') to " & GroupName & " group" & vbCrLf)

		Try
			entComputer = New DirectoryEntry("WinNT://" & ComputerNameIn & ",Computer")
		Catch Ex As Exception
			ErrDetected = 0
			LogActivity(ErrDetected, "Error in AddUserToIIS_WPG(), Computer: " & "'" & ComputerNameIn & "'" & " - ErrMsg: " & Ex.Message & vbCrLf)

			Return False
		End Try


		Try
			entNTUser = New DirectoryEntry("WinNT://" & ComputerNameIn & "/" & UserName & ",User")
		Catch Ex As Exception
			ErrDetected = 0
			LogActivity(ErrDetected, "Error in AddUserToIIS_WPG(), User: " & "'" & ComputerNameIn & "/" & UserName & "'" & " - ErrMsg: " & Ex.Message & vbCrLf)

			Return False
		End Try

		Try
			entGroup = entComputer.Children.Find(GroupName, "Group")
		Catch Ex As Exception
			ErrDetected = 0
			LogActivity(ErrDetected, "Error in AddUserToIIS_WPG(), Group: " & "'" & GroupName & "'" & " - ErrMsg: " & Ex.Message & vbCrLf)

			Return False
		End Try

		Try
			Dim members As Object
			' The Members call returns a collection of directory objects; each is wrapped in a
			' DirectoryEntry so its Name can be compared with the user entry's Name.
			members = entGroup.Invoke("Members", Nothing)

			Dim member As Object
			For Each member In members
				Dim entMember As New DirectoryEntry(member)
				If entMember.Name = entNTUser.Name Then
					blnFound = True
				End If
			Next

			If blnFound = True Then
				ErrDetected = 0
				LogActivity(ErrDetected, "Add user aborted. User ('" & UserName & "') already exists in the '" & GroupName & "' group." & vbCrLf)

				entGroup.Dispose()
				entNTUser.Dispose()

				Return True
			End If

			' Now lets add the user
			entGroup.Invoke("Add", New Object() {entNTUser.Path.ToString()})
			' CommitChanges writes the group change after Add is given the user entry's full WinNT
			' path.
			entGroup.CommitChanges()

			ErrDetected = 0
			LogActivity(ErrDetected, "Added user ('" & UserName & "') to the '" & GroupName & "' group." & vbCrLf)
		Catch Ex As Exception
			ErrDetected = 0
			LogActivity(ErrDetected, "Error in AddUserToIIS_WPG() - ErrMsg: " & Ex.Message & vbCrLf)

			Return False
		End Try

		entGroup.Dispose()
		entNTUser.Dispose()

		Return True
	End Function

	Public Function RemoveHostHeader(ByVal AppType As MEWebAppType, ByVal IPAddress As String, ByVal Port As Long, ByVal HostName As String) As Long
		Select Case AppType
			Case MEWebAppType.WEBMAIL
				Return RemoveWebHostHeader(IPAddress, Port, HostName, "WebMail")
			Case MEWebAppType.WEBADMIN
				Return RemoveWebHostHeader(IPAddress, Port, HostName, "WebAdmin")
			Case MEWebAppType.MOBILE_WEBMAIL
				Return RemoveWebHostHeader(IPAddress, Port, HostName, "Mobile")
		End Select
	End Function

	''' <summary>
	''' Unlike the add path, it doesn't check or create the pool and has no Try, so exceptions from
	''' the server object reach the caller. It returns 0 when the site isn't found.
	''' </summary>
	Private Function RemoveWebHostHeader(ByVal IPAddress As String, ByVal Port As Long, ByVal HostName As String, ByVal AppName As String) As Long
		Dim sWebSite As String
		Dim ErrDetected As Integer = 0
		Dim iSiteID As Integer

		LogActivity(ErrDetected, "Removing '" & AppName & "' host header; Host Name ('" & HostName & "'), IP Address ('" & IPAddress & "'), Port ('" & Port & "')" & vbCrLf)

		Dim IISObj As Servers.IISInterface = GetIISObject()

		iSiteID = IISObj.GetCylaTiaAppSite(AppName, True)

		If iSiteID > 0 Then
			sWebSite = "IIS://localhost/W3SVC/" & iSiteID
			Return IISObj.WebSite_RemoveBinding(sWebSite, IPAddress, Port, HostName)
		End If

		Return 0
	End Function

	''' <summary>
	''' Reads the encrypted value named "Hash" from the registry and decrypts it with Crypto. It
	''' returns the decrypted text, or an empty string when Decrypt returns 0. ConfigureSite treats
	''' the empty string as a signal to abort.
	''' </summary>
	Private Function GetProxyPassword() As String
		Dim lReturn As Integer
		Dim HashedPass As String
		Dim ClearTextPass As String
		Dim CryptoObj As New Crypto
		Dim ErrDetected As Integer


		HashedPass = "" : ClearTextPass = ""

		HashedPass = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\System", "Hash", "", "")
		CryptoObj.SourceString = HashedPass

		lReturn = CryptoObj.Decrypt
		If lReturn Then
			ClearTextPass = CryptoObj.TargetString
			ErrDetected = 0
			LogActivity(ErrDetected, "Password decrypted successfully!" & vbCrLf)
		Else
			ErrDetected = 0
			LogActivity(ErrDetected, "Failed to decrypt password" & vbCrLf)
		End If

		CryptoObj = Nothing
		Return ClearTextPass
	End Function


	''' <summary>
	''' Steps run in this order: names, password, pool, directory, ASPX folder access, proxy
	''' account, default document, footer. It returns 0 only on an empty password, a failed
	''' CreateWebDirectory or an exception. The Long results of the last three IIS calls don't
	''' affect the final value of 1.
	''' </summary>
	Private Function ConfigureSite(ByVal sWebRoot As String, Optional ByVal AppName As String = "WebMail") As Long
		Dim lReturn As Long = 0
		Dim PasswordCLEARTEXT As String = ""
		Dim RootDirName As String = ""
		Dim spot1 As String = ""

		Dim bAppPoolExists As Boolean = False

		Dim ErrDetected As Integer = 0

		LogActivity(ErrDetected, "Configuring Site: Web Root ('" & sWebRoot & "'), Application Name ('" & AppName & "')" & vbCrLf)

		Dim IISObj As Servers.IISInterface = GetIISObject()

		Try
			RootDirName = GetWebAppVDirName(AppName)
			spot1 = GetWebAppBinFolderName(AppName)

			PasswordCLEARTEXT = GetProxyPassword()

			If Len(PasswordCLEARTEXT) = 0 Then
				ConfigureSite = 0
				Exit Function
			End If

			bAppPoolExists = IISObj.AppPoolExists("CylaTiaAppPool")
			If SupportsApplicationPools() And (Not (bAppPoolExists)) Then IISObj.CreateNewAppPool("CylaTiaAppPool", "IME_ADMIN", GetProxyPassword())

			' The physical path joins the application directory and the bin folder, e.g.
			' ...\NETWebMail for ASPX webmail.
			If (IISObj.CreateWebDirectory(sWebRoot, _
			RootDirName, _
			GetApplicationDirectory() & "\" & spot1, _
		AppName, 3, "CylaTiaAppPool")) = False Then
				ConfigureSite = 0
				Exit Function
			End If

			If GetWebApplicationType() = "ASPX" Then
				' Where pools exist, only IME_ADMIN, the pool identity, is granted access. IIS 5
				' grants access to both IME_USER and IME_ADMIN.
				If IIS_6_Installed() Or IIS_7_Installed() Then
					SetWebSiteDirectoryAccess(sWebRoot & "/" & RootDirName, "IME_ADMIN")
				Else
					SetWebSiteDirectoryAccess(sWebRoot & "/" & RootDirName, "IME_USER")
					SetWebSiteDirectoryAccess(sWebRoot & "/" & RootDirName, "IME_ADMIN")
				End If
			End If

			' IME_USER becomes the directory's proxy account, with surrounding spaces trimmed from
			' the password.
			lReturn = IISObj.SetWebProxyUserAccount(sWebRoot, RootDirName, "IME_USER", Trim(PasswordCLEARTEXT), True)

			' Set the web default document

			lReturn = IISObj.SetDefaultDocument(sWebRoot, RootDirName, GetWebApplicationType(), "")

			'
			' Set the default page footer 
			'

			lReturn = IISObj.SetDefaultFooter(sWebRoot, RootDirName, False)

			ConfigureSite = 1
		Catch Ex As Exception
			ErrDetected = 0
			LogActivity(ErrDetected, "Error in ConfigureSite(): " & Ex.Message & vbCrLf)

			ConfigureSite = 0
		End Try

	End Function

	Public Function GetMEAppSiteID(ByVal AppName As String) As String
		Dim IISObj As Servers.IISInterface = GetIISObject()

		Try
			' Any exception, including one raised because GetIISObject returned Nothing, yields an
			' empty string.
			GetMEAppSiteID = IISObj.GetMEAppSiteID(AppName)
		Catch Ex As Exception
			GetMEAppSiteID = ""
		End Try
	End Function


	''' <summary>
	''' Issues a new session ID for the current request: SaveSessionID writes the new ID to the
	''' response. Private fields of the "Session" SessionStateModule are then found by name through
	''' reflection, so the module carries on under the new ID.
	''' </summary>
	Public Shared Function RegenerateID(ByVal hc As System.Web.HttpContext) As String
		Dim currID As String
		Dim newID As String
		Dim isValidCurrID As Boolean
		Dim isValidNewID As Boolean

		Dim sessionIDMgr As New System.Web.SessionState.SessionIDManager
		currID = sessionIDMgr.GetSessionID(hc)
		newID = sessionIDMgr.CreateSessionID(hc)
		sessionIDMgr.SaveSessionID(hc, newID, _
		   isValidNewID, isValidCurrID)

		Dim app As System.Web.HttpApplication = _
		   System.Web.HttpContext.Current.ApplicationInstance
		Dim mods As System.Web.HttpModuleCollection = app.Modules
		Dim sessionStateModule As System.Web.SessionState.SessionStateModule = _
		   DirectCast(mods.Get("Session"), _
			  System.Web.SessionState.SessionStateModule)

		Dim fi As System.Reflection.FieldInfo() = _
		   sessionStateModule.GetType.GetFields( _
			  System.Reflection.BindingFlags.NonPublic Or _
				System.Reflection.BindingFlags.Instance)

		Dim store As System.Web.SessionState.SessionStateStoreProviderBase = Nothing
		Dim storeLockIDField As System.Reflection.FieldInfo = Nothing
		Dim rqIdField As System.Reflection.FieldInfo = Nothing
		Dim rqLockIdField As System.Reflection.FieldInfo = Nothing
		Dim rqStateNotFoundField As System.Reflection.FieldInfo = Nothing

		For Each f As System.Reflection.FieldInfo In fi
			If f.Name.Equals("_store") Then
				store = DirectCast(f.GetValue(sessionStateModule), _
				   System.Web.SessionState.SessionStateStoreProviderBase)
			End If
			If f.Name.Equals("_rqId") Then
				rqIdField = f
			End If
			If f.Name.Equals("_rqLockId") Then
				rqLockIdField = f
			End If
			If f.Name.Equals("_rqSessionStateNotFound") Then
				rqStateNotFoundField = f
			End If
		Next

		' If this request holds an exclusive lock on the old session item, it is released so that
		' item isn't left locked under the old ID.
		Dim lockId As Object = rqLockIdField.GetValue(sessionStateModule)
		If (Not IsNothing(lockId)) And (Not IsNothing(currID)) Then
			store.ReleaseItemExclusive(hc, currID, lockId)
		End If

		' The state is marked as not found and the request's ID is replaced, so the module treats
		' the session as new and stores it under newID.
		rqStateNotFoundField.SetValue(sessionStateModule, True)
		rqIdField.SetValue(sessionStateModule, newID)

		Return newID

	End Function


End Class
End Namespace
