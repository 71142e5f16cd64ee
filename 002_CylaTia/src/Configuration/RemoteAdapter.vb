' Talks to a remote administration service over HTTP with SOAP envelopes, standing in for a local
' table adapter. Host address, port and credentials are read from a per-host registry subkey,
' turned into a service URL, and copied into a SOAPMessage that builds and posts each request.
' Every reply is parsed by the shared ServerResponse instance sr, whose success flag and LastError
' feed the adapter's own LastError. SetActiveTable, run by the constructor, downloads the whole
' table into RemoteTable. GetFirst, FindFirst and FindNext then walk that local copy and set
' CurrentRow, while Edit, Add and Delete send changes straight to the server without refreshing
' RemoteTable.
Imports System.Xml
Imports System.Net
Imports System.IO

Namespace Configuration
''' <summary>
''' The Remote Adapter Class is responsible for retrieving and submitting data to remote servers
''' using the remote administration protocol
''' </summary>
Public Class RemoteAdapter
    Inherits AdapterBase

    ''' <summary>
    ''' Raw registry Credentials value: an authorisation scheme, one space, then Base64 of
    ''' username:password. GetHostCredentials fills Username and Password from it.
    ''' </summary>
    Public Credentials As String
    Public Username As String
    Public Password As String

    'Host Properties
    Public HostName As String
    Public HostAddress As String
    ''' <summary>
    ''' Kept as text; GetServiceURL compares it with 443 and 80 to choose the scheme and whether the
    ''' port appears in the URL.
    ''' </summary>
    Public HostPort As String

    ''' <summary>
    ''' This enumerator is a structure held in a field so that each FindNext advances this same
    ''' instance; copying it into a local would lose the position. Only FindFirst assigns it.
    ''' </summary>
    Private TableEnumerator As List(Of ColumnValues).Enumerator
    ''' <summary>
    ''' Row chosen by the last GetFirst, FindFirst or FindNext; GetColumnValues hands it back.
    ''' </summary>
    Public CurrentRow As ColumnValues = Nothing

    ''' <summary>
    ''' Local copy of the table downloaded by SetActiveTable; Nothing when no fetch has succeeded,
    ''' which IsOpen reports as not open.
    ''' </summary>
    Public RemoteTable As ValueTable = Nothing

    ''' <summary>
    ''' When set, sent as a ClientMethod attribute on requests built by PrepareRequest (FetchTable
    ''' and GetNamedProperty); Edit, Add, Delete and Connect leave it out.
    ''' </summary>
    Public ClientMethod As String = String.Empty

    ''' <summary>
    ''' Parses one SOAP reply and keeps its parts, success flag and error so callers can read them
    ''' after TryParse returns.
    ''' </summary>
    Public Class ServerResponse
        Public Const nsMessages As String = "m"
        Public Const nsSoap As String = "soap"
        Public Const nsInstance As String = "i"

        Public bSuccess As Boolean = True
        Public sMethod As String = String.Empty
        Public sTableName As String = String.Empty
        Public xDoc As XmlDocument = Nothing
        Public nm As XmlNamespaceManager = Nothing
        Public xEnvelope As XmlElement = Nothing
        Public xHeader As XmlElement = Nothing
        Public xBody As XmlElement = Nothing
        ''' <summary>
        ''' First m:Response element found in the document; callers run their own XPath queries from
        ''' here using nm.
        ''' </summary>
        Public xResponse As XmlNode = Nothing
        Public LastError As Exception = Nothing

        Public Const nsMessagesURI As String = "http://schemas.vendor.example/services/2020/messages"
        Public Const nsSoapURI As String = "http://schemas.xmlsoap.org/soap/envelope/"
        Public Const nsInstanceURI As String = "http://www.w3.org/2001/XMLSchema-instance"

        ''' <summary>
        ''' Returns True once a soap:Envelope root is found, whether or not the server reported
        ''' success; bSuccess carries the outcome. Malformed XML makes LoadXml throw out of this
        ''' method, so callers wrap it in Try. For example, Status="Failure" with a Description of
        ''' "Locked" gives True, bSuccess False and LastError.Message "Locked".
        ''' </summary>
        Public Function TryParse(ByRef sXML As String) As Boolean
            xDoc = New XmlDocument
            ' With no resolver, loading the reply does not fetch external DTDs or entities that it
            ' references.
            xDoc.XmlResolver = Nothing
            xDoc.LoadXml(sXML)

            nm = New XmlNamespaceManager(xDoc.NameTable)
            nm.AddNamespace(ServerResponse.nsSoap, ServerResponse.nsSoapURI)
            nm.AddNamespace(ServerResponse.nsMessages, ServerResponse.nsMessagesURI)
            ' Reset for every reply because the one instance is reused by all requests.
            bSuccess = True

            xEnvelope = xDoc.SelectSingleNode(nsSoap & ":Envelope", nm)
            If Not xEnvelope Is Nothing Then

                xHeader = xEnvelope.SelectSingleNode(nsSoap & ":Header", nm)
                xBody = xEnvelope.SelectSingleNode(nsSoap & ":Body", nm)
                ' An XPath beginning with // searches the whole document, not just the body, so
                ' the first Response element anywhere is taken.
                xResponse = xBody.SelectSingleNode("//" & nsMessages & ":Response", nm)

                If Not xResponse Is Nothing Then
                    Try
                        Dim xAttStatus As XmlNode = xResponse.Attributes.GetNamedItem("Status")
                        If Not xAttStatus Is Nothing Then
                            ' Only the exact text Failure counts as failure; any other Status
                            ' value leaves bSuccess True, and so does a missing Status attribute.
                            bSuccess = (xAttStatus.Value <> "Failure")
                            If Not bSuccess Then
                                Dim xDescription As XmlNode = xBody.SelectSingleNode("//" & nsMessages & ":Description", nm)
                                If Not xDescription Is Nothing Then
                                    LastError = New Exception(xDescription.InnerText)
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        LastError = ex
                        bSuccess = False
                    End Try
                End If
                ' A found envelope counts as parsed even when it holds no Response element.
                Return True
            Else
                Return False
            End If
        End Function
    End Class

    ''' <summary>
    ''' Single parser shared by every request of this adapter; each TryParse overwrites the previous
    ''' reply, so its fields must be read before the next call.
    ''' </summary>
    Public sr As New ServerResponse

    ''' <summary>
    ''' Builds the text around one SOAP request and posts it, then holds either the server's reply
    ''' text or the exception that stopped the exchange.
    ''' </summary>
    Public Class SOAPMessage
        Public Const nsSoap As String = "soap"
        Public Const nsQualifier As String = "xmlns"
        Public Const nsMessagesURI As String = "http://schemas.vendor.example/services/2020/messages"
        Private Const nsSoapURI As String = "http://schemas.xmlsoap.org/soap/envelope/"

        Public TableName As String
        Public Method As String

        Public ServiceURL As String = String.Empty
        Public Username As String = String.Empty
        Public Password As String = String.Empty

        Public responseFromServer As String = String.Empty
        Public LastError As Exception = Nothing

        Public Sub New(ByVal sTableName As String, ByVal sMethod As String)
            Me.TableName = sTableName
            Me.Method = sMethod
        End Sub

        ''' <summary>
        ''' Opens the envelope and body and declares the soap prefix; the method element and then
        ''' GetSoapFooter must follow in that order to give well-formed XML.
        ''' </summary>
        Public Function GetSoapHeader() As String
            Dim sResult As String
            sResult = "<" & nsSoap & ":Envelope " & nsQualifier & ":" & nsSoap & "=" & Chr(34) & nsSoapURI & Chr(34) _
                       & ">" & vbCrLf

            sResult = sResult & "<" & nsSoap & ":Body>" & vbCrLf

            Return sResult
        End Function

        ''' <summary>
        ''' Closes the body and envelope opened by GetSoapHeader.
        ''' </summary>
        Public Function GetSoapFooter() As String
            Dim sResult As String


            sResult = "</" & nsSoap & ":Body>" & vbCrLf
            sResult = sResult & "</" & nsSoap & ":Envelope>" & vbCrLf
            Return sResult

        End Function

        ''' <summary>
        ''' Posts sData as UTF-8 to ServiceURL with the stored username and password, and stores the
        ''' whole reply in responseFromServer. Any exception, including a WebException for an HTTP
        ''' error status or an unreachable host, is kept in LastError and turned into False.
        ''' </summary>
        Public Function IssueRequest(sData As String) As Boolean
            Dim bResult As Boolean = False
            Try
                Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(sData)

                Dim serviceUrl As String = ServiceURL
                Dim myHttpWebRequest As WebRequest = WebRequest.Create(serviceUrl)
                myHttpWebRequest.Method = "POST"
                ' The length is in bytes, not characters, so non-ASCII text in the body is counted
                ' correctly.
                myHttpWebRequest.ContentLength = byteArray.Length

                'Credentials to be used
                Dim basicNetworkCredentials As NetworkCredential = New NetworkCredential(Username, Password)
                myHttpWebRequest.Credentials = basicNetworkCredentials

                Using dataStream As Stream = myHttpWebRequest.GetRequestStream()
                    ' The envelope text from GetSoapHeader and GetSoapFooter alone is longer than
                    ' 9 bytes, so every body built by this adapter is written.
                    If myHttpWebRequest.ContentLength > 9 Then
                        dataStream.Write(byteArray, 0, byteArray.Length)
                        'Write out body data to server
                        dataStream.Flush()
                    End If
                    dataStream.Close()
                End Using
                Using response As WebResponse = myHttpWebRequest.GetResponse()
                    Using dataStream2 As Stream = response.GetResponseStream()
                        Dim readerResponse As StreamReader = New StreamReader(dataStream2)
                        responseFromServer = readerResponse.ReadToEnd()
                    End Using
                    response.Close()
                End Using

                Return True
            Catch ex As Exception
                LastError = ex
                Return False
            End Try

        End Function


    End Class

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads Address, Port and Credentials from the host's own registry subkey, falling back to the
    ''' host name as the address and 0 as the port. Returns False only when no Credentials value is
    ''' stored, and Username and Password then keep whatever they held before. For a decoded value
    ''' admin:secret, Username becomes admin and Password becomes secret.
    ''' </summary>
    Public Function GetHostCredentials(ByVal HostName As String) As Boolean
        Dim bSuccess As Boolean = True

        Dim sKey = "HKEY_CURRENT_USER\Software\CylaTia\CylaTia\Administration\Hosts"

        Me.HostAddress = My.Computer.Registry.GetValue(sKey & "\" & HostName, "Address", HostName)
        Me.HostPort = My.Computer.Registry.GetValue(sKey & "\" & HostName, "Port", 0)
        Me.Credentials = My.Computer.Registry.GetValue(sKey & "\" & HostName, "Credentials", "")

        If Not String.IsNullOrEmpty(Me.Credentials) Then

            ' Splitting on one space gives the scheme first and the Base64 text second.
            Dim sAuthorisationTokens() As String = Me.Credentials.Split(" ")
            Dim sSchema As String = sAuthorisationTokens(0)
            Dim sBase64UsernamePassword As String = sAuthorisationTokens(1)
            If Not String.IsNullOrEmpty(Me.Credentials) Then

                ' Convert back to a string.
                Dim sUsernamePassword = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(sBase64UsernamePassword))

                If Not String.IsNullOrEmpty(sUsernamePassword) Then
                    If sUsernamePassword.Contains(":") Then
                        Dim sSegments = sUsernamePassword.Split(":")
                        Me.Username = sSegments(0)
                        Me.Password = sSegments(1)
                    End If
                End If
            End If

        Else
            bSuccess = False
        End If

        Return bSuccess

    End Function

    Private Function GetServiceURL() As String
        Dim sPort As String = Me.HostPort
        Dim sProtocol As String = "http"

        If Me.HostPort = ("443") Then
            sProtocol = sProtocol & "s"
        End If

        ' The text port is compared numerically with 80, so a port of "80" drops the port from the
        ' URL. IIf evaluates both branches before it picks one.
        Dim sResult As String = sProtocol & "://" _
            & Me.HostAddress _
            & IIf(Me.HostPort = 80, "", ":" & sPort) _
            & "/remoteadmin"

        Return sResult
    End Function

    ''' <summary>
    ''' Sends a Connect request carrying the adapter's Scope, after loading credentials when a host
    ''' is given. Errors from the exchange or the reply end up in LastError.
    ''' </summary>
    Public Function Connect(ByVal sHost As String) As Boolean
        Dim bSuccess As Boolean = False

        If Not String.IsNullOrEmpty(sHost) Then
            GetHostCredentials(sHost)
        End If

        Dim sResult As String
        Dim TableName As String = System.Enum.GetName(GetType(Schemas.Tables), Me.Table)
        ' Uses the System table name and the Connect method; this body carries no TableName
        ' attribute.
        Dim sm As New SOAPMessage("System", "Connect")
        sm.ServiceURL = GetServiceURL()
        sm.Username = Me.Username
        sm.Password = Me.Password

        sResult = sm.GetSoapHeader()
        ' The method element declares the messages namespace as its default, so its children are
        ' read in that namespace.
        sResult = sResult & "<" & sm.Method _
                    & " xmlns" & "=" & Chr(34) & SOAPMessage.nsMessagesURI & Chr(34) & ">" _
                    & vbCrLf

        If Not Me.Scope Is Nothing Then
            sResult = sResult & Me.Scope.Serialise(SerialisationFormat.XML)
        End If

        sResult = sResult & "</" & sm.Method & ">" & vbCrLf
        sResult = sResult & sm.GetSoapFooter()


        Try
            If (sm.IssueRequest(sResult)) Then
                If sr.TryParse(sm.responseFromServer) Then
                    Try
                        Me.LastError = sr.LastError
                        Exit Try
                    Catch ex As Exception
                        Me.RemoteTable = Nothing
                        Me.LastError = ex
                    End Try
                Else
                    Me.LastError = sr.LastError
                End If
            Else
                Me.LastError = sm.LastError
                Me.RemoteTable = Nothing
            End If
        Catch ex As Exception
            Me.LastError = ex
            Me.RemoteTable = Nothing
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Builds and sends a request for the adapter's current table. sm is ByRef so the caller
    ''' receives the new SOAPMessage and can read responseFromServer or LastError from it. Each
    ''' Parameters entry becomes a param element; for example, PropertyName=Colour yields
    ''' &lt;params&gt;&lt;param id="PropertyName"&gt;Colour&lt;/param&gt;&lt;/params&gt; inside the
    ''' method element.
    ''' </summary>
    Private Function PrepareRequest(ByRef sm As SOAPMessage, ByVal RemoteMethod As String, Optional Parameters As Dictionary(Of String, String) = Nothing) As Boolean
        Dim sResult As String
        ' The name of the Table enum member is the table name that the server sees.
        Dim TableName As String = System.Enum.GetName(GetType(Schemas.Tables), Me.Table)
        sm = New SOAPMessage(TableName, RemoteMethod)
        sm.ServiceURL = GetServiceURL()
        sm.Username = Username
        sm.Password = Password

        sResult = sm.GetSoapHeader()
        sResult = sResult & "<" & sm.Method & " TableName=" & Chr(34) & TableName & Chr(34)
        If Not String.IsNullOrEmpty(Me.ClientMethod) Then
            sResult = sResult _
                & " ClientMethod=" & Chr(34) & Me.ClientMethod & Chr(34)
        End If

        sResult = sResult & " xmlns" & "=" & Chr(34) & SOAPMessage.nsMessagesURI & Chr(34) & ">" _
                    & vbCrLf

        ' When Scope is set, it is serialised as XML inside the method element, ahead of any
        ' params.
        If Not Me.Scope Is Nothing Then
            sResult = sResult & Me.Scope.Serialise(SerialisationFormat.XML)
        End If

        If Not Parameters Is Nothing Then
            sResult = sResult & "<params>"
            For Each kvp In Parameters
                sResult = sResult & "<param id=" & Chr(34) & kvp.Key & Chr(34) & ">"
                sResult = sResult & kvp.Value
                sResult = sResult & "</param>"
            Next
            sResult = sResult & "</params>"
        End If

        sResult = sResult & "</" & sm.Method & ">" & vbCrLf
        sResult = sResult & sm.GetSoapFooter()

        Try
            Return sm.IssueRequest(sResult)
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Downloads the table into RemoteTable. Credentials are reloaded only when sHost is given;
    ''' otherwise the current Username and Password are used. The returned value reflects only the
    ''' credential lookup: a failed fetch or parse still returns True and is reported through
    ''' LastError and a Nothing RemoteTable.
    ''' </summary>
    Public Overrides Function SetActiveTable(ByVal Table As CylaTia.Configuration.Schemas.Tables, ByVal Scope As CylaTia.Configuration.AdapterBase.ColumnMatchingRules, Optional ByVal sHost As String = Nothing) As Boolean
        Dim bSuccess As Boolean = True

        Try
            If Not String.IsNullOrEmpty(sHost) Then
                bSuccess = GetHostCredentials(sHost)
                If Not bSuccess Then
                    Me.LastError = New Exception("No cached credentials for host: " & sHost)
                End If
            End If

            If bSuccess Then
                Dim sm As SOAPMessage = Nothing
                If PrepareRequest(sm, "FetchTable", Nothing) Then
                    If sr.TryParse(sm.responseFromServer) Then
                        Try

                            Me.RemoteTable = New ValueTable
                            ' The reply's m:table element is passed to DeSerialize together with
                            ' sr.nm, so the m prefix can still be resolved.
                            Dim xTable As XmlNode = sr.xResponse.SelectSingleNode("//m:table", sr.nm)
                            Me.RemoteTable.DeSerialize(xTable, sr.nm)

                            ' The full reply is journalled at the lowest severity; the failures
                            ' below are journalled at Normal.
                            Me.AddJournalEntry("RemoteAdapter::Response: " & sm.responseFromServer, EventSeverity.Lowest)
                            Me.LastError = sr.LastError
                            Exit Try

                        Catch ex As Exception
                            Me.AddJournalEntry("RemoteAdapter::SetActiveTable (TryParse): " & ex.ToString, EventSeverity.Normal)
                            Me.RemoteTable = Nothing
                            Me.LastError = ex
                        End Try
                    Else
                        Me.LastError = sr.LastError
                    End If
                Else
                    ' IssueRequest normally records its exception; this check keeps journalling
                    ' from using a missing error when PrepareRequest failed without one.
                    If Not sm.LastError Is Nothing Then
                        Me.AddJournalEntry("RemoteAdapter::SetActiveTable (IssueRequest): " & sm.LastError.ToString, EventSeverity.Normal)
                    End If
                    Me.LastError = sm.LastError
                    Me.RemoteTable = Nothing
                End If
            End If

        Catch ex As Exception
            Me.AddJournalEntry("RemoteAdapter::SetActiveTable: " & ex.ToString, EventSeverity.Normal)
            Me.LastError = ex
            Me.RemoteTable = Nothing
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Asks the server for one named property with a GetNamedProperty request and returns the text
    ''' of the reply's m:value element. DefaultValue is returned when the request fails, when the
    ''' reply holds no value element, or when an exception occurs.
    ''' </summary>
    Public Overrides Function GetNamedPropertyAsString(ByVal PropertyName As String, Optional DefaultValue As String = "", Optional Parameters As Dictionary(Of String, String) = Nothing) As String
        Dim sResult As String = ""

        Try
            If Parameters Is Nothing Then
                Parameters = New Dictionary(Of String, String)
            End If
            ' When a dictionary is passed, the caller's dictionary gains this entry. If it already
            ' holds a PropertyName key, Add throws and the outer Catch returns DefaultValue.
            Parameters.Add("PropertyName", PropertyName)

            Dim sm As SOAPMessage = Nothing
            If PrepareRequest(sm, "GetNamedProperty", Parameters) Then
                If sr.TryParse(sm.responseFromServer) Then
                    Try

                        Me.RemoteTable = New ValueTable
                        Dim xValue As XmlNode = sr.xResponse.SelectSingleNode("//m:value", sr.nm)
                        If Not xValue Is Nothing Then
                            sResult = xValue.InnerText
                        Else
                            sResult = DefaultValue
                        End If


                        Me.AddJournalEntry("RemoteAdapter::Response: " & sm.responseFromServer, EventSeverity.Lowest)
                        Me.LastError = sr.LastError


                        Exit Try

                    Catch ex As Exception
                        Me.AddJournalEntry("RemoteAdapter::GetNamedProperty (TryParse): " & ex.ToString, EventSeverity.Normal)
                        Me.RemoteTable = Nothing
                        Me.LastError = ex
                        sResult = DefaultValue
                    End Try
                Else
                    Me.LastError = sr.LastError
                End If
            Else
                sResult = DefaultValue
            End If

        Catch ex As Exception
            sResult = DefaultValue
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Journal is set before SetActiveTable, so entries written while the table is fetched go to
    ''' the supplied writer.
    ''' </summary>
    Public Sub New(ByVal Table As Schemas.Tables, ByVal Scope As ColumnMatchingRules, Optional ByVal Access As AdapterAccess = AdapterAccess.ReadWrite, Optional ByVal AdapterType As AdapterType = AdapterType.Unspecified, Optional ByVal sHost As String = Nothing, Optional ByVal JournalWriter As ActivityWriter = Nothing)
        MyBase.New(Table, Scope, Access, AdapterType)
        If Not JournalWriter Is Nothing Then
            Me.Journal = JournalWriter
        End If
        ' The table is fetched at construction, so a new adapter already has RemoteTable filled
        ' when the host is reachable and credentials exist.
        SetActiveTable(Table, Scope, sHost)
    End Sub

    ''' <summary>
    ''' Checks each criterion against the column at its index, ignoring case, so a criterion value
    ''' ABC matches a stored abc. A criterion whose column the row lacks is skipped, and Nothing
    ''' criteria match every row.
    ''' </summary>
    Private Function RowMatches(ByVal TableRow As ColumnValues, Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
        Dim bResult As Boolean = True

        If Not Criteria Is Nothing Then
            For Each crit In Criteria
                Dim sColumnValue As ColumnValue = Me.GetColumnValueByIndex(crit.Index, TableRow)
                Dim sColumnCurrent As String = ""
                If Not sColumnValue Is Nothing Then
                    sColumnCurrent = sColumnValue.Value
                    If sColumnCurrent.ToLowerInvariant <> crit.Value.ToLowerInvariant Then
                        Return False
                    End If
                End If
            Next
        Else
            Return True
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Scans RemoteTable from its start and stops at the first matching row, setting CurrentRow.
    ''' TableEnumerator is not touched, so a FindNext afterwards continues from wherever FindFirst
    ''' and FindNext last left off.
    ''' </summary>
    Public Overrides Function GetFirst(Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
        Dim bResult As Boolean = False

        If Not Me.RemoteTable Is Nothing Then
            For Each row In Me.RemoteTable
                If RowMatches(row, Criteria) Then
                    Me.CurrentRow = row
                    Return True
                End If
            Next
        End If
        Return bResult

    End Function

    ''' <summary>
    ''' Sends an EditItem request carrying Criteria and, inside a Values element, the new values.
    ''' The result is the server's Status as read by TryParse; a failed HTTP exchange returns False
    ''' with LastError taken from the message. RemoteTable is not refreshed, so SetActiveTable must
    ''' run again to show the change locally.
    ''' </summary>
    Public Overrides Function Edit(Optional ByVal Criteria As ColumnMatchingRules = Nothing, Optional ByVal Values As ColumnValues = Nothing, Optional ByVal bCommit As Boolean = True) As Boolean
        Try

            Dim sResult As String
            Dim TableName As String = System.Enum.GetName(GetType(Schemas.Tables), Me.Table)
            Dim sm As New SOAPMessage(TableName, "EditItem")
            sm.ServiceURL = GetServiceURL()
            sm.Username = Me.Username
            sm.Password = Me.Password

            sResult = sm.GetSoapHeader()
            sResult = sResult & "<" & sm.Method & " TableName=" & Chr(34) & TableName & "" & Chr(34) _
                        & " xmlns" & "=" & Chr(34) & SOAPMessage.nsMessagesURI & Chr(34) & ">" _
                        & vbCrLf

            If Not Criteria Is Nothing Then
                sResult = sResult & Criteria.Serialise(SerialisationFormat.XML)
            End If

            If Not Values Is Nothing Then
                sResult = sResult & "<Values>"
                sResult = sResult & Values.Serialise(SerialisationFormat.XML)
                sResult = sResult & "</Values>"
            End If

            sResult = sResult & "</" & sm.Method & ">" & vbCrLf


            sResult = sResult & sm.GetSoapFooter()

            If (sm.IssueRequest(sResult)) Then
                sr.TryParse(sm.responseFromServer)
                Me.LastError = sr.LastError
            Else
                Me.LastError = sm.LastError
                Return False
            End If

            ' TryParse resets bSuccess at its start, so the value reflects this reply and not an
            ' earlier one.
            Return sr.bSuccess

        Catch ex As Exception
            Me.RemoteTable = Nothing
            Me.LastError = ex
            Me.AddJournalEntry("RemoteAdapter::Edit: " & ex.ToString, EventSeverity.Normal)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Restarts the walk over RemoteTable and returns the first row that matches Criteria, or
    ''' simply the first row when Criteria is Nothing.
    ''' </summary>
    Public Overrides Function FindFirst(Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
        Try
            If Not (Me.RemoteTable Is Nothing) Then
                Me.TableEnumerator = Me.RemoteTable.GetEnumerator

                Return FindNext(Criteria)

            Else
                Return False
            End If
        Catch ex As Exception
            Me.AddJournalEntry("RemoteAdapter::FindFirst: " & ex.ToString, EventSeverity.Normal)
            Me.LastError = ex
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Advances TableEnumerator and must follow FindFirst, which creates it. With no criteria it
    ''' moves one row and copies Current into CurrentRow; with criteria it skips ahead to the next
    ''' matching row. When the rows run out it returns False, and with criteria CurrentRow keeps the
    ''' last match.
    ''' </summary>
    Public Overrides Function FindNext(Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
        Dim bResult As Boolean = False

        Try
            If Criteria Is Nothing Then
                bResult = Me.TableEnumerator.MoveNext()
                Me.CurrentRow = Me.TableEnumerator.Current
            Else
                Do While Me.TableEnumerator.MoveNext()
                    Dim CurrentRow As ColumnValues = Me.TableEnumerator.Current
                    If RowMatches(CurrentRow, Criteria) Then
                        Me.CurrentRow = Me.TableEnumerator.Current
                        Return True
                    End If
                Loop
            End If

        Catch ex As Exception
            Me.AddJournalEntry("RemoteAdapter::FindNext: " & ex.ToString, EventSeverity.Normal)
            Me.LastError = ex
            bResult = False
        End Try
        Return bResult

    End Function

    ''' <summary>
    ''' Sends a DeleteItem request carrying Criteria only, so the server decides which rows go. The
    ''' result is the reply's Status, and RemoteTable keeps its old rows until SetActiveTable runs
    ''' again.
    ''' </summary>
    Public Overrides Function Delete(Optional ByVal Criteria As ColumnMatchingRules = Nothing, Optional ByVal bDeleteFirstOnly As Boolean = False, Optional ByVal bCommit As Boolean = True) As Boolean

        Try

            Dim sResult As String
            Dim TableName As String = System.Enum.GetName(GetType(Schemas.Tables), Me.Table)
            Dim sm As New SOAPMessage(TableName, "DeleteItem")
            sm.ServiceURL = GetServiceURL()
            sm.Username = Me.Username
            sm.Password = Me.Password

            sResult = sm.GetSoapHeader()
            sResult = sResult & "<" & sm.Method & " TableName=" & Chr(34) & TableName & "" & Chr(34) _
                        & " xmlns" & "=" & Chr(34) & SOAPMessage.nsMessagesURI & Chr(34) & ">" _
                        & vbCrLf

            If Not Criteria Is Nothing Then
                sResult = sResult & Criteria.Serialise(SerialisationFormat.XML)
            End If

            sResult = sResult & "</" & sm.Method & ">" & vbCrLf


            sResult = sResult & sm.GetSoapFooter()

            If (sm.IssueRequest(sResult)) Then
                sr.TryParse(sm.responseFromServer)
                Me.LastError = sr.LastError
            Else
                Me.LastError = sm.LastError
                Return False
            End If

            Return sr.bSuccess

        Catch ex As Exception
            Me.AddJournalEntry("RemoteAdapter::Delete: " & ex.ToString, EventSeverity.Normal)
            Me.RemoteTable = Nothing
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Sends an AddItem request with the adapter's Scope and, inside a Values element, the new
    ''' row's values, then returns the Status read from the reply.
    ''' </summary>
    Public Overrides Function Add(ByVal Values As ColumnValues, Optional ByVal bCommit As Boolean = True) As Boolean

        Try

            Dim sResult As String
            Dim TableName As String = System.Enum.GetName(GetType(Schemas.Tables), Me.Table)
            Dim sm As New SOAPMessage(TableName, "AddItem")
            sm.ServiceURL = GetServiceURL()
            sm.Username = Me.Username
            sm.Password = Me.Password

            sResult = sm.GetSoapHeader()
            sResult = sResult & "<" & sm.Method & " TableName=" & Chr(34) & TableName & "" & Chr(34) _
                        & " xmlns" & "=" & Chr(34) & SOAPMessage.nsMessagesURI & Chr(34) & ">" _
                        & vbCrLf

            If Not Me.Scope Is Nothing Then
                sResult = sResult & Me.Scope.Serialise(SerialisationFormat.XML)
            End If

            If Not Values Is Nothing Then
                sResult = sResult & "<Values>"
                sResult = sResult & Values.Serialise(SerialisationFormat.XML)
                sResult = sResult & "</Values>"
            End If

            sResult = sResult & "</" & sm.Method & ">" & vbCrLf


            sResult = sResult & sm.GetSoapFooter()

            If (sm.IssueRequest(sResult)) Then
                sr.TryParse(sm.responseFromServer)
                Me.LastError = sr.LastError
            Else
                Me.LastError = sm.LastError
                Return False
            End If
            Me.LastError = sr.LastError

            Return sr.bSuccess

        Catch ex As Exception
            Me.RemoteTable = Nothing
            Me.LastError = ex
            Me.AddJournalEntry("RemoteAdapter::Add: " & ex.ToString, EventSeverity.Normal)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Returns False without contacting the server; the table is loaded by SetActiveTable instead.
    ''' </summary>
    Public Overrides Function Initialise() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns the row set by the last GetFirst, FindFirst or FindNext, or Nothing before any of
    ''' them has run.
    ''' </summary>
    Public Overrides Function GetColumnValues(Optional ScopeCriteria As ColumnMatchingRules = Nothing) As ColumnValues
        Dim myColumnValues As ColumnValues = Me.CurrentRow
        Return myColumnValues
    End Function

    ''' <summary>
    ''' No connection is opened here because each request opens its own HTTP exchange, so Open
    ''' always returns True.
    ''' </summary>
    Public Overrides Function Open(bCacheTable As Boolean) As Boolean
        Dim bResult As Boolean = True
        Return bResult
    End Function

    Public Overrides Function Close() As Boolean
        Dim bResult As Boolean = True
        Return bResult
    End Function

    ''' <summary>
    ''' Open means that a table has been downloaded into RemoteTable.
    ''' </summary>
    Public Overrides Function IsOpen() As Boolean
        Dim bResult As Boolean = (Not Me.RemoteTable Is Nothing)
        Return bResult
    End Function

    ''' <summary>
    ''' Purge - Deletes caching or temporary databases / files , essential pre-processing to real Destructive Purge
    ''' </summary>
    Public Overrides Function Purge() As Boolean
        ' The table is held only in memory, in RemoteTable, so purging reports success without
        ' doing any work.
        Dim bResult As Boolean = True

        Return bResult
    End Function

    ''' <summary>
    ''' Commit - Commits modified changes - where a cache has been used, for flushing to disk
    ''' </summary>
    Public Overrides Function Commit() As Boolean
        Dim bResult As Boolean
        Return bResult
    End Function

    ''' <summary>
    ''' There is nothing to close, since no connection outlives a single IssueRequest call.
    ''' </summary>
    Public Overrides Sub QueryConnectionClose()

    End Sub

End Class
End Namespace
