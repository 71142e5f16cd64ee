' Stand-in for Mono's xsp4 web server: the Debian package mono-xsp4 4.2 stops at start on Mono
' 6.8 (TypeLoadException on Mono.Security.Protocol.Tls types, mono/mono#18500). This serves an
' ASP.NET application folder (its web.config and bin\) on one address and port: requests are
' taken by HttpListener and run by System.Web's HttpRuntime in the application's domain.
' Usage: mono EWSWebHost.exe <application folder> <address> <port>
Imports System.Net
Imports System.Web
Imports System.Web.Hosting

Module Program
    Function Main(ByVal args() As String) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: EWSWebHost <application folder> <address> <port>")
            Return 1
        End If

        Dim sRoot As String = IO.Path.GetFullPath(args(0))
        ' The host class is created in the application's domain, which loads it from bin.
        Dim sAssembly As String = GetType(ListenerHost).Assembly.Location
        IO.Directory.CreateDirectory(IO.Path.Combine(sRoot, "bin"))
        IO.File.Copy(sAssembly, IO.Path.Combine(sRoot, "bin", IO.Path.GetFileName(sAssembly)), True)

        Dim oHost As ListenerHost = CType(ApplicationHost.CreateApplicationHost(GetType(ListenerHost), "/", sRoot), ListenerHost)
        oHost.Run("http://" & args(1) & ":" & args(2) & "/")
        Return 0
    End Function
End Module

Public Class ListenerHost
    Inherits MarshalByRefObject

    Public Sub Run(ByVal sPrefix As String)
        Dim oListener As New HttpListener
        oListener.Prefixes.Add(sPrefix)
        oListener.Start()
        Console.WriteLine("Listening on " & sPrefix)
        Do
            Dim oContext As HttpListenerContext = oListener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub() HttpRuntime.ProcessRequest(New ListenerWorkerRequest(oContext)))
        Loop
    End Sub

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class

''' <summary>
''' One HttpListener request as ASP.NET sees it: path, verb, headers and body in, status,
''' headers and body out.
''' </summary>
Public Class ListenerWorkerRequest
    Inherits SimpleWorkerRequest

    Private ReadOnly Context As HttpListenerContext
    Private ReadOnly Body As Byte()

    Public Sub New(ByVal oContext As HttpListenerContext)
        MyBase.New(oContext.Request.Url.AbsolutePath.TrimStart("/"c), oContext.Request.Url.Query.TrimStart("?"c), IO.TextWriter.Null)
        Context = oContext
        Using ms As New IO.MemoryStream
            oContext.Request.InputStream.CopyTo(ms)
            Body = ms.ToArray()
        End Using
    End Sub

    ' SimpleWorkerRequest would take all after the first segment of the path as path info.
    Public Overrides Function GetUriPath() As String
        Return Context.Request.Url.AbsolutePath
    End Function
    Public Overrides Function GetFilePath() As String
        Return Context.Request.Url.AbsolutePath
    End Function
    Public Overrides Function GetPathInfo() As String
        Return ""
    End Function
    Public Overrides Function GetFilePathTranslated() As String
        Return MapPath(Context.Request.Url.AbsolutePath)
    End Function
    Public Overrides Function GetHttpVerbName() As String
        Return Context.Request.HttpMethod
    End Function
    Public Overrides Function GetHttpVersion() As String
        Return "HTTP/" & Context.Request.ProtocolVersion.ToString()
    End Function
    Public Overrides Function GetRawUrl() As String
        Return Context.Request.RawUrl
    End Function
    Public Overrides Function GetRemoteAddress() As String
        Return Context.Request.RemoteEndPoint.Address.ToString()
    End Function
    Public Overrides Function GetRemotePort() As Integer
        Return Context.Request.RemoteEndPoint.Port
    End Function
    Public Overrides Function GetLocalAddress() As String
        Return Context.Request.LocalEndPoint.Address.ToString()
    End Function
    Public Overrides Function GetLocalPort() As Integer
        Return Context.Request.LocalEndPoint.Port
    End Function
    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        Return Context.Request.Headers(GetKnownRequestHeaderName(index))
    End Function
    Public Overrides Function GetUnknownRequestHeader(ByVal name As String) As String
        Return Context.Request.Headers(name)
    End Function
    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Dim headers As New List(Of String())
        For Each sName As String In Context.Request.Headers.AllKeys
            If GetKnownRequestHeaderIndex(sName) < 0 Then headers.Add(New String() {sName, Context.Request.Headers(sName)})
        Next
        Return headers.ToArray()
    End Function
    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return Body
    End Function
    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
        Context.Response.StatusCode = statusCode
        Context.Response.StatusDescription = statusDescription
    End Sub
    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value)
    End Sub
    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        Select Case name.ToLowerInvariant()
            Case "content-length", "transfer-encoding", "keep-alive", "connection"
            Case Else : Context.Response.AddHeader(name, value)
        End Select
    End Sub
    Public Overrides Sub SendResponseFromMemory(ByVal data() As Byte, ByVal length As Integer)
        Context.Response.OutputStream.Write(data, 0, length)
    End Sub
    Public Overrides Sub SendResponseFromFile(ByVal filename As String, ByVal offset As Long, ByVal length As Long)
        Dim data As Byte() = IO.File.ReadAllBytes(filename)
        Context.Response.OutputStream.Write(data, CInt(offset), CInt(If(length < 0, data.Length - offset, length)))
    End Sub
    Public Overrides Sub FlushResponse(ByVal finalFlush As Boolean)
        Context.Response.OutputStream.Flush()
    End Sub
    Public Overrides Sub EndOfRequest()
        Context.Response.Close()
    End Sub
End Class
