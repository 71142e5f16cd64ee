Namespace Administration.Web.Servers
    Public Class IIS7
        Implements IISInterface

        Private Function GetExistingSiteID(ByRef SM As Microsoft.Web.Administration.ServerManager, ByVal ID As Long) As Long
            ' 0 stands for "not found".
            Dim ReturnValue As Long = 0

            For Each site As Microsoft.Web.Administration.Site In SM.Sites
                If site.Id = ID Then
                    ReturnValue = site.Id
                    Exit For
                End If
            Next

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Get's existing site
        ''' </summary>
        ''' <param name="SM">Server Manager Object</param>
        ''' <param name="SiteID">ID of the site to return</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetSite(ByRef SM As Microsoft.Web.Administration.ServerManager, ByVal SiteID As Integer) As Microsoft.Web.Administration.Site
            Dim oSite As Microsoft.Web.Administration.Site = Nothing

            For Each mySite As Microsoft.Web.Administration.Site In SM.Sites
                ' There is no early exit, so the last site with this ID wins. Returns Nothing when
                ' none matches.
                If mySite.Id = SiteID Then
                    oSite = mySite
                End If
            Next

            Return oSite
        End Function

        Private Function GetApplicationTypeFromString(ByVal sString As String) As CylaTiaApplication
            ' Case-insensitive substring tests, checked in a fixed order, so a name containing
            ' both "admin" and "webmail" counts as WebAdmin.
            If InStr(1, sString, "admin", CompareMethod.Text) > 0 Then
                Return CylaTiaApplication.WebAdmin
            ElseIf InStr(1, sString, "webmail", CompareMethod.Text) > 0 Then
                Return CylaTiaApplication.WebMail
            ElseIf InStr(1, sString, "mobile", CompareMethod.Text) > 0 Then
                Return CylaTiaApplication.Mobile
            Else
                Return CylaTiaApplication.Unknown
            End If
        End Function

        ''' <summary>
        ''' Determine the application type based on the physical directory
        ''' </summary>
        ''' <param name="sString">String containing the physical path</param>
        ''' <returns>Determined web application type</returns>
        ''' <remarks></remarks>
        Private Function GetApplicationTypeFromPath(ByVal sString As String) As CylaTiaApplication
            ' The class holds "/" and "\", so the path must end in a separator followed by the
            ' exact, case-sensitive folder name. "C:\App\Bin\NetWebAdmin" matches;
            ' "...\NetWebAdmin\" and "...\netwebadmin" do not.
            Dim rAdmin As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("[/\\\\]NetWebAdmin$")
            If rAdmin.IsMatch(sString) Then
                Return CylaTiaApplication.WebAdmin
            End If

            Dim rWebMail As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("[/\\\\]NetWebMail$")
            If rWebMail.IsMatch(sString) Then
                Return CylaTiaApplication.WebMail
            End If

            Dim rMobile As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("[/\\\\]NetMobile$")
            If rMobile.IsMatch(sString) Then
                Return CylaTiaApplication.Mobile
            End If

            Return CylaTiaApplication.Unknown
        End Function

        ''' <summary>
        ''' Configure the app pool to run as the specified user in Classic pipeline mode
        ''' </summary>
        ''' <param name="AppPool">Object representing the app pool to be modified</param>
        ''' <remarks></remarks>
        Private Sub ConfigureAppPool(ByVal AppPool As Microsoft.Web.Administration.ApplicationPool, ByVal UserName As String, ByVal Password As String)
            ' Nothing is committed here; the caller's CommitChanges saves the identity and Classic
            ' mode.
            AppPool.ProcessModel.IdentityType = Microsoft.Web.Administration.ProcessModelIdentityType.SpecificUser
            AppPool.ProcessModel.UserName = UserName
            AppPool.ProcessModel.Password = Password
            AppPool.ManagedPipelineMode = Microsoft.Web.Administration.ManagedPipelineMode.Classic
        End Sub

        ''' <summary>
        ''' Parse an IIS ADSI path into the site ID and application details of the specified application object.
        ''' </summary>
        ''' <param name="ADSIPath">String containing the IIS ADSI path.</param>
        ''' <remarks>
        ''' This function will return zero if an invalid ADSI path is specified.
        ''' </remarks>
        Private Function DissectADSIPath(ByVal ADSIPath As String, ByRef SM As Microsoft.Web.Administration.ServerManager, ByRef oMEApp As MEWebApp) As Long
            Dim ReturnValue As Long = 0
            Dim rIISPath As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("IIS://localhost/w3svc/([0-9]+)/ROOT(/(.+))?$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim ThisMatch As System.Text.RegularExpressions.Match
            Dim lSiteID As Long = 0
            Dim sSiteID As String

            'Clear any existing settings
            With oMEApp
                ' Only VirtualDirectory is reset. When the path does not match, SiteID and
                ' ApplicationType keep whatever the caller's object already held.
                .VirtualDirectory = ""
            End With 'oMEApp

            ThisMatch = rIISPath.Match(ADSIPath)
            If ThisMatch.Success Then
                sSiteID = ThisMatch.Groups(1).Value
                ' A site number too large for Integer fails to parse and leaves lSiteID at 0.
                Integer.TryParse(sSiteID, lSiteID)

                With oMEApp
                    ' GetExistingSiteID returns 0 when no site has this ID, so a non-zero SiteID
                    ' also means the site exists in SM.
                    .SiteID = GetExistingSiteID(SM, lSiteID)
                    If (ThisMatch.Groups.Count > 3 And Not String.IsNullOrEmpty(ThisMatch.Groups(3).Value)) Then

                        'We have a virtual directory, so assume this is an application.
                        .VirtualDirectory = ThisMatch.Groups(3).Value
                        ' Everything after "ROOT/" is kept, so "ROOT/a/b" gives "a/b". The type
                        ' then comes from a case-insensitive substring test on that text.
                        .ApplicationType = GetApplicationTypeFromString(.VirtualDirectory)
                        ReturnValue = 1
                    Else

                        'We didn't have a virtual directory, so we need to get the ROOT directory.
                        Dim oSite As Microsoft.Web.Administration.Site = Nothing
                        Dim sPhysicalPath As String = ""

                        oSite = GetSite(SM, .SiteID)
                        If Not IsNothing(oSite) Then
                            ' The first application's first virtual directory is taken as the site
                            ' root. When no site matches, the path stays empty and the type comes
                            ' out Unknown.
                            sPhysicalPath = oSite.Applications(0).VirtualDirectories(0).PhysicalPath
                        End If

                        .ApplicationType = GetApplicationTypeFromPath(sPhysicalPath)
                        ReturnValue = 1

                    End If
                End With 'oMEApp
            End If

            ' Returns 1 whenever the path matches, even if no such site exists; SiteID 0 is what
            ' tells callers the site is missing.
            Return ReturnValue
        End Function

        Private Sub EnsureApplicationHasReadAndExecutePermissions(ByRef App As Microsoft.Web.Administration.Application)
        End Sub

        ''' <summary>
        ''' Sets the application default document
        ''' </summary>
        ''' <param name="App">Web application web configuration to use.</param>
        ''' <param name="DefDoc">Default document name to set.</param>
        ''' <param name="Position">Position that the default document should be placed in (optional)</param>
        ''' <param name="ForcePosition">Swhether the 'Position' value is forced or not (optional)</param>
        ''' <remarks></remarks>
        Private Sub SetDefaultDocument(ByVal App As Microsoft.Web.Administration.Application, _
                                       ByVal DefDoc As String, _
                                       Optional ByVal Position As Long = 1, _
                                       Optional ByVal ForcePosition As Boolean = False)
            ' Changes go to the App's configuration object only; the caller must commit its
            ' ServerManager.
            Dim oCfg As Microsoft.Web.Administration.Configuration = App.GetWebConfiguration()
            Dim oSec As Microsoft.Web.Administration.ConfigurationSection
            Dim oAttribute As Microsoft.Web.Administration.ConfigurationAttribute
            Dim oFiles As Microsoft.Web.Administration.ConfigurationElementCollection
            Dim bExists As Boolean
            Dim lPosition As Long

            oSec = oCfg.GetSection("system.webServer/defaultDocument")

            'Save the attribute settings
            oAttribute = oSec.GetAttribute("enabled")

            'Enable default documents by setting the 'enabled' setting to true.
            oAttribute.Value = True

            oFiles = oSec.GetCollection("files")
            bExists = False
            lPosition = 0
            ' lPosition counts entries equal to DefDoc, ignoring case, rather than list indexes.
            ' With ForcePosition, the first match past the Position-th is removed. Earlier matches
            ' mark the document as present, so no new entry is added.
            For Each defdocItem As Microsoft.Web.Administration.ConfigurationElement In oFiles
                If defdocItem("value").ToString.Equals(DefDoc, StringComparison.OrdinalIgnoreCase) Then
                    lPosition += 1
                    If ForcePosition AndAlso lPosition > Position Then
                        oFiles.Remove(defdocItem)
                        ' Leaving the loop right after Remove stops enumeration of the collection
                        ' that was just changed, so at most one duplicate is removed per call.
                        Exit For
                    Else
                        bExists = True
                    End If
                End If
            Next

            If Not bExists Then
                Dim oNewFile As Microsoft.Web.Administration.ConfigurationElement = oFiles.CreateElement()
                oNewFile("value") = DefDoc

                Try
                    ' AddAt takes a zero-based index, so the default Position of 1 puts the
                    ' document second. An index past the end of the list throws, and the entry is
                    ' appended instead.
                    oFiles.AddAt(Position, oNewFile)
                Catch ex As Exception
                    'We don't really care if we have an error, seems to happen when added at an incorrect location.
                    oFiles.Add(oNewFile)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Gets the application.
        ''' </summary>
        ''' <param name="Site">Site object to look in.</param>
        ''' <param name="ApplicationName">Name of the application (i.e., '/NetMobile', '/WebMail', '/WebAdmin')</param>
        ''' <returns>Application object if successful, or Nothing. </returns>
        ''' <remarks></remarks>
        Private Function GetApplication(ByRef Site As Microsoft.Web.Administration.Site, ByVal ApplicationName As String) As Microsoft.Web.Administration.Application
            Dim thisName As String = ""
            For Each Application As Microsoft.Web.Administration.Application In Site.Applications
                ' A leading "/" is stripped only from paths longer than one character. "/WebAdmin"
                ' is compared as "WebAdmin", while the root application is matched only by "/".
                ' The comparison ignores case.
                If (Application.Path.Length > 1) Then
                    If (Left(Application.Path, 1) = "/") Then
                        thisName = Mid(Application.Path, 2)
                    Else
                        thisName = Application.Path
                    End If
                Else
                    thisName = Application.Path
                End If

                If (thisName.ToLower = ApplicationName.ToLower) Then
                    Return Application
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Set an attribute in the web.config for a web application.
        ''' </summary>
        ''' <param name="SiteID">Site identifier.</param>
        ''' <param name="ApplicationName">Application name (i.e., '/NetMobile', '/WebMail', '/WebAdmin')</param>
        ''' <param name="ConfigSection">Config section containing the attribute (i.e., "system.webServer/staticContent")</param>
        ''' <param name="AttributeName">Name of the attribute to set (i.e., "enableDocFooter")</param>
        ''' <param name="AttributeValue">Value to set for the attribute.</param>
        ''' <returns>Boolean value indicating success or failure setting the attribute.</returns>
        ''' <remarks></remarks>
        Private Function SetApplicationWebConfigSetting(ByVal SiteID As Integer, _
                                                        ByVal ApplicationName As String, _
                                                        ByVal ConfigSection As String, _
                                                        ByVal AttributeName As String, _
                                                        ByVal AttributeValue As Object) As Boolean
            ' Uses and commits its own ServerManager, so this change is saved separately from any
            ' pending changes held in a caller's ServerManager.
            Dim SM As New Microsoft.Web.Administration.ServerManager
            Dim site As Microsoft.Web.Administration.Site = GetSite(SM, SiteID)

            If Not (site Is Nothing) Then
                Dim app As Microsoft.Web.Administration.Application = GetApplication(site, ApplicationName)

                If Not (app Is Nothing) Then
                    Dim oCfg As Microsoft.Web.Administration.Configuration = app.GetWebConfiguration()
                    Dim oSec As Microsoft.Web.Administration.ConfigurationSection = oCfg.GetSection(ConfigSection)
                    Try
                        ' Only a failure to set the attribute is logged and turned into False.
                        ' Errors from GetSection or CommitChanges propagate to the caller.
                        oSec.SetAttributeValue(AttributeName, AttributeValue)
                    Catch ex As Exception
                        LogActivity(0, "Failed to set attribute: " & AttributeName & " - ErrMsg: " & ex.Message & vbCrLf)
                        Return False
                    End Try

                    SM.CommitChanges()

                    Return True
                End If
            End If

            ' Also returns False when the site or application is not found, and nothing is logged
            ' in that case.
            Return False
        End Function

        ''' <summary>
        ''' Determines the installed path for the specified web application.
        ''' </summary>
        ''' <param name="ApplicationName">Web application folder name (i.e., "webmail", "webadmin")</param>
        ''' <returns>Actual installed folder name.</returns>
        ''' <remarks></remarks>
        Private Function GetInstalledWebAppPath(ByVal ApplicationName As String) As String
            Dim ReturnValue As String = ""
            Dim sFullAppPath As String = ""

            ' Aliases are matched exactly and with case; any other name is used as given.
            If ApplicationName = "MEWebMail" Then ApplicationName = "WebMail"
            If ApplicationName = "MEAdmin" Then ApplicationName = "WebAdmin"
            If ApplicationName = "NetWebMail" Then ApplicationName = "WebMail"
            If ApplicationName = "NetWebAdmin" Then ApplicationName = "WebAdmin"
            If ApplicationName = "MEMobile" Then ApplicationName = "Mobile"

            ReturnValue = GetApplicationDirectory()

            ' Example: "NetWebAdmin" becomes "WebAdmin", giving "<dir>\NetWebAdmin" for ASPX and
            ' "<dir>\WebAdmin" otherwise.
            If GetWebApplicationType() = "ASPX" Then
                sFullAppPath = ReturnValue & "\Net" & ApplicationName
            Else
                sFullAppPath = ReturnValue & "\" & ApplicationName
            End If

            Return sFullAppPath
        End Function

        ''' <summary>
        ''' Determines the friendly name for the specified web application.
        ''' </summary>
        ''' <param name="ApplicationName">Web application folder name (i.e., "webmail", "webadmin")</param>
        ''' <returns>Friendly name.</returns>
        ''' <remarks></remarks>
        Private Function GetInstalledWebAppFriendlyName(ByVal ApplicationName As String) As String
            Dim ReturnValue As String = ""

            If ApplicationName = "MEWebMail" Then ApplicationName = "WebMail"
            If ApplicationName = "MEAdmin" Then ApplicationName = "WebAdmin"
            If ApplicationName = "NetWebMail" Then ApplicationName = "WebMail"
            If ApplicationName = "NetWebAdmin" Then ApplicationName = "WebAdmin"
            If ApplicationName = "NetMobile" Then ApplicationName = "Mobile"
            If ApplicationName = "MEMobile" Then ApplicationName = "Mobile"

            ' The result is the site name used for lookup and creation, e.g. "MEWebMail" gives
            ' "CylaTia WebMail".
            ReturnValue = "CylaTia " & ApplicationName

            Return ReturnValue
        End Function
#Region " Methods for IIS Module "

        Public Function GetMEAppSiteID(ByRef AppName As String) As String Implements IISInterface.GetMEAppSiteID
            Dim SM As New Microsoft.Web.Administration.ServerManager()
            Dim AppDir As String = GetInstalledWebAppFriendlyName(AppName)

            For Each site As Microsoft.Web.Administration.Site In SM.Sites
                ' Site names are compared without case. The numeric Id is returned as a string, or
                ' "0" when no site matches.
                If site.Name.ToLower() = AppDir.ToLower Then
                    Return site.Id
                End If
            Next

            Return "0"
        End Function

        Private Function GetIISLocalComputer() As String
            Dim ReturnValue As String = "localhost"

            Return ReturnValue
        End Function

        Private Function GenerateSiteID(ByRef SM As Microsoft.Web.Administration.ServerManager, _
                                        ByVal SiteName As String) As Long
            Dim ReturnValue As Long = 0
            Dim bSiteIDFound As Boolean = False
            Dim alSites As New ArrayList()

            For Each site As Microsoft.Web.Administration.Site In SM.Sites
                alSites.Add(site.Id)
            Next

            ' Returns the first gap above the lowest existing ID, otherwise the highest plus one.
            ' IDs 1,2,5 give 3; 1,2,3 give 4; 3,4 give 5, because IDs below the lowest are never
            ' chosen.
            alSites.Sort()

            ' With no sites at all, alSites(0) throws ArgumentOutOfRangeException.
            Dim Previous As Long = CLng(alSites(0))
            For Each ID As Object In alSites
                If ID > (Previous + 1) Then
                    ReturnValue = Previous + 1
                    Return ReturnValue
                Else
                    Previous = CLng(ID)
                    ReturnValue = ID + 1
                End If
            Next

            Return ReturnValue
        End Function

        Private Function IISCreateNewSite(ByRef WebServer As String, _
                                          ByRef ServerComment As String, _
                                          ByRef ServerBindings As String, _
                                          ByRef HomeDirectory As String, _
                                          Optional ByRef SiteID As Long = 0) As Long
            'If we don't support multi-site IIS, then don't do this.
            If Not (SupportsMultipleIISSites()) Then Return 0

            Dim ReturnValue As Long

            Dim oServerManager As New Microsoft.Web.Administration.ServerManager()
            Dim oSite As Microsoft.Web.Administration.Site

            Try
                oSite = oServerManager.Sites.CreateElement()
                oSite.Id = GenerateSiteID(oServerManager, ServerComment)

                oSite.SetAttributeValue("name", ServerComment)

                ' An empty binding becomes "*:80:", meaning all addresses, port 80 and no host
                ' name.
                If (ServerBindings.Length = 0) Then
                    ServerBindings = "*:80:"
                End If

                oServerManager.Sites.Add(ServerComment, "http", ServerBindings, HomeDirectory)

                oServerManager.CommitChanges()

                LogActivity(0, "Website created successfully! Web Server ('" & WebServer & "'), Directory ('" & HomeDirectory & "') Server Comment ('" & ServerComment & "')" & vbCrLf)
                ReturnValue = oSite.Id
            Catch ex As Exception
                LogActivity(0, "An error occurred in IISCreateNewSite(); Web Server ('" & WebServer & "'), Directory ('" & HomeDirectory & "') Server Comment ('" & ServerComment & "') - ErrMsg: " & ex.Message & vbCrLf)
            End Try

            ' Stays 0 when creation throws; the error is logged, not rethrown.
            Return ReturnValue
        End Function

        Private Function WebSite_CreateNew(ByVal strSiteName As String, ByVal strRootDir As String, ByVal AppName As String, Optional ByVal AnonUser As String = "", Optional ByVal AnonPassword As String = "") As String
            Dim ReturnValue As String = "0"
            Dim oSite As Microsoft.Web.Administration.Site
            Dim dir As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(strRootDir)
            Dim sm As New Microsoft.Web.Administration.ServerManager()

            ' The site is bound to port 80 on all addresses with host name "<AppName>.localhost",
            ' e.g. "WebMail.localhost".
            oSite = sm.Sites.Add(strSiteName, "http", "*:80:" & AppName & ".localhost", dir.FullName)
            sm.CommitChanges()
            ' Reloading after the commit lets the new site be read back by name from the saved
            ' configuration.
            sm = New Microsoft.Web.Administration.ServerManager()

            oSite = sm.Sites(strSiteName)
            If (Not (oSite Is Nothing)) Then
                Dim oApp As Microsoft.Web.Administration.Application = oSite.Applications("/")

                If (Not (oApp Is Nothing)) Then
                    ' Any exception from here to the end of the Try is swallowed. The commit below
                    ' still runs, and the site ID is returned with whatever settings were applied
                    ' up to that point.
                    Try
                        'Enable anonymous requests
                        SetApplicationWebConfigSetting(oSite.Id, _
                                                       "/", _
                                                       "system.webServer/security/authentication/anonymousAuthentication", _
                                                       "enabled", _
                                                       True)

                        EnsureApplicationHasReadAndExecutePermissions(oApp)

                        'Set up the default document and default settings
                        oApp.ApplicationPoolName = "CylaTiaAppPool"
                        If (GetWebApplicationType() = "ASPX") Then
                            SetDefaultDocument(oApp, "DEFAULT.ASPX", 1, True)
                        Else
                            SetDefaultDocument(oApp, "DEFAULT.ASP", 1, False)
                        End If

                        'Commit changes here.
                        sm.CommitChanges()

                        'Set the other IIS settings
                        sm = New Microsoft.Web.Administration.ServerManager()
                        ' Site and application are fetched again because the earlier objects
                        ' belong to the ServerManager that was replaced.
                        oSite = sm.Sites(strSiteName)
                        oApp = oSite.Applications("/")
                        'Disable showing the default footer
                        SetApplicationWebConfigSetting(oSite.Id, "/", "system.webServer/staticContent", "enableDocFooter", False)

                        ' The fixed account on the root virtual directory is set only when no
                        ' AnonUser is passed and a proxy password is available. Otherwise the
                        ' directory keeps its current identity.
                        If String.IsNullOrEmpty(AnonUser) Then
                            'Set the web proxy account for MO.  Need to get this from the properties
                            'file.  If the password is empty for some reason, don't set it.
                            Dim sPassword As String = GetProxyPassword()

                            If Not (String.IsNullOrEmpty(sPassword)) Then
                                Dim oRootDir As Microsoft.Web.Administration.VirtualDirectory = oApp.VirtualDirectories("/")

                                If Not (oRootDir Is Nothing) Then

                                    oRootDir.UserName = "IME_USER"
                                    oRootDir.Password = sPassword
                                    oRootDir.LogonMethod = Microsoft.Web.Administration.AuthenticationLogonMethod.Batch

                                End If
                            End If
                        End If

                    Catch ex As Exception
                    End Try
                End If

                sm.CommitChanges()

                ReturnValue = oSite.Id
            End If

            ' Returns "0" only when the site cannot be found by name after creation. Exceptions
            ' from Sites.Add or the first commit propagate.
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Checks to see if the given application pool exists
        ''' </summary>
        ''' <param name="AppPoolName">Name of the application pool to check</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function AppPoolExists(ByRef AppPoolName As String) As Boolean Implements IISInterface.AppPoolExists
            Dim sm As New Microsoft.Web.Administration.ServerManager()
            Dim appPool As Microsoft.Web.Administration.ApplicationPool

            ' The code relies on the name indexer returning Nothing for an unknown pool.
            appPool = sm.ApplicationPools(AppPoolName)
            Return (Not (appPool Is Nothing))
        End Function

        ''' <summary>
        ''' Create a new app pool with the specified name
        ''' </summary>
        ''' <param name="AppPoolName">Name of the new CylaTia app pool to create</param>
        ''' <returns>Boolean value indicating whether or not the creation was successful</returns>
        ''' <remarks>
        ''' Note that it is possible to create a website without an app pool.  If the app
        ''' pool is specified but the app pool is not created, then attempts to start
        ''' the application will fail because IIS will not be able to find the app pool.
        ''' </remarks>
        Public Function CreateNewAppPool(ByRef AppPoolName As String, ByRef UserName As String, ByRef Password As String) As Boolean Implements IISInterface.CreateNewAppPool
            Dim bReturn As Boolean = False
            Dim sm As New Microsoft.Web.Administration.ServerManager()
            Dim appPool As Microsoft.Web.Administration.ApplicationPool

            ' An existing pool with this name is reused, and its identity and pipeline mode are
            ' overwritten.
            appPool = sm.ApplicationPools(AppPoolName)

            If (appPool Is Nothing) Then
                appPool = sm.ApplicationPools.Add(AppPoolName)
            End If

            If (Not (appPool Is Nothing)) Then
                ConfigureAppPool(appPool, UserName, Password)
                ' Committed before the restart so the pool starts with the saved identity.
                sm.CommitChanges()

                'Restart the App Pool
                appPool.Stop()
                appPool.Start()

                ' True whenever the pool object exists. Failures in the commit, Stop or Start
                ' throw rather than returning False.
                bReturn = True
            End If

            Return bReturn
        End Function


        ''' <summary>
        ''' Checks to see if a web directory exists in the specified Web Root. If not,
        ''' the web directory will be created.
        ''' </summary>
        ''' <param name="WebRoot">Eg; "IIS://localhost/w3svc/1/ROOT"</param>
        ''' <param name="WebDirectoryName">A unique name for the virtual directory within the new ADSI path.  i.e., the new path will be like "WebRoot/WebDirectoryName".</param>
        ''' <param name="DirectoryPath">Directory on the file system to create the virtual directory against - normally "CylaTia\Bin\WebApp_Name"</param>
        ''' <param name="AppName">The actual name of the web applciation that is being installed - "NetWebMail", "WebMail", "WebAdmin", etc</param>
        ''' <param name="AppPoolMode">Normally 1 is the correct value - if you want a new application pool, commit the change and start your specific app pool.</param>
        ''' <param name="AppPoolName">Normally you shold accept the default "CylaTiaAppPool", which creates and app pool that runs as the system account.</param>
        ''' <returns>1 (True) on success, 0 (False) on failure</returns>
        ''' <remarks>Typical usage:
        ''' WebDirectory_Exists("IIS://localhost/w3svc/1/ROOT", "WebAdmin", _
        '''                      "C:\Program Files\CylaTia\Bin\WebAdmin", "NetWebAdmin")
        '''</remarks>
        Public Function CreateWebDirectory(ByRef WebRoot As String, _
                                           ByRef WebDirectoryName As String, _
                                           ByRef DirectoryPath As String, _
                                           ByRef AppName As String, _
                                           Optional ByRef AppPoolMode As Integer = 3, _
                                           Optional ByRef AppPoolName As String = "CylaTiaAppPool") As Boolean Implements IISInterface.CreateWebDirectory
            LogActivity(0, "IIS 7.0 - Creating Web Directory; Web Root ('" & WebRoot & "'), Web Directory Name ('" & WebDirectoryName & "'), Directory Path ('" & DirectoryPath & "'), Application Name ('" & AppName & "')" & vbCrLf)

            Dim iRetVal As Integer = 1
            Dim oVd As MEWebApp = New MEWebApp()
            Dim sm As New Microsoft.Web.Administration.ServerManager()
            Dim sTmpAdsi As String = WebRoot
            Dim directory As New System.IO.DirectoryInfo(DirectoryPath)

            If (WebDirectoryName.Length > 0) Then
                ' WebRoot must be non-empty when WebDirectoryName is given, because reading its
                ' last character throws otherwise.
                If (Not (sTmpAdsi(sTmpAdsi.Length - 1) = "/")) Then
                    sTmpAdsi = sTmpAdsi & "/"
                End If

                sTmpAdsi = sTmpAdsi & WebDirectoryName
            End If

            'Parse the ADSI path for the web root.  i.e., "IIS://localhost/w3svc/1/ROOT" into
            'a specific application.  Just the site ID<sId>.  We discard any existing Virtual Directory settings.
            iRetVal = DissectADSIPath(WebRoot, sm, oVd)
            ' The parse above uses WebRoot, not sTmpAdsi, so oVd's directory and type come only
            ' from what WebRoot itself contains.
            If (iRetVal = 1) Then
                ' SiteID 0 means no site with that number exists, since DissectADSIPath went
                ' through GetExistingSiteID.
                If (oVd.SiteID <> 0) Then
                    Dim site As Microsoft.Web.Administration.Site = GetSite(sm, oVd.SiteID)
                    Dim oApp As Microsoft.Web.Administration.Application = Nothing

                    If (Not (site Is Nothing)) Then
                        oApp = GetApplication(site, "/" & oVd.GetIISApplicationName())
                        If (oApp Is Nothing) Then
                            Try
                                ' A failed Add is logged and leaves oApp as Nothing, so the method
                                ' returns False.
                                oApp = site.Applications.Add("/" & oVd.GetIISApplicationName(), directory.FullName)
                            Catch ex As Exception
                                LogActivity(0, "Failed to create IIS Application: '" & oVd.GetIISApplicationName() & "' - ErrMsg: " & ex.Message & vbCrLf)
                            End Try
                        End If

                        If Not (oApp Is Nothing) Then
                            oApp.VirtualDirectories("/").LogonMethod = Microsoft.Web.Administration.AuthenticationLogonMethod.Batch

                            ' AppPoolMode 0 leaves the application on its current pool. Any other
                            ' value, including the default 3, assigns AppPoolName.
                            If (AppPoolMode <> 0) Then
                                oApp.ApplicationPoolName = AppPoolName
                            End If

                            sm.CommitChanges()

                            Return True
                        End If
                    End If
                Else
                    LogActivity(0, "Failed to create web directory - site ('" & WebRoot & "') doesn't exist!" & vbCrLf)
                End If
            Else
                LogActivity(0, "Failed to create web directory - failed to parse path ('" & WebRoot & "')." & vbCrLf)
            End If

            Return False
        End Function

        ''' <summary>
        ''' Sets the anonymous account used by the CylaTia application
        ''' </summary>
        ''' <param name="WebRoot">IIS Web Root (i.e., "IIS://localhost/w3svc/1/ROOT")</param>
        ''' <param name="WebDirectoryName">Web Root (i.e., root, WebAdmin, WebMail, etc)</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SetWebProxyUserAccount(ByRef WebRoot As String, _
                                               ByRef WebDirectoryName As String, _
                                               ByRef AccountName As String, _
                                               ByRef AccountPassword As String, _
                                               Optional ByRef bForceAppCreate As Boolean = True) As Boolean Implements IISInterface.SetWebProxyUserAccount
            Dim bResult As Boolean = False
            Dim iRetVal As Integer = -1
            Dim oVd As MEWebApp
            Dim sADSI As String
            Dim Site As Microsoft.Web.Administration.Site
            Dim sm As New Microsoft.Web.Administration.ServerManager()
            Dim osec As Microsoft.Web.Administration.ConfigurationSection
            Dim oCfg As Microsoft.Web.Administration.Configuration

            'Declare variables
            sADSI = WebRoot
            oVd = New MEWebApp()

            If (WebDirectoryName.Length > 0) Then
                If (Not (sADSI(sADSI.Length - 1) = "/")) Then sADSI = sADSI & "/"
                sADSI = sADSI & WebDirectoryName
            End If

            DissectADSIPath(sADSI, sm, oVd)
            ' WebRoot must point at an existing site. When no site matches, Site is Nothing and
            ' GetWebConfiguration throws.
            Site = GetSite(sm, oVd.SiteID)

            'Get the application for the site.
            oCfg = Site.GetWebConfiguration()
            ' The section is read from the site's own configuration, so the account applies
            ' site-wide. WebDirectoryName only feeds the path parse.
            osec = oCfg.GetSection("system.webServer/security/authentication/anonymousAuthentication")

            If Not (osec Is Nothing) Then
                ' Enabling, user name and password are written together and saved in one commit.
                osec("enabled") = True
                osec("userName") = AccountName
                osec("password") = AccountPassword
                sm.CommitChanges()
            End If

            Return bResult
        End Function
        ''' <summary>
        ''' Sets the default document of the specified web application
        ''' </summary>
        ''' <param name="WebRoot">IIS Web Root (i.e., "IIS://localhost/w3svc/1/ROOT")</param>
        ''' <param name="WebDirectoryName">Web Root (i.e., root, WebAdmin, WebMail, etc)</param>
        ''' <param name="ApplicationType">Web application type (i.e., "18", "17")</param>
        ''' <param name="DefDoc">Default document to set (i.e., "DEFAULT.ASP")</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SetDefaultDocument(ByRef WebRoot As String, _
                                           ByRef WebDirectoryName As String, _
                                           ByRef ApplicationType As String, _
                                           Optional ByRef DefDoc As String = "") As Boolean Implements IISInterface.SetDefaultDocument
            Dim bResult As Boolean = False
            Dim oVd As MEWebApp
            Dim sADSI As String
            Dim Site As Microsoft.Web.Administration.Site
            Dim sm As New Microsoft.Web.Administration.ServerManager()

            ' DefDoc is ByRef, so a caller's empty variable comes back holding the chosen default.
            ' Only the exact text "ASPX" selects DEFAULT.ASPX.
            If Len(DefDoc) = 0 Then
                If ApplicationType = "ASPX" Then
                    DefDoc = "DEFAULT.ASPX"
                Else
                    DefDoc = "DEFAULT.ASP"
                End If
            End If

            'Declare variables
            sADSI = WebRoot
            oVd = New MEWebApp()

            If (WebDirectoryName.Length > 0) Then
                If (Not (sADSI(sADSI.Length - 1) = "/")) Then sADSI = sADSI & "/"
                sADSI = sADSI & WebDirectoryName
            End If

            DissectADSIPath(sADSI, sm, oVd)
            Site = GetSite(sm, oVd.SiteID)

            If (Not (Site Is Nothing)) Then
                Dim App As Microsoft.Web.Administration.Application

                ' The application is looked up by path, "/" plus the parsed application name. The
                ' private overload then runs with Position 1 and no forcing.
                App = Site.Applications("/" & oVd.GetIISApplicationName())

                If (Not (App Is Nothing)) Then
                    SetDefaultDocument(App, DefDoc)
                    sm.CommitChanges()

                    bResult = True
                End If
            End If

            Return True
        End Function
        ''' <summary>
        ''' Set the application to disable the default doc footer.
        ''' </summary>
        ''' <param name="WebRoot">IIS Web Root (i.e., "IIS://localhost/w3svc/1/ROOT")</param>
        ''' <param name="WebDirectoryName">Web Root (i.e., root, WebAdmin, WebMail, etc)</param>
        ''' <param name="bStatus">Boolean value to set specifying whether the default footer is enabled or disabled</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SetDefaultFooter(ByRef WebRoot As String, _
                                         ByRef WebDirectoryName As String, _
                                         ByRef bStatus As Boolean) As Boolean Implements IISInterface.SetDefaultFooter
            Dim sADSI As String
            Dim Site As Microsoft.Web.Administration.Site
            Dim oVd As New MEWebApp
            Dim sm As New Microsoft.Web.Administration.ServerManager

            'Declare variables
            sADSI = WebRoot

            If (WebDirectoryName.Length > 0) Then
                If (Not (sADSI(sADSI.Length - 1) = "/")) Then sADSI = sADSI & "/"
                sADSI = sADSI & WebDirectoryName
            End If

            DissectADSIPath(sADSI, sm, oVd)

            ' bStatus True shows the footer and False hides it. The result is what
            ' SetApplicationWebConfigSetting reports, which is False when the site or application
            ' is missing.
            Return SetApplicationWebConfigSetting(oVd.SiteID, oVd.GetIISApplicationName(), "system.webServer/staticContent", "enableDocFooter", bStatus)
        End Function

        ''' <summary>
        ''' Deletes a Web Directory if it exists.
        ''' </summary>
        ''' <param name="WebRoot">Eg; "IIS://localhost/W3SVC/1/ROOT\WebAdmin"</param>
        ''' <returns>Lon, 1 (Success) or 0 (Failure).</returns>
        ''' <remarks></remarks>
        Public Function RemoveWebDirectory(ByRef WebRoot As String, ByRef WebDirectoryName As String) As Long Implements IISInterface.RemoveWebDirectory
            Dim sADSI As String
            Dim iRetVal As Long

            LogActivity(0, "IIS 7.0 - Removing Web Directory; Web Root ('" & WebRoot & "'), Web Directory Name ('" & WebDirectoryName & "')" & vbCrLf)

            Dim sm As New Microsoft.Web.Administration.ServerManager()
            Dim oVd As New MEWebApp
            Dim Site As Microsoft.Web.Administration.Site
            Dim App As Microsoft.Web.Administration.Application

            sADSI = WebRoot
            If (WebDirectoryName.Length > 0) Then
                If (Not (sADSI(sADSI.Length - 1) = "/")) Then
                    sADSI = sADSI & "/"
                End If

                sADSI = sADSI & WebDirectoryName
            End If

            'Parse the ADSI path for the web root.  i.e., "IIS://localhost/w3svc/1/ROOT" into
            'a specific application.  Just the site ID<sId>.  We discard any existing Virtual Directory settings.
            iRetVal = DissectADSIPath(sADSI, sm, oVd)
            ' Returns 0 when the combined path does not parse.
            If (iRetVal = 0) Then Return 0

            If (oVd.SiteID <> 0) Then
                ' A non-zero SiteID was found in this same ServerManager, so Site is set whenever
                ' this branch runs.
                Site = GetSite(sm, oVd.SiteID)
                ' WebDirectoryName is matched without a leading "/", so "WebAdmin" finds the
                ' application "/WebAdmin".
                App = GetApplication(Site, WebDirectoryName)

                'Make sure the virtual directory exists.
                If Not (IsNothing(Site)) Then
                    If Not (IsNothing(App)) Then
                        ' Only the IIS application entry is removed; the files on disk are not
                        ' touched.
                        Site.Applications.Remove(App)

                        sm.CommitChanges()
                        LogActivity(0, "Web Directory ('" & WebRoot & "/" & WebDirectoryName & "') removed successfully!" & vbCrLf)
                        Return 1
                    Else
                        LogActivity(0, "Failed to remove Web Directory ('" & WebRoot & "/" & WebDirectoryName & "') - Application doesn't exist!" & vbCrLf)
                    End If
                Else
                    LogActivity(0, "Failed to remove Web Directory ('" & WebRoot & "/" & WebDirectoryName & "') - Site with ID: '" & oVd.SiteID & "' doesn't exist!" & vbCrLf)
                End If
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Returns the web site that the payload (application) can be contained within (IIS 6 only; IIS7 will
        ''' simply return the home directory).  This function abstracts the logic.
        ''' </summary>
        ''' <param name="AppName">Web Applicaiton (i.e, "NetWebMail", "WebMail", "WebAdmin" _
        ''' or "NetWebAdmin")</param>
        ''' <returns>The ID of the relevant Web Site, {0} on failure</returns>
        ''' <remarks></remarks>
        Public Function GetCylaTiaAppSite(ByRef AppName As String, Optional ByRef bAllowCreation As Boolean = True) As Long Implements IISInterface.GetCylaTiaAppSite
            ' Example: "NetWebMail" looks for a site named "CylaTia WebMail". If there is none,
            ' one is created with host name "NetWebMail.localhost".
            Dim HomeDirectory As String = GetInstalledWebAppPath(AppName)
            Dim ServerComment As String = GetInstalledWebAppFriendlyName(AppName)
            Dim ReturnValue As Long

            Try
                ' Any lookup error counts as "not found", so creation is attempted when it is
                ' allowed.
                ReturnValue = GetMEAppSiteID(AppName)
            Catch ex As Exception
                ReturnValue = 0
            End Try

            ' With bAllowCreation False, a missing site gives 0.
            If (ReturnValue = 0) And bAllowCreation Then
                ReturnValue = WebSite_CreateNew(ServerComment, _
                                                    HomeDirectory, _
                                                    AppName)
            End If

            Return ReturnValue
        End Function
        ''' <summary>
        ''' Add an IP address and port to a web site
        ''' </summary>
        ''' <param name="sWebSite">Reference the web site's IP address and port will be added to from the metabase</param>
        ''' <param name="strIP">New IP address to add to the web site</param>
        ''' <param name="strPort">New port to add to the web site</param>
        ''' <returns>When successful, returns one (1); zero when the binding already exists or fails to be added.</returns>
        ''' <remarks>
        ''' No need to commit changes to the metabase; this is handled within the function.
        ''' </remarks>
        Public Function WebSite_AddBinding(ByRef sWebSite As String, ByRef strIP As String, ByRef strPort As String, ByRef strHostHeader As String) As Long Implements IISInterface.WebSite_AddBinding
            LogActivity(0, "IIS 7.0 - Adding Website Binding: Host Name ('" & strHostHeader & "'); IP ('" & strIP & "'); Port ('" & strPort & "')" & vbCrLf)

            Dim bBindingExists As Boolean = False
            Dim oVd As New MEWebApp
            Dim sm As New Microsoft.Web.Administration.ServerManager()
            Dim sWebRoot As String
            Dim Site As Microsoft.Web.Administration.Site
            Dim sNewBinding As String

            sWebRoot = sWebSite & "/ROOT"
            ' Binding text has the form "IP:port:host"; "*", "80" and "mail" give "*:80:mail".
            ' Existing http bindings are compared without case.
            sNewBinding = strIP & ":" & strPort & ":" & strHostHeader
            DissectADSIPath(sWebRoot, sm, oVd)
            Site = GetSite(sm, oVd.SiteID)

            If Not IsNothing(Site) Then
                For Each oBinding As Microsoft.Web.Administration.Binding In Site.Bindings
                    If (oBinding.Protocol = "http") And oBinding.BindingInformation.ToLower.Equals(sNewBinding.ToLower) Then
                        bBindingExists = True
                    End If
                Next
            Else
                LogActivity(0, "Failed to add new binding ('" & sNewBinding & "'). Website ('" & sWebSite & "') doesn't exist!" & vbCrLf)
            End If

            'Attempt to add a new binding if the binding doesn't exist only.
            If Not (bBindingExists) Then
                Try
                    ' When the site is missing, the add is still attempted. Site.Bindings then
                    ' throws, the error is logged, and 0 is returned.
                    Dim oBinding As Microsoft.Web.Administration.Binding = Site.Bindings.CreateElement()
                    oBinding.Protocol = "http"
                    oBinding.BindingInformation = sNewBinding
                    Site.Bindings.Add(oBinding)
                    sm.CommitChanges()

                    LogActivity(0, "New binding ('" & sNewBinding & "') added successfully!" & vbCrLf)
                    Return 1
                Catch ex As Exception
                    LogActivity(0, "Error in adding Website Binding: " & ex.Message & vbCrLf)
                    Return 0
                End Try
            Else
                LogActivity(0, "Add aborted. Binding ('" & sNewBinding & "') already exists for the website ('" & sWebSite & "')" & vbCrLf)
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Remove an IP address and port from a web site
        ''' </summary>
        ''' <param name="sWebSite">Reference the web site's IP address and port will be removed from the metabase</param>
        ''' <param name="strIP">Existing IP address to be removed from the web site</param>
        ''' <param name="strPort">Existing port to be removed from the web site</param>
        ''' <returns>When successful, returns one (1); zero when the binding doesn't exist is fails to be removed.</returns>
        ''' <remarks>
        ''' No need to commit changes to the metabase; this is handled within the function.
        ''' </remarks>
        Public Function WebSite_RemoveBinding(ByRef sWebSite As String, ByRef strIP As String, ByRef strPort As String, ByRef strHostHeader As String) As Long Implements IISInterface.WebSite_RemoveBinding
            LogActivity(0, "IIS 7.0 - Removing Website Binding: Host Name ('" & strHostHeader & "'); IP Address ('" & strIP & "'); Port ('" & strPort & "')" & vbCrLf)

            Dim bBindingExists As Boolean = False
            Dim oVd As New MEWebApp
            Dim sm As New Microsoft.Web.Administration.ServerManager()
            Dim sWebRoot As String
            Dim Site As Microsoft.Web.Administration.Site
            Dim sNewBinding As String

            sWebRoot = sWebSite & "/ROOT"
            sNewBinding = strIP & ":" & strPort & ":" & strHostHeader
            DissectADSIPath(sWebRoot, sm, oVd)
            Site = GetSite(sm, oVd.SiteID)

            If Not (IsNothing(Site)) Then
                'Find the binding
                For Each oBinding As Microsoft.Web.Administration.Binding In Site.Bindings
                    If (oBinding.Protocol = "http") And oBinding.BindingInformation.ToLower.Equals(sNewBinding.ToLower) Then
                        bBindingExists = True

                        'Remove the binding
                        Try
                            ' Only the first match is removed, and the loop exits straight after
                            ' so the changed collection is not enumerated further.
                            Site.Bindings.Remove(oBinding)
                            sm.CommitChanges()

                            LogActivity(0, "Binding ('" & sNewBinding & "') removed successfully!" & vbCrLf)
                        Catch ex As Exception
                            LogActivity(0, "Failed to remove binding ('" & sNewBinding & "'). Website ('" & sWebSite & "') - ErrMsg: " & ex.Message & vbCrLf)
                            ' A failed remove or commit returns 0 even though a matching binding
                            ' was found.
                            Return 0
                        End Try
                        Exit For
                    End If
                Next

            Else
                LogActivity(0, "Failed to remove binding ('" & sNewBinding & "'). Website ('" & sWebSite & "') doesn't exist!" & vbCrLf)
            End If

            If (bBindingExists) Then
                Return 1
            Else
                LogActivity(0, "Unable to remove the binding ('" & sNewBinding & "') for the website ('" & sWebSite & "'). Binding does not exist." & vbCrLf)
                Return 0
            End If
        End Function
        ''' <summary>
        ''' Gets host headers for a certain web site
        ''' </summary>
        ''' <param name="WebSiteID">Web Site ID to get host headers for</param>
        ''' <returns>List of strings containing the host headers for the web site</returns>
        ''' <remarks></remarks>
        Public Function GetSiteHostHeaders(ByVal WebSiteID As String) As System.Collections.Generic.List(Of String) Implements IISInterface.GetSiteHostHeaders
            Dim HostHeaders As New List(Of String)
            Dim SM As New Microsoft.Web.Administration.ServerManager()
            ' CInt throws for a non-numeric or out-of-range ID.
            Dim oSite As Microsoft.Web.Administration.Site = GetSite(SM, CInt(WebSiteID))

            If (Not (oSite Is Nothing)) Then
                For Each oBinding As Microsoft.Web.Administration.Binding In oSite.Bindings
                    If oBinding.Protocol = "http" Then
                        ' The full binding text "IP:port:host" is returned, not just the host
                        ' name. An unknown site gives an empty list.
                        HostHeaders.Add(oBinding.BindingInformation)
                    End If
                Next
            End If

            Return HostHeaders
        End Function
#End Region

    End Class


End Namespace
