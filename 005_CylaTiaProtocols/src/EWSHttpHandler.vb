Imports System.Web
Imports CylaTia.Configuration
Imports CylaTia.Configuration.Providers

''' <summary>
''' The ASP.NET handler of the EWS endpoint (web/web.config maps it to /EWS/Exchange.asmx). It
''' checks the request's Basic credentials against the Auth table through the Login provider;
''' wrong or missing credentials get 401, a known login is passed on to
''' HTTPProcessorEWS.ProcessEWSHTTPRequest with its user name and account.
''' </summary>
Public Class EWSHttpHandler
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim UserCredentials As Login.UserDetails = Authenticate(context.Request.Headers("Authorization"))

        If UserCredentials Is Nothing Then
            context.Response.Clear()
            context.Response.StatusCode = 401
            context.Response.StatusDescription = "Unauthorized"
            context.Response.AddHeader("WWW-Authenticate", "Basic realm=""EWS""")
            context.Response.Write("Unauthorized")
            Exit Sub
        End If

        HTTPProcessorEWS.ProcessEWSHTTPRequest(context, Nothing, UserCredentials)
    End Sub

    ''' <summary>
    ''' The login of a "Basic" Authorization header, or Nothing when the header is missing or
    ''' the name, password or status do not match an enabled login. A name of the form
    ''' "impersonator|mailbox" is checked for the impersonator and passed on whole.
    ''' </summary>
    Public Shared Function Authenticate(ByVal sAuthorization As String) As Login.UserDetails
        If String.IsNullOrEmpty(sAuthorization) OrElse Not sAuthorization.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then Return Nothing

        Dim sCredentials As String
        Try
            sCredentials = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(sAuthorization.Substring(6).Trim()))
        Catch ex As FormatException
            Return Nothing
        End Try

        Dim iColon As Integer = sCredentials.IndexOf(":"c)
        If iColon <= 0 Then Return Nothing
        Dim sUserName As String = sCredentials.Substring(0, iColon)
        Dim sPassword As String = sCredentials.Substring(iColon + 1)

        Dim sTarget As String = ""
        If sUserName.Contains("|") Then
            sTarget = sUserName.Substring(sUserName.IndexOf("|"c))
            sUserName = sUserName.Substring(0, sUserName.IndexOf("|"c))
        End If
        sUserName = Login.GetQualifiedUserName(sUserName)

        Dim Rules As New AdapterBase.ColumnMatchingRules
        Rules.AddRule(Schemas.AuthColumns.UserName, sUserName, False, True, False)

        Using oLogin As New Login(Rules)
            If Not oLogin.GetFirst(Rules) Then Return Nothing
            If oLogin.GetPropertyAsInteger(Login.LoginColumns.Status, 0) <> 1 Then Return Nothing
            If oLogin.GetPropertyAsString(Login.LoginColumns.LoginPassword, "") <> sPassword Then Return Nothing

            Dim oUser As New Login.UserDetails
            oUser.UserName = sUserName & sTarget
            oUser.Account = oLogin.GetPropertyAsString(Login.LoginColumns.Account, "")
            Return oUser
        End Using
    End Function

End Class
