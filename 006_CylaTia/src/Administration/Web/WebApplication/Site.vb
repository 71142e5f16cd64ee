' Keeps the per-site settings of the web mail front end and manages the HTTP bindings of its web
' site. The settings live in tab files in the mail config directory, one line per site name
' holding a tab and a value. GetSiteTabFileDetail reads these files and UpdateSiteTabFileDetail
' rewrites them. The header routines get a manager from the web server manager factory, find the
' application's site, change its bindings and commit. Base folders and languages are read from the
' application directory.
Imports CylaTia.Administration
Imports CylaTia.Administration.Web.Servers
Imports CylaTia.Administration.Platform
Imports CylaTia.Administration.Web.Servers.Helper


Namespace Administration.Web.WebApplication

    ''' <summary>
    ''' Holds one HTTP binding (host header, IP address and port), passed to the Settings header
    ''' routines.
    ''' </summary>
    Public Class BindingDetails

        Public sHostName As String
        Public sIPAddress As String
        Public iPort As Integer

        Public Sub New()

        End Sub

        Public Sub New(ByVal AppName As String, ByVal sHostName As String, ByVal sIPAddress As String, ByVal iPort As Integer)
            Me.sHostName = sHostName
            Me.sIPAddress = sIPAddress
            Me.iPort = iPort
        End Sub

    End Class

    ''' <summary>
    ''' Shared helpers only; no instance state is kept, so each call reads or writes the files or
    ''' the web server afresh.
    ''' </summary>
    Public Class Settings

#Region " Language / Theme / Base / Postoffice routines "
        ''' <summary>
        ''' Returns the value part of the last line in FileName that starts with SiteName, or an
        ''' empty string when SiteName is empty, the file is missing or no line matches.
        ''' </summary>
        Private Shared Function GetSiteTabFileDetail(ByVal SiteName As String, ByVal sHost As String, ByVal FileName As String) As String
            Dim Result As String = String.Empty
            If String.IsNullOrEmpty(SiteName) Then Return Result

            Dim fiSiteFile As New System.IO.FileInfo(System.IO.Path.Combine(modConfig.GetMailConfigDirectory(sHost), FileName))
            If fiSiteFile.Exists Then
                Dim strmReader As New System.IO.StreamReader(fiSiteFile.OpenRead)
                While strmReader.EndOfStream = False
                    Dim line As String = strmReader.ReadLine
                    ' The match is by prefix, so SiteName "site" also matches a line for "site2";
                    ' because the loop never stops early, a later matching line overrides an
                    ' earlier one.
                    If line.StartsWith(SiteName) Then
                        ' Takes everything after the first tab, so "siteA<tab>PO1" gives "PO1"; a
                        ' line with no tab gives IndexOf -1 plus 1, which returns the whole line.
                        Result = line.Substring(line.IndexOf(vbTab) + 1)
                    End If
                End While
                strmReader.Close()
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Will open the CylaTia installation directory to find and read the sites .tab file to locate and return the specific postoffice configured for the web site.
        ''' </summary>
        ''' <param name="SiteName">Web site name</param>
        ''' <param name="sHost">CylaTia server to connect to (optional)</param>
        ''' <returns>Postoffice that is specifically configured for the defined web site.</returns>
        ''' <remarks></remarks>
        Public Shared Function GetSitePostoffice(ByVal SiteName As String, ByVal sHost As String) As String
            Return GetSiteTabFileDetail(SiteName, sHost, "SITE-POSTOFFICE.TAB")
        End Function

        ''' <summary>
        ''' Will open the CylaTia installation directory to find and read the sites .tab file to locate and return the specific base configured for the web site.
        ''' </summary>
        ''' <param name="SiteName">Web site name</param>
        ''' <param name="sHost">CylaTia server to connect to (optional)</param>
        ''' <returns>Base that is specifically configured for the defined web site.</returns>
        ''' <remarks></remarks>
        Public Shared Function GetSiteBaseName(ByVal SiteName As String, ByVal sHost As String) As String
            ' The order of lookup is the SITE-BASES.TAB entry, then the DefaultBase registry
            ' value, then the literal "default", so the result is never empty.
            Dim Result = GetSiteTabFileDetail(SiteName, sHost, "SITE-BASES.TAB")
            If String.IsNullOrEmpty(Result) Then
                Dim sSettings = CylaTia.Administration.RegistryAccess.GetRegistryString( _
                    "SOFTWARE\cylatia\cylatia\Services\webmail\Options", "DefaultBase", "", sHost)

                If String.IsNullOrEmpty(sSettings) Then
                    Result = "default"
                Else
                    Result = sSettings
                End If
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Will open the CylaTia installation directory to find and read the sites .tab file to locate and return the specific skin configured for the web site.
        ''' </summary>
        ''' <param name="SiteName">Web site name</param>
        ''' <param name="sHost">CylaTia server to connect to (optional)</param>
        ''' <returns>Skin that is specifically configured for the defined web site.</returns>
        ''' <remarks></remarks>
        Public Shared Function GetSiteSkinName(ByVal SiteName As String, ByVal sHost As String) As String
            Return GetSiteTabFileDetail(SiteName, sHost, "SITE-SKINS.TAB")
        End Function

        ''' <summary>
        ''' Will open the CylaTia installation directory to find and read the sites .tab file to locate and return the specific language configured for the web site.
        ''' </summary>
        ''' <param name="SiteName">Web site name</param>
        ''' <param name="sHost">CylaTia server to connect to (optional)</param>
        ''' <returns>Languaged that is specifically configured for the defined web site.</returns>
        ''' <remarks></remarks>
        Public Shared Function GetSiteLanguageName(ByVal SiteName As String, ByVal sHost As String) As String
            Return GetSiteTabFileDetail(SiteName, sHost, "SITE-LANGUAGE.TAB")
        End Function

        Public Shared Function GetBases() As List(Of String)
            ' Each base is a subfolder of NETWebMail under the application directory; an empty
            ' list comes back when that folder does not exist.
            Dim sMeWebDir = modLibrary.GetApplicationDirectory()

            Dim Result As New List(Of String)

            Dim diWebMail As New System.IO.DirectoryInfo(System.IO.Path.Combine(sMeWebDir, "NETWebMail"))
            If diWebMail.Exists Then
                For Each DirBase As System.IO.DirectoryInfo In diWebMail.GetDirectories
                    Dim isValidBase As Boolean = IsValidBaseFolder(DirBase)
                    If isValidBase Then
                        Result.Add(DirBase.Name)
                    End If
                Next
            End If

            Return Result
        End Function

        ''' <summary>
        ''' A folder is a base unless its name is on the exclusion list, compared without regard to
        ''' case, and, when RequireLangFolder is True, it must also hold a "lang" subfolder.
        ''' </summary>
        Public Shared Function IsValidBaseFolder(ByVal Folder As System.IO.DirectoryInfo, Optional RequireLangFolder As Boolean = True) As Boolean
            Dim ExclusionList As New List(Of String)
            ExclusionList.Add("BIN")
            ExclusionList.Add("EDITOR")
            ExclusionList.Add("FREETEXTBOX")
            ExclusionList.Add("ASPNET_CLIENT")
            ExclusionList.Add("CALENDAR")
            ExclusionList.Add("MOBILE")

            Dim isValidBase = True
            For Each excName In ExclusionList
                If String.Compare(excName, Folder.Name, True) = 0 Then
                    isValidBase = False
                    Exit For
                End If
            Next

            ' VB's And and Or do not short-circuit, so GetDirectories("lang") runs even when
            ' RequireLangFolder is False.
            isValidBase = isValidBase And (RequireLangFolder = False Or Folder.GetDirectories("lang").Length > 0)

            Return isValidBase
        End Function

        Public Shared Function GetLanguageList(Optional ByVal sBase As String = "") As List(Of String)

            ' The sBase argument takes no part in the result; the list always comes from
            ' LANGUAGES.TAB in the application directory.
            Dim fiLangeFile As New IO.FileInfo(System.IO.Path.Combine(modLibrary.GetApplicationDirectory(), "LANGUAGES.TAB"))

            Dim Result As New List(Of String)

            If fiLangeFile.Exists Then
                Dim strmTabFile As New IO.StreamReader(fiLangeFile.OpenRead)
                While strmTabFile.EndOfStream = False
                    Dim sUnsupported As String = strmTabFile.ReadLine
                    Dim aParaElements() As String = sUnsupported.Split(CChar(vbTab))
                    ' Only the second tab column is returned; lines with fewer than two columns
                    ' are skipped, and file order and duplicates are kept.
                    If aParaElements.Length >= 2 Then
                        Result.Add(aParaElements(1))
                    End If
                End While
            End If

            Return Result
        End Function

        Public Shared Function AddSiteHeader(ByVal AppName As String, ByVal NewBinding As BindingDetails) As Integer

            ' Returns 1 unless an exception is raised, so a missing factory or site also gives 1;
            ' any exception turns the result into 0.
            Dim ResultCode As Integer = 1
            Try
                Dim iisManager As Web.Servers.IWebServerManagerFactory = CylaTia.Administration.Web.Servers.Site.GetWebServerManagerFactory()

                If iisManager IsNot Nothing Then
                    Using iisManager2 As IWebServerManager = iisManager.InstantiateManager()

                        ' The True argument is passed on to GetCylaTiaAppSite for every header
                        ' routine.
                        Dim ad As IWebSite = CylaTia.Administration.Web.Servers.Site.GetCylaTiaAppSite(iisManager2, AppName, True)
                        If ad IsNot Nothing Then
                            ad.AddBinding("http", NewBinding.iPort, NewBinding.sIPAddress, NewBinding.sHostName)

                            ' Nothing reaches the server until CommitChanges runs; the Using block
                            ' then disposes the manager.
                            iisManager2.CommitChanges()
                        End If

                    End Using
                End If

            Catch ex As Exception
                ResultCode = 0
            End Try
            Return ResultCode
        End Function

        Public Shared Function RemoveSiteHeader(ByVal AppName As String, ByVal ExistingBinding As BindingDetails) As Integer

            Dim ResultCode As Integer = 1
            Try
                Dim iisManager As Web.Servers.IWebServerManagerFactory = CylaTia.Administration.Web.Servers.Site.GetWebServerManagerFactory()

                If iisManager IsNot Nothing Then

                    Using iisManager2 As IWebServerManager = iisManager.InstantiateManager()

                        Dim ad As IWebSite = CylaTia.Administration.Web.Servers.Site.GetCylaTiaAppSite(iisManager2, AppName, True)
                        If ad IsNot Nothing Then
                            ' The existing binding is found by protocol, port, IP and host; when
                            ' none matches, nothing is removed but the commit still runs and 1 is
                            ' returned.
                            Dim Binding As IBinding = ad.GetHttpBinding("http", ExistingBinding.iPort, ExistingBinding.sIPAddress, ExistingBinding.sHostName)
                            If Binding IsNot Nothing Then
                                ad.RemoveBinding(Binding)
                            End If

                            iisManager2.CommitChanges()
                        End If

                    End Using
                End If

            Catch ex As Exception
                ResultCode = 0
            End Try

            Return ResultCode
        End Function

        Public Shared Function UpdateSiteHeader(ByVal AppName As String, ByVal ExistingBinding As BindingDetails, NewBinding As BindingDetails) As Integer

            ' Unlike the add and remove routines this has no Try, so errors reach the caller, and
            ' the result is always 1.
            Dim iisManager As Web.Servers.IWebServerManagerFactory = CylaTia.Administration.Web.Servers.Site.GetWebServerManagerFactory()

            If iisManager IsNot Nothing Then

                Using iisManager2 As IWebServerManager = iisManager.InstantiateManager()

                    Dim ad As IWebSite = CylaTia.Administration.Web.Servers.Site.GetCylaTiaAppSite(iisManager2, AppName, True)

                    If ad IsNot Nothing Then
                        Dim Binding As Web.Servers.IBinding = ad.GetHttpBinding("http", ExistingBinding.iPort, ExistingBinding.sIPAddress, ExistingBinding.sHostName)
                        If Binding IsNot Nothing Then
                            ' The found binding is changed in place, so the three values take
                            ' effect together at the commit below.
                            Binding.Port = NewBinding.iPort
                            Binding.IPAddress = NewBinding.sIPAddress
                            Binding.Host = NewBinding.sHostName
                        End If

                    End If

                    iisManager2.CommitChanges()

                End Using

            End If

            Return 1
        End Function


        ''' <summary>
        ''' sHostHeaders is a colon-separated list such as ":a:b:". Lines for those names are
        ''' replaced by one line per name holding sNewValue. The whole file is then written back,
        ''' and it is created if missing.
        ''' </summary>
        Public Shared Sub UpdateSiteTabFileDetail(ByVal sHostHeaders As String, ByVal sNewValue As String, ByVal sHost As String, ByVal FileName As String)
            Dim fiSiteFile As New System.IO.FileInfo(System.IO.Path.Combine(modConfig.GetMailConfigDirectory(sHost), FileName))

            Dim sbFileContents As New System.Text.StringBuilder

            If fiSiteFile.Exists Then
                Dim strmReader As New System.IO.StreamReader(fiSiteFile.OpenRead)
                While strmReader.EndOfStream = False
                    Dim line As String = strmReader.ReadLine
                    ' Empty lines are dropped from the rewritten file.
                    If Not String.IsNullOrEmpty(line) Then
                        Dim lineParts = line.Split(vbTab.ToCharArray())
                        Dim thisSiteName = lineParts(0)
                        ' A name matches only when it appears with a colon on both sides, so the
                        ' first and last headers need a leading and trailing colon to replace
                        ' their old lines.
                        If Not sHostHeaders.Contains(":" & thisSiteName & ":") Then
                            sbFileContents.AppendLine(line)
                        End If
                    End If
                End While
                strmReader.Close()
            End If

            ' With ":a:b:", existing lines "a<tab>X" and "c<tab>Y" and new value "Z", the file
            ' becomes "c<tab>Y", "a<tab>Z", "b<tab>Z".
            Dim aHostHeaderList = sHostHeaders.Split(":".ToCharArray(), System.StringSplitOptions.RemoveEmptyEntries)

            ' An empty new value writes no lines, so the call just deletes the entries for the
            ' given headers.
            If Not String.IsNullOrEmpty(sNewValue) Then
                For Each NewHostHeader In aHostHeaderList
                    If Not String.IsNullOrEmpty(NewHostHeader) Then
                        sbFileContents.AppendLine(NewHostHeader & vbTab & sNewValue)
                    End If
                Next
            End If

            System.IO.File.WriteAllText(fiSiteFile.FullName, sbFileContents.ToString)
        End Sub

        ''' <summary>
        ''' These four wrappers differ only in the tab file they rewrite, and each matches a reader
        ''' above.
        ''' </summary>
        Public Shared Sub UpdateSitePostoffice(ByVal sHostHeaders As String, ByVal sNewPostoffice As String, ByVal sHost As String)
            UpdateSiteTabFileDetail(sHostHeaders, sNewPostoffice, sHost, "SITE-POSTOFFICE.TAB")
        End Sub

        Public Shared Sub UpdateSiteSkin(ByVal sHostHeaders As String, ByVal sNewSkin As String, ByVal sHost As String)
            UpdateSiteTabFileDetail(sHostHeaders, sNewSkin, sHost, "SITE-SKINS.TAB")
        End Sub

        Public Shared Sub UpdateSiteBase(ByVal sHostHeaders As String, ByVal sNewBase As String, ByVal sHost As String)
            UpdateSiteTabFileDetail(sHostHeaders, sNewBase, sHost, "SITE-BASES.TAB")
        End Sub

        Public Shared Sub UpdateSiteLanguage(ByVal sHostHeaders As String, ByVal sNewLanguage As String, ByVal sHost As String)
            UpdateSiteTabFileDetail(sHostHeaders, sNewLanguage, sHost, "SITE-LANGUAGE.TAB")
        End Sub
#End Region

    End Class

End Namespace
