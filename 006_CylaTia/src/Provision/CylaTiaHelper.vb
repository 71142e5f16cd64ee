Imports CylaTia.Administration.Web.Servers

Namespace Provision
Public Module CylaTiaHelper


    ''' <summary>
    ''' An empty string is returned when the registry value is absent.
    ''' </summary>
    Public Function GetLocalDomainName() As String
        ' check to see if we can get away with ignoring the domain name for this SMTP server
        Return Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Connectors\SMTP", "Local Domain Name", "", "")
    End Function

    ''' <summary>
    ''' Returns the first IP Address that a given host name resolves to
    ''' </summary>
    ''' <param name="HostName">The fully qualified hostname, e.g. webmail.domain.com</param>
    ''' <returns>Returns a valid IP address, or NULL</returns>
    Public Function GetDefaultHostIP(HostName As String, Optional bDeterministic As Boolean = True) As String
        If String.IsNullOrEmpty(HostName) Then
            Return Nothing
        End If

        Dim dnsResult As System.Net.IPHostEntry = Nothing
        Try
            dnsResult = System.Net.Dns.GetHostEntry(HostName)

        Catch ex As Exception
            If bDeterministic = True Then
                If Not HostName.ToUpper.StartsWith("WWW.") Then
                    Try
                        dnsResult = System.Net.Dns.GetHostEntry("www." & HostName)
                    Catch exWWW As Exception
                        If Not HostName.ToUpper.StartsWith("MAIL.") Then
                            dnsResult = System.Net.Dns.GetHostEntry("mail." & HostName)
                        Else
                            Throw exWWW
                        End If

                    End Try
                Else
                    Throw ex
                End If

            Else
                Throw ex
            End If
        End Try

        If dnsResult Is Nothing Then
            Return Nothing
        End If

        Dim HostAddresses As System.Net.IPAddress()
        HostAddresses = dnsResult.AddressList

        If HostAddresses.Length > 0 Then
            Return HostAddresses(0).ToString
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the DNS Zone IP Address
    ''' </summary>
    ''' <returns>Defaults to obtaining this from an explicitly configured hostname that is configured in the SMTP Connector (Could eventually be an external DNS lookup of the MX record)</returns>
    Public Function GetDefaultHostIPAddress() As String
        ' An unset local domain name yields Nothing here, because GetDefaultHostIP returns Nothing
        ' for an empty host.
        Dim DNSHost As String = GetLocalDomainName()

        Return GetDefaultHostIP(DNSHost)
    End Function

    ''' <summary>
    ''' Creates the Web server directory for a given virtual domain (e.g. domain name).  Returns the path of the domain-specific directory.
    ''' </summary>
    Public Function CreateDomainServiceDirectory(domainName As String, ServiceName As String, _
                                                 Optional ServiceContainerDirectory As String = Nothing) As String

        ' Always obtain the mail root from the registry
        If ServiceContainerDirectory Is Nothing Then
            ' The registry is read only when the argument is Nothing. An explicit empty string
            ' skips it and falls through to "C:\INETPUB".
            ServiceContainerDirectory = Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Mail Root", "", "")
        End If

        If String.IsNullOrEmpty(ServiceContainerDirectory) Then
            ServiceContainerDirectory = "C:\INETPUB"
        End If

        ' Creation failures at each level are ignored, so the returned path may not exist. For
        ' example, root "C:\Mail", domain "example.com" and service "webmail" give
        ' "C:\Mail\example.com\webmail".
        Try
            System.IO.Directory.CreateDirectory(ServiceContainerDirectory)
        Catch ex As Exception

        End Try

        Dim domainContainerDirectory As String
        domainContainerDirectory = ServiceContainerDirectory & "\" & domainName
        Try
            System.IO.Directory.CreateDirectory(domainContainerDirectory)
        Catch ex As Exception
        End Try

        Dim serviceDirectory As String
        serviceDirectory = domainContainerDirectory & "\" & ServiceName

        Try
            System.IO.Directory.CreateDirectory(serviceDirectory)
        Catch ex As Exception

        End Try
        Return serviceDirectory
    End Function

    ''' <summary>
    ''' The input array is changed in place and the same array is returned, so the caller's array
    ''' ends up prefixed too. For example, {"a.com"} with prefix "webmail." becomes
    ''' {"webmail.a.com"}. A Nothing array throws.
    ''' </summary>
    Public Function PrefixAllItems(sInputArray() As String, Prefix As String) As String()
        Dim val As Integer
        For Each sVal In sInputArray
            sInputArray(val) = Prefix & sInputArray(val)
            val = val + 1
        Next

        Return sInputArray
    End Function

    Public Function IsRemote(ByRef sHost As String) As Boolean
        ' Nothing, an empty string and "localhost" in any case count as local.
        If String.IsNullOrEmpty(sHost) = False And UCase(sHost) <> "LOCALHOST" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Extracts the CylaTia Site Binding from the given site(s) based on a service name prefix, plus the domain names specified
    ''' </summary>
    ''' <param name="domainNames">The list of DNS domain names</param>
    ''' <param name="ServiceHostPrefix">The webmail prefix used to build a full hostname, such as webmail.domain.com</param>
    ''' <param name="SiteName">The site name; in this case, "CylaTia WebMail"</param>
    ''' <param name="dnsServer">The remote DNS Server</param>
    Public Sub RemoveCylaTiaService(domainNames As String(), Optional ServiceHostPrefix As String = "webmail", _
                                       Optional SiteName As String = "CylaTia WebMail", _
                                       Optional dnsServer As String = Nothing, _
                                       Optional ByRef Progress As ProvisionWriter = Nothing)

        Dim domainHosts As String()
        ' The caller's domainNames array is prefixed in place by this call.
        domainHosts = CylaTiaHelper.PrefixAllItems(domainNames, ServiceHostPrefix & ".")

        Dim i As Long = 1
        Dim ManagerFactory As Administration.Web.Servers.IWebServerManagerFactory = Administration.Web.Servers.WebServerManagement.GetManagerFactory()

        Using Manager = ManagerFactory.InstantiateManager()
            ' Get/Set the default webmail URL
            Dim Site As Administration.Web.Servers.IWebSite = Manager.GetArbitrarySiteByName(SiteName)

            ' Set the binding for webmail
            '********************
            ' REMOVE BINDING
            '********************
            Dim Binding As IBinding
            For Each oHost As String In domainHosts
                Try
                    ' Only port-80 http bindings with an empty IP and this host header are
                    ' matched.
                    Binding = Site.GetHttpBinding("http", 80, "", oHost)

                    If Binding IsNot Nothing Then
                        Site.RemoveBinding(Binding)
                        If Progress IsNot Nothing Then
                            Progress.WriteText("Removed IIS binding from site: " & SiteName & " on port 80 for: " & oHost)
                        End If

                    End If
                Catch ex As Exception
                    If Progress IsNot Nothing Then
                        Progress.WriteText("Failed to remove IIS binding from site: " & SiteName & " on port 80 for: " & oHost)
                    End If
                End Try

            Next
            ' All removals are committed together once, after the loop.
            Manager.CommitChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Applies the CylaTia Site Binding to the given site(s) based on a service name prefix, plus the domain names specified
    ''' </summary>
    ''' <param name="domainNames">The list of DNS domain names</param>
    ''' <param name="ServiceHostPrefix">The webmail prefix used to build a full hostname, such as webmail.domain.com</param>
    ''' <param name="SiteName">The site name; in this case, "CylaTia WebMail"</param>
    ''' <param name="DomainDefaultIP">The domain-specific IP address; if NULL, there are no DNS records created</param>
    ''' <param name="dnsServer">The remote DNS Server</param>
    Public Sub ProvisionCylaTiaService(domainNames As String(), Optional ServiceHostPrefix As String = "webmail", _
                                  Optional SiteName As String = "CylaTia WebMail", _
                                  Optional DomainDefaultIP As String = Nothing, _
                                  Optional dnsServer As String = Nothing, _
                                  Optional ByRef Progress As ProvisionWriter = Nothing)


        Dim domainHosts As String()
        ' The caller's domainNames array is prefixed in place by this call.
        domainHosts = CylaTiaHelper.PrefixAllItems(domainNames, ServiceHostPrefix & ".")

        Dim i As Long = 1

        ' Add "webmail" names to the specified DNS server
        '*************************
        '* Update DNS if required
        '*************************

        If DomainDefaultIP IsNot Nothing Then
            ' Create a DNS "A" record that maps the webmail host to the server that this is currently running on
            ' Requires a valid DNS server 

            Dim dnsProvisioner = ServiceList.GetServiceProvisionerByCode("DNS")

            If dnsProvisioner IsNot Nothing Then
                ' Get the IP of this Domain Default, e.g. what the DNS should report
                ' Prefix the Default Host Domain name so that we get "A" records for every site hosted by CylaTia
                '*****
                '* ADD DNS
                '*****

                Dim oParameters As New ProvisionParameterManager
                ' Each prefixed host becomes one "DNS_A" item.
                oParameters.SetItemsFromStringArray("DNS_A", domainHosts)
                oParameters.SetItem("domainDefaultIP", DomainDefaultIP, True)
                oParameters.SetItem("dnsServer", dnsServer, True)

                dnsProvisioner.Execute(oParameters, Nothing)

            Else
                If Progress IsNot Nothing Then
                    Progress.WriteText("Skipped Configuring DNS since no DNS Server was found")
                End If
            End If

        End If

        Dim ManagerFactory As Administration.Web.Servers.IWebServerManagerFactory = Administration.Web.Servers.WebServerManagement.GetManagerFactory()

        Using Manager = ManagerFactory.InstantiateManager()
            ' Get/Set the default webmail URL
            Dim Site As Administration.Web.Servers.IWebSite = Manager.GetArbitrarySiteByName(SiteName)

            ' Set the binding for webmail
            '***********************
            '* ADD BINDINGS
            '***********************
            For Each oHost As String In domainHosts
                Try
                    ' A failed add, such as a binding that already exists, is logged and does not
                    ' stop the other hosts.
                    Site.AddBinding("http", 80, "", oHost)

                    If Progress IsNot Nothing Then
                        Progress.WriteText("Added IIS binding to site: " & SiteName & " on port 80 for: " & oHost)
                    End If
                Catch ex As Exception
                    If Progress IsNot Nothing Then
                        Progress.WriteText("Failed to add IIS binding site: " & SiteName & " on port 80 for: " & oHost)
                    End If

                End Try
            Next
            ' All additions are committed together once, after the loop.
            Manager.CommitChanges()


        End Using

    End Sub

    ''' <summary>
    ''' Overrides a given property value if the properties override allowing us to cache a property Value for later reference
    ''' </summary>
    ''' <param name="LocalProperty">The local property that will be potentially modified</param>
    ''' <param name="PropName">The property key name</param>
    ''' <param name="EmptyStringCanOverride">Whether an empty string can overwrite the given property or not</param>
    ''' <param name="ObjectType">May be one of bool (integer) or string</param>
    Public Sub OverrideProperty(ByRef LocalProperty As Object, _
                                ByVal Options As ProvisionParameterManager, ByVal PropName As String, _
                                Optional ByVal EmptyStringCanOverride As Boolean = False, _
                                Optional ByVal ObjectType As Type = Nothing, Optional ByVal CacheSetting As Boolean = True)

        ' ObjectType is passed by value, so the String default applied inside the other overload
        ' does not reach this method. With ObjectType left as Nothing, nothing is cached.
        Dim sPropVal As String = Options.GetItemByName(PropName)
        OverrideProperty(LocalProperty, sPropVal, EmptyStringCanOverride, ObjectType)

        If CacheSetting = True Then
            If ObjectType Is GetType(String) Then
                Options.SetItem(LocalProperty, False, True)
            ElseIf ObjectType Is GetType(Boolean) Then
                Options.SetItem(IIf(CBool(LocalProperty), "1", "0"), False, True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Overrides a given property value if the properties override allowing us to cache a property Value for later reference
    ''' </summary>
    ''' <param name="LocalProperty">The local property that will be potentially modified</param>
    ''' <param name="PropVal">The property value</param>
    ''' <param name="EmptyStringCanOverride">Whether an empty string can overwrite the given property or not</param>
    ''' <param name="ObjectType">May be one of bool (integer) or string</param>
    Public Sub OverrideProperty(ByRef LocalProperty As Object, _
                                ByVal PropVal As String, _
                                Optional ByVal EmptyStringCanOverride As Boolean = False, _
                                Optional ByVal ObjectType As Type = Nothing)

        Dim bOverride As Boolean = False
        ' With EmptyStringCanOverride, "" overrides the value but Nothing never does. Without it,
        ' both leave the value unchanged.
        If EmptyStringCanOverride = True Then
            bOverride = (PropVal IsNot Nothing)
        Else
            bOverride = Not String.IsNullOrEmpty(PropVal)
        End If

        If ObjectType Is Nothing Then
            ObjectType = GetType(String)
        End If

        If bOverride = True Then

            ' Types other than String and Boolean are never changed, even when an override
            ' applies.
            If ObjectType Is GetType(String) Then
                LocalProperty = PropVal
            ElseIf ObjectType Is GetType(Boolean) Then
                ' "1", or any text containing "true" in any case, gives True. Anything else,
                ' including "" when allowed, gives False; for example "yes" becomes False.
                LocalProperty = False
                If String.IsNullOrEmpty(PropVal) = False AndAlso (PropVal = "1" Or PropVal.ToUpper.Contains("TRUE")) Then
                    LocalProperty = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' De-serialises the given service object from its configuration file
    ''' </summary>
    Public Sub DeserialiseServiceProperties(ByRef oObject As Object)
        ' The Services\<code> folders are created even when no config file exists yet.
        Dim NewConfigSerializer As Xml.Serialization.XmlSerializer = New Xml.Serialization.XmlSerializer(oObject.GetType())

        Dim sFile As String = Administration.modConfig.GetMailConfigDirectory("")
        ' Use a root path that is accessible by the mail server process account
        sFile += "\Services"
        System.IO.Directory.CreateDirectory(sFile)

        ' Throws if the object does not implement IProvision.
        sFile = sFile + "\" + CType(oObject, IProvision).Get_Code()
        System.IO.Directory.CreateDirectory(sFile)

        sFile += "\config.xml"

        ' A missing or unreadable config leaves oObject as passed. On success, the ByRef argument
        ' is replaced by a new deserialized instance.
        Try
            Using xml As IO.Stream = New IO.FileStream(sFile, IO.FileMode.Open)
                oObject = NewConfigSerializer.Deserialize(xml)
            End Using
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Gets the Mailbox settings for the specified Postoffice.  If no Postoffice specific defaults exist, the global defaults are used.
    ''' </summary>
    ''' <param name="Postoffice">The postoffice for which Default Settings are to be obtained.</param>
    ''' <returns>A dictionary containing keys and values of the default settings of the specified postoffice.</returns>
    Public Function GetDefaultMailboxSettings(ByVal Postoffice As String, Optional ByVal CompleteSet As Boolean = False) As Dictionary(Of String, String)
        Dim DefaultSettings As New Dictionary(Of String, String)

        Dim SettingsFile As New IO.FileInfo(String.Format("{0}\Postoffices\{1}\mailbox.sys", CylaTiaConfiguration.ConfigurationDirectory, Postoffice))
        ' Only one file is loaded: the postoffice file, or else the global file. The two are never
        ' merged.
        If SettingsFile.Exists = False Then
            ' Postoffice-specific settings not found, use the global defaults
            SettingsFile = New IO.FileInfo(String.Format("{0}\Postoffices\mailbox.sys", CylaTiaConfiguration.ConfigurationDirectory))
        End If

        LoadDefaultSettings(SettingsFile, DefaultSettings)

        ' Keys already loaded win, so the complete set only fills in settings that are missing.
        If CompleteSet = True Then
            LoadDefaultSettings(GetAvailableMailboxSettingsFile(), DefaultSettings)
        End If

        Return DefaultSettings
    End Function

    ''' <summary>
    ''' Gets the global default Postoffice settings.
    ''' </summary>
    ''' <returns>A dictionary containing keys and values of the global default Postoffice settings.</returns>
    Public Function GetDefaultPostofficeSettings(Optional ByVal CompleteSet As Boolean = False) As Dictionary(Of String, String)
        Dim DefaultSettings As New Dictionary(Of String, String)

        Dim SettingsFile As New IO.FileInfo(String.Format("{0}\Postoffices\postoffice.sys", CylaTiaConfiguration.ConfigurationDirectory))
        LoadDefaultSettings(SettingsFile, DefaultSettings)

        If CompleteSet = True Then
            LoadDefaultSettings(GetAvailablePostofficeSettingsFile(), DefaultSettings)
        End If

        Return DefaultSettings
    End Function

    Public Function DefaultMailboxSettingsAvailable() As Boolean
        Return GetAvailableMailboxSettingsFile().Exists
    End Function

    ''' <summary>
    ''' Gets the file that contains the complete set of possible mailbox settings from which defaults may be chosen.
    ''' </summary>
    ''' <returns>Complete set of possible available mailbox settings.</returns>
    ''' <remarks>This may not necessarily exist.</remarks>
    Private Function GetAvailableMailboxSettingsFile() As System.IO.FileInfo
        Dim cd As New IO.DirectoryInfo(String.Format("{0}\Postoffices", CylaTiaConfiguration.ConfigurationDirectory))
        Return New IO.FileInfo(System.IO.Path.Combine(cd.FullName, "mailbox.defaults.sys"))
    End Function

    Public Function DefaultPostofficeSettingsAvailable() As Boolean
        Return GetAvailablePostofficeSettingsFile().Exists
    End Function

    ''' <summary>
    ''' Gets the file that contains the complete set of possible postoffice settings from which defaults may be chosen.
    ''' </summary>
    ''' <returns>Complete set of possible available postoffice settings.</returns>
    ''' <remarks>This may not necessarily exist.</remarks>
    Private Function GetAvailablePostofficeSettingsFile() As System.IO.FileInfo
        Dim cd As New IO.DirectoryInfo(String.Format("{0}\Postoffices", CylaTiaConfiguration.ConfigurationDirectory))
        Return New IO.FileInfo(System.IO.Path.Combine(cd.FullName, "postoffice.defaults.sys"))
    End Function

    ''' <summary>
    ''' Lines without "=" or starting with "=" are skipped, which includes the "[General]" header.
    ''' The split is at the first "=", so "Key=a=b" gives key "Key" and value "a=b". When a key
    ''' repeats, the first occurrence wins.
    ''' </summary>
    Private Sub LoadDefaultSettings(ByVal SettingsFile As System.IO.FileInfo, ByVal Settings As Dictionary(Of String, String))
        If SettingsFile.Exists = True Then
            Using sys As New IO.StreamReader(SettingsFile.OpenRead)
                While sys.EndOfStream = False
                    Dim s As String = sys.ReadLine
                    ' Attempt to break the string on the first equals sign found:
                    Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(s, "^([^=]+)=(.*)$")

                    If m.Success = True Then
                        Dim Key As String = m.Groups(1).Value
                        If Settings.ContainsKey(Key) = False Then
                            Dim Value As String = String.Empty
                            Value = m.Groups(2).Value
                            Settings.Add(Key, Value)
                        End If
                    End If
                End While
                sys.Close()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Sets the defaults settings (e.g. templates) for a given postoffice
    ''' </summary>
    ''' <param name="Postoffice">Specifies the postoffice name to which these settings apply.</param>
    ''' <param name="Settings">Specifies the collection of name/value pairs that represents the required defaults of the provided postoffice.</param>
    Public Sub SetDefaultMailboxSettings(ByVal Postoffice As String, ByVal Settings As Dictionary(Of String, String))
        ' The postoffice folder must already exist, or opening the file throws.
        Dim SettingsFile As New IO.FileInfo(String.Format("{0}\postoffices\{1}\mailbox.sys", CylaTiaConfiguration.ConfigurationDirectory, Postoffice))
        SetDefaultSettings(Settings, SettingsFile)
    End Sub


    ''' <summary>
    ''' Sets the global defaults settings (e.g. templates) for postoffices
    ''' </summary>
    ''' <param name="Settings">Specifies the collection of name/value pairs.</param>
    Public Sub SetDefaultPostofficeSettings(ByVal Settings As Dictionary(Of String, String))
        Dim SettingsFile As New IO.FileInfo(String.Format("{0}\postoffices\postoffice.sys", CylaTiaConfiguration.ConfigurationDirectory))
        SetDefaultSettings(Settings, SettingsFile)
    End Sub

    Private Sub SetDefaultSettings(ByVal Settings As Dictionary(Of String, String), ByVal SettingsFile As System.IO.FileInfo)
        ' FileMode.Create truncates the existing file, so the whole settings set is rewritten.
        Using sys As New IO.StreamWriter(SettingsFile.Open(IO.FileMode.Create))
            sys.WriteLine("[General]")
            For Each kvp As KeyValuePair(Of String, String) In Settings
                ' Empty or Nothing values are not written, so such keys are absent after
                ' reloading.
                If String.IsNullOrEmpty(kvp.Value) = False Then
                    sys.WriteLine("{0}={1}", kvp.Key, kvp.Value)
                End If
            Next
            sys.Close()
        End Using
    End Sub

    Public Sub ApplyDefaultMailboxSettings(ByVal Mailbox As String, ByVal Postoffice As String)
        ' Only the postoffice or global defaults are applied, never the complete available set.
        Dim DefaultSettings As Dictionary(Of String, String) = GetDefaultMailboxSettings(Postoffice)
        For Each Setting As KeyValuePair(Of String, String) In DefaultSettings
            ' Each option is written for the target "Postoffice/Mailbox", for example "sales/jo".
            Administration.SystemOption.SetSystemOption(2, _
                                                        String.Format("{0}/{1}", Postoffice, Mailbox), _
                                                        Setting.Key, Setting.Value, "")
        Next
    End Sub

End Module

''' <summary>
''' Collects progress lines, each ended with CRLF. GetText returns Nothing before any write or
''' Clear.
''' </summary>
Public Class ProvisionWriter
    Dim sText As String

    Public Sub Clear()
        sText = ""
    End Sub

    Public Sub WriteText(ByVal sLogEntry As String)
        sText += sLogEntry & Chr(13) & Chr(10)
    End Sub

    Public Function GetText() As String
        Return sText

    End Function
End Class

Public Class ProvisionParameter
    Public Name As String
    Public Value As String
    Public Sub New(sName As String, sValue As String)
        Name = sName
        Value = sValue
    End Sub
End Class
End Namespace
