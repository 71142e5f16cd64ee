' Holds one domain's mail protocol settings in a dictionary keyed by protocol type, and persists
' them as two XML files under the mail config directory: an Outlook-schema file handled through
' XmlSerializer and the Autodiscover classes, and a mobilesync file, written as text, that holds
' only ActiveSync. A caller constructs it with a domain, then calls Load to read both files,
' and/or DetectSettings to fill in missing entries. Detection uses an MX lookup, registry ports
' and SSL flags, registry ActiveSync settings and DNS SRV lookups for CalDAV and CardDAV. Save
' then splits the dictionary back into the two files, deleting a file when it has nothing to hold.
' The _Protocols dictionary is the only state these steps share.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Text

Namespace AutodiscoverCustomisation
Public Class AutodiscoverCustomConfiguration

    ''' <summary>
    ''' Result of an SRV lookup or of the optimistic DAV fallback. DoServiceLookup fills only
    ''' HostName and PortNo; DetectSettings decides UseSSL.
    ''' </summary>
    Public Class ServiceRecord
        Public HostName As String
        Public PortNo As UInt16
        Public UseSSL As Boolean
    End Class


  Private _DomainName As String
  Private _PostofficeName As String
  ''' <summary>
  ''' When True, DetectSettings uses the domain itself as mail host if no MX record is found, and
  ''' falls back to the HTTPMail port for CalDAV and CardDAV.
  ''' </summary>
  Private _OptimisticDetection As Boolean

  Public ReadOnly Property DomainName() As String
    Get
      Return _DomainName
    End Get
  End Property

  Public ReadOnly Property PostofficeName() As String
    Get
      Return _PostofficeName
    End Get
  End Property

  ''' <summary>
  ''' Returns the live dictionary, so callers that add or remove entries here change what Save
  ''' writes.
  ''' </summary>
  Public ReadOnly Property Protocols As Dictionary(Of String, ProtocolBase)
    Get
      Return _Protocols
    End Get
  End Property

  Public Sub AddProtocol(Protocol As ProtocolBase)
    ' Dictionary.Add throws ArgumentException if an entry with the same ProtocolType already
    ' exists. DetectSettings checks ContainsKey before each add for that reason. Keys are
    ' case-sensitive.
    _Protocols.Add(Protocol.ProtocolType, Protocol)
  End Sub

  Public Sub RemoveProtocol(Protocol As Protocol)
    ' Removing a type that isn't present just returns False from the dictionary; no error is
    ' raised.
    _Protocols.Remove(Protocol.ProtocolType)
  End Sub

  ''' <summary>
  ''' Reads the Outlook file if present, then merges the ActiveSync entry from its own file. Any
  ''' exception while reading the Outlook file is swallowed and ends the loop, so entries added
  ''' before the failure stay in the dictionary.
  ''' </summary>
  Public Sub Load()
    If (ConfigurationFile.Exists) Then

      Dim serializer = New XmlSerializer(GetType(Autodiscover))
      Try

        Using stream = ConfigurationFile.OpenRead
          Dim n = DirectCast(serializer.Deserialize(stream), Autodiscover)

          For Each accountProtocol In n.Response.Account.Protocol
            ' Type is lowercased only for this comparison; the original spelling becomes the
            ' dictionary key. ActiveSync entries are skipped here because ActiveSync is taken from
            ' the mobilesync file below.
            Select Case accountProtocol.Type.ToLower
              Case "activesync"
                Continue For
              Case "expr"
                ' Only the server and the three URLs are read for these entries. Port and SSL in
                ' the file are ignored.
                Dim ewsProtocol As New EWSProtocol(accountProtocol.Type)
                ewsProtocol.Description = "Exchange Web Services"
                ewsProtocol.Host = accountProtocol.Server
                ewsProtocol.ASUrl = accountProtocol.ASUrl
                ewsProtocol.EwsUrl = accountProtocol.EwsUrl
                ewsProtocol.OOFUrl = accountProtocol.OOFUrl
                Me.AddProtocol(ewsProtocol)
              Case Else
                Dim RegularProtocol As New Protocol(accountProtocol.Type)
                RegularProtocol.Host = accountProtocol.Server
                RegularProtocol.Port = accountProtocol.Port
                ' Only the exact text "on" counts as SSL. "ON" or a missing SSL element gives
                ' False.
                RegularProtocol.UseSSL = accountProtocol.SSL = "on"
                Me.AddProtocol(RegularProtocol)
            End Select
          Next
        End Using
      Catch ex As Exception

      End Try
    End If

    ' This step sits outside the Try. If the dictionary already holds "ActiveSync", for example
    ' because Load is called twice without clearing it, AddProtocol throws to the caller.
    Dim ActiveSyncProtocol As Protocol = GetActiveSyncCustomConfiguration(Me.DomainName)
    If (ActiveSyncProtocol IsNot Nothing) Then
      AddProtocol(ActiveSyncProtocol)
    End If

  End Sub

  Public Shared Function ActiveSyncCustomConfigurationExists(DomainName As String) As Boolean
    Return GetActiveSyncConfigurationFile(DomainName).Exists
  End Function

  ''' <summary>
  ''' Returns Nothing unless the mobilesync file exists, parses, and contains a Url in the
  ''' mobilesync namespace matching the ActiveSync URL pattern. Parse failures are swallowed.
  ''' </summary>
  Public Shared Function GetActiveSyncCustomConfiguration(DomainName As String) As Protocol
    Dim CustomConfiguration As Protocol = Nothing
    Dim CustomConfigurationFile = GetActiveSyncConfigurationFile(DomainName)
    If (CustomConfigurationFile.Exists) Then

      Try
        Dim xml As New XmlDocument
        ' With no resolver, the loader doesn't fetch external DTDs or entities referenced by the
        ' file.
        xml.XmlResolver = Nothing
        xml.Load(CustomConfigurationFile.FullName)

        Dim NamespaceManager As New XmlNamespaceManager(xml.NameTable)
        NamespaceManager.AddNamespace("a", "http://schemas.microsoft.com/exchange/autodiscover/responseschema/2006")
        NamespaceManager.AddNamespace("b", "http://schemas.microsoft.com/exchange/autodiscover/mobilesync/responseschema/2006")

        ' The "//" path searches the whole document and takes the first Url element, wherever it
        ' is nested.
        Dim userSettingsNode = DirectCast(xml.DocumentElement.SelectSingleNode("//b:Url", NamespaceManager), XmlElement)
        If (userSettingsNode IsNot Nothing) Then
          Dim userSettingsAttribute = userSettingsNode.InnerText

          Dim matchExpression As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(userSettingsAttribute, "http(?<UseSSL>s)?://(?<DomainName>[^:/]+)(?::(?<Port>\d+))?/Microsoft-Server-ActiveSync")
          If (matchExpression.Success) Then
            Dim useSSLGroup = matchExpression.Groups("UseSSL")
            Dim domainNameGroup = matchExpression.Groups("DomainName")
            Dim portGroup = matchExpression.Groups("Port")

            If (domainNameGroup.Success) Then

              CustomConfiguration = New Protocol("ActiveSync")
              CustomConfiguration.Host = domainNameGroup.Value
              CustomConfiguration.UseSSL = useSSLGroup.Success

              If (portGroup.Success) Then
                ' If the digits overflow Integer, TryParse fails and Port ends up 0.
                Integer.TryParse(portGroup.Value, CustomConfiguration.Port)
              Else
                CustomConfiguration.Port = IIf(CustomConfiguration.UseSSL, 443, 80)

              End If

            End If
          End If

        End If
      Catch ex As Exception
        ' ok-ignore
      End Try
    End If

    Return CustomConfiguration
  End Function

  ''' <summary>
  ''' Passing Nothing removes the mobilesync file instead of writing one; Save does this when there
  ''' is no ActiveSync entry.
  ''' </summary>
  Public Shared Sub SaveActiveSyncCustomConfiguration(DomainName As String, ActiveSyncProtocol As Protocol)
    Dim CustomConfigurationFile = GetActiveSyncConfigurationFile(DomainName)
    If (ActiveSyncProtocol Is Nothing) Then
      ' Remove Custom Configuration
      CustomConfigurationFile.Delete()

    Else
      Dim userSettingsAttribute As New StringBuilder
      userSettingsAttribute.Append("http")
      If (ActiveSyncProtocol.UseSSL) Then
        userSettingsAttribute.Append("s")
      End If
      userSettingsAttribute.Append("://")
      userSettingsAttribute.Append(ActiveSyncProtocol.Host)
      If (ActiveSyncProtocol.Port <> IIf(ActiveSyncProtocol.UseSSL, 443, 80)) Then
        userSettingsAttribute.Append(":")
        userSettingsAttribute.Append(ActiveSyncProtocol.Port)
      End If
      userSettingsAttribute.Append("/Microsoft-Server-ActiveSync")

      Dim XMLContent As New StringBuilder()
      ' The document is built as text. The Response element sets the mobilesync namespace as
      ' default, so GetActiveSyncCustomConfiguration's namespaced Url lookup finds the URL written
      ' below. DisplayName and EMailAddress hold literal placeholder words.
      XMLContent.AppendLine("<?xml version=""1.0""?>")
      XMLContent.AppendLine("<Autodiscover xmlns=""http://schemas.microsoft.com/exchange/autodiscover/responseschema/2006"">")
      XMLContent.AppendLine("  <Response xmlns=""http://schemas.microsoft.com/exchange/autodiscover/mobilesync/responseschema/2006"">")
      XMLContent.AppendLine("    <Culture>en:en</Culture>")
      XMLContent.AppendLine("    <User>")
      XMLContent.AppendLine("      <DisplayName><![CDATA[DisplayName]]></DisplayName>")
      XMLContent.AppendLine("      <EMailAddress><![CDATA[EmailAddress]]></EMailAddress>")
      XMLContent.AppendLine("    </User>")
      XMLContent.AppendLine("    <Action>")
      XMLContent.AppendLine("      <Settings>")
      XMLContent.AppendLine("        <Server>")
      XMLContent.AppendLine("          <Type>MobileSync</Type>")
      ' Url and Name both carry the same URL; only Url is read back.
      XMLContent.AppendLine("          <Url>" & userSettingsAttribute.ToString & "</Url>")
      XMLContent.AppendLine("          <Name>" & userSettingsAttribute.ToString & "</Name>")
      XMLContent.AppendLine("        </Server>")
      XMLContent.AppendLine("      </Settings>")
      XMLContent.AppendLine("    </Action>")
      XMLContent.AppendLine("  </Response>")
      XMLContent.AppendLine("</Autodiscover>")

      If (Not CustomConfigurationFile.Directory.Exists()) Then
        CustomConfigurationFile.Directory.Create()
      End If
      IO.File.WriteAllText(CustomConfigurationFile.FullName, XMLContent.ToString)
    End If

  End Sub
  ''' <summary>
  ''' Writes every entry except ActiveSync to the Outlook file, then writes or deletes the
  ''' mobilesync file from the ActiveSync entry.
  ''' </summary>
  Public Sub Save()
    ' DirectoryInfo.Create does nothing when the directory already exists, so this is safe to
    ' repeat.
    ConfigurationFile.Directory.Create()

    Dim Serializer = New XmlSerializer(GetType(Autodiscover))
    Dim namespaces = New XmlSerializerNamespaces
    namespaces.Add("", "http://schemas.microsoft.com/exchange/autodiscover/responseschema/2006")

    Dim ActiveSyncProtocol As Protocol = Nothing
    Dim OutlookProtocols As New List(Of AutodiscoverResponseAccountProtocol)
    For Each ProtocolItem In Protocols.Values
      If (ProtocolItem.ProtocolType = "ActiveSync") Then
        ' The dictionary holds ProtocolBase values. This assignment is a narrowing conversion that
        ' throws at run time if the ActiveSync entry is not a Protocol.
        ActiveSyncProtocol = ProtocolItem
      Else
        ' Ensure that each of the protocols converts into an Outlook compliant protocol object
        Dim OutlookProtocol As New AutodiscoverResponseAccountProtocol
        OutlookProtocol.Type = ProtocolItem.ProtocolType
        OutlookProtocol.Server = ProtocolItem.Host
        ' The exact-type comparisons mean a subclass of EWSProtocol or Protocol matches neither
        ' branch and is written with only Type and Server.
        If (ProtocolItem.GetType() Is GetType(EWSProtocol)) Then
          ' Apply the Exchange specific settings for this particular protocol object
          Dim EWSSpecific = DirectCast(ProtocolItem, EWSProtocol)
          OutlookProtocol.ASUrl = EWSSpecific.ASUrl
          OutlookProtocol.EwsUrl = EWSSpecific.EwsUrl
          OutlookProtocol.OOFUrl = EWSSpecific.OOFUrl

          If (Not String.IsNullOrEmpty(OutlookProtocol.EwsUrl)) Then
            ' Try build out port
            If (OutlookProtocol.EwsUrl.ToLowerInvariant().StartsWith("https")) Then
              OutlookProtocol.Port = 443
            Else
              OutlookProtocol.Port = 80
            End If
          End If

          OutlookProtocol.LoginName = "LoginName"

        ElseIf (ProtocolItem.GetType() Is GetType(Protocol)) Then
          Dim RegularProtocol = DirectCast(ProtocolItem, Protocol)
          OutlookProtocol.Port = RegularProtocol.Port
          ' "on" and "off" match the exact "on" test that Load uses to read SSL back.
          OutlookProtocol.SSL = IIf(RegularProtocol.UseSSL, "on", "off")
          OutlookProtocol.SPA = IIf(RegularProtocol.UseSPA, "on", "off")
          OutlookProtocol.LoginName = "LoginName"
        End If
        OutlookProtocols.Add(OutlookProtocol)
      End If
    Next

    ' If the dictionary held nothing or only ActiveSync, the Outlook file is deleted rather than
    ' written with no protocols.
    If (OutlookProtocols.Count = 0) Then
      ConfigurationFile.Delete()
    Else
      Dim autoDiscover As New Autodiscover()
        autoDiscover.Response = New AutodiscoverResponse()

        autoDiscover.Response.User = New AutodiscoverResponseUser()
        autoDiscover.Response.User.DisplayName = "DisplayName"
        autoDiscover.Response.User.AutoDiscoverSMTPAddress = "EmailAddress"

        autoDiscover.Response.Account = New AutodiscoverResponseAccount()
        autoDiscover.Response.Account.AccountType = "email"
        autoDiscover.Response.Account.Action = "settings"
        autoDiscover.Response.Account.Protocol = OutlookProtocols.ToArray

        ' FileMode.Create truncates any existing file, so entries removed from the dictionary
        ' disappear from disk.
        Using FileStream = ConfigurationFile.Open(IO.FileMode.Create, IO.FileAccess.Write)
          Serializer.Serialize(FileStream, autoDiscover, namespaces)
        End Using
      End If

    ' Runs on every Save. With no ActiveSync entry, the argument is Nothing and the mobilesync
    ' file is deleted.
    SaveActiveSyncCustomConfiguration(DomainName, ActiveSyncProtocol)
  End Sub

  Public Sub New(DomainName As String, Optional PostofficeName As String = "", Optional OptimisticDetection As Boolean = False)
    _OptimisticDetection = OptimisticDetection
    _DomainName = DomainName
    _PostofficeName = PostofficeName
    ' Both Nothing and "" fall back to the domain name.
    If (String.IsNullOrEmpty(PostofficeName)) Then
      _PostofficeName = DomainName
    End If
  End Sub

  ''' <summary>
  ''' Initialised at declaration, so the dictionary exists before the constructor body runs and is
  ''' never Nothing.
  ''' </summary>
  Private _Protocols As New Dictionary(Of String, ProtocolBase)
  Private _ConfigurationFile As IO.FileInfo
  Private _ActiveSyncConfigurationFile As IO.FileInfo
  ''' <summary>
  ''' Resolved on first access and cached. The domain can't change after construction, so the cached
  ''' path stays valid.
  ''' </summary>
  Private ReadOnly Property ConfigurationFile As IO.FileInfo
    Get
      If (_ConfigurationFile Is Nothing) Then
        _ConfigurationFile = GetConfigurationFile(DomainName, "outlook")
      End If
      Return _ConfigurationFile
    End Get
  End Property

  Private ReadOnly Property ActiveSyncConfigurationFile As IO.FileInfo
    Get
      If (_ActiveSyncConfigurationFile Is Nothing) Then
        _ActiveSyncConfigurationFile = GetActiveSyncConfigurationFile(DomainName)
      End If
      Return _ActiveSyncConfigurationFile
    End Get
  End Property

  Private Shared Function GetActiveSyncConfigurationFile(DomainName As String) As IO.FileInfo
    Return GetConfigurationFile(DomainName, "mobilesync")
  End Function

  Private Shared Function GetConfigurationFile(DomainName As String, Schema As String) As IO.FileInfo
    ' For schema "outlook" and domain "corp" the path is "<mail config
    ' dir>\AutoDiscover\outlook\corp.xml". The two schemas keep the two files in separate folders.
    Return New IO.FileInfo(String.Format("{0}\AutoDiscover\{1}\{2}.xml", GetMailConfigDirectory(), Schema, DomainName))
  End Function

  ''' <summary>
  ''' Queries the SRV record "_&lt;service&gt;._&lt;protocol&gt;.&lt;domain&gt;", for example
  ''' "_caldavs._tcp.corp" with the defaults, over UDP. It uses the first configured DNS server, or
  ''' the resolver's default when none is configured. Only the first answer is used, and only if it
  ''' is an SRV record. Any failure returns Nothing.
  ''' </summary>
  Public Function DoServiceLookup(DomainName As String, ServiceName As String, Optional Protocol As String = "tcp") As ServiceRecord
    ' Using some fancy mumbo-jumbo, we'll go ahead and work this out
    Dim MyRequest As New DnDns.Query.DnsQueryRequest
    Dim PrincipalDns As String = GetPrincipalDNSHost()

    Dim SearchString As String = "_" & ServiceName & "._" & Protocol & "." & DomainName

    Dim Result As ServiceRecord = Nothing
    Try
      Dim MyResponse As DnDns.Query.DnsQueryResponse
      If String.IsNullOrEmpty(PrincipalDns) Then
        MyResponse = MyRequest.Resolve(SearchString, DnDns.Enums.NsType.SRV, DnDns.Enums.NsClass.INET, System.Net.Sockets.ProtocolType.Udp)
      Else
        MyResponse = MyRequest.Resolve(PrincipalDns, SearchString, DnDns.Enums.NsType.SRV, DnDns.Enums.NsClass.INET, System.Net.Sockets.ProtocolType.Udp, Nothing)
      End If

      If MyResponse.Answers.Length > 0 AndAlso MyResponse.Answers(0).[GetType]() Is GetType(DnDns.Records.SrvRecord) Then
        Dim MxRec As DnDns.Records.SrvRecord = CType(MyResponse.Answers(0), DnDns.Records.SrvRecord)

        Result = New ServiceRecord
        Result.HostName = MxRec.HostName
        ' DNS answers carry a trailing root dot, so "mail.corp." becomes "mail.corp".
        If Result.HostName.EndsWith(".") Then
          Result.HostName = Result.HostName.Substring(0, Result.HostName.Length - 1)
        End If

        Result.PortNo = MxRec.Port
      End If

    Catch NetEx As System.Net.Sockets.SocketException
      ' NA - non-reachable DNS generally will cause this
    Catch ex As Exception

    End Try

    Return Result

  End Function

  ''' <summary>
  ''' Takes the first space-separated entry of the registry DNS server list. An empty list gives
  ''' String.Empty, which makes callers use the resolver's default.
  ''' </summary>
  Public Function GetPrincipalDNSHost() As String
    Dim PrincipalDNSString As String = String.Empty
    Dim PrincipalDNSList As String = GetDNSHostList("")

    If Not String.IsNullOrEmpty(PrincipalDNSList) Then
      Try
        PrincipalDNSString = Split(PrincipalDNSList, " ")(0)
      Catch ex As Exception

      End Try
    End If
    Return PrincipalDNSString
  End Function


  Public Function GetDNSHostList(ByVal sHost As String) As String
    Dim sDNSList As String
    sDNSList = GetRegistryString("SOFTWARE\cylatia\cylatia\connectors\smtp", "Local DNS Server List", 0)

    Return sDNSList
  End Function


  ''' <summary>
  ''' A stored 0 falls back to the standard SMTP port 25. The other port getters below follow the
  ''' same pattern with their own defaults.
  ''' </summary>
  Public Function GetSMTPPort(ByVal sHost As String) As Integer

    Dim nPort As Integer
    nPort = GetRegistryLong("SOFTWARE\cylatia\cylatia\connectors\smtp", "Listen Port", 0)

    If nPort = 0 Then
      nPort = 25
    End If

    Return nPort

  End Function

  Public Function GetSMTPSSLEnabled(ByVal sHost As String) As Boolean

    Dim bStatus As Integer
    bStatus = GetRegistryLong("SOFTWARE\cylatia\cylatia\connectors\smtp", "Listen Port SSL Enabled", 0)
    ' Only a stored value of exactly 1 means SSL is enabled; any other number gives False.
    Return bStatus = 1

  End Function

  Public Function GetIMAPPort(ByVal sHost As String) As Integer

    Dim nPort As Integer
    nPort = GetRegistryLong("SOFTWARE\cylatia\cylatia\services\IMAP", "Listen Port", 0)
    If nPort = 0 Then
      nPort = 143
    End If

    Return nPort

  End Function

  Public Function GetIMAPSSLEnabled(ByVal sHost As String) As Boolean

    Dim bStatus As Integer
    bStatus = GetRegistryLong("SOFTWARE\cylatia\cylatia\services\imap", "Listen Port SSL Enabled", 0)
    Return bStatus = 1

  End Function

  Public Function GetPOPPort(ByVal sServer As String) As Integer

    Dim nPort As Integer
    nPort = GetRegistryLong("SOFTWARE\cylatia\cylatia\services\pop", "Listen Port", 0)
    If nPort = 0 Then
      nPort = 110
    End If

    Return nPort

  End Function

  Public Function GetPOPSSLEnabled(ByVal sHost As String) As Boolean

    Dim bStatus As Integer
    bStatus = GetRegistryLong("SOFTWARE\cylatia\cylatia\services\pop", "Listen Port SSL Enabled", 0)
    Return bStatus = 1

  End Function

  Public Function GetHTTPMailPort(ByVal sHost As String) As Integer

    Dim nPort As Integer
    nPort = GetRegistryLong("SOFTWARE\cylatia\cylatia\services\HTTPMail", "Listen Port", 0)
    If nPort = 0 Then
      ' HTTPMail defaults to 8080; this is the port DetectSettings uses in its optimistic DAV
      ' fallback.
      nPort = 8080
    End If

    Return nPort

  End Function

  Public Function GetHTTPMailSSLEnabled(ByVal sHost As String) As Boolean

    Dim bStatus As Integer
    bStatus = GetRegistryLong("SOFTWARE\cylatia\cylatia\services\HTTPMail", "Listen Port SSL Enabled", 0)
    Return bStatus = 1

  End Function


  Public Function GetWebDAVEnabled(ByVal sHost As String) As Boolean
    Dim WebDAVEnabled As Boolean
    ' The CalDAV status flag is read from the HTTPMail service key. A value of 1 lets
    ' DetectSettings take the optimistic DAV path.
    WebDAVEnabled = GetRegistryLong("SOFTWARE\cylatia\cylatia\services\HTTPMail", "CALDAV Status", 0) = 1
    Return WebDAVEnabled
  End Function

  Private Function IsIISHostingDAV() As Boolean
    Return False
  End Function

  ''' <summary>
  ''' Progress text is collected only when the caller passes a non-Nothing string, because
  ''' AppendLineToString ignores Nothing. With OverrideExistingProtocolSettings False, existing
  ''' entries are kept and only missing types are detected.
  ''' </summary>
  Public Sub DetectSettings(Optional ByRef ProgressMessage As String = Nothing, Optional OverrideExistingProtocolSettings As Boolean = True)

    If (OverrideExistingProtocolSettings) Then
      Protocols.Clear()
    End If
    ' Caches the IIS check so the CalDAV and CardDAV blocks call IsIISHostingDAV at most once.
    Dim WebDAVInIIS As Boolean?

    ' Using some fancy mumbo-jumbo, we'll go ahead and work this out
    Dim MyRequest As New DnDns.Query.DnsQueryRequest
    Dim PrincipalDns As String = GetPrincipalDNSHost()

    ' Try look up MX records ...
    Dim MyResponse As DnDns.Query.DnsQueryResponse
    Dim MxEntry As String = ""
    Try
      If String.IsNullOrEmpty(PrincipalDns) Then
        MyResponse = MyRequest.Resolve(DomainName, DnDns.Enums.NsType.MX, DnDns.Enums.NsClass.INET, System.Net.Sockets.ProtocolType.Udp)
      Else
        MyResponse = MyRequest.Resolve(PrincipalDns, DomainName, DnDns.Enums.NsType.MX, DnDns.Enums.NsClass.INET, System.Net.Sockets.ProtocolType.Udp)
      End If

      ' Only the first answer is used, and only if it is an MX record. Lookup errors are swallowed
      ' and leave MxEntry empty.
      If MyResponse.Answers.Length > 0 AndAlso MyResponse.Answers(0).[GetType]() Is GetType(DnDns.Records.MxRecord) Then
        Dim MxRecord As DnDns.Records.MxRecord = CType(MyResponse.Answers(0), DnDns.Records.MxRecord)
        MxEntry = MxRecord.MailExchange
        If MxEntry.EndsWith(".") Then
          MxEntry = MxEntry.Substring(0, MxEntry.Length - 1)
        End If
      End If
    Catch ex As Exception

    End Try

    If (_OptimisticDetection AndAlso String.IsNullOrEmpty(MxEntry)) Then
      ' If the MX entry is still not found, use domain
      MxEntry = DomainName
    End If

    ' If a DNS configured, we can start detecting services
    If Not String.IsNullOrEmpty(MxEntry) Then
      AppendLineToString(ProgressMessage, "Mail Exchanger (MX) Lookup: " & MxEntry)

      ' SMTP, IMAP and POP3 all point at the MX host, with ports and SSL flags from the registry.
      ' For example, with no registry values the ports are 25, 143 and 110, all without SSL.
      If Not Protocols.ContainsKey("SMTP") Then
        Dim SmtpProtocol = New Protocol("SMTP")
        SmtpProtocol.Host = MxEntry
        SmtpProtocol.Port = GetSMTPPort("")
        SmtpProtocol.UseSSL = GetSMTPSSLEnabled("")
        AddProtocol(SmtpProtocol)
      End If
      If Not Protocols.ContainsKey("IMAP") Then
        Dim ImapProtocol = New Protocol("IMAP")
        ImapProtocol.Host = MxEntry
        ImapProtocol.Port = GetIMAPPort("")
        ImapProtocol.UseSSL = GetIMAPSSLEnabled("")
        AddProtocol(ImapProtocol)
      End If
      If Not Protocols.ContainsKey("POP3") Then
        Dim Pop3Protocol = New Protocol("POP3")
        Pop3Protocol.Host = MxEntry
        Pop3Protocol.Port = GetPOPPort("")
        Pop3Protocol.UseSSL = GetPOPSSLEnabled("")
        AddProtocol(Pop3Protocol)
      End If
    Else
      AppendLineToString(ProgressMessage, "Mail Exchanger (MX) Lookup: [Not Found]")
    End If

    ' If there's an ActiveSync profile
    If (Not Protocols.ContainsKey("ActiveSync")) Then
      ' ActiveSync needs the registry flag set to 1 and a non-empty host name. Its port follows
      ' the reported SSL setting: 443 with SSL, 80 without.
      If (GetActiveSyncEnabled()) Then
        Dim ActiveSyncHost = GetActiveSyncHostName(Me.DomainName)
        If (Not String.IsNullOrEmpty(ActiveSyncHost)) Then
          Dim ActiveSyncProtocol = New Protocol("ActiveSync")
          ActiveSyncProtocol.Host = ActiveSyncHost
          ActiveSyncProtocol.UseSSL = GetAutoDiscoverReportSSL()
          ActiveSyncProtocol.Port = IIf(ActiveSyncProtocol.UseSSL, 443, 80)
          AddProtocol(ActiveSyncProtocol)
        End If
      End If
    End If


    ' Now try detect CalDAV
    If (Not Protocols.ContainsKey("CalDAV")) Then
      ' The secure service is tried first. A hit there sets UseSSL True below, while a hit only on
      ' plain "caldav" leaves UseSSL False.
      Dim ServiceRecord = Me.DoServiceLookup(DomainName, "caldavs")
      If (ServiceRecord Is Nothing) Then

        ' No secure service was found, try non-secure
        ServiceRecord = Me.DoServiceLookup(DomainName, "caldav")

        ' Were we successful?
        If (ServiceRecord IsNot Nothing) Then
          AppendLineToString(ProgressMessage, "CalDAV Service Locator (SRV): " & ServiceRecord.HostName & ":" & ServiceRecord.PortNo)

        Else
          ' Not found, give warning
          AppendLineToString(ProgressMessage, "CalDAV Service Locator (SRV): [Not Found]")

          ' The fallback needs optimistic mode, a mail host, and the CalDAV status flag. Otherwise
          ' ServiceRecord stays Nothing and no CalDAV entry is added.
          If (_OptimisticDetection AndAlso Not String.IsNullOrEmpty(MxEntry) AndAlso Me.GetWebDAVEnabled("")) Then
            ' Optimistic case
            AppendLineToString(ProgressMessage, "CalDAV Service Locator (SRV): [Attempting MX]")

            ' If not, we'll take an optimistic link on the DAV folder
            ServiceRecord = New ServiceRecord()
            ServiceRecord.HostName = MxEntry

            'IsIISHosting WebDAV
            If (Not WebDAVInIIS.HasValue) Then
              WebDAVInIIS = IsIISHostingDAV()
            End If
            If (WebDAVInIIS) Then
              ServiceRecord.PortNo = 80 'this is incorrect as a  CALDAV Service
              '( but allows fallback to Folder when Dav not autoconfig)

            Else
              'HTTPMail 
              ServiceRecord.PortNo = GetHTTPMailPort("")
              ServiceRecord.UseSSL = GetHTTPMailSSLEnabled("")

            End If
          End If
        End If
      Else
        ServiceRecord.UseSSL = True
        AppendLineToString(ProgressMessage, "CalDAV Service Locator (SRV): " & ServiceRecord.HostName & ":" & ServiceRecord.PortNo)
      End If

      If (ServiceRecord IsNot Nothing) Then
        Dim CalDAVProtocol As Protocol = New Protocol("CalDAV")
        CalDAVProtocol.Host = ServiceRecord.HostName
        CalDAVProtocol.Port = ServiceRecord.PortNo
        CalDAVProtocol.UseSSL = ServiceRecord.UseSSL
        AddProtocol(CalDAVProtocol)
      End If
    End If

    ' Now try detect CardDAV
    If (Not Protocols.ContainsKey("CardDAV")) Then
      ' Queries the same caldavs and caldav services as the CalDAV block, so when a record is
      ' found both entries get the same host and port.
      Dim ServiceRecord = Me.DoServiceLookup(DomainName, "caldavs")
      If (ServiceRecord Is Nothing) Then

        ' No secure service was found, try non-secure
        ServiceRecord = Me.DoServiceLookup(DomainName, "caldav")

        ' Were we successful?
        If (ServiceRecord IsNot Nothing) Then
          AppendLineToString(ProgressMessage, "CardDAV Service Locator (SRV): " & ServiceRecord.HostName & ":" & ServiceRecord.PortNo)

        Else
          ' Not found, give warning
          AppendLineToString(ProgressMessage, "CardDAV Service Locator (SRV): [Not Found]")

          If (_OptimisticDetection AndAlso Not String.IsNullOrEmpty(MxEntry) AndAlso Me.GetWebDAVEnabled("")) Then
            ' Optimistic case
            AppendLineToString(ProgressMessage, "CardDAV Service Locator (SRV): [Attempting MX]")

            ' If not, we'll take an optimistic link on the DAV folder
            ServiceRecord = New ServiceRecord()
            ServiceRecord.HostName = MxEntry
            'IsIISHosting WebDAV
            If (Not WebDAVInIIS.HasValue) Then
              WebDAVInIIS = IsIISHostingDAV()
            End If
            If (WebDAVInIIS) Then
              ServiceRecord.PortNo = 80 'this is incorrect as a  CALDAV Service
              '( but allows fallback to Folder when Dav not autoconfig)
            Else
              'Fall Back to HTTPMail
              ServiceRecord.PortNo = GetHTTPMailPort("")
              ServiceRecord.UseSSL = GetHTTPMailSSLEnabled("")
            End If
          End If
        End If
      Else
        ServiceRecord.UseSSL = True
        AppendLineToString(ProgressMessage, "CardDAV Service Locator (SRV): " & ServiceRecord.HostName & ":" & ServiceRecord.PortNo)
      End If

      If (ServiceRecord IsNot Nothing) Then
        Dim CardDAVProtocol As Protocol = New Protocol("CardDAV")
        CardDAVProtocol.Host = ServiceRecord.HostName
        CardDAVProtocol.Port = ServiceRecord.PortNo
        CardDAVProtocol.UseSSL = ServiceRecord.UseSSL
        AddProtocol(CardDAVProtocol)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Appends a line only when Output is not Nothing. An empty Output gets the line with no leading
  ''' newline; "a" becomes "a" + newline + the line. A newline already at the end is not doubled.
  ''' </summary>
  Public Shared Sub AppendLineToString(ByRef Output As String, Line As String)
    If (Output IsNot Nothing) Then
      If Not String.IsNullOrEmpty(Output) AndAlso Not Output.EndsWith(vbNewLine) Then
        Output &= vbNewLine
      End If
      Output &= Line
    End If
  End Sub


  Public Shared Function GetAutoDiscoverReportSSL() As Boolean

    Dim nValue As Integer = GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "AutoDiscover Report SSL", 0)
    Return nValue = 1

  End Function

  Public Shared Function GetActiveSyncEnabled() As Boolean

    Dim key As Integer = GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "ActiveSync", 0)
    Return key = 1

  End Function

  Public Shared Function GetActiveSyncHostName(ByVal DomainName As String) As String

    ' Reporting mode 1 joins the stored value to the domain, so "mail" and "corp.test" give
    ' "mail.corp.test". Mode 2 uses the stored value alone. Any other mode, including an unset 0,
    ' uses the domain itself.
    Dim mode As Long = GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "AutoDiscover Domain Reporting Mode", 0)
    Dim HostnameOverride As String = GetRegistryString("SOFTWARE\CylaTia\CylaTia", "AutoDiscover Domain Value", 0)

    Dim sDomain As String = String.Empty

    ' select for best usage
    Select Case mode

      Case 1
        ' generate hostname
        sDomain = String.Format("{0}.{1}", HostnameOverride, DomainName)
      Case 2
        ' override
        sDomain = HostnameOverride
      Case Else
        ' domain
        sDomain = DomainName
    End Select

    Return sDomain

  End Function

End Class
End Namespace
