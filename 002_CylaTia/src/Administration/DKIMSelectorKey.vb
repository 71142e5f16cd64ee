' Manages one RSA private key file for DKIM by running openssl.exe as a child process.
' GenerateNewPrivateKey writes the key with genrsa. GeneratePublicKey derives the PEM public key,
' drops the BEGIN/END armor lines and caches the joined base64 body in sPublicKey. Registry values
' fill in the key folder and openssl directory when the caller gives none, and PublicKey runs the
' extraction on first read.
Namespace Administration
<CLSCompliant(True)> _
Public Class DKIMSelectorKey
    Private sKeyPath As String
    Private sKeyName As String
    Private sOpenSSLPath As String
    Private sPublicKey As String

    Public Sub New(ByVal keyPath As String, ByVal keyName As String, Optional ByVal OpenSSLPath As String = "")
        sKeyPath = keyPath
        sKeyName = keyName
        sPublicKey = ""
        If OpenSSLPath.Length > 0 Then
            sOpenSSLPath = OpenSSLPath
        Else
            sOpenSSLPath = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\" & "CylaTia\", "Application Directory", "", "")
        End If
    End Sub

    Public Sub New(ByVal keyName As String)
        ' The folder ends in a separator, so the key name is appended directly, e.g. C:\Cfg gives
        ' C:\Cfg\DKIM\ plus sel.pem.
        sKeyPath = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\" & "CylaTia\", "Configuration Directory", "", "") & "\" & "DKIM\"
        sKeyName = keyName
        sPublicKey = ""
        sOpenSSLPath = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\" & "CylaTia\", "Application Directory", "", "")
    End Sub


    Public Function GeneratePublicKey() As Integer


        Dim pProcess As New System.Diagnostics.Process()
        Dim OutBuff As String
        OutBuff = ""

        ' The path is wrapped in double quotes in the argument string, so a quote inside it would
        ' end that argument early; such paths return 0 before any process starts.
        If (sKeyPath & sKeyName).Contains("""") Then
            Return 0
        End If

        Try
            pProcess.StartInfo.RedirectStandardOutput = True
            pProcess.StartInfo.UseShellExecute = False
            pProcess.StartInfo.CreateNoWindow = True
            pProcess.StartInfo.FileName = sOpenSSLPath & "\" & "openssl.exe"
            pProcess.StartInfo.Arguments = "rsa -in """ & sKeyPath & sKeyName & """ -pubout -outform PEM"
            pProcess.Start()
            ' Output is drained before WaitForExit so openssl cannot block on a full pipe while
            ' this thread waits for it.
            OutBuff = pProcess.StandardOutput.ReadToEnd
            pProcess.WaitForExit()

        Catch ex As Exception
            Return 0
        End Try

        If OutBuff.Length > 0 Then

            ' Splitting on CR and then stripping LF means CRLF output of armor line, two base64
            ' lines and armor line yields just the two base64 lines joined.
            Dim sLines As String() = OutBuff.Split(ControlChars.Cr)
            Dim PublicKeyLine As String = ""
            For Each sLine As String In sLines
                If Not sLine.Contains("-----BEGIN PUBLIC KEY-----") And Not sLine.Contains("-----END PUBLIC KEY-----") Then

                    PublicKeyLine = PublicKeyLine & sLine.Replace(ControlChars.Lf, "").Replace(ControlChars.Cr, "")

                End If
            Next

            OutBuff = PublicKeyLine

        Else
            Return 0
        End If

        ' Only a non-empty result is cached; each failure returns 0 and leaves sPublicKey empty,
        ' so the next PublicKey read tries again.
        sPublicKey = OutBuff

        Return 1
    End Function

    Public Function GenerateNewPrivateKey(ByVal keySize As String) As Integer

        Dim pProcess As New System.Diagnostics.Process()
        Dim KeySizeBits As Integer

        If (sKeyPath & sKeyName).Contains("""") Then
            Return 0
        End If
        ' An empty size is passed through so genrsa picks its default; otherwise NumberStyles.None
        ' accepts digits only, so "2048" passes while "-2048" or "2048 -x" return 0.
        If Not String.IsNullOrEmpty(keySize) AndAlso Not Integer.TryParse(keySize, System.Globalization.NumberStyles.None, System.Globalization.CultureInfo.InvariantCulture, KeySizeBits) Then
            Return 0
        End If

        Try
            pProcess.StartInfo.FileName = sOpenSSLPath & "\" & "openssl.exe"
            pProcess.StartInfo.Arguments = "genrsa -out """ & sKeyPath & sKeyName & """ " & keySize
            pProcess.StartInfo.UseShellExecute = False
            pProcess.StartInfo.CreateNoWindow = True
            pProcess.Start()
            pProcess.WaitForExit()
        Catch ex As Exception
            Return 0
        End Try


        Return 1

    End Function

    Public ReadOnly Property PublicKey() As String
        Get
            If sPublicKey.Length = 0 Then
                GeneratePublicKey()
            End If
            Return sPublicKey
        End Get
    End Property

    Public Function KeyExists() As Boolean
        Return Microsoft.VisualBasic.FileIO.FileSystem.FileExists(sKeyPath & sKeyName)
    End Function

    Public Function DeleteKey() As Int64
        Try
            FileIO.FileSystem.DeleteFile(sKeyPath & "\" & sKeyName)
        Catch ex As Exception
        End Try
    End Function
End Class
End Namespace
