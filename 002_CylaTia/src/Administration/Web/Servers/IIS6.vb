Imports System.ServiceProcess
Imports System.Xml.XPath
Imports System.IO
Imports Microsoft.Win32
Imports System.DirectoryServices
Imports System.Environment
Imports System.Management

Imports CylaTia.Administration
Imports CylaTia.Utility
Imports CylaTia.Administration.Web.Extension
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CylaTia.Administration.Web.Localization

Namespace Administration.Web.Servers
 Class IIS6
  Implements IISInterface

  Private Function GetIISExtensionStatusByDLLName(ByVal sExtension As String) As Int64

'      Function :   GetIISExtensionStatusByDLLName
'      Purpose  :   Pass in the DLL name and find out if it is enabled or disabled

'      Inputs   :   sExtension  -   DLL name e.g. MEWEBSVC.DLL
'      Outputs  :   0           -   Disabled
'                   1           -   Enabled

    Dim iStatus As Int64 = 0

    Try

     ' This is an array with 1,CylaTia Web Service Extension,iisadmin.dll Path
     Dim oLDAPEntry As DirectoryServices.DirectoryEntry = New _
     DirectoryServices.DirectoryEntry("IIS://localhost/W3SVC")

     Dim arrExt() As String
     Dim i As Int64

     arrExt = Split(oLDAPEntry.Properties("WebSvcExtRestrictionList").Item(0),",")

     For i = 0 To UBound(arrExt)
      If InStr(1, arrExt(i), "ASP.DLL,", vbTextCompare) Then
       ' An entry that begins with "1" is enabled. Any other leading character counts as disabled.
       If Left$(arrExt(i),1) = "1" Then
        iStatus = 1
       Else
        iStatus = 0
       End If

       Return iStatus
      End If
     Next

     oLDAPEntry.Dispose()

    Catch ex As Exception

     ' Any failure reading the restriction list counts as enabled (1). SetDefaultDocument then
     ' leaves DEFAULT.ASP in place rather than removing it.
     iStatus = 1

    End Try

    Return iStatus

  End Function

  Public Function AppPoolExists(ByRef AppPoolName As String) As Boolean Implements IISInterface.AppPoolExists

'   This function determines whether an Application Pool exists (used to distinguish between
 '  pre and post IIS6 servers.

  Dim bAppExists As Boolean = False

  ModLogging.logactivity(0,"IIS 6.0 - Searching for Application Pool ('" & AppPoolName & "')..." & vbNewLine)

  Try

   Dim oLDAPEntry As DirectoryServices.DirectoryEntry = New _
   DirectoryServices.DirectoryEntry("IIS://localhost/W3SVC")

   Dim AppPoolEnum As DirectoryEntry, AppPoolChild As DirectoryEntry

   For Each AppPoolEnum In oLDAPEntry.Children

    If AppPoolEnum.SchemaClassName = "IIsApplicationPools" Then

     For Each AppPoolChild In AppPoolEnum.Children

      If AppPoolChild.Name = AppPoolName Then

       bAppExists = True
       oLDAPEntry.Dispose()

       ModLogging.logactivity(0,"Application Pool ('" & AppPoolName & "') exists!" & vbNewLine)

       Return bAppExists

      End If

     Next

    End If

   Next

   ModLogging.logactivity(0,"Application Pool ('" & AppPoolName & "') not found!" & vbNewLine)

  Catch ex As Exception

   ModLogging.logactivity(0,"Error in AppPoolExists(); Application Pool Name ('" & AppPoolName & "') - ErrMsg: " & ex.Message & vbNewLine)

   bAppExists = False

  End Try

  Return bAppExists

  End Function

  Public Function CreateNewAppPool(ByRef AppPoolName As String, ByRef UserName As String, ByRef Password As String) As Boolean Implements IISInterface.CreateNewAppPool

  ModLogging.logactivity(0,"IIS 6.0 - Creating new Application Pool ('" & AppPoolName & "')" & VBNewLine)

  Try

   Dim oRoot As DirectoryEntry = New DirectoryEntry("IIS://localhost/w3svc/AppPools")
   Dim oLDAPEntry As DirectoryEntry

   If DirectoryEntry.Exists("IIS://localhost/w3svc/AppPools/" & AppPoolName) Then

    oLDAPEntry = oRoot.Children.Find(AppPoolName,"IIsApplicationPool")

    ModLogging.logactivity(0,"Configuring existing Application Pool (" & AppPoolName & ")" & VBNewLine)

   Else

    ' Add new app pool
    oLDAPEntry = oRoot.Children.Add(AppPoolName, "IIsApplicationPool")

    ModLogging.logactivity(0,"Creating new Application Pool (" & AppPoolName & ")" & VBNewLine)

   End If

   ' When running as Network Service, pass NT Authority\NetworkService as a username. Password will be blank.
   oLDAPEntry.Properties("WamUserName")(0) = UserName
   oLDAPEntry.Properties("WamUserPass")(0) = Password
   oLDAPEntry.Properties("LogonMethod")(0) = 1

   oLDAPEntry.Properties("AppPoolIdentityType")(0) = 3
   oLDAPEntry.CommitChanges()

   oLDAPEntry.Dispose()

   oRoot.Dispose()

   ModLogging.logactivity(0,"Successfully created new Application Pool ('" & AppPoolName & "')" & VBNewLine)

   Return True

  Catch ex As Exception

   ModLogging.logactivity(0,"Failed to create new Application Pool ('" & AppPoolName & "') - ErrMsg: " & ex.Message & VBNewLine)

   Return False

  End Try

  End Function

  Public Function GetMEAppSiteID(ByRef AppName As String) As String Implements IISInterface.GetMEAppSiteID

  Return WebSite_GetMEAppSite(AppName)

  End Function

  Public Function CreateWebDirectory(ByRef WebRoot As String, ByRef WebDirectoryName As String, ByRef DirectoryPath As String, ByRef AppName As String, Optional ByRef AppPoolMode As Int32 = 3, Optional ByRef AppPoolName As String = "CylaTiaAppPool") As Boolean Implements IISInterface.CreateWebDirectory
'      Function :   CreateWebDirectory
'      Purpose  :   Create (or update) a Web Directory beneath the given web root

'      Outputs  :   True if successful, False if not

  ModLogging.logactivity(0, "IIS 6.0 - Creating Web Directory; Web Root ('" & WebRoot & "'), Web Directory Name ('" & WebDirectoryName & "', Directory Path ('" & _
                              DirectoryPath & "'), Application Name ('" & AppName & "')" & vbNewLine
                              )

  Try

   Dim bUsingFriendly As Boolean

   Dim oLDAPEntry As DirectoryEntry = New _
   DirectoryEntry("IIS://localhost/Schema/AppIsolated")

   ' The method goes on only when the AppIsolated schema property is not of Boolean syntax.
   ' Otherwise it returns False without creating anything.
   If oLDAPEntry.Properties("Syntax").Value.ToString().ToUpper() <> "BOOLEAN" Then
    bUsingFriendly = True
   End If

   oLDAPEntry.Dispose()

   If bUsingFriendly = False then
    Return False
   End If

   Dim WebSiteCreated, WebDirectoryExists, WebRootExists As Boolean

   WebSiteCreated = False
   WebDirectoryExists = False
   WebRootExists = False

   ' Binding a DirectoryEntry does not touch the metabase. The read of SchemaClassName below is
   ' what fails when WebRoot does not exist, which is why it sits in its own Try.
   Dim oWebRootCheck As DirectoryEntry = New DirectoryEntry(WebRoot)

   If Not IO.Directory.Exists(DirectoryPath) Then

    IO.Directory.CreateDirectory(DirectoryPath)
    WebSiteCreated = True

   End If

   Try

     If Len(oWebRootCheck.SchemaClassName) > 0 Then WebRootExists = True

   Catch ex As Exception

    WebRootExists = False

   End Try

   If WebRootExists = False Then

    Dim sAppFriendlyName As String = GetInstalledWebAppFriendlyName(AppName)

    ' The site is created with the ID from GetSiteIndex(WebRoot), so that WebRoot resolves once
    ' the site exists. A result of 0 means creation failed or multiple sites are not supported.
    If IISCreateNewSite("localhost", sAppFriendlyName, "", DirectoryPath, GetSiteIndex(WebRoot)) <> 0 Then

     ' The entry is rebound because the earlier one was bound before the site existed.
     oWebRootCheck = New DirectoryEntry(WebRoot)

     WebRootExists = True

    Else

     Return False

    End If

   End If

   If WebRootExists Then

    ' Check for web entries

    Dim oChildEntry As DirectoryEntry
    Dim oNewDirectory As DirectoryEntry

    For Each oChildEntry In oWebRootCheck.Children
     If oChildEntry.Name = WebDirectoryName Then
      WebDirectoryExists = True
      Exit For
     End If
    Next

    If Not WebDirectoryExists Then

    ' The property writes below apply to both new and found directories, so running this again
    ' updates an existing directory in place.
    oNewDirectory = oWebRootCheck.Children.Add(WebDirectoryName, "IIsWebVirtualDir")

    Else

     oNewDirectory = oWebRootCheck.Children.Find(WebDirectoryName, "IIsWebVirtualDir")

    End If

     ' Set the properties necessary for the web application
    oNewDirectory.Properties("Path")(0) = DirectoryPath
    oNewDirectory.Properties("AppFriendlyName")(0) = WebDirectoryName
    oNewDirectory.Properties("EnableDirBrowsing")(0) = False
    oNewDirectory.Properties("AccessRead")(0) = True
    oNewDirectory.Properties("AccessExecute")(0) = False
    oNewDirectory.Properties("AccessWrite")(0) = False
    oNewDirectory.Properties("AccessScript")(0) = True
    oNewDirectory.Properties("AuthNTLM")(0) = False
    oNewDirectory.Properties("EnableDefaultDoc")(0) = True
    oNewDirectory.Properties("AspEnableParentPaths")(0) = True
    oNewDirectory.Properties("AppPoolId")(0) = AppPoolName

    oNewDirectory.CommitChanges()

    If Not WebDirectoryExists Then
     ' The application is created only for a newly added directory, so an existing application is
     ' not recreated.
     oNewDirectory.Invoke("AppCreate", 2)
    End If

    Return True

   Else

    Return False

   End If

  Catch ex As Exception

    ModLogging.logactivity(0, "Error in creating Web Directory - ErrMsg: " & ex.Message & vbNewLine)

    Return False

  End Try

  End Function

  Public Function SetWebProxyUserAccount(ByRef WebRoot As String, ByRef WebDirectoryName As String, ByRef AccountName As String, _
                                         ByRef AccountPassword As String, Optional ByRef bForceAppCreate As Boolean = True) As Boolean Implements IISInterface.SetWebProxyUserAccount

  ' Determine if we are loading off web root or sub directory
  Dim WebAppPath As String

  If InStr(1, WebRoot, "/ROOT") <= 0 Then
   WebAppPath = WebRoot & "/ROOT"
  Else
   WebAppPath = WebRoot & "/" & WebDirectoryName
  End If

  Try
    Dim oDir As DirectoryEntry = New DirectoryEntry(WebAppPath)

    oDir.Properties("AnonymousUserName")(0) = AccountName
    oDir.Properties("AnonymousUserPass")(0) = AccountPassword
    ' The credentials are committed before AnonymousPasswordSync is changed, in a separate commit.
    oDir.CommitChanges()

    ' Presume the default in .Net 1.1 - where we can not change the passwords

    oDir.Properties("AnonymousPasswordSync")(0) = True
    oDir.CommitChanges()

    If bForceAppCreate = True Then
     oDir.Invoke("AppCreate", 2)
     oDir.CommitChanges()

     ' The friendly name is written only after AppCreate has made the directory an application.
     oDir.Properties("AppFriendlyName")(0) = WebDirectoryName
     oDir.CommitChanges()
   End If

    oDir.Dispose()

    Return True

  Catch ex as Exception
   Logactivity(0, "Error in SetWebProxyUserAccount(): " & ex.Message & vbNewLine)
   Return False

  End Try

  End Function

  Public Function SetDefaultDocument(ByRef WebRoot As String, ByRef WebDirectoryName As String, ByRef ApplicationType As String, Optional ByRef DefDoc As String = "") As Boolean Implements IISInterface.SetDefaultDocument

 ' DefDoc is ByRef, so the default chosen here is also written back to a caller's variable. Any
 ' ApplicationType other than "ASPX" gives DEFAULT.ASP.
 If Len(DefDoc) = 0 Then

  ' Determine the default document
  If ApplicationType = "ASPX" Then
   DefDoc = "DEFAULT.ASPX"
  Else
   DefDoc = "DEFAULT.ASP"
  End If

 End If

 ModLogging.logactivity(0,"IIS 6.0 - Setting default documents for: " & WebRoot & "/" & WebDirectoryName & vbNewLine)

 Try

 Dim bDocExists As Boolean = False

 Dim ODir As DirectoryEntry = New DirectoryEntry(WebRoot & "/" & WebDirectoryName)

 ' Set the properties necessary for the web application
 oDir.Properties("EnableDefaultDoc")(0) = True
 oDir.CommitChanges()

 Dim sDefaultDo As String = oDir.Properties("DefaultDoc")(0)

 Dim tDoc As String
 Dim tDocs() As String

  Dim lBound As Int64

  Dim lASPBound As Int64
  Dim lASPXBound As Int64

  If Len(Trim(sDefaultDo)) > 0 Then

   ' DefaultDoc is a comma-separated list. Matches are case-insensitive. Both positions stay 0
   ' when the document is not in the list.
   tDocs = Split(sDefaultDo,",")
   lBound = UBound(tDocs)

   Dim iCount As Int64

   For iCount = 0 to lBound

    If UCase(tDocs(iCount)) = UCase(DefDoc) Then
     bDocExists = True
    End If

    If UCase(tDocs(iCount)) = "DEFAULT.ASP" Then
     lASPBound = iCount
    End If

    If UCase(tDocs(iCount)) = "DEFAULT.ASPX" Then
     lASPXBound = iCount
    End If

   Next

  End If

  If Not bDocExists Then

   If Len(Trim(oDir.Properties("DefaultDoc")(0))) = 0 then
    oDir.Properties("DefaultDoc")(0) = DefDoc
   Else
    ' The new document is put first so it takes priority. For example, "index.htm" plus
    ' DEFAULT.ASPX gives "DEFAULT.ASPX,index.htm".
    oDir.Properties("DefaultDoc")(0) = DefDoc & "," & oDir.Properties("DefaultDoc")(0)
   End If

   oDir.CommitChanges()

  Else

   ' Only remove the ASP (1) if we have ASPX (2) before it and the ASP Extension is disabled

   If lASPBound < lASPXBound Then

    If GetIISExtensionStatusByDLLName("ASP.DLL") = 0 Then

     ' Only "default.asp" followed by a comma is removed, in any case and every time it occurs.
     ' "default.aspx," does not match, because the comma must follow "asp".
     oDir.Properties("DefaultDoc")(0) = Replace(oDir.Properties("DefaultDoc")(0), "default.asp,", "", 1, -1, vbTextCompare)
     oDir.CommitChanges()

    End If

   End If

  End If

  oDir.Dispose()

  Return True

  Catch ex As Exception

   ModLogging.logactivity(0,"Error in SetDefaultDocument() - ErrMsg: " & ex.Message & vbNewLine)

   Return False

  End Try

 End Function


  Public Function SetDefaultFooter(ByRef WebRoot As String, ByRef WebDirectoryName As String, ByRef bStatus As Boolean) As Boolean Implements IISInterface.SetDefaultFooter

  ' This function enables or sets a default footer

  Try

   Dim ODir As DirectoryEntry = New DirectoryEntry(WebRoot & "/" & WebDirectoryName)

   ' Set the properties necessary for the web application
   If bStatus Then
    oDir.Properties("EnableDocFooter")(0) = True
   Else
    oDir.Properties("EnableDocFooter")(0) = False
   End If

   oDir.CommitChanges()

   oDir.Dispose()

  Catch ex As Exception

   Logactivity(0, "Error in SetDefaultFooter() - ErrMsg: " & ex.Message & VbNewLine)

  End Try


  ' Always True. A failure is only logged.
  Return True
 End Function

  Public Function RemoveWebDirectory(ByRef WebRoot As String, ByRef WebDirectoryName As String) As Int64 Implements IISInterface.RemoveWebDirectory
'      Function :   RemoveWebDirectory()
'      Purpose  :   Remove a web directory from the local machine

'      Inputs   :   WebRoot             -   The actual web root root that the web directory belongs to
'                   WebDirectoryName    -   The name of the web directory
'      Outputs  :   Returns 1 if successful, 0 if not.

  ModLogging.logactivity(0,"IIS 6.0 - Removing Web Directory; Web Root ('" & WebRoot & "'), Web Directory Name ('" & WebDirectoryName & "')" & vbNewLine)

  Try

   Dim DirectoryParentEntry As DirectoryEntry = New DirectoryEntry(WebRoot)
   Dim DirectoryEntry As DirectoryEntry = DirectoryParentEntry.Children.Find(WebDirectoryName,"IIsWebVirtualDir")

   ' The class name and node name are captured before the child entry is disposed, because the
   ' parent's Delete call needs both.
   Dim sPathToDelete() As String = New String() {DirectoryEntry.SchemaClassName,DirectoryEntry.Name}

   ' Delete the web application from within IIS
   DirectoryEntry.Invoke("AppDelete", Nothing)
   DirectoryEntry.CommitChanges()
   DirectoryEntry.Dispose()

   ' Now delete the actual metabase node
   DirectoryParentEntry.Invoke("Delete", sPathToDelete)
   DirectoryParentEntry.CommitChanges()
   DirectoryParentEntry.Dispose()

   ModLogging.logactivity(0,"Web Directory ('" & WebRoot & "/" & WebDirectoryName & "') removed successfully!" & vbNewLine)

   Return 1

  Catch ex As Exception

   ModLogging.logactivity(0,"An error occurred while removing Web Directory ('" & WebRoot & "/" & WebDirectoryName & "') - ErrMsg: " & ex.Message & vbNewLine)

   ' Exit Function returns the Int64 default, so a failure yields 0.
   Exit Function
  End Try

  Return 0

  End Function

  Private Function WebSite_GetMEAppSite(ByVal MESiteAppName As String) As String
'      Function :   WebSite_GetMEAppSite
'      Purpose  :   Pass in the value of the ServerComment property and get back the web server ID

'      Inputs   :   MESiteAppName         -   Server Comment
'      Outputs  :   Returns the web server ID

  Dim oDirectorySiteAppEntry As DirectoryEntry
  Dim oDirectorySiteAppChildEntry As DirectoryEntry

  Dim sWebServer As String = "localhost"
  Dim sMESiteAppName, sCylaTiaSiteAppName As String

  ' This call is outside the Try, so its exceptions reach the caller.
  sMESiteAppName = modLibrary.GetInstalledWebAppFriendlyName(MESiteAppName)

  Try

  oDirectorySiteAppEntry = New DirectoryEntry("IIS://" & sWebServer & "/W3SVC")

  sCylaTiaSiteAppName = UCase(sMESiteAppName)

  For Each oDirectorySiteAppChildEntry In oDirectorySiteAppEntry.Children
    If oDirectorySiteAppChildEntry.SchemaClassName = "IIsWebServer" Then
     ' The ServerComment match is case-insensitive. The returned name is the site's metabase node
     ' name, its numeric ID.
     If UCase(oDirectorySiteAppChildEntry.Properties("ServerComment")(0)) = sCylaTiaSiteAppName Then
        oDirectorySiteAppEntry.Dispose()
      Return oDirectorySiteAppChildEntry.Name
     End If
    End If
   Next

  oDirectorySiteAppEntry.Dispose()

  Catch ex As Exception
   ModLogging.logactivity(0, "An error occurred in WebSite_GetMEAppSite(), Site Application Name: " & MESiteAppName & " - ErrMsg: " & ex.Message & vbNewLine)
  End Try

  ' Something went wrong
  Return "0"

 End Function

  Public Function GetCylaTiaAppSite(ByRef AppName As String, Optional ByRef bAllowCreation As Boolean = True) As Int64 Implements IISInterface.GetCylaTiaAppSite

  Dim sSitePath As String = modLibrary.GetInstalledWebAppPath(AppName)

  Dim sSiteFriendlyName As String = modLibrary.GetInstalledWebAppFriendlyName(AppName)

  Dim WebIDResult As Int64

  Try
   ' The string ID is converted to Int64. "0" or a failed conversion leads to creation when
   ' bAllowCreation is True.
   WebIDResult = WebSite_GetMEAppSite(AppName)
  Catch ex As Exception
   WebIDResult = 0
  End Try

  ' If it fails; begin the creation process
  If WebIDResult = 0 And bAllowCreation Then
   ' WebSite_CreateNew returns "0" on any failure, so the result stays 0.
   WebIDResult = WebSite_CreateNew(sSiteFriendlyName, sSitePath, AppName, "", "")
  End If

  Return WebIDResult

  End Function

  Private Function IISCreateNewSite(ByRef WebServer As String, ByRef ServerComment As String, ByRef ServerBindings As String, ByRef HomeDirectory As String, Optional ByRef SiteID As Int64 = 0) As Int64
'      Function :   IISCreateNewSite
'      Purpose  :   Create a new IIS website
'                         We reference the IIS class directly here as we require the returned SiteID

'      Inputs   :   WebServer           -   The host name of the webserver we want to create a web site on
'                   ServerComment       -   The server comment that we will assign to the web server
'                   ServerBinds         -   The ServerBinds property which assigns the IP/Port/Domain details
'                   HomeDIectory        -   The root path of the web application

'      Outputs  :   Returns the web server ID


   ' Is multiple Site support disabled ?
  If Not SupportsMultipleIISSites() Then
   ' not supported sites on this environment
   Return 0
  End If

  ' 0 is the failure result, both when support is off and when Invoke throws.
  Dim iIDResult As Int64 = 0

  Try

   Dim oDirectoryEntry as DirectoryEntry = New DirectoryEntry("IIS://" & WebServer & "/w3svc")
   Dim objParams() As Object

   If SiteID <> 0 Then
    ' CreateNewSite takes the bindings as an array. SiteID is passed only when it is nonzero, so 0
    ' lets IIS choose the ID.
    objParams = New Object() {ServerComment, New Object() { ServerBindings }, HomeDirectory, SiteID}
   Else
    objParams = New Object() {ServerComment, New Object() { ServerBindings }, HomeDirectory}
   End If

   iIDResult = oDirectoryEntry.Invoke("CreateNewSite", objParams)

   oDirectoryEntry.Dispose()

   LogActivity(0, "Website created successfully! Web Server ('" & WebServer & "'), Directory ('" & HomeDirectory & "') Server Comment ('" & ServerComment & "')" & vbNewLine)

  Catch ex as Exception

   LogActivity(0, "An error occurred in IISCreateNewSite(); Web Server ('" & WebServer & "'), Directory ('" & HomeDirectory & "') Server Comment ('" & ServerComment & "') - ErrMsg: " & ex.Message & vbNewLine)

  End Try

  Return iIDResult

  End Function

  Private Function WebSite_CreateNew(ByVal strSiteName As String, ByVal strRootDir As String, ByVal AppName As String, ByVal Optional AnonUser As String = "", ByVal Optional AnonPassword As String = "") As String

  Dim iID As Int64
  Dim sResult As String = "0"

  ' Is multiple Site support disabled ?
  If Not SupportsMultipleIISSites() Then
   ' not supported
   Return sResult
  End If

  Dim sServerBinding As String = ""
  Dim sWebServer As String = "localhost"

  iID = IISCreateNewSite("localhost", strSiteName, "", strRootDir, 0)

  ' Nothing further is configured unless a positive site ID came back.
  If iID <= 0 Then

   ' Something went wrong
   Return sResult

  End If

  Dim HomeDirectoryEntry As DirectoryEntry = New DirectoryEntry("IIS://localhost/w3svc/" & iID)
  Dim WebRootDirectoryEntry As DirectoryEntry

  HomeDirectoryEntry.Properties("ServerComment")(0)=strSiteName
  HomeDirectoryEntry.CommitChanges()
  ' The new site gets its ROOT virtual directory here, pointed at the long form of strRootDir.
  WebRootDirectoryEntry = HomeDirectoryEntry.Children.Add("ROOT", "IIsWebVirtualDir")
  WebRootDirectoryEntry.Path = modConfig.GetLongFilename(strRootDir)

  ' Make sure that the account can anonymously access the root directory
  If Not (WebRootDirectoryEntry.Properties("AuthFlags")(0) And 1) = 1 Then

   ' Bit 1 is anonymous authentication. When it is missing, the flags are replaced by anonymous
   ' alone, which drops any other methods set.
   WebRootDirectoryEntry.Properties("AuthFlags")(0) = 1

  End If

  ' The anonymous account is set only when no AnonUser is given and a proxy password exists.
  If AnonUser = "" Then

   Dim sProxyPassword As String = modLibrary.GetProxyPassword()

   If Len(sProxyPassword) > 0 Then

    ' Set the anonymous access account for the root (WebSite/ROOT); defaults to the new user

    WebRootDirectoryEntry.Properties("AnonymousUserName")(0) = "IME_USER"
    WebRootDirectoryEntry.Properties("AnonymousUserPass")(0) = sProxyPassword
    ' Sync is off because an explicit password is supplied.
    WebRootDirectoryEntry.Properties("AnonymousPasswordSync")(0) = False
    WebRootDirectoryEntry.CommitChanges()

   End If

  End If

  WebRootDirectoryEntry.Properties("AccessRead")(0) = True
  WebRootDirectoryEntry.Properties("AccessScript")(0) = True

  WebRootDirectoryEntry.CommitChanges()
  WebRootDirectoryEntry.Invoke("AppCreate", 2)
  WebRootDirectoryEntry.CommitChanges()
  WebRootDirectoryEntry.Properties("AppFriendlyName")(0) = AppName
  WebRootDirectoryEntry.CommitChanges()
  WebRootDirectoryEntry.Properties("AppPoolId")(0) = "CylaTiaAppPool"

  WebRootDirectoryEntry.Dispose()

  ' Set the default document
  If GetWebApplicationType() = "ASPX" Then

   ' The third argument is the ApplicationType. Anything but "ASPX" selects DEFAULT.ASP.
   SetDefaultDocument("IIS://localhost/w3svc/" & iID, "ROOT", "ASPX")

  Else

   SetDefaultDocument("IIS://localhost/w3svc/" & iID, "ROOT", "DEFAULT.ASP")

  End If

  ' Default to disabled; except on install of DCOM
  SetDefaultFooter("IIS://localhost/w3svc/" & iID, "ROOT", False)

  HomeDirectoryEntry.Dispose()

  ' Cater for methods that need the actual site ID
  WebSite_AddBinding("IIS://localhost/w3svc/" & iID, "127.0.0.1", CStr(80), AppName & ".localhost")

  Return CStr(iID)

 End Function

  Public Function WebSite_AddBinding(ByRef sWebSite As String, ByRef strIP As String, ByRef strPort As String, ByRef strHostHeader As String) As Int64 Implements IISInterface.WebSite_AddBinding
'      Function :   WebSite_AddBinding
'      Purpose  :   Add a new binding to a website

'      Inputs   :   strIPAddress        -   IP Address of the binding to be created
'                   strPort             -   Port of the binding to be created
'                   strHostHeader       -   Host Header Name (Domain Name) of the binding to be created
'      Outputs  :   Returns 1 if successful, 0 if not.

  ModLogging.logactivity(0,"IIS 6.0 - Adding Website Binding; Host Name ('" & strHostHeader & "'), IP Address ('" & strIP & "'), Port ('" & strPort & "')" & vbNewLine)

  Dim bAlreadyExists As Boolean, iReturnVal As Int64
  Dim strRow, strHolderCompare As String

  iReturnVal = 0
  bAlreadyExists = False

  strHolderCompare = strIP & ":" & strPort & ":" & strHostHeader

  Try

  Dim oDir As DirectoryEntry = New DirectoryEntry(sWebSite)

  For Each strRow In oDir.Properties("ServerBindings")
    ' Duplicates are detected case-insensitively. An existing binding returns 0 and is not added
    ' again.
    If UCase(strRow) = UCase(strHolderCompare) Then
     bAlreadyExists = True
     Exit For
    End If
   Next

  If bAlreadyExists <> True Then
   oDir.Properties("ServerBindings").Add(strHolderCompare)
   oDir.CommitChanges()

   iReturnVal = 1

   ModLogging.logactivity(0,"New binding ('" & strHolderCompare & "') added successfully!" & vbNewLine)

  Else

   ModLogging.logactivity(0,"Add aborted. Binding ('" & strHolderCompare & "') already exists for the website ('" & sWebSite & "')" & vbNewLine)

   iReturnVal = 0

  End If

  Catch ex As Exception

   ModLogging.logactivity(0,"Error in adding Website Binding: " & ex.Message & vbNewLine)

   iReturnVal = 0

  End Try

  Return iReturnVal

 End Function

 Public Function WebSite_RemoveBinding(ByRef sWebSite As String, ByRef strIP As String, ByRef strPort As String, ByRef strHostHeader As String) As Int64 Implements IISInterface.WebSite_RemoveBinding
 '      Function :   WebSite_RemoveBinding
'      Purpose  :   Remove an existing web site binding

'      Inputs   :   strIPAddress        -   IP Address of the binding to be removed
'                   strPort             -   Port of the binding to be removed
'                   strHostHeader       -   Host Header Name (Domain Name) of the binding to be removed
'      Outputs  :   Returns 1 if successful, 0 if not.

  ModLogging.logactivity(0,"IIS 6.0 - Removing Website Binding: Host Name ('" & strHostHeader & "'); IP Address ('" & strIP & "'); Port ('" & strPort & "')" & vbNewLine)

  Dim bBindingExists As Boolean, iReturnVal As Int64
  Dim strRow, strHolderCompare As String

  iReturnVal = 0
  bBindingExists = False

  strHolderCompare = strIP & ":" & strPort & ":" & strHostHeader

  Try

  Dim oDir As DirectoryEntry = New DirectoryEntry(sWebSite)

  For Each strRow In oDir.Properties("ServerBindings")
    If UCase(strRow) = UCase(strHolderCompare) Then

     bBindingExists = True

     ' Found match, remove it
     oDir.Properties("ServerBindings").Remove(strRow)
     oDir.CommitChanges()

     iReturnVal = 1

     ModLogging.logactivity(0,"Binding ('" & strHolderCompare & "') removed successfully!" & vbNewLine)

     Exit For

    End If
   Next

   ' A missing binding returns 0, the same as an error.
   If Not bBindingExists Then
    ModLogging.logactivity(0,"Unable to remove the binding ('" & strHolderCompare & "') for the website ('" & sWebSite & "'). Binding does not exist." & vbNewLine)
   End If

  Catch ex As Exception

   ModLogging.logactivity(0,"An error occurred in WebSite_RemoveBinding(): " & sWebSite & " - " & ex.Message & vbNewLine)

   iReturnVal = 0

  End Try

  Return iReturnVal

 End Function

  Public Function GetSiteHostHeaders(ByVal WebSiteID As String) As System.Collections.Generic.List(Of String) Implements IISInterface.GetSiteHostHeaders

   Dim osvc As Object
   Dim olServerBindings() As String
   Dim i As Integer

   Dim lstBindings As System.Collections.Generic.List(Of String) = New System.Collections.Generic.List(Of String)()

   ' Late-bound ADSI object. This call is outside the Try, so a failure here reaches the caller.
   osvc = GetObject("IIS://localhost/w3svc", Nothing)

   Try

    For Each o In osvc

     Try
      ' A match needs both the IIsWebServer class and a node name equal to the site ID. Errors on
      ' one child are swallowed, so the scan goes on.
      If (o.[Class] = "IIsWebServer" And o.Name = WebSiteID) Then
       olServerBindings = o.ServerBindings
       If (UBound(olServerBindings) <> -1) Then
        Try
         For i = LBound(olServerBindings) To UBound(olServerBindings)
          ' Entries are full "IP:Port:Host" strings, not bare host names. An unknown site gives an
          ' empty list.
          lstBindings.Add(olServerBindings(i))
         Next
        Catch ex As Exception
        End Try
       End If
      End If
     Catch ex As Exception
     End Try

    Next

   Catch ex As Exception
   End Try

   Return lstBindings

  End Function

 End Class

End Namespace
