' Shared helpers for the administration code: string and array utilities, registry lookups of the
' install directory, web application type and local domain, an encrypted proxy password kept in
' the registry, NTFS read grants for web site folders, file listing into a DataTable, local IP
' enumeration, and builders for generated mail text. Registry access goes through RegistryAccess
' and encryption through Crypto, and logging to the event log is switched on by a registry option.
' Permission work starts in SetWebSiteDirectoryAccess, which resolves the folder with
' GetWebSitePhysicalPath and then calls GrantSingleDirectoryOwnerReadAccess, which checks with
' HasAccess before calling AddFileSecurity. Addresses follow one convention:
' FormatAsExternalSMTPAddress and GenerateCommandMessage wrap them as "[SMTP:...]", and
' GenerateSystemMessageBody strips that wrapper for message headers.
#Region " References "

Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.Serialization
Imports System.Net
Imports System.IO
Imports System.Text
Imports Microsoft.Win32
Imports Microsoft.Web.Administration
Imports System.Runtime.CompilerServices
Imports System.ServiceProcess
Imports System.Web

#End Region

Namespace Administration
''' <summary>
''' Module members are shared and can be called without qualification; the module has no fields, so
''' each call reads the registry or file system again rather than reusing earlier results.
''' </summary>
Public Module modLibrary


    ''' <summary>
    ''' Cuts the string at the first NUL character, turning a fixed buffer filled by native code
    ''' back into a .NET string; for "abc" &amp; Chr(0) &amp; "xyz", InStr finds the NUL at 4 and
    ''' Left keeps 3 characters, giving "abc". A string with no NUL, including an empty one, comes
    ''' back unchanged.
    ''' </summary>
    Function NonCString(ByVal InString As String) As String
        Dim L As Integer = InStr(1, InString, Chr(0))

        If L > 0 Then
            NonCString = Left(InString, L - 1)
        Else
            NonCString = InString
        End If
    End Function

    ' Creates a c style string
    Friend Function CString(ByVal InString As String) As String
        ' Works with NonCString: appending one NUL means NonCString(CString(s)) returns s whenever
        ' s holds no NUL of its own.
        CString = InString & vbNullChar
    End Function

    ' Replaces Nothing with empty (not nothing) string
    Friend Function NothingToEmpty(ByVal PotentiallyNothing As String) As String
        ' the default string can't really be nothing...
        If String.IsNullOrEmpty(PotentiallyNothing) Then
            ' Both Nothing and "" map to "", so callers can concatenate or call instance methods
            ' on the result without a null check.
            Return ("")
        End If

        Return (PotentiallyNothing)
    End Function

    ' Retrieves the proxy password
    Friend Function GetProxyPassword() As String
        ' Holds the Integer result of Crypto.Decrypt, which is tested as a Boolean, so any nonzero
        ' value counts as success.
        Dim valid As Integer
        Dim CRYP As New Crypto
        Dim H As String = ""
        ' Fetch password
        Dim DecodedPassword As String = ""
        ' Reads the encrypted text that SetProxyPassword stores under the same key and value name,
        ' so the two methods must keep these names in step.
        H = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\System", "Hash", "", "")
        ' Clean and decode hash
        CRYP.SourceString = H
        valid = CRYP.Decrypt
        ' When decryption fails the function returns "" rather than throwing.
        If valid Then
            DecodedPassword = CRYP.TargetString
        End If
        CRYP = Nothing
        Return (DecodedPassword)
    End Function


    ''' <summary>
    ''' Encrypts the password with Crypto and stores the cipher text in the registry value that
    ''' GetProxyPassword reads. Returns 0 when encryption fails; otherwise the result is whatever
    ''' RegistryAccess.SetRegistryString returns.
    ''' </summary>
    Friend Function SetProxyPassword(ByRef Password As String) As Integer
        Dim result As Integer
        LogActivity(0, "IIS 5.1 - Setting Proxy Password..." + vbCrLf)
        Dim CR As New Crypto
        result = 0
        CR.SourceString = Password
        result = CR.Encrypt()
        If result Then
            LogActivity(0, "Password encrypted successfully!" + vbCrLf)
            result = RegistryAccess.SetRegistryString("SOFTWARE\cylatia\cylatia\System", "Hash", CR.TargetString, -2147483646)
        Else
            LogActivity(0, "Failed to encrypt password" + vbCrLf)
        End If

        CR = Nothing
        Return (result)
    End Function

    ''' <summary>
    ''' File.Exists returns False rather than throwing for directories, for Nothing or empty paths,
    ''' and when the caller lacks permission to the path.
    ''' </summary>
    Public Function FileExists(ByRef FilePath As String) As Boolean
        Return (File.Exists(FilePath))
    End Function

    ''' <summary>
    ''' GrantSingleDirectoryOwnerReadAccess relies on this because the paths it receives may be a
    ''' folder or a single file such as web.config.
    ''' </summary>
    Public Function FileOrDirectoryExists(Path As String) As Boolean

        ' An empty path returns False before the file system is touched.
        If (Path.Length = 0) Then
            Return (False)
        End If

        If (IO.Directory.Exists(Path)) Then
            Return (True)
        End If

        Return (FileExists(Path))
    End Function

    ''' <summary>
    ''' Maps legacy application names to the current folder name, then builds the install path from
    ''' the application directory and the web application type. For example "NetWebMail" becomes
    ''' "WebMail"; with type "ASPX" the result is the application directory plus "\NetWebMail", and
    ''' otherwise plus "\WebMail". Names that match no rule pass through unchanged.
    ''' </summary>
    Public Function GetInstalledWebAppPath(ByVal ApplicationName As String) As String
        GetInstalledWebAppPath = ""

        Dim WebAppDir As String = ""
        Dim AppBaseDir As String = ""
        ' account for legacy names, the new directory naming convention excludes the period -

        If (ApplicationName = "MEWebMail") Then
            ApplicationName = "WebMail"
        End If

        If (ApplicationName = "MEAdmin") Then
            ApplicationName = "WebAdmin"
        End If


        If (ApplicationName = "NetWebMail") Then
            ApplicationName = "WebMail"
        End If

        If (ApplicationName = "NetWebAdmin") Then
            ApplicationName = "WebAdmin"
        End If

        If (ApplicationName = "MEMobile") Then
            ApplicationName = "Mobile"
        End If


        AppBaseDir = GetApplicationDirectory()

        ' Both IIS 5.1 and IIS 6 use the following form -
        'Bin\WebXXX for IIS 5.1\6
        '\Bin\NetXXXX for .NET

        If GetWebApplicationType() = "ASPX" Then
            WebAppDir = AppBaseDir + "\Net" + ApplicationName
        Else
            WebAppDir = AppBaseDir + "\" + ApplicationName
        End If

        GetInstalledWebAppPath = WebAppDir
    End Function

    ''' <summary>
    ''' ToUpper makes the base name test ignore case. The four listed bases return the language
    ''' branch unchanged, and every other base falls back to "sys"; for example ("mobile", "de")
    ''' gives "de", while ("custom", "de") gives "sys".
    ''' </summary>
    Public Function GetBaseLangBranch(sBase As String, sLang As String) As String

        Select Case sBase.ToUpper
            Case "DEFAULT", "ENTERPRISE", "HOODOO", "MOBILE"
                GetBaseLangBranch = sLang
            Case Else
                GetBaseLangBranch = "sys"
        End Select

    End Function


    Public Function GetWebApplicationType() As String
        ' The stored string decides which folder layout GetInstalledWebAppPath builds.
        GetWebApplicationType = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\services\WEBMAIL", "ApplicationType", "", "")
    End Function

    ''' <summary>
    ''' Applies the same legacy-name mapping as GetInstalledWebAppPath, plus the extra "NetMobile"
    ''' rule, then prepends the fixed product name and a space; unknown names are prefixed as they
    ''' are.
    ''' </summary>
    Public Function GetInstalledWebAppFriendlyName(ByVal ApplicationName As String) As String
        GetInstalledWebAppFriendlyName = ""

        Dim WebAppName As String = ""

        ' account for legacy names, the new directory naming convention excludes the period -

        If (ApplicationName = "MEWebMail") Then
            ApplicationName = "WebMail"
        End If

        If (ApplicationName = "MEAdmin") Then
            ApplicationName = "WebAdmin"
        End If

        If (ApplicationName = "NetWebMail") Then
            ApplicationName = "WebMail"
        End If

        If (ApplicationName = "NetWebAdmin") Then
            ApplicationName = "WebAdmin"
        End If

        ' Unlike the path lookup, "NetMobile" is mapped here too, so the friendly name is
        ' "CylaTia Mobile".
        If (ApplicationName = "NetMobile") Then
            ApplicationName = "Mobile"
        End If


        If (ApplicationName = "MEMobile") Then
            ApplicationName = "Mobile"
        End If

        WebAppName = "CylaTia " + ApplicationName

        GetInstalledWebAppFriendlyName = WebAppName
    End Function


    ''' <summary>
    ''' Reads the install directory from the registry and returns it in the full form given by
    ''' DirectoryInfo.FullName.
    ''' </summary>
    Public Function GetApplicationDirectory() As String
        GetApplicationDirectory = ""

        Try
            Dim sDir As String
            sDir = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory", "", "")

            Dim di As DirectoryInfo
            di = New DirectoryInfo(sDir)
            ' FullName resolves "." and ".." segments and makes a relative value absolute against
            ' the current directory, so callers get a rooted path.
            sDir = di.FullName

            GetApplicationDirectory = sDir

        Catch e As Exception
            ' Any exception from the registry read or from DirectoryInfo, which throws on an empty
            ' or malformed path, falls back to the fixed default install directory.
            GetApplicationDirectory = "C:\Program Files\CylaTia\Bin"
        End Try

    End Function

    ''' <summary>
    ''' SearchOption defaults to TopDirectoryOnly, so subfolders are searched only when the caller
    ''' passes AllDirectories; FilePattern uses GetFiles wildcards such as "*.tmp".
    ''' </summary>
    Public Sub DeleteFiles(DirectoryPath As String, FilePattern As String, Optional SearchOption As SearchOption = IO.SearchOption.TopDirectoryOnly)
        Dim files As String() = IO.Directory.GetFiles(DirectoryPath, FilePattern, SearchOption)
        ' Matches come from IO.Directory.GetFiles and are deleted one by one. The first failed delete
        ' throws and leaves the remaining files in place.
        For Each sFile As String In files
            File.Delete(Path.Combine(DirectoryPath, sFile))
        Next
    End Sub

    ''' <summary>
    ''' Appends one line to the named file, creating the file if it is absent. The line holds the
    ''' whole seconds elapsed since the Unix epoch in UTC, a tab, and "CLIENT".
    ''' </summary>
    Public Function MakeFlagFile(ByVal MessageInputFileName As String) As Integer

        ' With On Error Resume Next, a failure to open the file leaves Err.Number nonzero and the
        ' write is skipped; the function returns 1 either way, so callers cannot detect a failure
        ' from the result.
        On Error Resume Next

        ' The True argument appends to an existing file instead of overwriting it;
        ' Encoding.Default is the system ANSI code page.
        Dim MessageFile As New System.IO.StreamWriter(MessageInputFileName, True, System.Text.Encoding.Default)

        If Err.Number = 0 Then
            MessageFile.WriteLine(DateDiff(DateInterval.Second, #1/1/1970#, System.DateTime.UtcNow) & vbTab & "CLIENT")
            MessageFile.Close()
        End If

        Return (1)
    End Function

    ''' <summary>
    ''' Looks for an access rule naming the local account as "MACHINE\Account" and returns True only
    ''' when a rule's rights equal AccessRights exactly, so a rule granting a superset such as
    ''' FullControl does not count. Both explicit and inherited rules are examined, with identities
    ''' translated to NTAccount names.
    ''' </summary>
    Public Function HasAccess(ByRef Account As String, ByRef Path As String, ByRef AccessRights As System.Security.AccessControl.FileSystemRights) As Boolean
        Dim AccountExists As Boolean = False
        Dim PermissionIsSet As Boolean = False
        Dim acl As System.Security.AccessControl.FileSecurity = IO.File.GetAccessControl(Path)
        Dim collection As System.Security.AccessControl.AuthorizationRuleCollection = acl.GetAccessRules(True, True, GetType(System.Security.Principal.NTAccount))
        Dim rule As System.Security.AccessControl.FileSystemAccessRule
        ' The domain name is always our local machine name
        Dim DomainName As String = System.Environment.MachineName
        Dim AccountName As String = DomainName + "\" + Account
        ' The loop checks every rule without stopping at the first hit, so a matching rule is
        ' still found when an earlier rule for the same account has different rights.
        For Each rule In collection
            If rule.IdentityReference.Value = AccountName Then
                ' Yes, user exists
                AccountExists = True

                If rule.FileSystemRights = AccessRights Then
                    ' Yes, user has requested permission
                    PermissionIsSet = True
                End If

            End If
        Next

        HasAccess = PermissionIsSet

    End Function

    ''' <summary>
    ''' Adds an allow or deny rule for the account and writes the ACL back to the path.
    ''' AddAccessRule merges the new rights into an existing rule with the same account and type
    ''' rather than replacing it. Returns 1 on success, and 0 after logging any exception.
    ''' </summary>
    Public Function AddFileSecurity(ByVal FilePath As String, ByVal Account As String, ByVal Rights As System.Security.AccessControl.FileSystemRights, ByVal ControlType As System.Security.AccessControl.AccessControlType) As Integer
        Try
            Dim fileSecurity As System.Security.AccessControl.FileSecurity = IO.File.GetAccessControl(FilePath)
            Dim fileAccessRule As New System.Security.AccessControl.FileSystemAccessRule(Account, Rights, ControlType)
            fileSecurity.AddAccessRule(fileAccessRule)
            ' Changes made to fileSecurity have no effect on disk until SetAccessControl writes
            ' them back.
            IO.File.SetAccessControl(FilePath, fileSecurity)
            AddFileSecurity = 1
        Catch ex As Exception
            LogActivity(0, "Error in AddFileSecurity(): " & ex.Message & ControlChars.CrLf)
            AddFileSecurity = 0
        End Try
    End Function


    ' Grants read access to the directory and all child objects
    Public Function GrantSingleDirectoryOwnerReadAccess(ByRef Path As String, ByRef User As String, ByRef bForcePermissionReset As Boolean) As Boolean

        ' The Boolean result only reports that the path exists and the check ran without an
        ' exception: a grant that AddFileSecurity reports as failed is logged, but the function
        ' still returns True.
        LogActivity(0, "Granting '" + User + "' Read access to '" + Path + "'" + ControlChars.CrLf)

        If (Not (FileOrDirectoryExists(Path))) Then
            LogActivity(0, "Path does not exist: " + Path + vbCrLf)
            Return (False)
        End If


        ' gets added as a read-only accoutn
        Try

            ' A bForcePermissionReset value of True overrides the HasAccess result and adds the
            ' Read rule again, and AddAccessRule merges it into any existing rule.
            If (HasAccess(User, Path, System.Security.AccessControl.FileSystemRights.Read) = False) Or (bForcePermissionReset = True) Then
                If AddFileSecurity(Path, User, System.Security.AccessControl.FileSystemRights.Read, System.Security.AccessControl.AccessControlType.Allow) = 1 Then
                    LogActivity(0, "Read access for '" + Path + "' granted to '" + User + "'" + ControlChars.CrLf)
                Else
                    LogActivity(0, "Failed to grant read access to '" + User + "' for '" + Path + "'" + ControlChars.CrLf)
                End If
            Else
                LogActivity(0, "User '" + User + "' already has access to '" + Path + "'" + ControlChars.CrLf)
            End If
        Catch ex As Exception
            ' Exceptions caught here come from HasAccess reading the ACL, because AddFileSecurity
            ' catches its own.
            LogActivity(0, "Error in GrantSingleDirectoryOwnerReadAccess(): " + ex.Message + ControlChars.CrLf)
            Return (False)
        End Try

        Return (True)
    End Function

    ''' <summary>
    ''' Extracts the numeric site id that follows "/W3SVC/" in an IIS metabase path, returning 0
    ''' when that segment is absent. For "/LM/W3SVC/1/ROOT", InStr finds "/W3SVC/" at 4, so the id
    ''' starts at 11; the next "/" is at 12, so Mid takes one character and the result is 1.
    ''' </summary>
    Public Function GetSiteIndex(ByVal ADPath As String) As Long
        GetSiteIndex = 0
        ' Truncate the + site path from the name - For example, /w3SVC/1
        Dim LowerRange As Integer
        Dim UpperRange As Integer

        LowerRange = 0
        UpperRange = 0
        ' Uppercasing makes the search ignore case, and positions stay valid for the original
        ' string because UCase keeps the length.
        LowerRange = InStr(UCase(ADPath), "/W3SVC/")

        If (LowerRange <> 0) Then

            LowerRange = LowerRange + 7 ' Factor in /W3SVC/

            UpperRange = InStr(LowerRange, ADPath, "/")

            If (UpperRange = 0) Then
                ' With no slash after the id, as in "/W3SVC/12", the id runs to the end of the
                ' string.
                UpperRange = Len(ADPath) + 1
            End If

            ' A non-numeric segment makes CLng throw, and that exception reaches the caller.
            GetSiteIndex = CLng(Mid(ADPath, LowerRange, UpperRange - LowerRange))

        End If

    End Function


    ''' <summary>
    ''' Looks up the site's physical folder through ADSI and grants the account Read on the folder
    ''' and, when it exists, on the folder's web.config. The grants pass False for the reset flag,
    ''' so a Read rule that already matches is left alone.
    ''' </summary>
    Public Function SetWebSiteDirectoryAccess(ByVal WebRoot As String, ByRef AccountName As String) As Long


        LogActivity(0, "Set Website Directory Access; Web Root ('" & WebRoot & "'), Account Name ('" & AccountName & "')" + vbCrLf)

        Dim sPhysicalPath As String = ""

        Try
            sPhysicalPath = GetWebSitePhysicalPath(WebRoot)
        Catch ex As Exception
            ' unable to get physical path...nothing we can do
        End Try

        ' An empty path, from an ADSI failure or an empty property, means no permissions are
        ' changed.
        If (sPhysicalPath <> "") Then

            GrantSingleDirectoryOwnerReadAccess(sPhysicalPath, AccountName, False)

            If (FileExists(sPhysicalPath + "\web.config")) Then
                GrantSingleDirectoryOwnerReadAccess(sPhysicalPath & "\web.config", AccountName, False)
            End If
        End If

    End Function

    ''' <summary>
    ''' Binds to the ADSI entry at WebRoot and reads the first value of its "Path" property; any
    ''' failure, such as an unreachable provider or a missing property, yields "".
    ''' </summary>
    Public Function GetWebSitePhysicalPath(ByVal WebRoot As String) As String
        Dim testobj As System.DirectoryServices.DirectoryEntry

        GetWebSitePhysicalPath = ""

        ' Check IIS/ADSI ability
        Try
            testobj = New System.DirectoryServices.DirectoryEntry(WebRoot)
            GetWebSitePhysicalPath = testobj.Properties("Path").Item(0)
            testobj.Dispose()
        Catch ex As Exception
            GetWebSitePhysicalPath = ""
        End Try
    End Function


    ''' <summary>
    ''' Builds a DataTable with one row per file directly inside sDirectory, not recursing, holding
    ''' name, folder, full path, size and times. The Postoffice column is added, and filled with the
    ''' same value on every row, only when sPostoffice is given.
    ''' </summary>
    Public Function ListFiles(ByVal sDirectory As String, Optional SearchMask As String = "", Optional sPostoffice As String = "") As System.Data.DataTable

        Dim SearchMaskSpecified As Boolean = False
        Dim PostofficeSpecified As Boolean = False
        Dim dtResult As New System.Data.DataTable
        dtResult.Columns.Add("Name", Type.GetType("System.String"))
        dtResult.Columns.Add("DirectoryName", Type.GetType("System.String"))
        dtResult.Columns.Add("FullName", Type.GetType("System.String"))
        dtResult.Columns.Add("Length", Type.GetType("System.Int32"))
        dtResult.Columns.Add("CreationTime", Type.GetType("System.DateTime"))
        dtResult.Columns.Add("LastWriteTime", Type.GetType("System.DateTime"))

        PostofficeSpecified = Not (String.IsNullOrEmpty(sPostoffice))

        If (PostofficeSpecified) Then
            dtResult.Columns.Add("Postoffice", Type.GetType("System.String"))
        End If

        Dim sFile As String

        ' Compute if we are doing a file type
        SearchMaskSpecified = Not (String.IsNullOrEmpty(SearchMask))

        ' If the directory cannot be listed, the table comes back with its columns but no rows, so
        ' callers get the same schema either way.
        Try

            For Each sFile In IO.Directory.GetFiles(sDirectory)
                ' A file that fails here, for example one deleted between listing and reading, is
                ' skipped without affecting the others.
                Try
                    Dim fi As System.IO.FileInfo
                    fi = New FileInfo(sFile)

                    Dim bMatches As Boolean
                    bMatches = True

                    If (SearchMaskSpecified) Then
                        ' The mask uses VB Like patterns such as "*.log", not the wildcard syntax
                        ' of IO.Directory.GetFiles.
                        bMatches = fi.Name Like SearchMask
                    End If

                    If (bMatches) Then
                        Dim newRow As System.Data.DataRow = dtResult.NewRow()
                        newRow("Name") = fi.Name
                        newRow("DirectoryName") = fi.DirectoryName
                        newRow("FullName") = fi.FullName
                        newRow("Length") = fi.Length
                        newRow("CreationTime") = fi.CreationTime
                        newRow("LastWriteTime") = fi.LastWriteTime
                        If (PostofficeSpecified) Then
                            newRow("Postoffice") = sPostoffice
                        End If

                        dtResult.Rows.Add(newRow)
                    End If
                Catch ex As Exception
                    ' just move on 
                End Try
            Next

        Catch ex As Exception
            ' do nothing
        End Try

        Return (dtResult)

    End Function

    ''' <summary>
    ''' Returns the unicast addresses of interfaces that are up, report a positive speed, and are
    ''' neither loopback nor tunnel. Scope picks the address family: 0 for IPv4 and IPv6, 4 for IPv4
    ''' only, 6 for IPv6 only; any other value matches nothing and yields an empty array.
    ''' </summary>
    Public Function GetIPAddresses(Optional Scope As Int64 = 4) As IPAddress()
        Dim Result As New System.Collections.Generic.List(Of IPAddress)
        Dim networkInterfaces As System.Net.NetworkInformation.NetworkInterface() = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
        ' Loop through each interface. Take the ones that are not loopback but are Up.
        For Each networkInterface In networkInterfaces
            If (networkInterface.OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up AndAlso
           networkInterface.Speed > 0 AndAlso
           networkInterface.NetworkInterfaceType <> System.Net.NetworkInformation.NetworkInterfaceType.Loopback AndAlso
           networkInterface.NetworkInterfaceType <> System.Net.NetworkInformation.NetworkInterfaceType.Tunnel) Then


                For Each ipInformation In networkInterface.GetIPProperties().UnicastAddresses

                    Dim IP As IPAddress = ipInformation.Address

                    ' read the requested type 
                    Dim Match As Boolean = False

                    If Scope = 0 Then
                        Match = (IP.AddressFamily = Sockets.AddressFamily.InterNetwork) Or (IP.AddressFamily = Sockets.AddressFamily.InterNetworkV6)
                    ElseIf Scope = 4 Then
                        Match = (IP.AddressFamily = Sockets.AddressFamily.InterNetwork)
                    ElseIf Scope = 6 Then
                        Match = (IP.AddressFamily = Sockets.AddressFamily.InterNetworkV6)
                    End If

                    If Match = True Then
                        Result.Add(IP)
                    End If

                Next
            End If
            ' next network interface
        Next
        Return (Result.ToArray())
    End Function

    ''' <summary>
    ''' Returns a new array without any entry equal to sTarget and without null or empty entries;
    ''' for {"a", "", "b", "a"} and "a" the result is {"b"}. The input array itself is not modified.
    ''' </summary>
    Public Function RemoveFromArray(ByRef ExistingArray As String(), ByVal sTarget As String) As String()
        Dim _tmp As New List(Of String)

        For Each _item In ExistingArray

            If (Not (String.IsNullOrEmpty(_item))) Then

                If _item <> sTarget Then
                    _tmp.Add(_item)
                End If

            End If

        Next

        RemoveFromArray = _tmp.ToArray

    End Function

    ''' <summary>
    ''' Joins the non-empty entries with sDelimiter, placing it only between entries; {"a", "", "b"}
    ''' gives "a,b", and an array holding only empty entries gives "".
    ''' </summary>
    Public Function SerialzeArray(ByRef ExistingArray As String(), Optional sDelimiter As String = ",") As String
        Dim sInputString As String = ""

        For Each _item In ExistingArray
            If Not (String.IsNullOrEmpty(_item)) Then
                If Not (String.IsNullOrEmpty(sInputString)) Then
                    sInputString = sInputString & sDelimiter
                End If

                sInputString = sInputString + _item
            End If
        Next

        SerialzeArray = sInputString
    End Function

    ''' <summary>
    ''' Drops empty entries and every existing copy of sTarget, then appends sTarget once at the
    ''' end, so the result holds exactly one copy of it. For {"b", "a", ""} and "b" the result is
    ''' {"a", "b"}. sTarget is appended even when it is empty.
    ''' </summary>
    Public Function AddToArray(ByRef ExistingArray As String(), ByVal sTarget As String) As String()

        ' add target element if it does not exist
        Dim _tmp As New List(Of String)

        For Each _item In ExistingArray

            If (Not (String.IsNullOrEmpty(_item))) Then

                If _item <> sTarget Then
                    _tmp.Add(_item)
                End If

            End If

        Next

        _tmp.Add(sTarget)
        AddToArray = _tmp.ToArray

    End Function

    Private Function GetLocalDomainName() As String
        ' GenerateSystemMessageBody uses this value for the Received host and for the domain of a
        ' generated Message-ID.
        GetLocalDomainName = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Connectors\SMTP", "Local Domain Name", "", "")
    End Function


    ''' <summary>
    ''' Builds the text of a plain-text message: a header block of Received, Message-ID,
    ''' MIME-Version, optional From and To, Date, Subject and Content-Type, then one blank line,
    ''' then the body. Dates use the "r" format, an RFC 1123 timestamp in GMT taken from UtcNow.
    ''' </summary>
    Public Function GenerateSystemMessageBody(ByVal ToAddress As String, ByVal FromAddress As String, ByVal Subject As String,
 ByVal sBodyText As String, Optional sMessageId As String = "") As String

        GenerateSystemMessageBody = ""
        GenerateSystemMessageBody = GenerateSystemMessageBody & "Received: from localhost ([127.0.0.1]) by " &
 GetLocalDomainName() & " with CylaTia ESMTP; " & System.DateTime.UtcNow.ToString("r") & Environment.NewLine

        If String.IsNullOrEmpty(sMessageId) = False Then
            Dim sHost As String = "localhost"
            ' A caller-supplied id is used as given, with "@localhost" appended; otherwise a new
            ' GUID, uppercased with its dashes removed, becomes the local part and the local
            ' domain becomes the part after "@".
            GenerateSystemMessageBody = GenerateSystemMessageBody & "Message-ID: <" & sMessageId & "@" & sHost & ">" & Environment.NewLine
        Else
            GenerateSystemMessageBody = GenerateSystemMessageBody & "Message-ID: <" + Replace(Guid.NewGuid.ToString.ToUpper, "-", "") + "@" & GetLocalDomainName() & ">" & Environment.NewLine
        End If

        GenerateSystemMessageBody = GenerateSystemMessageBody & "MIME-Version: 1.0" + Environment.NewLine

        If (String.IsNullOrEmpty(FromAddress) = False) Then
            GenerateSystemMessageBody = GenerateSystemMessageBody + "From: " + FromAddress.Replace("[SMTP:", "").Replace("]", "") + Environment.NewLine
        End If

        If (String.IsNullOrEmpty(ToAddress) = False) Then
            GenerateSystemMessageBody = GenerateSystemMessageBody + "To: " + ToAddress.Replace("[SMTP:", "").Replace("[SMS:", "").Replace("]", "") + Environment.NewLine
        End If

        GenerateSystemMessageBody = GenerateSystemMessageBody & "Date: " & System.DateTime.UtcNow.ToString("r") + Environment.NewLine
        GenerateSystemMessageBody = GenerateSystemMessageBody + "Subject: " + Subject + Environment.NewLine
        GenerateSystemMessageBody = GenerateSystemMessageBody + "Content-Type: text/plain" + Environment.NewLine

        ' This empty line ends the header block, and everything after it is the message body; the
        ' Subject header above is written even when the subject is empty.
        GenerateSystemMessageBody = GenerateSystemMessageBody + Environment.NewLine


        If (String.IsNullOrEmpty(sBodyText) = False) Then
            GenerateSystemMessageBody = GenerateSystemMessageBody + sBodyText
        End If

    End Function

    ''' <summary>
    ''' Builds the key=value command text for a queued message, one setting per line.
    ''' </summary>
    Public Function GenerateCommandMessage(ByVal ToAddress As String, Optional sFromAddress As String = "", Optional MessageID As String = "", Optional sAccount As String = "", Optional sSubject As String = "") As String
        ' To deliver a message, we need to write several files

        GenerateCommandMessage = "Recipients=" + ToAddress + Environment.NewLine

        If (String.IsNullOrEmpty(sFromAddress) = False) Then
            GenerateCommandMessage = GenerateCommandMessage + "Sender="
            ' A plain address is wrapped as "[SMTP:address]", the same form
            ' FormatAsExternalSMTPAddress produces.
            If (sFromAddress.StartsWith("[") = False) Then
                GenerateCommandMessage = GenerateCommandMessage + "[SMTP:"
                GenerateCommandMessage = GenerateCommandMessage + sFromAddress
                GenerateCommandMessage = GenerateCommandMessage + "]"
            End If

            GenerateCommandMessage = GenerateCommandMessage + Environment.NewLine
        End If


        GenerateCommandMessage = GenerateCommandMessage + "Retries=0" + Environment.NewLine

        If (String.IsNullOrEmpty(MessageID) = False) Then
            ' ".MAI" is appended to the id as given, so callers pass the id without that
            ' extension.
            GenerateCommandMessage = GenerateCommandMessage + "MessageID=" + MessageID + ".MAI" + Environment.NewLine
        End If

        ' TotalSeconds is a Double, so unlike the whole-second stamp in MakeFlagFile this value
        ' can carry a fractional part, and & formats it with the current culture.
        GenerateCommandMessage = GenerateCommandMessage + "TimeAcquired=" & System.DateTime.UtcNow.Subtract(New Date(1970, 1, 1, 0, 0, 0)).TotalSeconds & Environment.NewLine
        GenerateCommandMessage = GenerateCommandMessage + "AuthenticationStatus=1" + Environment.NewLine

        If (String.IsNullOrEmpty(sAccount) = False) Then
            GenerateCommandMessage = GenerateCommandMessage + "Account=" + sAccount + Environment.NewLine
        End If

        GenerateCommandMessage = GenerateCommandMessage + "Status=Undelivered" + Environment.NewLine

        If (String.IsNullOrEmpty(sSubject) = False) Then
            GenerateCommandMessage = GenerateCommandMessage + "Subject=" + sSubject + Environment.NewLine
        End If

    End Function

    ''' <summary>
    ''' Wraps text in a CDATA section for XML output, after replacing characters XML does not allow
    ''' with spaces. Returns "" for null or empty input, and also on any exception once it has been
    ''' logged.
    ''' </summary>
    Public Function CDATA(ByVal Data As String) As String

        Try

            If (String.IsNullOrEmpty(Data)) Then
                Return ("")
            End If

            Dim invalid As Boolean = False
            Dim valid As Boolean = True
            ' UTF-16
            Dim chr As Integer

            Dim i As Long
            For i = 0 To Data.Length - 1
                chr = AscW(Data(i))
                ' A character is replaced when it is NUL, &HFFFE or &HFFFF, or when it falls
                ' outside the allowed set of tab, line feed, carriage return and the ranges below.
                invalid = chr = &H0 Or chr = &HFFFE Or chr = &HFFFF
                valid = chr = &H9 Or chr = &HA Or chr = &HD Or
                (chr >= &H20 And chr <= &HD7FF) Or
                (chr >= &HE000 And chr <= &HFFFFD) Or
                (chr >= &H10000 And chr <= &H10FFFF)
                If invalid Or Not valid Then
                    ' Mid used as a statement overwrites one character in place; i counts from
                    ' zero while Mid counts from one, hence i + 1.
                    Mid(Data, i + 1, 1) = " "
                End If
            Next

            ' A literal "]]>" would end the section early, so it is split across two sections:
            ' "a]]>b" becomes "<![CDATA[a]]]]><![CDATA[>b]]>".
            Return "<![CDATA[" + Data.Replace("]]>", "]]]]><![CDATA[>") + "]]>"

        Catch ex As Exception
            LogException(ex)
            Return (String.Empty)
        End Try


    End Function


    ''' <summary>
    ''' Writes the message, stack trace and optional metadata to the Windows Application event log
    ''' as an Information entry, but only when the registry option read here equals 1; otherwise the
    ''' call does nothing. The event source named by AppName is registered on first use.
    ''' </summary>
    Public Sub LogException(ByVal ex As Exception, Optional ByVal AppName As String = "CylaTia", Optional ByVal MetaData As String = "")

        If (RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Log Exceptions", 0L, "") = 1) Then
            If Not EventLog.SourceExists(AppName) Then
                EventLog.CreateEventSource(AppName, "Application")
            End If
            Dim Output As String = ex.Message & vbCrLf
            If ex.StackTrace.Length > 0 Then
                Output = Output & "Trace: " & vbCrLf & ex.StackTrace
            End If

            If (String.IsNullOrEmpty(MetaData) = False) Then
                Output = Output & vbCrLf & "Data: " & vbCrLf & MetaData
            End If

            Try
                ' A failed write is swallowed so the caller's own error handling carries on.
                EventLog.WriteEntry(AppName, Output, EventLogEntryType.Information)
            Catch exx As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Uses the same registry switch and event source setup as LogException, but writes the given
    ''' text as it is.
    ''' </summary>
    Public Sub LogErrorString(ByVal sOutput As String, Optional ByVal AppName As String = "CylaTia")

        If (RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Log Exceptions", 0L, "") = 1) Then

            ' largely used as a support function to log xml parsing errors when settings are loaded
            If Not EventLog.SourceExists(AppName) Then
                EventLog.CreateEventSource(AppName, "Application")
            End If

            EventLog.WriteEntry(AppName, sOutput, EventLogEntryType.Information)


        End If
    End Sub


    ''' <summary>
    ''' Returns the text between the first StartString and the next EndString after it, or "" if
    ''' either is missing. For "a&lt;b&gt;c" with "&lt;" and "&gt;", p1 is 2, the search for "&gt;"
    ''' starts at 3 and finds 4, and Mid returns the one character "b".
    ''' </summary>
    Public Function GetSubString(ByRef SourceString As String, ByRef StartString As String, ByRef EndString As String) As String
        ' Return string bounded by start and stop
        Dim p1 As Integer
        Dim p2 As Integer
        Dim v As String

        Try
            p1 = InStr(1, SourceString, StartString)
            ' When StartString is absent p1 is 0 and this search still runs, but the p1 > 0 test
            ' below discards its result.
            p2 = InStr(p1 + Len(StartString), SourceString, EndString)

            ' Ensure terminator is present...
            If p1 > 0 And p2 > 0 Then
                v = Mid(SourceString, p1 + Len(StartString), p2 - (p1 + Len(StartString)))
                GetSubString = v
            Else
                GetSubString = ""
            End If

        Catch ex As Exception
            GetSubString = ""
        End Try

    End Function

    ''' <summary>
    ''' Accepts a name only if it is non-empty, does not start or end with ".", uses only ASCII
    ''' letters, digits and "-", ".", "_", "$", and is not one of the listed device names, either
    ''' alone or followed by an extension.
    ''' </summary>
    Public Function ValidDirectoryName(ByVal SName As String) As Boolean
        Dim I As Short
        Dim txtReserved As String

        If (String.IsNullOrEmpty(SName)) Then
            Return (False)
        End If

        If (Left(SName, 1) = ".") Or (Right(SName, 1) = ".") Then
            ValidDirectoryName = False
            Exit Function
        End If

        ' get conformance letters
        For I = 1 To Len(SName) ' check that the name doesnt contain any special characters

            If InStr(1, "ABCDEFGHIJKLMNOPQRSTUVWXYZ" + "abcdefghijklmnopqrstuvwxyz" + "1234567890" + "-._$", Mid(SName, I, 1)) = 0 Then
                ValidDirectoryName = False
                Exit Function
            End If ' if you cant find a invalid character,
        Next I
        ' valid

        ' Check for the existance of reserved keywords - 3 - 5 character bounded names from "CON" to "COM8" could possibly be valid
        If (InStr(1, ",CON,AUX,COM1,COM2,COM3,COM4,LPT1,LPT2,LPT3,PRN,NUL,", "," + SName + ",", CompareMethod.Text) > 0) Then
            Return (False)
        End If

        If Len(SName) > 3 Then
            txtReserved = Left(SName, 4)

            ' Catches a device name followed by an extension: "nul.txt" gives the prefix "nul.",
            ' which matches ",NUL.,". The five-character check below does the same for names such
            ' as "com1.log".
            If InStr(1, ",CON.,AUX.,PRN.,NUL.,", "," + txtReserved + ",", CompareMethod.Text) > 0 Then
                ValidDirectoryName = False
                Exit Function
            End If

            If Len(SName) > 4 Then
                txtReserved = Left(SName, 5)

                If InStr(1, ",COM1.,COM2.,COM3.,COM4.,LPT1.,LPT2.,LPT3.,", "," + txtReserved + ",", CompareMethod.Text) > 0 Then
                    ValidDirectoryName = False
                    Exit Function
                End If

            End If
        End If

        ValidDirectoryName = True
    End Function

    ''' <summary>
    ''' Wraps a valid plain address as "[SMTP:address]"; already wrapped, empty and invalid input
    ''' comes back unchanged.
    ''' </summary>
    Public Function FormatAsExternalSMTPAddress(ByVal sSMTPAddress As String, Optional ByVal bAllowCatchall As Boolean = False) As String

        Dim sOutput As String

        sOutput = sSMTPAddress

        If String.IsNullOrEmpty(sOutput) Then
            Return (sOutput)
        End If

        If (sOutput.StartsWith("[SMTP:")) Then
            Return (sOutput)
        End If

        If (bAllowCatchall = True) Then

            ' With bAllowCatchall set, "*@example.com" is wrapped only when the part after "*@"
            ' passes Domain.ValidDomain. In both cases it returns here and never reaches the
            ' e-mail check below.
            If (sOutput.StartsWith("*@")) Then

                Dim sDomainName As String = sOutput.Substring(2)

                If Domain.ValidDomain(sDomainName, True) Then
                    sOutput = "[SMTP:" & sOutput & "]"
                End If

                Return (sOutput)

            End If
        End If

        If (modConfig.IsValidEmail(sOutput)) Then
            sOutput = "[SMTP:" & sOutput & "]"

        End If

        Return (sOutput)

    End Function

End Module
End Namespace
