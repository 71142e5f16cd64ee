Imports System.Net.Security
Imports System.Net.Sockets
Imports System.IO
Imports System.Text

Namespace Configuration
Public Module IMAPValidation
    Public Class IMAPCommand
        Public sId As String
        Public Command As String

        Public Response As String
        Public ResponseStatus As String

        Public Sub New(ByVal Command As String, _
                    Optional ByVal Id As String = "1zq")

            Me.Command = Command
            Me.sId = Id
        End Sub

        Public Function Success() As Boolean
            If (Not ResponseStatus Is Nothing) Then Return ResponseStatus.Contains("OK")

            Return False
        End Function

        Public Function IsCompleted(ByVal sBuffer As String) As Integer
            IsCompleted = -1

            Try
                Dim iStartIndex As Integer = 0

                If (sBuffer.StartsWith(sId & " OK") _
                    OrElse sBuffer.StartsWith(sId & " BAD") _
                    OrElse sBuffer.StartsWith(sId & " NO")) Then

                    IsCompleted = sBuffer.IndexOf(vbCrLf)
                Else

                    Dim sFind As String = vbCrLf & sId & " "

                    '* Find the OK 
                    iStartIndex = sBuffer.IndexOf(sFind & "OK")

                    If (iStartIndex < 0) Then
                        iStartIndex = sBuffer.IndexOf(sFind & "NO")

                        If (iStartIndex < 0) Then
                            iStartIndex = sBuffer.IndexOf(sFind & "BAD")

                            If (iStartIndex < 0) Then
                                iStartIndex = sBuffer.IndexOf(sFind & "BYE")
                            End If
                        End If
                    End If

                    If (iStartIndex >= 0) Then
                        iStartIndex += sFind.Length 'Length of CRLF ID SPACE

                        '* Find the end of the command result string 
                        IsCompleted = sBuffer.IndexOf(vbCrLf, iStartIndex)
                    End If
                End If

                If ((iStartIndex >= 0) AndAlso (IsCompleted >= 0)) Then
                    ResponseStatus = sBuffer.Substring(iStartIndex, _
                        (IsCompleted - iStartIndex))

                    Response = sBuffer.Substring(0, IsCompleted)

                    IsCompleted += 2    'Pass the CRLF
                End If
            Catch ex As Exception
                Return -1

            End Try

        End Function

    End Class

    Public Class SecurableNetworkStream
        Public InsecureStream As NetworkStream = Nothing
        Public SecureStream As SslStream = Nothing
        Public bIsSSL As Boolean = False

        Public Reader As StreamReader = Nothing
        Public Writer As StreamWriter = Nothing

        Public Function IsActiveConnection()
            If (bIsSSL) Then
                Return (SecureStream.CanWrite And SecureStream.CanRead)
            Else
                Return (InsecureStream.CanWrite And InsecureStream.CanRead)
            End If
        End Function

        Public Function Send(ByVal sData As String) As Boolean
            Send = False

            Try
                Dim bBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(sData)

                If (bIsSSL) Then
                    SecureStream.Write(bBuffer, 0, bBuffer.Length)
                Else
                    InsecureStream.Write(bBuffer, 0, bBuffer.Length)
                End If

                Send = True
            Catch ex As Exception
                Send = False
            End Try

        End Function

        Public tcpClient As TcpClient

        Public Function Receive(ByRef sData As String) As Boolean
            Receive = False

            Dim bBuffer(tcpClient.ReceiveBufferSize) As Byte

            Dim iReadLength As Integer = 0

            Try
                If (bIsSSL) Then
                    iReadLength = SecureStream.Read(bBuffer, 0, tcpClient.ReceiveBufferSize)
                Else
                    iReadLength = InsecureStream.Read(bBuffer, 0, tcpClient.ReceiveBufferSize)
                End If

                Receive = True
            Catch ex As Exception
                Receive = False
            End Try

            If (iReadLength > 0) Then
                sData = System.Text.Encoding.ASCII.GetString(bBuffer, 0, iReadLength)
            Else
                sData = ""
            End If

        End Function


        Public Function ReceiveCommandParameter(ByRef EndOfParameterIndex As Integer, _
                ByRef ResponseStatus As String) As Boolean

            Dim bCommandResponseComplete As Boolean = False
            Dim bReceiveFailure As Boolean = False

            While ((Not bCommandResponseComplete) And (Not bReceiveFailure))
                Dim sBuffer As String = String.Empty

                If (Receive(sBuffer)) Then
                    RollingResponseBuffer &= sBuffer

                    EndOfParameterIndex = ParameterIsCompleted(RollingResponseBuffer, ResponseStatus)

                    bCommandResponseComplete = (EndOfParameterIndex >= 0)

                Else
                    bReceiveFailure = True

                End If
            End While
        End Function

        Public Function ReceiveCommandResponse(ByRef Command As IMAPCommand) As Boolean

            Dim bCommandResponseComplete As Boolean = False
            Dim bReceiveFailure As Boolean = False

            While ((Not bCommandResponseComplete) And (Not bReceiveFailure))
                Dim sBuffer As String = String.Empty

                If (Receive(sBuffer)) Then
                    RollingResponseBuffer &= sBuffer

                    '* Return the head of the buffer and chop it off 
                    Dim EndOfCommandIndex As Integer = _
                        Command.IsCompleted(RollingResponseBuffer)

                    '* Determine whether to continue to listen 
                    bCommandResponseComplete = (EndOfCommandIndex >= 0)

                    If (bCommandResponseComplete) Then
                        RollingResponseBuffer = RollingResponseBuffer.Substring(EndOfCommandIndex)
                    End If
                Else
                    bReceiveFailure = True

                End If
            End While

            Return bCommandResponseComplete
        End Function

        Public Function FindCommandResult(ByRef Command As IMAPCommand) As Boolean
            Return ReceiveCommandResponse(Command)
        End Function

        Public Function IssueParameter(ByRef Command As IMAPCommand, Optional ByVal bComplete As Boolean = False) As Boolean
            Dim bReturn As Boolean

            bReturn = Send(Command.Command & vbCrLf)

            If bComplete Then
                If bReturn Then
                    bReturn = FindCommandResult(Command)
                End If
            End If

            Return bReturn
        End Function

        Public Function IssueCommand(ByRef Command As IMAPCommand, Optional ByVal bComplete As Boolean = True) As Boolean
            Dim bReturn As Boolean
            bReturn = Send(Command.sId & " " & Command.Command & vbCrLf)

            If bComplete Then
                If bReturn Then
                    bReturn = FindCommandResult(Command)
                End If
            End If

            Return bReturn
        End Function

        Public Sub AssignClient(ByRef tcpClient As TcpClient, _
            Optional ByVal bSSL As Boolean = False)

            Me.tcpClient = tcpClient

            bIsSSL = bSSL

            If bIsSSL Then
                SecureStream = New SslStream(tcpClient.GetStream)

                Reader = New StreamReader(SecureStream)
                Writer = New StreamWriter(SecureStream)
            Else
                InsecureStream = tcpClient.GetStream

                Reader = New StreamReader(InsecureStream)
                Writer = New StreamWriter(InsecureStream)
            End If

        End Sub

        Public Sub New(ByRef tcpClient As TcpClient, Optional ByVal bSSL As Boolean = False)
            AssignClient(tcpClient, bSSL)
        End Sub

        Public RollingResponseBuffer As String
    End Class

    Public Class IMAPFlags
        Public StartTLS As Integer
        Public IMAPQUOTA As Integer
        Public IMAPACL As Integer
        Public LiteralPlus As Integer
        Public Auth_Plain As Integer
        Public Auth_Login As Integer
        Public LoginDisabled As Integer
        Public Idle As Integer
        Public IMAPNamespace As Integer
        Public UIDPlus As Integer
        Public ServerVersion As Double
    End Class

    Public Function ParameterIsCompleted(ByVal sBuffer As String, ByRef ParameterResponse As String) As Integer
        Dim iEnd As Integer
        Dim iStart As Integer = 0

        iStart = sBuffer.IndexOf("+")

        If (iStart >= 0) Then
            iStart += 1

            '* Find the end of the command result String 
            iEnd = sBuffer.IndexOf(vbCrLf, iStart)
        End If

        If (iEnd >= 0) Then
            ParameterResponse = sBuffer.Substring(iStart, _
                (iEnd - iStart))
        End If

        Return iEnd
    End Function

    Public Function IMAP_ParseCapabilityResponse(ByVal sResponse As String, ByRef Flags As IMAPFlags)
        Dim i As Integer
        IMAP_ParseCapabilityResponse = True

        Try
            If (Flags Is Nothing) Then Flags = New IMAPFlags

            Dim buff As String

            buff = sResponse.ToLowerInvariant

            If buff.Contains("starttls") Then
                Flags.StartTLS = 1
            End If

            If buff.Contains(" quota") Then
                Flags.IMAPQUOTA = 1
            End If

            If buff.Contains(" acl") Then
                Flags.IMAPACL = 1
            End If

            If buff.Contains(" literal+") Then
                Flags.LiteralPlus = 1
            End If

            If buff.Contains("auth=plain") Then
                Flags.Auth_Plain = 1
            End If

            If buff.Contains("auth=login") Then
                Flags.Auth_Login = 1
            End If

            If buff.Contains("logindisabled") Then
                Flags.LoginDisabled = 1
            End If

            If buff.Contains("idle") Then
                Flags.Idle = 1
            End If

            If buff.Contains("namespace") Then
                Flags.IMAPNamespace = 1
            End If

            If buff.Contains("uidplus") Then
                Flags.UIDPlus = 1
            End If


            i = sResponse.IndexOf("X-MAPI-VER")

            If (i > 0) Then
                i += 1

                Try
                    Double.TryParse(sResponse.Substring(i).Replace(vbCrLf, ""), Flags.ServerVersion)
                Catch ex As Exception

                End Try

            End If

        Catch ex As Exception
            Return True
        End Try
    End Function

    Private Function QuoteIMAPString(ByVal sValue As String) As String
        If (sValue Is Nothing) Then sValue = ""

        Return """" & sValue.Replace("\", "\\").Replace("""", "\""") & """"
    End Function

    Private Function ContainsLineBreak(ByVal sValue As String) As Boolean
        Return (sValue IsNot Nothing) AndAlso (sValue.Contains(vbCr) OrElse sValue.Contains(vbLf))
    End Function

    Function IsValidCredentials(ByVal Username As String, _
            ByVal Password As String, _
            ByVal sHost As String, _
            ByRef ErrorCode As Integer, _
            Optional ByVal Port As Integer = 143, _
            Optional ByVal bSSL As Boolean = False) As Boolean

        Dim tcpClient As New TcpClient

        Try
            tcpClient.Connect(sHost, Port)

            Dim stream As New SecurableNetworkStream(tcpClient, bSSL)

            If (bSSL) Then stream.SecureStream.AuthenticateAsClient(sHost)

            '* Absorb the greeting 
            Dim cmdGreeting As New IMAPCommand("")
            cmdGreeting.sId = "*"

            If (stream.ReceiveCommandResponse(cmdGreeting)) Then
                Dim Flags As IMAPFlags = New IMAPFlags()

                '* Check IMAP capabilities
                Dim capCommand As New IMAPCommand("CAPABILITY")

                If (stream.IssueCommand(capCommand)) Then
                    IMAP_ParseCapabilityResponse(capCommand.Response, Flags)

                    '* What authentication mechanisms are supported?
                    ' (Plain is better than login) 
                    If (Flags.Auth_Plain) Then
                        '* Inline password, not secure unless TLS/SSL
                        Dim loginCommand As New IMAPCommand("LOGIN " & QuoteIMAPString(Username) & " " & QuoteIMAPString(Password))

                        If (Not ContainsLineBreak(Username)) AndAlso (Not ContainsLineBreak(Password)) Then
                            If (stream.IssueCommand(loginCommand)) Then
                                If (loginCommand.Success) Then
                                    Return True
                                End If
                            End If
                        End If
                    Else
                        '* LOGIN - Needs to introduce itself, then the dance can continue...
                        Dim loginCommand As New IMAPCommand("AUTHENTICATE LOGIN")

                        If (stream.IssueCommand(loginCommand, False)) Then
                            Dim EndOfParameter As Integer = 0
                            Dim sParameter As String = ""

                            '* Grab the Username prompt
                            stream.ReceiveCommandParameter(EndOfParameter, sParameter)

                            '* Send the login name
                            Dim userNameCommand As New IMAPCommand( _
                                Convert.ToBase64String(Encoding.UTF8.GetBytes(Username)))

                            If (stream.IssueParameter(userNameCommand, False)) Then
                                '* Grab the Password prompt
                                Dim EndOfPassword As Integer = 0
                                Dim sPassword As String = ""

                                stream.ReceiveCommandParameter(EndOfPassword, sPassword)

                                '* Send the password
                                loginCommand.Command = _
                                    Convert.ToBase64String(Encoding.UTF8.GetBytes(Password))

                                If (stream.IssueParameter(loginCommand, True)) Then
                                    If (loginCommand.Success) Then
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If

                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
End Namespace
