Imports System.IO

Namespace Platform
    ''' <summary>
    ''' Manages the zones and records of a BIND 9 DNS server: zones through its control channel
    ''' (rndc addzone/delzone, so the server needs "allow-new-zones yes;"), records through dynamic
    ''' update (nsupdate -l, allowed by the "update-policy local;" of the zones created here, so
    ''' records are written on this machine's server). Settings under
    ''' HKLM\SOFTWARE\CylaTia\CylaTia\DNS: "Server" (host used when Connect gets none; default
    ''' localhost) and "Zone Directory" (where the server keeps zone files; default its
    ''' /var/cache/bind).
    ''' </summary>
    Public Class DNSManagement

        Private Const SettingsKey As String = "SOFTWARE\CylaTia\CylaTia\DNS"
        Private Const RecordTTL As Integer = 3600

        Private _Server As String = ""
        Private _IsConnected As Boolean = False

        ''' <summary>How many times Connect tries the server.</summary>
        Public Property MaxAttempts() As Long = 1

        ''' <summary>Milliseconds Connect waits between tries.</summary>
        Public Property RetrySleep() As Long = 1000

        Public ReadOnly Property IsConnected() As Boolean
            Get
                Return _IsConnected
            End Get
        End Property

        ''' <summary>"_autodiscover._tcp." plus the domain: the SRV name Outlook looks up.</summary>
        Public Shared Function GetAutoDiscoverLookupForDomain(ByVal DomainName As String) As String
            Return "_autodiscover._tcp." & DomainName
        End Function

        ''' <summary>
        ''' Asks the server for its status, up to MaxAttempts times; an empty ServerName takes the
        ''' "Server" setting.
        ''' </summary>
        Public Sub Connect(ByVal ServerName As String)
            _Server = ServerName
            If String.IsNullOrEmpty(_Server) Then _Server = Administration.RegistryAccess.GetRegistryString(SettingsKey, "Server", "localhost", "")
            _IsConnected = False
            For Attempt As Long = 1 To Math.Max(1, MaxAttempts)
                If Attempt > 1 Then Threading.Thread.Sleep(CInt(RetrySleep))
                Try
                    _IsConnected = (Run("rndc", "-s " & _Server & " status", Nothing) = 0)
                Catch ex As Exception
                    ' rndc missing: no server can be managed.
                    _IsConnected = False
                    Exit For
                End Try
                If _IsConnected Then Exit For
            Next
        End Sub

        ''' <summary>True when the server holds the zone.</summary>
        Public Function IsLocalZone(ByVal ZoneName As String) As Boolean
            If Not _IsConnected OrElse String.IsNullOrEmpty(ZoneName) Then Return False
            Return Run("rndc", "-s " & _Server & " zonestatus " & ZoneName, Nothing) = 0
        End Function

        ''' <summary>
        ''' Adds a primary zone whose apex and NS host point at IPAddress.
        ''' </summary>
        Public Sub CreateZone(ByVal ZoneName As String, ByVal IPAddress As String)
            Dim sDirectory As String = Administration.RegistryAccess.GetRegistryString(SettingsKey, "Zone Directory", "/var/cache/bind", "")
            Dim sFile As String = Path.Combine(sDirectory, ZoneName & ".db")
            File.WriteAllText(sFile, String.Format("$TTL {0}" & vbLf & _
                "@ IN SOA ns.{1}. hostmaster.{1}. ( 1 3600 600 86400 3600 )" & vbLf & _
                "@ IN NS ns.{1}." & vbLf & _
                "@ IN A {2}" & vbLf & _
                "ns IN A {2}" & vbLf, RecordTTL, ZoneName, IPAddress))
            Execute("rndc", "-s " & _Server & " addzone " & ZoneName & " ""{ type primary; file \""" & sFile & "\""; update-policy local; };""", Nothing)
        End Sub

        Public Sub DeleteZone(ByVal ZoneName As String)
            Execute("rndc", "-s " & _Server & " delzone -clean " & ZoneName, Nothing)
        End Sub

        ''' <summary>Sets the A record of Owner (a name relative to the zone, or a full name).</summary>
        Public Sub ConfigureARecord(ByVal ZoneName As String, ByVal Owner As String, ByVal IPAddress As String)
            Update(ZoneName, "update delete " & FullName(ZoneName, Owner) & " A" & vbLf & _
                   "update add " & FullName(ZoneName, Owner) & " " & RecordTTL & " A " & IPAddress)
        End Sub

        Public Sub ConfigureMXRecord(ByVal ZoneName As String, ByVal MailExchanger As String, ByVal Preference As Integer)
            Update(ZoneName, "update add " & ZoneName & ". " & RecordTTL & " MX " & Preference & " " & MailExchanger.TrimEnd("."c) & ".")
        End Sub

        ''' <summary>Adds an SRV record (priority 0, weight 0) sending Owner to Target:Port.</summary>
        Public Sub ConfigureSRVRecord(ByVal ZoneName As String, ByVal Owner As String, ByVal Target As String, ByVal Port As Integer)
            Update(ZoneName, "update add " & FullName(ZoneName, Owner) & " " & RecordTTL & " SRV 0 0 " & Port & " " & Target.TrimEnd("."c) & ".")
        End Sub

        ''' <summary>
        ''' Adds a CNAME record; the server refuses it when the owner already has other records.
        ''' </summary>
        Public Sub ConfigureCNAMERecord(ByVal ZoneName As String, ByVal Owner As String, ByVal Target As String)
            Update(ZoneName, "prereq nxrrset " & FullName(ZoneName, Owner) & " A" & vbLf & _
                   "update add " & FullName(ZoneName, Owner) & " " & RecordTTL & " CNAME " & Target.TrimEnd("."c) & ".")
        End Sub

        ''' <summary>"mail" in example.com gives "mail.example.com."; a name already in the zone stays.</summary>
        Private Shared Function FullName(ByVal ZoneName As String, ByVal Owner As String) As String
            Dim sOwner As String = Owner.TrimEnd("."c)
            If sOwner.Equals(ZoneName, StringComparison.OrdinalIgnoreCase) OrElse sOwner.EndsWith("." & ZoneName, StringComparison.OrdinalIgnoreCase) Then Return sOwner & "."
            Return sOwner & "." & ZoneName & "."
        End Function

        Private Sub Update(ByVal ZoneName As String, ByVal Commands As String)
            If Not _IsConnected Then Throw New InvalidOperationException("Not connected to a DNS server.")
            Execute("nsupdate", "-l", "zone " & ZoneName & vbLf & Commands & vbLf & "send" & vbLf)
        End Sub

        Private Shared Sub Execute(ByVal FileName As String, ByVal Arguments As String, ByVal Input As String)
            Dim sError As String = ""
            If Run(FileName, Arguments, Input, sError) <> 0 Then Throw New Exception(FileName & " " & Arguments & ": " & sError.Trim())
        End Sub

        ''' <summary>Runs a tool of the DNS server and returns its exit code.</summary>
        Private Shared Function Run(ByVal FileName As String, ByVal Arguments As String, ByVal Input As String, Optional ByRef ErrorText As String = "") As Integer
            Dim Info As New ProcessStartInfo(FileName, Arguments)
            Info.UseShellExecute = False
            Info.RedirectStandardInput = True
            Info.RedirectStandardOutput = True
            Info.RedirectStandardError = True
            Using Proc As Process = Process.Start(Info)
                If Input IsNot Nothing Then Proc.StandardInput.Write(Input)
                Proc.StandardInput.Close()
                Dim Output As String = Proc.StandardOutput.ReadToEnd()
                ErrorText = Proc.StandardError.ReadToEnd() & Output
                Proc.WaitForExit()
                Return Proc.ExitCode
            End Using
        End Function

    End Class
End Namespace
