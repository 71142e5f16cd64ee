Option Explicit On 

Imports System

Imports System.DirectoryServices

Imports System.Diagnostics
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection


Namespace Administration.Web.Servers

    '********************************************************************************************************************
    '
    ' Class: IIS5
    ' Concrete implementation of IISInterface to offset version specific
    ' calls to IIS.
    '
    '********************************************************************************************************************
    Friend Class IIS5
        Implements IISInterface

        ''' <summary>
        ''' These fields hold the last result of GetCurrentASPNetEnvironment. The platform field is
        ''' gs32Bit, gs64Bit or "", and the version is "" when unknown.
        ''' </summary>
        Public Const gs32Bit = "32-Bit"
        Public Const gs64Bit = "64-Bit"
        Public gASPNetSiteFrameworkVersion As String
        Public gASPNetSiteFrameworkPlatform As String

        ''' <summary>
        ''' Each entry of the first WebSvcExtRestrictionList value is split on commas and checked in
        ''' turn. Only an entry that starts with "1" counts as enabled.
        ''' </summary>
        Private Function GetIISExtensionStatusByDLLName(ByVal sExtension As String) As Long
            ' Returns 1 if the extension is enabled, else 0
            '
            Dim sngExtStatus As Long
            Dim objIISCollection As DirectoryEntry
            Dim arrIISExt As String()
            Dim p As Long

            Try
                sngExtStatus = 0
                objIISCollection = New DirectoryEntry("IIS://localhost/W3SVC")

                arrIISExt = Split(objIISCollection.Properties("WebSvcExtRestrictionList").Item(0), ",")

                For p = 0 To UBound(arrIISExt)
                    If InStr(1, arrIISExt(p), "ASP.DLL" & ",", CompareMethod.Text) Then
                        If Left(arrIISExt(p), 1) = "1" Then
                            sngExtStatus = 1
                        Else
                            sngExtStatus = 0
                        End If
                        Return sngExtStatus
                    End If
                Next p

                objIISCollection.Dispose()
            Catch ex As Exception
                ' Any failure reading the restriction list is reported as enabled (1).
                ' SetDefaultDocument then leaves default.asp in the list.
                sngExtStatus = 1
            End Try

            Return sngExtStatus
        End Function

        Public Function AppPoolExists(ByRef AppPoolName As String) As Boolean Implements IISInterface.AppPoolExists
            ' This method only has an implementation for the IIS6 Interface
            Return False
        End Function

        ''' <summary>
        ''' Reports success without creating anything, so callers that create a pool first still
        ''' carry on.
        ''' </summary>
        Public Function CreateNewAppPool(ByRef AppPoolName As String, _
                                                                        ByRef UserName As String, _
                                                                        ByRef Password As String) As Boolean Implements IISInterface.CreateNewAppPool
            Return True
        End Function

        ''' <summary>
        ''' Returns the framework version found for Site, or for the service root when Site is
        ''' empty. It also sets the two class fields to that version and platform. Both are empty
        ''' when no .aspx mapping yields a version.
        ''' </summary>
        Public Function GetCurrentASPNetEnvironment(Optional ByVal Site As String = "") As String
            Dim _gASPNetSiteFrameworkVersion As String = ""
            Dim _gASPNetSiteFrameworkPlatform As Long

            _gASPNetSiteFrameworkPlatform = -1
            Me.gASPNetSiteFrameworkVersion = ""
            Me.gASPNetSiteFrameworkPlatform = ""

            GetCurrentFrameworkEnvironment(_gASPNetSiteFrameworkVersion, _gASPNetSiteFrameworkPlatform, Site)

            If _gASPNetSiteFrameworkVersion <> "" Then
                If _gASPNetSiteFrameworkPlatform = 32 Then
                    ' Successful return
                    '
                    Me.gASPNetSiteFrameworkVersion = _gASPNetSiteFrameworkVersion
                    Me.gASPNetSiteFrameworkPlatform = gs32Bit
                ElseIf _gASPNetSiteFrameworkPlatform = 64 Then
                    Me.gASPNetSiteFrameworkVersion = _gASPNetSiteFrameworkVersion
                    Me.gASPNetSiteFrameworkPlatform = gs64Bit
                Else
                    Me.gASPNetSiteFrameworkVersion = ""
                    Me.gASPNetSiteFrameworkPlatform = ""
                End If
            End If

            ' Group error checking - if any of these values return as empty, nothing is pointing
            ' to CylaTia allocated framework
            '
            Return Me.gASPNetSiteFrameworkVersion
        End Function

        ''' <summary>
        ''' Scans ScriptMaps for the first ".aspx," entry and takes the platform and version from
        ''' its handler path. Errors are swallowed, leaving the outputs as they were.
        ''' </summary>
        Private Sub GetCurrentFrameworkEnvironment(ByRef FrameworkVersion As String, _
                                                                ByRef FrameworkPlatform As Long, _
                                                                    Optional ByVal Site As String = "")

            ' An empty Site means the service-level ScriptMaps under W3SVC.
            If Site = "" Then Site = "IIS://localhost/w3svc"

            Dim Mapping As Object
            Try
                Dim x As Integer, y As Integer
                Dim objWebCollection As DirectoryEntry = New DirectoryEntry(Site)

                Dim sPlatformDirectory As String = ""

                For Each Mapping In objWebCollection.Properties("ScriptMaps")

                    ' We are looking for the ASPX DLL
                    '
                    If UCase(Left(Mapping, 6)) = ".ASPX," Then

                        ' Yes, we have located it
                        sPlatformDirectory = "Framework"

                        ' Get the platform
                        '
                        y = InStr(1, Mapping, sPlatformDirectory & "\", CompareMethod.Text)
                        ' A 64-bit path does not match "Framework\", because in "Framework64\" the
                        ' backslash does not follow "Framework". Only then is "Framework64" tried.
                        If y <= 0 Then
                            sPlatformDirectory = "Framework64"
                        End If

                        y = InStr(1, Mapping, sPlatformDirectory & "\", CompareMethod.Text)
                        If y <= 0 Then Exit For

                        y = y + Len(sPlatformDirectory & "\")

                        ' Get the current version
                        '
                        x = InStr(y, Mapping, "\", CompareMethod.Binary)

                        If x <= 0 Then Exit For
                        ' Example:
                        ' ".aspx,C:\WINDOWS\Microsoft.NET\Framework\v1.1.4322\aspnet_isapi.dll,1,GET"
                        ' gives y just past "Framework\" and x at the next backslash. Mid then
                        ' returns "v1.1.4322".
                        FrameworkVersion = Mid(Mapping, y, x - y)
                        Exit For
                    End If
                Next

                ' Set the framework platform
                '
                If sPlatformDirectory = "Framework64" Then
                    FrameworkPlatform = 64
                Else
                    FrameworkPlatform = 32
                End If

                ' If the version has not been obtained, the platform is marked as unknown
                If FrameworkVersion = "" Then
                    ' This relies on FrameworkVersion arriving empty, as the caller passes "". A
                    ' version of "" then marks the platform unknown even if the .aspx entry was
                    ' found.
                    FrameworkPlatform = -1
                End If
            Catch ex As Exception

            End Try

        End Sub

        Private Function GetPlatformDirectoryFromPlatformName(ByVal sPlatformName As String) As String
            If UCase(sPlatformName) = "64-BIT" Then
                GetPlatformDirectoryFromPlatformName = "Framework64"
            Else
                GetPlatformDirectoryFromPlatformName = "Framework"
            End If
        End Function

        ''' <summary>
        ''' Adds any required extension that is missing from Site's ScriptMaps. Platform "ASP" (any
        ''' case) requires only .asp; any other value requires .asp, .aspx, .ascx and .axd. Returns
        ''' 1 on success and 0 on error.
        ''' </summary>
        Private Function SetEssentialScriptMaps(ByVal Site As String, _
                                    ByVal Platform As String, _
                                    Optional ByVal ASPNetVersion As String = "", _
                                    Optional ByVal sFrameworkPlatform As String = gs32Bit) As Long

            Dim sPlatformDirectory As String = GetPlatformDirectoryFromPlatformName(sFrameworkPlatform)

            Dim iCount As Long, iCounter As Long
            Dim objAllowExtensions() As String
            Dim objAllowExtensionsEnabled() As Boolean
            Dim sHandlerDLL As String, sKeyScriptMapsMaster As String
            Dim lngExtPosition As Long
            Dim objWebCollection As DirectoryEntry
            Dim sScriptMapEntry As String, sKeyExtension As String
            SetEssentialScriptMaps = 0

            If UCase(Platform) = "ASP" Then
                ReDim objAllowExtensions(0)
                objAllowExtensions(0) = ".ASP"
                ReDim objAllowExtensionsEnabled(0)
                objAllowExtensionsEnabled(0) = False
            Else
                ReDim objAllowExtensions(3)
                objAllowExtensions(0) = ".ASP"
                objAllowExtensions(1) = ".ASPX"
                objAllowExtensions(2) = ".ASCX"
                objAllowExtensions(3) = ".AXD"
                ReDim objAllowExtensionsEnabled(3)
                objAllowExtensionsEnabled(0) = False
                objAllowExtensionsEnabled(1) = False
                objAllowExtensionsEnabled(2) = False
                objAllowExtensionsEnabled(3) = False
            End If

            objWebCollection = Nothing
            sKeyExtension = ""

            If ASPNetVersion = "" Then
                ' When no version is passed, it is read from the service root W3SVC, not from
                ' Site. This also overwrites the class-level version and platform fields.
                ASPNetVersion = Me.GetCurrentASPNetEnvironment()
            End If

            ' Example: C:\WINDOWS\Microsoft.NET\Framework\v1.1.4322\aspnet_isapi.dll
            '
            sHandlerDLL = GetWindowsDir() & "\Microsoft.NET\" & sPlatformDirectory & "\" & ASPNetVersion & "\aspnet_isapi.dll"
            sKeyScriptMapsMaster = GetWindowsSystemDirectory() & "\inetsrv\asp.dll"

            Dim Mapping
            Try

                objWebCollection = New DirectoryEntry(Site)
                iCount = 0
                For Each Mapping In objWebCollection.Properties("ScriptMaps")

                    ' Follows the pattern, for each line in the metabase at IIs://SERVER/W3SVC/1/Root
                    ' ScriptMaps:           .DLL,C:\Certificates\ISAPI\CertDL.dll,5,GET,HEAD,POST
                    ' Get the extention configured for this line in the metabase. Extension = ".DLL"
                    '
                    lngExtPosition = InStr(Mapping, ",", CompareMethod.Binary) - 1
                    ' If the line is empty, nothing is found above, if the comma is not found in the line
                    ' there is something wrong with the key - either way, if it is empty or invalid,
                    ' we dont want it
                    If lngExtPosition > 0 Then
                        For iCounter = LBound(objAllowExtensions) To UBound(objAllowExtensions)
                            ' For each configured extension in the metabase (expected to contain .asp, .aspx, etc.)
                            ' compare the extension to allowable extensions above.
                            ' UCASE(LEFT(Mapping, EndOfExtension)) will always produce the extension of the line
                            ' ie; .ASP or .ASPX
                            '
                            ' Setting the boolean flags allows us to determine which extensions
                            ' are already present and which are not.
                            '
                            If UCase(Left(Mapping, lngExtPosition)) = objAllowExtensions(iCounter) Then
                                objAllowExtensionsEnabled(iCounter) = True
                            End If
                        Next
                    End If

                    ' Rebuild the tab delimited list of the existing script maps
                    '
                    If iCount = 0 Then
                        ' Every existing entry is carried over unchanged and in its original
                        ' order, including ones without a comma. Missing extensions are appended
                        ' after them.
                        sKeyExtension = Mapping
                    Else
                        sKeyExtension = sKeyExtension & vbTab & Mapping
                    End If

                    iCount = iCount + 1
                Next

                Dim bMissingExtensionFound As Boolean

                bMissingExtensionFound = False

                ' IF any of the allowable extensions are not set as a property in IIS, present it
                ' The configuration should validate this but we want to ensure it is as we need
                '
                For iCounter = LBound(objAllowExtensionsEnabled) To UBound(objAllowExtensionsEnabled)
                    ' IF any of the extensions have not been found yet, we want to add the property
                    '
                    If objAllowExtensionsEnabled(iCounter) = False Then
                        bMissingExtensionFound = True
                        ' ".ASPX" and ".ASCX" are five characters and get aspnet_isapi.dll. ".ASP"
                        ' and ".AXD" are both four, so ".AXD" has to be named here or it would be
                        ' mapped to asp.dll.
                        If Len(objAllowExtensions(iCounter)) > 4 Or objAllowExtensions(iCounter) = ".AXD" Then
                            ' It does not matter if it is 32 bit or 64 bit as soon as it refers to aspnet_isapi.dll
                            sScriptMapEntry = sHandlerDLL
                        Else
                            sScriptMapEntry = sKeyScriptMapsMaster
                        End If
                        If Len(sKeyExtension) > 0 Then
                            ' New entries are lowercased and carry flags 1 and the verbs GET,
                            ' HEAD, POST and DEBUG.
                            sKeyExtension = sKeyExtension & vbTab & LCase(objAllowExtensions(iCounter)) & "," & sScriptMapEntry & ",1,GET,HEAD,POST,DEBUG"
                        Else
                            sKeyExtension = LCase(objAllowExtensions(iCounter)) & "," & sScriptMapEntry & ",1,GET,HEAD,POST,DEBUG"
                        End If
                    End If
                Next

                ' IF we have found any missing extensions
                '
                If (bMissingExtensionFound = True) Then
                    ' The ScriptMaps property is only written when something was missing. A
                    ' complete list is never rewritten.
                    LogActivity(0, "Attempting to save script maps for " & Site & ";" & Platform & ";" & ASPNetVersion & vbCrLf)

                    ' Overwrite the list
                    '
                    Dim vVariantMap As Object, vTranspose() As Object
                    Dim x As Integer
                    ' Tab is the delimiter because every script map entry itself contains commas.
                    ' The Object array carries the entries as separate values of the multi-valued
                    ' property.
                    vVariantMap = Split(sKeyExtension, vbTab)
                    ReDim vTranspose(UBound(vVariantMap))
                    For x = LBound(vVariantMap) To UBound(vVariantMap)
                        vTranspose(x) = vVariantMap(x)
                    Next

                    objWebCollection.Properties("ScriptMaps")(0) = vTranspose
                    objWebCollection.CommitChanges()
                End If

                ' A return of 1 also covers the case where nothing needed adding.
                SetEssentialScriptMaps = 1
            Catch ex As Exception
                LogActivity(0, "Error (" & Err.Number & "): " & Err.Description & " occurred while setting script maps for " & Site & ";" & Platform & ";" & ASPNetVersion & vbCrLf)
                SetEssentialScriptMaps = 0
            End Try

            objWebCollection.Dispose()
        End Function

        Private Function SetVirtualDirectoryScriptMaps(ByVal VDPath As String, _
                                                       ByVal FrameworkVersion As String, _
                                              Optional ByVal FrameworkPlatform As String = gs32Bit) As Long

            SetEssentialScriptMaps("IIS://localhost/" & VDPath, _
                                   GetWebApplicationType(), _
                                   FrameworkVersion, _
                                   FrameworkPlatform)

            Dim RegIisCommand As String
            Dim Fullfile As String

            Dim sPlatformDirectory As String = GetPlatformDirectoryFromPlatformName(FrameworkPlatform)

            Fullfile = GetWindowsDir() & "\Microsoft.NET\" & sPlatformDirectory & "\" & FrameworkVersion & "\aspnet_regiis.exe"

            If FileExists(Fullfile) Then
                ' VDPath is pasted into a cmd.exe command line. Paths with characters that cmd
                ' interprets (& | < > ^ % ") are logged and not run.
                If VDPath IsNot Nothing AndAlso VDPath.IndexOfAny("&|<>^%""".ToCharArray()) >= 0 Then
                    LogActivity(0, "Error - Invalid virtual directory path for script registration: " & VDPath & vbCrLf)
                Else
                    ' "echo y|" answers the confirmation prompt of aspnet_regiis, which would
                    ' otherwise wait for input.
                    RegIisCommand = "cmd /c echo y| " & Chr(34) & Fullfile & Chr(34) & " -s " & VDPath
                    LogActivity(0, "Executing command: '" & RegIisCommand & "'" & vbCrLf)
                    ' Shell does not wait. This returns before aspnet_regiis finishes, and its
                    ' outcome is not seen here.
                    Shell(RegIisCommand, AppWinStyle.MinimizedFocus, False)
                End If
            Else
                LogActivity(0, "Error - Unable to execute script registration utility: " & Fullfile & vbCrLf)
            End If

        End Function

        Public Function GetMEAppSiteID(ByRef AppName As String) As String Implements IISInterface.GetMEAppSiteID
            GetMEAppSiteID = WebSite_GetMEAppSite(AppName)
        End Function

        ''' <summary>
        ''' Creates the physical folder if needed and creates the site when WebRoot does not exist.
        ''' It then adds or updates the virtual directory and registers script maps.
        ''' </summary>
        Public Function CreateWebDirectory(ByRef WebRoot As String, _
                                            ByRef WebDirectoryName As String, _
                                            ByRef DirectoryPath As String, _
                                            ByRef AppName As String, _
                                   Optional ByRef AppPoolMode As Integer = 3, _
                                   Optional ByRef AppPoolName As String = "CylaTiaAppPool") As Boolean Implements IISInterface.CreateWebDirectory

            Dim crObj As DirectoryEntry
            Dim objIIS As DirectoryEntry
            Dim objIIS6 As DirectoryEntry
            Dim bExists As Boolean
            Dim bRootChildFound As Boolean
            Dim bFolderCreated As Boolean, bRootCreated As Boolean

            CreateWebDirectory = False
            LogActivity(0, "IIS 5.1 - Creating Web Directory; Web Root ('" & WebRoot & "'), Web Directory Name ('" & WebDirectoryName & "'), Directory Path ('" & DirectoryPath & "'), Application Name ('" & AppName & "')" & vbCrLf)
            Try
                objIIS = New DirectoryEntry("IIS://localhost/Schema/AppIsolated")
                ' The rest runs only when the schema does not declare AppIsolated as BOOLEAN.
                ' Otherwise nothing is changed and False is returned.
                bExists = Not (objIIS.Properties("Syntax").Value.ToString.ToUpper = "BOOLEAN")
                objIIS.Dispose()

                If (bExists = True) Then
                    bFolderCreated = False      ' Whether the physical folder was created here
                    bRootChildFound = False     ' Whether the sub folder was found in the metabase
                    bRootCreated = False        ' Whether the 'ROOT' web site already exists

                    ' Check whether the folder exists or not
                    crObj = New DirectoryEntry(WebRoot)
                    If Not IO.Directory.Exists(DirectoryPath) Then
                        IO.Directory.CreateDirectory(DirectoryPath)
                        bFolderCreated = True
                    End If

                    ' Check whether the root website exists or not
                    Try
                        ' DirectoryEntry binds lazily. Reading SchemaClassName forces the bind and
                        ' throws when WebRoot does not exist in the metabase, which is taken as
                        ' "root missing".
                        If (crObj.SchemaClassName.Length > 0) Then
                            bRootCreated = True
                        End If
                    Catch ex As Exception
                        bRootCreated = False
                    End Try

                    ' If root site not created, create requested virtual path as new web site
                    If (bRootCreated = False) Then
                        ' On failure, IISCreateNewSite returns 0, and also when multiple sites are
                        ' not supported. Both leave this function returning False, though the
                        ' physical folder may already have been created.
                        If IISCreateNewSite("localhost", GetInstalledWebAppFriendlyName(AppName), "", DirectoryPath, GetSiteIndex(WebRoot)) Then
                            ' The child will be determined after site creation
                            crObj = New DirectoryEntry(WebRoot)
                            bRootCreated = True
                        Else
                            Exit Function
                        End If
                    End If

                    ' Proceed if we have the IIS object
                    If (bRootCreated = True) Then
                        ' Go through all child nodes to check whether the web folder already exists or not
                        For Each objIIS6 In crObj.Children
                            ' Name is compared case-sensitively. A match reuses the existing
                            ' virtual directory, and all properties below are overwritten.
                            If (objIIS6.Name = WebDirectoryName) Then
                                bRootChildFound = True
                                Exit For
                            End If
                        Next objIIS6

                        ' Create or load node depending on the case
                        If (bRootChildFound = False) Then
                            objIIS = crObj.Children.Add(WebDirectoryName, "IIsWebVirtualDir")
                        Else
                            objIIS = crObj.Children.Find(WebDirectoryName, "IIsWebVirtualDir")
                        End If

                        objIIS.Properties("Path")(0) = DirectoryPath
                        objIIS.Properties("AppFriendlyName")(0) = WebDirectoryName
                        objIIS.Properties("EnableDirBrowsing")(0) = False
                        objIIS.Properties("AccessRead")(0) = True
                        objIIS.Properties("AccessExecute")(0) = False
                        objIIS.Properties("AccessWrite")(0) = False
                        objIIS.Properties("AccessScript")(0) = True
                        objIIS.Properties("AuthNTLM")(0) = False
                        objIIS.Properties("EnableDefaultDoc")(0) = True
                        objIIS.Properties("AspEnableParentPaths")(0) = True
                        objIIS.CommitChanges()

                        If (bRootChildFound = False) Then
                            ' The application is created only for a newly added directory, so an
                            ' existing application definition is left as it is.
                            objIIS.Invoke("AppCreate", 0)
                        End If

                        ' This call fills gASPNetSiteFrameworkPlatform from the new directory's
                        ' script maps for the next line. When it is empty, the "Framework"
                        ' directory is used.
                        Me.GetCurrentASPNetEnvironment(WebRoot & "/" & WebDirectoryName)
                        SetVirtualDirectoryScriptMaps(Replace(WebRoot, "IIS://localhost/", "") & "/" & WebDirectoryName, GetMinFrameworkVersion, gASPNetSiteFrameworkPlatform)

                        ' Release resources
                        objIIS.Dispose()

                        ' Return success
                        CreateWebDirectory = True
                    Else
                        CreateWebDirectory = False
                    End If
                Else
                    CreateWebDirectory = False
                End If

            Catch ex As Exception
                LogActivity(0, "Error in creating Web Directory - ErrMsg: " & ex.Message & vbCrLf)
                CreateWebDirectory = False
                Exit Function
            End Try
        End Function

        ''' <summary>
        ''' Makes sure DefDoc is in the DefaultDoc list, adding it at the front when absent. When it
        ''' is already present, default.asp may be removed so that default.aspx is served.
        ''' </summary>
        Public Function SetDefaultDocument(ByRef WebRoot As String, _
                                            ByRef WebDirectoryName As String, _
                                            ByRef ApplicationType As String, _
                                   Optional ByRef DefDoc As String = "") As Boolean Implements IISInterface.SetDefaultDocument

            Dim objIIS As DirectoryEntry
            Dim strMetabase As String
            Dim arrValues() As String
            Dim Cnt As Long, CountValues As Long

            LogActivity(0, "IIS 5.1 - Setting default documents for: " & WebRoot & "/" & WebDirectoryName & vbCrLf)

            ' Set the default doc depending on the application type invoking it
            If Len(DefDoc) = 0 Then
                ' The match is exact and case-sensitive: only "ASPX" selects DEFAULT.ASPX, and any
                ' other value gives DEFAULT.ASP.
                If ApplicationType = "ASPX" Then
                    DefDoc = "DEFAULT.ASPX"
                Else
                    DefDoc = "DEFAULT.ASP"
                End If
            End If

            ' The default.asp does not point to the default.aspx or vice versa. If both are present,
            ' IIS serves whichever is listed first.
            Dim I_Pos_ASP As Long, I_Pos_ASPX As Long
            Dim bDefaultDocAlreadyExists As Boolean

            Try
                bDefaultDocAlreadyExists = False

                objIIS = New DirectoryEntry(WebRoot & "/" & WebDirectoryName)
                ' EnableDefaultDoc is committed before DefaultDoc is read, so it stays on even if
                ' a later step throws.
                objIIS.Properties("EnableDefaultDoc")(0) = True
                objIIS.CommitChanges()


                ' Reads the initial configured string (after we have switched what needs to be on)
                strMetabase = objIIS.Properties("DefaultDoc")(0)

                ' Check whether the string is still empty.
                If Len(Trim(strMetabase)) > 0 Then

                    ' It is not empty - validate it (SPLIT the string.)
                    arrValues = Split(strMetabase, ",")
                    CountValues = UBound(arrValues)

                    ' Build a list of all the items currently in the metabase;
                    '
                    For Cnt = 0 To CountValues
                        ' Does the current server app have a default.asp or an equivalent default.aspx as a default doc?
                        '
                        If UCase(arrValues(Cnt)) = UCase(DefDoc) Then
                            ' Entries are compared upper-cased but not trimmed, so " default.aspx"
                            ' after a comma-space does not match.
                            bDefaultDocAlreadyExists = True
                        End If

                        ' Is there a default.asp already there?
                        If UCase(arrValues(Cnt)) = "DEFAULT.ASP" Then
                            ' Positions stay 0 when an entry is absent, so the comparison below
                            ' treats a missing DEFAULT.ASP as if it were first in the list.
                            I_Pos_ASP = Cnt
                        End If

                        ' Is there a default.aspx already there?
                        If UCase(arrValues(Cnt)) = "DEFAULT.ASPX" Then
                            I_Pos_ASPX = Cnt
                        End If
                    Next

                End If

                ' Default document does not exist yet; add it to the front of the list
                If bDefaultDocAlreadyExists = False Then
                    If Len(Trim(objIIS.Properties("DefaultDoc")(0))) = 0 Then
                        objIIS.Properties("DefaultDoc")(0) = DefDoc
                    Else
                        ' The new document is prepended so that IIS, which takes the first entry
                        ' it finds, serves it first.
                        objIIS.Properties("DefaultDoc")(0) = DefDoc & "," & objIIS.Properties("DefaultDoc")(0)
                    End If
                    objIIS.CommitChanges()
                Else
                    ' We already have a match; should we kill off a few items
                    '
                    If I_Pos_ASP < I_Pos_ASPX Then
                        ' IIS choses the FIRST entry in the metabase. In this case, DEFAULT.ASP !!!
                        ' The expected outcome is to remove default.asp from the list so that
                        ' the correct page (default.aspx) is displayed.
                        If GetIISExtensionStatusByDLLName("ASP.DLL") = 0 Then
                            ' The pattern needs the trailing comma. "default.aspx," does not
                            ' contain "default.asp,", so only the ASP entry goes. A default.asp
                            ' that is last in the list has no comma after it and is left in place.
                            objIIS.Properties("DefaultDoc")(0) = Replace( _
                                                                objIIS.Properties("DefaultDoc")(0), _
                                                                "default.asp" & ",", _
                                                                "", , , CompareMethod.Text)
                            objIIS.CommitChanges()
                        End If
                    End If
                End If

                objIIS.Dispose()
                SetDefaultDocument = True

            Catch ex As Exception
                LogActivity(0, "Error in SetDefaultDocument() - ErrMsg: " & ex.Message & vbCrLf)
                SetDefaultDocument = False
                Exit Function
            End Try
        End Function

        Public Function SetDefaultFooter(ByRef WebRoot As String, _
                                            ByRef WebDirectoryName As String, _
                                            ByRef bStatus As Boolean) As Boolean Implements IISInterface.SetDefaultFooter

            Dim objIIS As DirectoryEntry

            Try
                objIIS = New DirectoryEntry(WebRoot & "/" & WebDirectoryName)
                If bStatus = True Then
                    objIIS.Properties("EnableDocFooter")(0) = True
                Else
                    objIIS.Properties("EnableDocFooter")(0) = False
                End If
                objIIS.CommitChanges()
                objIIS.Dispose()
            Catch ex As Exception
                LogActivity(0, "Error in SetDefaultFooter() - ErrMsg: " & ex.Message & vbCrLf)
            End Try

            ' This returns True even when the update failed. Failures only appear in the log.
            SetDefaultFooter = True
        End Function

        Public Function SetWebProxyUserAccount(ByRef WebRoot As String, _
                                            ByRef WebDirectoryName As String, _
                                            ByRef AccountName As String, _
                                            ByRef AccountPassword As String, _
            Optional ByRef bForceAppCreate As Boolean = True) As Boolean Implements IISInterface.SetWebProxyUserAccount

            Dim objIIS As DirectoryEntry
            Dim sFriendlyName As String

            ' If WebRoot has no "/ROOT" (case-sensitive), the account is set on WebRoot/ROOT and
            ' WebDirectoryName is used only as the friendly name.
            If InStr(1, WebRoot, "/ROOT", CompareMethod.Binary) <= 0 Then
                sFriendlyName = WebRoot & "/ROOT"
            Else
                sFriendlyName = WebRoot & "/" & WebDirectoryName
            End If
            Try
                objIIS = New DirectoryEntry(sFriendlyName)
                objIIS.Properties("AnonymousUserName")(0) = AccountName
                objIIS.Properties("AnonymousUserPass")(0) = AccountPassword
                ' Each setting is committed on its own, so a failure in a later step leaves the
                ' earlier ones applied.
                objIIS.CommitChanges()
                objIIS.Properties("AnonymousPasswordSync")(0) = True
                objIIS.CommitChanges()
                objIIS.Properties("AppFriendlyName")(0) = WebDirectoryName
                objIIS.CommitChanges()
                objIIS.Dispose()
                Return True
            Catch ex As Exception
                LogActivity(0, "Error in SetWebProxyUserAccount() - ErrMsg: " & ex.Message & vbCrLf)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns 1 when the directory was removed. Returns 0 on any error, including when
        ''' WebDirectoryName is not found.
        ''' </summary>
        Public Function RemoveWebDirectory(ByRef WebRoot As String, _
                                            ByRef WebDirectoryName As String) As Long Implements IISInterface.RemoveWebDirectory

            Dim objIIS As DirectoryEntry
            Dim objIIS5 As DirectoryEntry
            Dim strPath(1) As String

            LogActivity(0, "IIS 5.1 - Removing Web Directory; Web Root ('" & WebRoot & "'), Web Directory Name ('" & WebDirectoryName & "')" & vbCrLf)

            Try
                objIIS = New DirectoryEntry(WebRoot)

                objIIS5 = objIIS.Children.Find(WebDirectoryName, "IIsWebVirtualDir")
                strPath(0) = objIIS5.SchemaClassName
                strPath(1) = objIIS5.Name
                ' The application definition is deleted before the node. The parent's Delete then
                ' takes the node's class and name, held in strPath.
                objIIS5.Invoke("AppDelete", Nothing)
                objIIS5.CommitChanges()
                objIIS5.Dispose()

                objIIS.Invoke("Delete", strPath)
                objIIS.CommitChanges()
                objIIS.Dispose()

                ' Display confirmation.
                LogActivity(0, "Web Directory ('" & WebRoot & "/" & WebDirectoryName & "') removed successfully!" & vbCrLf)
                Return 1

            Catch ex As Exception
                LogActivity(0, "An error occurred while removing Web Directory ('" & WebRoot & "/" & WebDirectoryName & "') - ErrMsg: " & ex.Message & vbCrLf)
                GoTo PROC_ERR
            End Try
            Exit Function

PROC_ERR:
            Return 0
        End Function

        Public Function GetCylaTiaAppSite(ByRef AppName As String, _
                                   Optional ByRef bAllowCreation As Boolean = True) As Long Implements IISInterface.GetCylaTiaAppSite

            Dim WebDirectory As String
            Dim FriendlyName As String
            Dim lngWebID As Long

            lngWebID = 0
            WebDirectory = GetInstalledWebAppPath(AppName)
            FriendlyName = GetInstalledWebAppFriendlyName(AppName)

            Try
                ' WebSite_GetMEAppSite returns the site ID as a string. "0" means not found, and a
                ' failed conversion is treated the same way.
                lngWebID = WebSite_GetMEAppSite(AppName)
            Catch ex As Exception
                lngWebID = 0
            End Try

            ' A site is created only when none matches and bAllowCreation is True. Empty anonymous
            ' credentials make WebSite_CreateNew use the proxy password path.
            If lngWebID = 0 And (bAllowCreation = True) Then
                ' Web application does not exist, create new
                lngWebID = WebSite_CreateNew(FriendlyName, WebDirectory, AppName, "", "")
            End If

            Return lngWebID
        End Function

        Private Function WebSite_GetMEAppSite(ByVal MESiteAppName As String) As String

            Dim objWebCollection As DirectoryEntry
            Dim objCylaTiaAppCollection As DirectoryEntry
            Dim MEServerComment As String

            Dim strwebServer As String = "localhost"
            Dim strMESiteAppName As String = GetInstalledWebAppFriendlyName(MESiteAppName)

            Try
                objWebCollection = New DirectoryEntry("IIS://" & strwebServer & "/W3SVC")

                MEServerComment = UCase(strMESiteAppName)

                ' Enumerate all of the web sites in the metabase.
                For Each objCylaTiaAppCollection In objWebCollection.Children

                    ' We want IIS type websites
                    ' If there are other conditional requirements, add here
                    If objCylaTiaAppCollection.SchemaClassName = "IIsWebServer" Then
                        ' The match is case-insensitive on ServerComment. The first match wins,
                        ' and its metabase node name is the site ID. A site without a
                        ' ServerComment throws, which ends the search with "0".
                        If UCase(objCylaTiaAppCollection.Properties("ServerComment").Item(0)) = MEServerComment Then

                            objWebCollection.Dispose()
                            WebSite_GetMEAppSite = objCylaTiaAppCollection.Name
                            Exit Function
                        End If
                    End If
                Next
                objWebCollection.Dispose()
            Catch ex As Exception
                LogActivity(0, "An error occurred in WebSite_GetMEAppSite(), Site Application Name: " & MESiteAppName & " - ErrMsg: " & ex.Message & vbCrLf)
            End Try

            WebSite_GetMEAppSite = "0"
        End Function

        Private Function IISCreateNewSite(ByRef WebServer As String, _
                                        ByRef ServerComment As String, _
                                        ByRef ServerBindings As String, _
                                        ByRef HomeDirectory As String, _
                                        Optional ByRef SiteID As Long = 0) As Long
            If Not SupportsMultipleIISSites() Then Return 0

            ' SiteID - OPTIONAL parameter
            ' 
            '   Specify nothing here in order to get the next available Site ID.
            '   Specify a value to create the site with that ID.

            Dim objIIS As DirectoryEntry
            Dim objAdHoc() As Object

            IISCreateNewSite = 0
            Try
                objIIS = New DirectoryEntry("IIS://" & WebServer & "/w3svc")
                ' Create the site.
                If SiteID <> 0 Then
                    objAdHoc = New Object() {ServerComment, New Object() {ServerBindings}, HomeDirectory, SiteID}
                Else
                    objAdHoc = New Object() {ServerComment, New Object() {ServerBindings}, HomeDirectory}
                End If
                ' CreateNewSite expects the bindings as an array, hence the nested Object array.
                ' Its result is the new site's ID, or the next available one when SiteID is 0.
                IISCreateNewSite = objIIS.Invoke("CreateNewSite", objAdHoc)
                objIIS.Dispose()

                ' Display confirmation.
                LogActivity(0, "Website created successfully! Web Server ('" & WebServer & "'), Directory ('" & HomeDirectory & "') Server Comment ('" & ServerComment & "')" & vbCrLf)
            Catch ex As Exception
                LogActivity(0, "An error occurred in IISCreateNewSite(); Web Server ('" & WebServer & "'), Directory ('" & HomeDirectory & "') Server Comment ('" & ServerComment & "') - ErrMsg: " & ex.Message & vbCrLf)
            End Try
        End Function

        ''' <summary>
        ''' Returns the new site ID, or 0 when sites cannot be created or creation fails.
        ''' </summary>
        Private Function WebSite_CreateNew(ByVal SiteName As String, _
                                        ByVal RootDir As String, _
                                        ByVal AppName As String, _
                                        Optional ByVal AnonUser As String = "", _
                                        Optional ByVal AnonPassword As String = "") As String
            Dim SiteInstance As Long
            Dim objIIS6 As DirectoryEntry
            Dim objIIS5 As DirectoryEntry
            Dim ServerBindings As String
            Dim ProxyPassword As String

            If Not SupportsMultipleIISSites() Then Return "0"

            ' Setup HTTP based web site
            ServerBindings = "127.0.0.1:80:"

            ' Create new web site
            SiteInstance = IISCreateNewSite("localhost", SiteName, ServerBindings, RootDir)

            ' Failed, exit
            If SiteInstance <= 0 Then
                WebSite_CreateNew = 0
                Exit Function
            End If

            ' The site ID is used as the metabase node name under w3svc.
            objIIS6 = New DirectoryEntry("IIS://localhost/w3svc/" & SiteInstance)

            ' Required to over-write the .NET settings with something understood
            ' when locating the site
            objIIS6.Properties("ServerComment")(0) = SiteName
            objIIS6.CommitChanges()

            ' Create a new website root
            objIIS5 = objIIS6.Children.Add("ROOT", "IIsWebVirtualDir")
            objIIS5.Path = GetLongFilename(RootDir)

            ' For the request to be processed, the supported authentication must be anonymous
            ' web user site, hence the bitwise mask storing auth values below.
            '
            '<property name="ANONYMOUS_ONLY" value="0x00000001" />
            '<property name="BASIC_AUTH" value="0x00000002" />
            '<property name="NT_AUTH" value="0x00000004" />
            '
            If Not ((objIIS5.Properties("AuthFlags")(0) And 1) = 1) Then
                objIIS5.Properties("AuthFlags")(0) = 1
            End If

            ' ANONYMOUS PROXY USER CONFIGURATION 
            ' AnonUser should remain empty for this configuration

            If AnonUser = "" Then
                ProxyPassword = GetProxyPassword()
                ' The anonymous identity is set only when a proxy password exists; otherwise the
                ' inherited anonymous account stays. Password sync is turned off because the
                ' password is supplied explicitly.
                If Len(ProxyPassword) > 0 Then
                    ' This is the secured configuration for CylaTia Server
                    objIIS5.Properties("AnonymousUserName")(0) = "IME_USER"
                    objIIS5.Properties("AnonymousUserPass")(0) = ProxyPassword
                    objIIS5.Properties("AnonymousPasswordSync")(0) = False
                    objIIS5.CommitChanges()

                End If
            End If

            objIIS5.Properties("AccessRead")(0) = True
            objIIS5.Properties("AccessScript")(0) = True
            objIIS5.CommitChanges()

            objIIS5.Invoke("AppCreate", 2) ' 2 signifies a pooled application
            objIIS5.CommitChanges()
            objIIS5.Properties("AppFriendlyName")(0) = AppName
            objIIS5.CommitChanges()

            objIIS5.Properties("AppPoolId")(0) = "CylaTiaAppPool"
            objIIS5.Dispose()

            ' SET THE DEFAULT DOC
            If GetWebApplicationType() = "ASPX" Then
                SetDefaultDocument("IIS://localhost/w3svc/" & SiteInstance, "ROOT", "DEFAULT.ASPX")
            Else
                SetDefaultDocument("IIS://localhost/w3svc/" & SiteInstance, "ROOT", "DEFAULT.ASP")
            End If

            ' FOOTER IS AN IIS5 ONLY OPTION, NOT PRESENT IN IIS6
            ' SET THE DEFAULT FOOTER
            SetDefaultFooter("IIS://localhost/w3svc/" & SiteInstance, "ROOT", False)

            ' Release resources
            objIIS6.Dispose()

            WebSite_AddBinding("IIS://localhost/w3svc/" & SiteInstance, "127.0.0.1", CStr(80), AppName & ".localhost")

            Return SiteInstance

        End Function

        ''' <summary>
        ''' Returns 1 only when a binding was added. A duplicate and an error both return 0, so
        ''' callers cannot tell them apart by the result.
        ''' </summary>
        Public Function WebSite_AddBinding(ByRef sWebSite As String, ByRef strIP As String, ByRef strPort As String, ByRef strHostHeader As String) As Long Implements IISInterface.WebSite_AddBinding
            Dim objIIS As DirectoryEntry
            Dim strBinding As String
            Dim blnFound As Boolean
            Dim value As String

            LogActivity(0, "IIS 5.1 - Adding Website Binding; Host Name ('" & strHostHeader & "'), IP Address ('" & strIP & "'), Port ('" & strPort & "')" & vbCrLf)

            WebSite_AddBinding = 0

            ' Inform the user if the website has already been added.
            blnFound = False

            ' Set the binding information.
            strBinding = strIP & ":" & strPort & ":" & strHostHeader

            Try
                objIIS = New DirectoryEntry(sWebSite)

                For Each value In objIIS.Properties("ServerBindings")
                    ' The match is case-insensitive on the whole IP:port:host string.
                    If UCase(value) = UCase(strBinding) Then
                        blnFound = True
                        Exit For
                    End If
                Next

                If blnFound = False Then
                    ' Binding not found -- add a new one.
                    objIIS.Properties("ServerBindings").Add(strBinding)
                    objIIS.CommitChanges()
                    WebSite_AddBinding = 1 ' 1 signifies binding added successfully

                    ' Display confirmation.
                    LogActivity(0, "New binding ('" & strBinding & "') added successfully!" & vbCrLf)
                Else
                    ' Website binding already exists.
                    LogActivity(0, "Add aborted. Binding ('" & strBinding & "') already exists for the website ('" & sWebSite & "')" & vbCrLf)
                    WebSite_AddBinding = 0 ' 0 signifies error is bindings
                End If

            Catch ex As Exception
                LogActivity(0, "Error in adding Website Binding: " & ex.Message & vbCrLf)
                WebSite_AddBinding = 0 ' 0 signifies error is bindings
            End Try

        End Function

        ''' <summary>
        ''' Removes only the first case-insensitive match. Returns 1 when removed, and 0 when not
        ''' found or on error.
        ''' </summary>
        Public Function WebSite_RemoveBinding(ByRef sWebSite As String, ByRef strIP As String, ByRef strPort As String, ByRef strHostHeader As String) As Long Implements IISInterface.WebSite_RemoveBinding
            Dim objIIS As DirectoryEntry
            Dim strBinding As String
            Dim blnFound As Boolean
            Dim value As String

            LogActivity(0, "IIS 5.1 - Removing Website Binding; Host Name ('" & strHostHeader & "'), IP Address ('" & strIP & "'), Port ('" & strPort & "')" & vbCrLf)

            WebSite_RemoveBinding = 0

            ' Set the inform the user if the website has already been added.
            blnFound = False

            ' Set the binding information.
            strBinding = strIP & ":" & strPort & ":" & strHostHeader

            Try
                objIIS = New DirectoryEntry(sWebSite)

                For Each value In objIIS.Properties("ServerBindings")
                    If UCase(value) = UCase(strBinding) Then
                        ' Binding found -- remove it.
                        blnFound = True
                        ' This removes the stored value rather than strBinding, because the match
                        ' is case-insensitive and the stored spelling may differ. The collection
                        ' is changed inside the For Each, which holds only because the loop exits
                        ' right after.
                        objIIS.Properties("ServerBindings").Remove(value)
                        objIIS.CommitChanges()

                        WebSite_RemoveBinding = 1

                        ' Display confirmation.
                        LogActivity(0, "Binding ('" & strBinding & "') removed successfully!" & vbCrLf)
                        Exit For
                    End If
                Next


                If blnFound = False Then
                    ' Website binding does not exist for the website.
                    LogActivity(0, "Unable to remove the binding ('" & strBinding & "') for the website ('" & sWebSite & "'). Binding does not exist." & vbCrLf)
                End If

            Catch ex As Exception
                LogActivity(0, "An error occurred in WebSite_RemoveBinding(): " & sWebSite & " - " & ex.Message & vbCrLf)
                WebSite_RemoveBinding = 0
            End Try
        End Function

        ''' <summary>
        ''' This returns the raw ServerBindings values in IP:port:host form, in metabase order, not
        ''' just host names. Errors are not caught and reach the caller.
        ''' </summary>
        Public Function GetSiteHostHeaders(ByVal WebSiteID As String) As System.Collections.Generic.List(Of String) Implements IISInterface.GetSiteHostHeaders
            Dim arrList As New List(Of String)

            Dim objIIS As DirectoryEntry
            objIIS = New DirectoryEntry("IIS://localhost/w3svc/" & WebSiteID)

            Dim value As String
            For Each value In objIIS.Properties("ServerBindings")
                arrList.Add(value)
            Next

            Return arrList
        End Function


    End Class

End Namespace
