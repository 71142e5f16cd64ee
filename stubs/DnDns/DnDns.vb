' Stand-in for the DnDns library, which no package registry serves: only the members that
' 001_CylaTiaInstallation and 006_CylaTia call. The lookups themselves are done by DnsClient.
Imports System.Net
Imports System.Net.Sockets

Namespace DnDns.Enums
  Public Enum NsType
    NS = 2
    MX = 15
    SRV = 33
  End Enum

  Public Enum NsClass
    INET = 1
  End Enum
End Namespace

Namespace DnDns.Records
  ''' <summary>
  ''' An answer of a type the callers do not read gives its text form. For the records below,
  ''' ToString gives the host name with its trailing dot ("ns1.example.com.").
  ''' </summary>
  Public Class DnsRecordBase
    Protected _Text As String
    Public Overrides Function ToString() As String
      Return _Text
    End Function
    Friend Sub New(Text As String)
      _Text = Text
    End Sub
  End Class

  Public Class MxRecord
    Inherits DnsRecordBase
    Public ReadOnly Property MailExchange As String
    Friend Sub New(Record As DnsClient.Protocol.MxRecord)
      MyBase.New(Record.Exchange.Value)
      MailExchange = Record.Exchange.Value
    End Sub
  End Class

  Public Class SrvRecord
    Inherits DnsRecordBase
    Public ReadOnly Property Port As Integer
    Public ReadOnly Property HostName As String
    Friend Sub New(Record As DnsClient.Protocol.SrvRecord)
      MyBase.New(Record.Target.Value)
      Port = Record.Port
      HostName = Record.Target.Value
    End Sub
  End Class

  Public Class NsRecord
    Inherits DnsRecordBase
    Friend Sub New(Record As DnsClient.Protocol.NsRecord)
      MyBase.New(Record.NSDName.Value)
    End Sub
  End Class
End Namespace

Namespace DnDns.Query
  Public Class DnsQueryResponse
    Public ReadOnly Property Answers As Records.DnsRecordBase()
    Friend Sub New(Answers As Records.DnsRecordBase())
      Me.Answers = Answers
    End Sub
  End Class

  Public Class DnsQueryRequest
    ''' <summary>Asks the name servers this machine is configured with.</summary>
    Public Function Resolve(Host As String, QueryType As Enums.NsType, QueryClass As Enums.NsClass, Protocol As ProtocolType) As DnsQueryResponse
      Return Ask(New DnsClient.LookupClient(), Host, QueryType, QueryClass, Protocol)
    End Function

    ''' <summary>Asks DnsServer (a name or an address); SecurityProvider is not used.</summary>
    Public Function Resolve(DnsServer As String, Host As String, QueryType As Enums.NsType, QueryClass As Enums.NsClass, Protocol As ProtocolType, Optional SecurityProvider As Object = Nothing) As DnsQueryResponse
      Dim Address As IPAddress = Nothing
      If Not IPAddress.TryParse(DnsServer, Address) Then Address = Dns.GetHostAddresses(DnsServer)(0)
      Return Ask(New DnsClient.LookupClient(Address), Host, QueryType, QueryClass, Protocol)
    End Function

    Private Shared Function Ask(Client As DnsClient.LookupClient, Host As String, QueryType As Enums.NsType, QueryClass As Enums.NsClass, Protocol As ProtocolType) As DnsQueryResponse
      Dim Options As New DnsClient.DnsQueryAndServerOptions With {.UseTcpOnly = (Protocol = ProtocolType.Tcp)}
      Dim Response As DnsClient.IDnsQueryResponse
      Try
        Response = Client.Query(New DnsClient.DnsQuestion(Host, CType(QueryType, DnsClient.QueryType), CType(QueryClass, DnsClient.QueryClass)), Options)
      Catch ex As DnsClient.DnsResponseException
        ' No name server answered.
        Return Nothing
      End Try
      Dim Answers As New List(Of Records.DnsRecordBase)
      For Each Answer In Response.Answers
        If TypeOf Answer Is DnsClient.Protocol.MxRecord Then
          Answers.Add(New Records.MxRecord(CType(Answer, DnsClient.Protocol.MxRecord)))
        ElseIf TypeOf Answer Is DnsClient.Protocol.SrvRecord Then
          Answers.Add(New Records.SrvRecord(CType(Answer, DnsClient.Protocol.SrvRecord)))
        ElseIf TypeOf Answer Is DnsClient.Protocol.NsRecord Then
          Answers.Add(New Records.NsRecord(CType(Answer, DnsClient.Protocol.NsRecord)))
        Else
          Answers.Add(New Records.DnsRecordBase(Answer.ToString()))
        End If
      Next
      Return New DnsQueryResponse(Answers.ToArray())
    End Function
  End Class
End Namespace
