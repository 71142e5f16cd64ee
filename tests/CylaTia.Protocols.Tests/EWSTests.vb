Imports System.Web
Imports System.Xml
Imports Xunit
Imports CylaTia.Administration
Imports CylaTia.Protocols

''' <summary>
''' The EWS service over a temporary configuration directory and mail root: a GetFolder request
''' for the inbox answered by the processor as the program runs it once the licence check has
''' passed, a FindFolder under the mailbox root listing the inbox, a folder named with capitals deleted through its id, and the endpoint's handler answering wrong credentials with 401 and right ones with
''' what the licence check says when there is no licence.
''' </summary>
Public Class EWSTests
    Implements IDisposable

    Private Const RootKey As String = "SOFTWARE\CylaTia\CylaTia"
    Private ReadOnly sDirectory As String = IO.Path.Combine(IO.Path.GetTempPath(), "cylatia-ews-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly sOldConfiguration As String = RegistryAccess.GetRegistryString(RootKey, "Configuration Directory", "", "")
    Private ReadOnly sOldMailRoot As String = RegistryAccess.GetRegistryString(RootKey, "Mail Root", "", "")

    Private Const GetFolderSoap As String =
        "<?xml version=""1.0"" encoding=""utf-8""?>" &
        "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:t=""http://schemas.microsoft.com/exchange/services/2006/types"" xmlns:m=""http://schemas.microsoft.com/exchange/services/2006/messages"">" &
        "<soap:Body><m:GetFolder><m:FolderShape><t:BaseShape>Default</t:BaseShape></m:FolderShape>" &
        "<m:FolderIds><t:DistinguishedFolderId Id=""inbox""/></m:FolderIds></m:GetFolder></soap:Body></soap:Envelope>"

    Private Const FindFolderSoap As String =
        "<?xml version=""1.0"" encoding=""utf-8""?>" &
        "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:t=""http://schemas.microsoft.com/exchange/services/2006/types"" xmlns:m=""http://schemas.microsoft.com/exchange/services/2006/messages"">" &
        "<soap:Body><m:FindFolder Traversal=""Shallow""><m:FolderShape><t:BaseShape>Default</t:BaseShape></m:FolderShape>" &
        "<m:ParentFolderIds><t:DistinguishedFolderId Id=""msgfolderroot""/></m:ParentFolderIds></m:FindFolder></soap:Body></soap:Envelope>"

    Public Sub New()
        IO.Directory.CreateDirectory(IO.Path.Combine(sDirectory, "mail", "example", "MAILROOT", "jo", "Inbox"))
        RegistryAccess.SetRegistryString(RootKey, "Configuration Directory", sDirectory)
        RegistryAccess.SetRegistryString(RootKey, "Mail Root", IO.Path.Combine(sDirectory, "mail"))

        Using oPostoffice As New Postoffice With {.Name = "example", .Account = "example", .Status = 1}
            oPostoffice.AddPostoffice()
        End Using
        Using oMailbox As New Mailbox With {.Postoffice = "example", .MailboxName = "jo", .Status = 1, .Limit = 1024, .RedirectAddress = "", .RedirectStatus = 0}
            oMailbox.AddMailbox()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The service's clean-up thread, started by EWSConfig.LoadSettings, is stopped.
        EWSConfig.Shutdown()
        If EWSConfig.CleanupThread IsNot Nothing AndAlso EWSConfig.CleanupThread.IsAlive Then EWSConfig.CleanupThread.Abort()
        Restore("Configuration Directory", sOldConfiguration)
        Restore("Mail Root", sOldMailRoot)
        IO.Directory.Delete(sDirectory, True)
    End Sub

    Private Shared Sub Restore(ByVal sValueName As String, ByVal sOldValue As String)
        If String.IsNullOrEmpty(sOldValue) Then
            RegistryAccess.DeleteRegistryValue(RootKey, sValueName)
        Else
            RegistryAccess.SetRegistryString(RootKey, sValueName, sOldValue)
        End If
    End Sub

    <Fact>
    Public Sub GetFolderAnswersTheInbox()
        ' As ProcessEWSHTTPRequest sets up a request after the licence check: user, parse, dispatch.
        Dim oRequest As New EWSSOAPRequest()
        oRequest.User.Impersonator = "jo@example"
        oRequest.User.UserName = "jo@example"
        oRequest.User.Account = "example"
        Assert.True(oRequest.TryParse(GetFolderSoap))
        Assert.Equal("GetFolder", oRequest.sMethod)

        Dim oProcessor As New GetFolderRequestProcessor(oRequest)
        oProcessor.ParseRequest()
        oProcessor.Execute()

        Dim xDoc As New XmlDocument()
        xDoc.LoadXml(oProcessor.SerialiseResponse())
        Dim nm As New XmlNamespaceManager(xDoc.NameTable)
        nm.AddNamespace("m", EWSSchema.Messages)
        nm.AddNamespace("t", EWSSchema.Types)

        Dim xMessage As XmlElement = xDoc.SelectSingleNode("//m:GetFolderResponseMessage", nm)
        Assert.Equal("Success", xMessage.GetAttribute("ResponseClass"))
        Assert.Equal("Inbox", xMessage.SelectSingleNode("m:Folders/t:Folder/t:DisplayName", nm).InnerText)
        Assert.False(String.IsNullOrEmpty(DirectCast(xMessage.SelectSingleNode("m:Folders/t:Folder/t:FolderId", nm), XmlElement).GetAttribute("Id")))
    End Sub

    <Fact>
    Public Sub FindFolderListsTheInboxUnderTheMailboxRoot()
        ' Folder ids name a folder by its map id (the root's is "0"), which parsing maps back to a path.
        Dim oRequest As New EWSSOAPRequest()
        oRequest.User.Impersonator = "jo@example"
        oRequest.User.UserName = "jo@example"
        oRequest.User.Account = "example"
        Assert.True(oRequest.TryParse(FindFolderSoap))

        Dim oProcessor As New FindFolderRequestProcessor(oRequest)
        oProcessor.ParseRequest()
        oProcessor.Execute()

        Dim xDoc As New XmlDocument()
        xDoc.LoadXml(oProcessor.SerialiseResponse())
        Dim nm As New XmlNamespaceManager(xDoc.NameTable)
        nm.AddNamespace("t", EWSSchema.Types)
        Assert.Equal("Inbox", xDoc.SelectSingleNode("//t:Folders/t:Folder/t:DisplayName", nm)?.InnerText)
    End Sub

    <Fact>
    Public Sub DeleteFolderRemovesAFolderNamedWithCapitals()
        ' The folder map keeps "/inbox/projects" in lower case; the directory on disk is "Inbox/Projects".
        Dim oRequest As New EWSSOAPRequest()
        oRequest.User.Impersonator = "jo@example"
        oRequest.User.UserName = "jo@example"
        oRequest.User.Account = "example"
        ' The mailbox's folder map is kept for the process: it is read again from this test's directory.
        Dim oMailbox As EWSMailbox = EWSOrganizationCollection.GetMailbox(EWSData.Organizations, "example", "jo", True)
        oMailbox.LoadFolderMap(True)
        Assert.True(oRequest.TryParse(Soap("<m:CreateFolder><m:ParentFolderId><t:DistinguishedFolderId Id=""inbox""/></m:ParentFolderId><m:Folders><t:Folder><t:DisplayName>Projects</t:DisplayName></t:Folder></m:Folders></m:CreateFolder>")))
        Dim oCreate As New CreateFolderRequestProcessor(oRequest)
        oCreate.ParseRequest()
        oCreate.Execute()
        Dim xDoc As New XmlDocument()
        xDoc.LoadXml(oCreate.SerialiseResponse())
        Dim nm As New XmlNamespaceManager(xDoc.NameTable)
        nm.AddNamespace("t", EWSSchema.Types)
        Dim sId As String = DirectCast(xDoc.SelectSingleNode("//t:Folder/t:FolderId", nm), XmlElement).GetAttribute("Id")
        Dim sFolder As String = IO.Path.Combine(sDirectory, "mail", "example", "MAILROOT", "jo", "Inbox", "Projects")
        Assert.True(IO.Directory.Exists(sFolder))

        ' Reloaded as a restart or SyncFolderHierarchy does, which drops entries whose folder is not found.
        oMailbox.LoadFolderMap(True)
        Assert.True(oRequest.TryParse(Soap("<m:DeleteFolder DeleteType=""HardDelete""><m:FolderIds><t:FolderId Id=""" & sId & """/></m:FolderIds></m:DeleteFolder>")))
        Dim oDelete As New DeleteFolderRequestProcessor(oRequest)
        oDelete.ParseRequest()
        oDelete.Execute()
        Assert.False(IO.Directory.Exists(sFolder))
    End Sub

    Private Shared Function Soap(ByVal sBody As String) As String
        Return "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:t=""http://schemas.microsoft.com/exchange/services/2006/types"" xmlns:m=""http://schemas.microsoft.com/exchange/services/2006/messages""><soap:Body>" & sBody & "</soap:Body></soap:Envelope>"
    End Function

    <Fact>
    Public Sub HandlerRefusesWrongCredentialsAndStopsAtTheLicenceCheck()
        Using oLogin As New CylaTia.Configuration.Providers.Login(Nothing)
            Assert.True(oLogin.Add("jo@example", "secret", "example", "", 1))
        End Using

        Dim oWrong As New TestWorkerRequest(GetFolderSoap, "jo@example:wrong")
        Run(oWrong)
        Assert.Equal(401, oWrong.Status)

        ' No licence is installed, so ProcessEWSHTTPRequest answers as its licence check says.
        Dim oRight As New TestWorkerRequest(GetFolderSoap, "jo@example:secret")
        Run(oRight)
        Assert.Equal(403, oRight.Status)
        Assert.Equal("License Expired", oRight.Body)
    End Sub

    Private Shared Sub Run(ByVal oWorkerRequest As TestWorkerRequest)
        Dim oContext As New HttpContext(oWorkerRequest)
        Try
            Call New EWSHttpHandler().ProcessRequest(oContext)
        Catch ex As Threading.ThreadAbortException
            Threading.Thread.ResetAbort()
        End Try
        oContext.Response.Flush()
    End Sub

    ''' <summary>
    ''' A POST to /EWS/Exchange.asmx with a Basic Authorization header; the reply's status and
    ''' body are kept.
    ''' </summary>
    Private Class TestWorkerRequest
        Inherits HttpWorkerRequest

        Private ReadOnly Content As Byte()
        Private ReadOnly Authorization As String
        Private ReadOnly Output As New IO.MemoryStream
        Public Status As Integer

        Public Sub New(ByVal sBody As String, ByVal sCredentials As String)
            Content = Text.Encoding.UTF8.GetBytes(sBody)
            Authorization = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(sCredentials))
        End Sub

        Public ReadOnly Property Body As String
            Get
                Return Text.Encoding.UTF8.GetString(Output.ToArray())
            End Get
        End Property

        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            Select Case index
                Case HeaderAuthorization : Return Authorization
                Case HeaderContentType : Return "text/xml; charset=utf-8"
                Case HeaderContentLength : Return Content.Length.ToString()
            End Select
            Return Nothing
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return Content
        End Function

        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function

        Public Overrides Function GetUriPath() As String
            Return "/EWS/Exchange.asmx"
        End Function
        Public Overrides Function GetQueryString() As String
            Return ""
        End Function
        Public Overrides Function GetRawUrl() As String
            Return "/EWS/Exchange.asmx"
        End Function
        Public Overrides Function GetHttpVerbName() As String
            Return "POST"
        End Function
        Public Overrides Function GetHttpVersion() As String
            Return "HTTP/1.1"
        End Function
        Public Overrides Function GetRemoteAddress() As String
            Return "127.0.0.1"
        End Function
        Public Overrides Function GetRemotePort() As Integer
            Return 40000
        End Function
        Public Overrides Function GetLocalAddress() As String
            Return "127.0.0.1"
        End Function
        Public Overrides Function GetLocalPort() As Integer
            Return 80
        End Function
        Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
            Status = statusCode
        End Sub
        Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        End Sub
        Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        End Sub
        Public Overrides Sub SendResponseFromMemory(ByVal data() As Byte, ByVal length As Integer)
            Output.Write(data, 0, length)
        End Sub
        Public Overrides Sub SendResponseFromFile(ByVal filename As String, ByVal offset As Long, ByVal length As Long)
        End Sub
        Public Overrides Sub SendResponseFromFile(ByVal handle As IntPtr, ByVal offset As Long, ByVal length As Long)
        End Sub
        Public Overrides Sub FlushResponse(ByVal finalFlush As Boolean)
        End Sub
        Public Overrides Sub EndOfRequest()
        End Sub
    End Class

End Class
