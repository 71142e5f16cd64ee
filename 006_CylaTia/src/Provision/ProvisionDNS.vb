' Provisions and removes DNS records for mail domains on a Microsoft DNS server through the
' DNSManagement helper. Provision calls Execute, which first applies per-call option overrides.
' Execute then works through three option lists in order: zones (each with a "mail" A record and
' an MX record), standalone A records, and SRV records. Remove deletes zones. Every helper opens
' its own DNSManagement connection with the shared MaxAttempts and RetrySleep values and catches
' failures per item. LoadConfiguration fills in a blank default host IP and a blank DNS server,
' the latter through an NS lookup of the local domain.
Imports System.Net
Imports CylaTia.Administration
Imports CylaTia.Core
Imports CylaTia.Platform
Imports System.ComponentModel

Namespace Provision
Public Class ProvisionDNS
    Inherits ProvisionBase

    Public Overrides ReadOnly Property Code As String
        Get
            ' Other provisioners look this one up by the code "DNS" through
            ' ServiceList.GetServiceProvisionerByCode, as the EAS provisioner does.
            Return "DNS"
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return "DNS Infrastructure (DNS Zone, Mail Exchanger Records, Host Names, etc)"
        End Get
    End Property


    ''' <summary>
    ''' Every Connect call in this class uses this host, and the log messages name it.
    ''' LoadConfiguration fills it when it is blank, and the "dnsServer" option can replace it per
    ''' call.
    ''' </summary>
    Private _dnsServer As String = Nothing

    <Browsable(True),
        Category("DNS Server"),
        DisplayName("Server"),
        Description("DNS Server host name of the Microsoft DNS server that is responsible for the mail domains. The host name is used to access the server via WMI.")
        >
    Public Property dnsServer() As String
        Get
            Return _dnsServer
        End Get
        Set(value As String)
            _dnsServer = value
        End Set
    End Property
    
    ''' <summary>
    ''' Zone creation, the per-zone "mail" A record and every DNS_A host record use this address.
    ''' The "domainDefaultIP" option can replace it per call.
    ''' </summary>
    Private _defaultDomainHostIP As String = Nothing
    <Browsable(True),
        Category("Host Creation"),
        DisplayName("Default Host Record IP Address"),
        Description("The IP address that will be used when creating DNS A (Host records).")>
    Public Property defaultDomainHostIP() As String
        Get
            Return _defaultDomainHostIP
        End Get
        Set(value As String)
            ' IPAddress.Parse serves only as a check. A value that cannot be parsed, or Nothing,
            ' throws. The error is then raised and the field keeps its previous value, so "abc" is
            ' rejected.
            Try
                System.Net.IPAddress.Parse(value)
                _defaultDomainHostIP = value
            Catch ex As Exception
                RaisePropertyError("Invalid IP address format", "")
            End Try
        End Set
    End Property


    Private _dnsServerUseCredentials As Boolean = False
    <Browsable(True),
    Category("DNS Server"),
    DisplayName("Authentication"),
    Description("Determine whether to pass the specified credentials to a remote DNS Server. The DNS Server may require credentials if it is on a remote machine, or a different windows security realm/domain.")
    >
    Public Property dnsServerUseCredentials() As Boolean
        Get
            Return _dnsServerUseCredentials
        End Get
        Set(value As Boolean)
            _dnsServerUseCredentials = value
        End Set
    End Property

    Private _dnsServerUsername As String = Nothing
    <Browsable(True),
        Category("DNS Server"),
        DisplayName("Server Username"),
        Description("Username for a remote Microsoft DNS server that is responsible for the mail domains.")
        >
    Public Property dnsServerUsername() As String
        Get
            Return _dnsServerUsername
        End Get
        Set(value As String)
            _dnsServerUsername = value
        End Set
    End Property


    Private _dnsServerPassword As String = Nothing
    <Browsable(True),
        Category("DNS Server"),
        DisplayName("Server Password"),
        Description("Password for a remote Microsoft DNS server that is responsible for the mail domains.")
        >
    Public Property dnsServerPassword() As String
        Get
            Return _dnsServerPassword
        End Get
        Set(value As String)
            _dnsServerPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Copied onto each DNSManagement instance before Connect is called. There is no range check on
    ''' the value.
    ''' </summary>
    Private _MaxAttempts As Long = 5

    <Browsable(True),
    Category("DNS Server"),
    DisplayName("Max Attempts"),
    Description("The number of retries to make when attempting to connect to the DNS server.")
    >
    Public Property MaxAttempts() As Long
        Get
            Return _MaxAttempts
        End Get
        Set(value As Long)
            _MaxAttempts = value
        End Set
    End Property

    ''' <summary>
    ''' A pause length in milliseconds, copied onto each DNSManagement instance together with
    ''' MaxAttempts before connecting.
    ''' </summary>
    Private _RetrySleep As Long = 1000

    
    <Browsable(True),
    Category("DNS Server"),
    DisplayName("Retry Sleep Interval"),
    Description("The number of milliseconds to wait between successive connection attempts to the DNS server.")
    >
    Public Property RetrySleep() As Long
        Get
            Return _RetrySleep
        End Get
        Set(value As Long)
            _RetrySleep = value
        End Set
    End Property

    Public Overrides Function IsInstalled() As Boolean
        ' Reports installed unconditionally; nothing about the DNS server is checked here.
        Return True
    End Function

    ''' <summary>
    ''' Remove and Execute both call this before any connection is made, so the per-call options can
    ''' swap the server and host IP first. The backing fields are passed rather than the properties,
    ''' so the setter's address check is not involved.
    ''' </summary>
    Private Sub SetOverridableProperties(Options As ProvisionParameterManager)
        'Override the properties with any given in the ProvisionParameterManager 
        CylaTiaHelper.OverrideProperty(_dnsServer, Options, "dnsServer", False, Nothing, True)
        CylaTiaHelper.OverrideProperty(_defaultDomainHostIP, Options, "domainDefaultIP", False, Nothing, True)


    End Sub

    Public Overrides Function Remove(Options As ProvisionParameterManager, Optional Scope As String = Nothing) As Long
        ' Stays 1 when no Domains list is given. Per-zone delete failures are caught inside
        ' Remove_DNS_Zone, so only an exception that escapes the whole removal path turns the
        ' result into 0.
        Dim Successful As Long = 1
        Try
            SetOverridableProperties(Options)

            Dim arrDomains() As String = Options.GetItemsArrayByName("Domains")
            If Not arrDomains Is Nothing Then
                Remove_DNS_Zone(arrDomains)
                Successful = 1
            End If

        Catch ex As Exception
            Successful = 0
        End Try

        Return Successful
    End Function

    Public Overrides Function Provision(Options As ProvisionParameterManager, Optional Scope As String = Nothing) As Long
        'provision the DNS zone, host names, etc.
        Dim Successful As Long = Execute(Options, Scope)

        ' The base Provision runs only when Execute returned 1, so a result of 0 skips it.
        If Successful = 1 Then
            'log the provisioning
            MyBase.Provision(Options, Scope)
        End If


        Return Successful
    End Function

    Public Overrides Function Execute(Options As ProvisionParameterManager, Optional Scope As String = Nothing) As Long
        ' Stays 1 even when individual records fail, because each helper catches its own
        ' per-record errors. Only an exception from the option reads, or one escaping a helper,
        ' gives 0.
        Dim Successful As Long = 1
        Try
            SetOverridableProperties(Options)


            ' Zones are handled before DNS_A hosts. A host whose zone is also in the Domains list
            ' is therefore added after that zone's creation was attempted.
            Dim arrDomains() As String = Options.GetItemsArrayByName("Domains")

            If Not arrDomains Is Nothing Then
                Provision_DNS_Zone(arrDomains, defaultDomainHostIP, dnsServer)
            End If

            Dim arrHosts() As String = Options.GetItemsArrayByName("DNS_A")
            If Not arrHosts Is Nothing Then
                Provision_DNS_Hosts(arrHosts, defaultDomainHostIP, dnsServer)
            End If

            Dim arrSrveices() As String = Options.GetItemsArrayByName("DNS_SRV")

            If Not arrSrveices Is Nothing Then

                Dim srvHostPrefix As String = Options.GetItemByName("SRVHostPrefix")
                Dim srvHostName As String = Options.GetItemByName("SRVHostName")
                ' The port option is read as text. If it cannot be converted to Long, the
                ' assignment throws and 443 is kept.
                Dim srvPortNumber As Long = 443
                Try
                    srvPortNumber = Options.GetItemByName("SRVPortNumber")
                Catch ex As Exception
                    srvPortNumber = 443
                End Try

                ' Prefix and host name are passed explicitly, so the optional defaults of
                ' Provision_DNS_SRV do not apply on this path. A blank SRVHostName makes it log
                ' and skip all SRV records.
                Provision_DNS_SRV(arrSrveices, srvHostPrefix, srvHostName, srvPortNumber)
            End If
        Catch ex As Exception
            Log("Failed to provision DNS. Exception: " & ex.Message)
            Successful = 0
        End Try


        Return Successful
    End Function
    ''' <summary>
    ''' Returns everything after the first dot, or Nothing when there is no dot. IndexOf is
    ''' zero-based and Mid is one-based, hence the +2. For "mail.example.com" the index is 4, and
    ''' Mid from position 6 gives "example.com".
    ''' </summary>
    Public Function getZoneFromHost(HostName As String) As String
        Dim zoneName As String = Nothing
        Dim dotIndex As Integer = HostName.IndexOf(".")
        If dotIndex >= 0 Then
            zoneName = Mid(HostName, dotIndex + 2)
        End If
        Return zoneName
    End Function
    Public Function getZoneHostFromHost(HostName As String) As String
        Dim zoneHost As String = Nothing
        Try
            Dim dotIndex As Integer = HostName.IndexOf(".")
            ' An index of 0 means a leading dot, where Left would return an empty label, so the
            ' whole name is kept instead.
            If dotIndex >= 1 Then
                zoneHost = Left(HostName, dotIndex)
            Else
                zoneHost = HostName
            End If
        Catch ex As Exception

        End Try
        Return zoneHost
    End Function

    ''' <summary>
    ''' Connects once and deletes each listed zone. Each failure is logged, so one bad zone does not
    ''' stop the rest. If the connection fails, nothing is deleted and a single message is logged.
    ''' </summary>
    Private Sub Remove_DNS_Zone(ByVal domains As String())
        If domains Is Nothing Then
            Log("Remove DNS Zone. The Zone list value (domains)is empty.")
            Exit Sub
        End If
        Dim _DNSManagement As New DNSManagement

        _DNSManagement.MaxAttempts = _MaxAttempts
        _DNSManagement.RetrySleep = _RetrySleep

        _DNSManagement.Connect(dnsServer)
        If _DNSManagement.IsConnected Then
            For Each domain As String In domains
                Try
                    _DNSManagement.DeleteZone(domain)
                    Log("Removed DNS Zone : " & domain & " on DNS Server: " & dnsServer)
                Catch ex2 As Exception
                    Log("Failed remove DNS Zone : " & domain & " on DNS Server: " & dnsServer & ". Exception: " & ex2.Message)
                End Try
            Next
        Else
            Log("Failed to remove DNS Zone(s). Unable to contact DNS Server: " & dnsServer)
        End If
    End Sub

    ''' <summary>
    ''' For each domain the SRV owner name is the prefix plus the domain. For example,
    ''' "_autodiscover._tcp" and "example.com" give "_autodiscover._tcp.example.com", which points
    ''' at SRVHostName on SrvPortNumber. Unlike the zone and host helpers, this one connects to the
    ''' dnsServer property, not to a parameter.
    ''' </summary>
    Private Sub Provision_DNS_SRV(ByVal domains As String(), Optional ByVal hostPrefix As String = "_autodiscover._tcp", Optional ByVal SRVHostName As String = "localhost", Optional ByVal SrvPortNumber As Long = 443)
        If String.IsNullOrEmpty(SRVHostName) Then
            Log("Failed to configure SRV record. The Host value (SRVHostName) is blank.")
            Exit Sub
        End If
        Dim dnsManager As New DNSManagement

        dnsManager.MaxAttempts = _MaxAttempts
        dnsManager.RetrySleep = _RetrySleep

        dnsManager.Connect(dnsServer)
        If dnsManager.IsConnected Then
            For Each domain As String In domains
                Dim hostname As String = hostPrefix & "." & domain
                Try

                    dnsManager.ConfigureSRVRecord(domain, hostname, SRVHostName, SrvPortNumber)

                    Log("Created Service (SRV) record: " & SRVHostName & " on DNS Server: " & dnsServer)

                Catch ex2 As Exception
                    Log("Failed to create Service (SRV) record: " & SRVHostName & " on DNS Server: " & dnsServer & ". Exception: " & ex2.Message)
                End Try
            Next
        Else
            Log("Failed to configure SRV record: " & SRVHostName & ". Unable to contact DNS Server: " & dnsServer)
        End If
    End Sub

    Private Sub Provision_DNS_Hosts(ByVal hostnames As String(), ByVal domainDefaultIP As String, Optional dnsServer As String = Nothing)
        Dim dnsManager As New DNSManagement

        dnsManager.MaxAttempts = _MaxAttempts
        dnsManager.RetrySleep = _RetrySleep

        dnsManager.Connect(dnsServer)
        If dnsManager.IsConnected Then
            For Each hostname As String In hostnames
                Dim zoneName As String = getZoneFromHost(hostname)
                Dim zoneHost As String = getZoneHostFromHost(hostname)
                Try
                    dnsManager.ConfigureARecord(zoneName, zoneHost, domainDefaultIP)

                    Log("Created Host (A) record: " & hostname & " on DNS Server: " & dnsServer)

                Catch ex2 As Exception
                    Log("Failed to create Host (A) record: " & hostname & " on DNS Server: " & dnsServer & ". Exception: " & ex2.Message)
                End Try
            Next
        Else
            Log("Failed to configure A records. Unable to contact DNS Server: " & dnsServer)
        End If
    End Sub

    ''' <summary>
    ''' Three independent steps run for each domain, each in its own Try, so an earlier failure (for
    ''' example a zone that already exists) does not stop the later ones. The steps create the zone,
    ''' add A record "mail" with domainDefaultIP, and add an MX record with preference 10. For
    ''' "example.com" the MX record points at "mail.example.com".
    ''' </summary>
    Private Sub Provision_DNS_Zone(ByVal domainnames As String(), ByVal domainDefaultIP As String, Optional dnsServer As String = Nothing)
        Dim dnsManager As New DNSManagement

        dnsManager.MaxAttempts = _MaxAttempts
        dnsManager.RetrySleep = _RetrySleep

        dnsManager.Connect(dnsServer)
        If dnsManager.IsConnected Then
            For Each domainName As String In domainnames
                Try
                    dnsManager.CreateZone(domainName, domainDefaultIP)

                    Log("Created DNS Zone: " & domainName & " on DNS Server: " & dnsServer)

                Catch ex2 As Exception
                    Log("Failed to create DNS Zone: " & domainName & " on DNS Server: " & dnsServer)
                End Try

                'Add a mail host
                Dim hostname As String = "mail"
                Dim fqnext_Mail As String = hostname & "." & domainName

                Try
                    ' A failure here is swallowed with no log entry, and the MX step is still
                    ' attempted.
                    dnsManager.ConfigureARecord(domainName, hostname, domainDefaultIP)

                Catch ex3 As Exception
                End Try

                'create a mail exchanger
                Try
                    dnsManager.ConfigureMXRecord(domainName, fqnext_Mail, 10)
                    Log("Created Mail Exchanger: " & fqnext_Mail & " on DNS Server: " & dnsServer)

                Catch ex2 As Exception
                    Log("Unable to created Mail Exchanger: " & fqnext_Mail & " on DNS Server: " & dnsServer)
                End Try

            Next
        Else
            Log("Failed to create DNS Zone. Unable to contact DNS Server: " & dnsServer)
        End If
    End Sub

    ''' <summary>
    ''' Returns 1 unless a DNS lookup response decided the server, in which case it returns 2.
    ''' Values that are already set are left alone.
    ''' </summary>
    Public Overrides Function LoadConfiguration() As Long
        DebugLog("Loading DNS configuration")

        Dim Successful As Long = 1
        Dim DomainName As String = ""

        ' The local domain name is detected only in this branch, and the NS lookup below uses the
        ' same variable.
        If String.IsNullOrEmpty(_defaultDomainHostIP) Then
            DebugLog("Detecting local domain name")
            'Find the default IP address of the server
            DomainName = CylaTiaHelper.GetLocalDomainName()
            DebugLog("Local domain name: " & DomainName)

            Try
                ' On failure the IP stays blank. The error is only logged, so server discovery
                ' still runs.
                _defaultDomainHostIP = CylaTiaHelper.GetDefaultHostIP(DomainName, True)
            Catch ex As Exception
                DebugLog("Failed to get default host IP: " & ex.Message)
            End Try
            DebugLog("Default Host IP: " & _defaultDomainHostIP)
        End If

        'Find the server responsible for this domain
        If String.IsNullOrEmpty(_dnsServer) Then
            DebugLog("Resolving DNS for " & DomainName)
            Dim req As New DnDns.Query.DnsQueryRequest()
            ' Asks over UDP for the NS records of the local domain; each answer is a candidate
            ' server.
            Dim resp As DnDns.Query.DnsQueryResponse = req.Resolve(DomainName, DnDns.Enums.NsType.NS, DnDns.Enums.NsClass.INET, System.Net.Sockets.ProtocolType.Udp)

            'We got some form of response
            If Not resp Is Nothing Then
                'Perhaps we were not able to resolve the domain
                If resp.Answers.Length > 0 Then

                    ' The first answer that ends in a period and accepts a DNSManagement
                    ' connection becomes the server. For example, "ns1.example.com." is trimmed to
                    ' "ns1.example.com" and then tested.
                    For Each answer In resp.Answers
                        Dim hostName As String = answer.ToString
                        DebugLog("DNS resolution response: " & hostName)

                        If Right(hostName, 1) = "." Then
                            hostName = Left(hostName, hostName.Length - 1)

                            'Ignore other types of responses, such as "RootNameServer" when the
                            'domain could not be resolved.. The sure giveaway is the last character will always be a period

                            If ((IsActiveServer(hostName))) Then
                                'If this server is not able to accept external connections, don't set the value
                                _dnsServer = hostName
                                Successful = 2
                                Exit For
                            End If

                        End If
                    Next
                End If

                ' No answer passed, or there were none, so the provisioner is disabled and pointed
                ' at localhost. The result is still 2.
                If String.IsNullOrEmpty(_dnsServer) Then
                    DebugLog("Resolved DNS for " & DomainName & ", but could not configure; disabling")
                    Enabled = False
                    _dnsServer = "localhost"
                    Successful = 2
                End If
            Else
                ' With no response at all, the provisioner stays enabled and the result stays 1,
                ' unlike the branch above.
                DebugLog("Failed to resolve DNS for " & DomainName & "; defaulting to localhost")
                'When there was no response, default to the local host
                _dnsServer = "localhost"
            End If
        End If

        Return Successful
    End Function

    ''' <summary>
    ''' Tests reachability by opening a DNSManagement connection with the shared retry settings. No
    ''' return type is declared, so the Boolean comes back as Object.
    ''' </summary>
    Public Overloads Function IsActiveServer(ByVal dnsServer As String)


        Dim dnsManager As New DNSManagement

        dnsManager.MaxAttempts = _MaxAttempts
        dnsManager.RetrySleep = _RetrySleep

        dnsManager.Connect(dnsServer)
        Dim isConnected = dnsManager.IsConnected
        Return (isConnected)
    End Function
End Class
End Namespace
