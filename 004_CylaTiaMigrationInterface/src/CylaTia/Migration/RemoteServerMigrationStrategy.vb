Imports System.ComponentModel
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets

Namespace Global.CylaTia.Migration

    ''' <summary>
    ''' A strategy that reads mailboxes from a server over the network.
    ''' </summary>
    Public MustInherit Class RemoteServerMigrationStrategy
        Inherits MigrationStrategy

        <DisplayName("Remote Server Address"), Description("Host name or IP address of the server to migrate from.")>
        Public Property RemoteServerAddress As String = String.Empty

        <Description("TCP port of the server.")>
        Public Property Port As Integer

        <DisplayName("Use SSL"), Description("Connect with SSL/TLS.")>
        Public Property UseSSL As Boolean

        Public Overrides Function ValidateConfiguration(ByRef ValidationError As String) As Boolean
            If String.IsNullOrWhiteSpace(RemoteServerAddress) Then
                ValidationError = "You must give the address of the remote server."
                Return False
            End If
            If Port < 1 OrElse Port > 65535 Then
                ValidationError = "The port must be between 1 and 65535."
                Return False
            End If
            Return True
        End Function

        <Browsable(False)>
        Public Overrides ReadOnly Property CanTestConfiguration As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Connects (with SSL when set) and lets TestConnection check what the server says.
        ''' </summary>
        Public Overrides Function TestConfiguration(ByRef FailureMessage As String) As Boolean
            If Not ValidateConfiguration(FailureMessage) Then Return False
            Try
                Using Client As New TcpClient(RemoteServerAddress, Port)
                    Client.ReceiveTimeout = 10000
                    Dim Stream As Stream = Client.GetStream()
                    If UseSSL Then
                        Dim SslStream As New SslStream(Stream)
                        SslStream.AuthenticateAsClient(RemoteServerAddress)
                        Stream = SslStream
                    End If
                    Using Stream
                        Return TestConnection(Stream, FailureMessage)
                    End Using
                End Using
            Catch ex As Exception
                FailureMessage = ex.Message
                Return False
            End Try
        End Function

        Protected MustOverride Function TestConnection(ByVal Connection As Stream, ByRef FailureMessage As String) As Boolean

    End Class

End Namespace
