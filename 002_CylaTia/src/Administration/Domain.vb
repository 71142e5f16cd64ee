Imports CylaTia.Administration.Providers
Imports CylaTia.Configuration.Schemas

Namespace Administration
''' <summary>
''' Wraps the Domain configuration provider. The properties are the search criteria and receive
''' each record found; an empty string or -1 means "any".
''' </summary>
<CLSCompliant(True)> Public Class Domain
    Inherits ProviderAdapterBase

    Public Property Host() As String
    Public Property DomainName() As String = ""
    Public Property AccountName() As String = ""
    Public Property Status() As Long = -1
    Public Property DomainRedirectionStatus() As Long = -1
    Public Property DomainRedirectionHosts() As String = ""
    Public Property RetainMode() As Long = -1
    Public Property PollForMessages() As Long = -1
    Public Property UpStreamHost() As String = ""
    Public Property PollInterval() As Long = -1
    Public Property AliasMode() As Long = -1
    Public Property AliasName() As String = ""

    Public Overrides Sub ProviderInit()
        If ProviderObject Is Nothing Then
            ProviderObject = New Configuration.Providers.Domain(CType(Nothing, Configuration.AdapterBase.ColumnMatchingRules), Host)
        End If
    End Sub

    ''' <summary>
    ''' The provider takes Host in ProviderInit, so there is no current host to set.
    ''' </summary>
    Public Function SetHost() As Integer
        Return RETVAL_SUCCESS
    End Function

    Public Function Clone() As Domain
        Return CType(Me.MemberwiseClone, Domain)
    End Function

    Private Function GetMatchingRules() As Configuration.AdapterBase.ColumnMatchingRules
        Dim Rules As New Configuration.AdapterBase.ColumnMatchingRules
        If Not String.IsNullOrEmpty(DomainName) Then Rules.AddRule(SMTPDomainColumns.DomainName, DomainName, False, True, False)
        If Not String.IsNullOrEmpty(AccountName) Then Rules.AddRule(SMTPDomainColumns.Account, AccountName, False, True, False)
        If Not String.IsNullOrEmpty(DomainRedirectionHosts) Then Rules.AddRule(SMTPDomainColumns.RedirectionHosts, DomainRedirectionHosts, False, True, False)
        If Not String.IsNullOrEmpty(UpStreamHost) Then Rules.AddRule(SMTPDomainColumns.UpStreamHost, UpStreamHost, False, True, False)
        If Not String.IsNullOrEmpty(AliasName) Then Rules.AddRule(SMTPDomainColumns.[Alias], AliasName, False, True, False)
        ' AddRule skips -1 itself.
        Rules.AddRule(SMTPDomainColumns.Status, Status, False, True)
        Rules.AddRule(SMTPDomainColumns.RedirectionStatus, DomainRedirectionStatus, False, True)
        Rules.AddRule(SMTPDomainColumns.RetainMode, RetainMode, False, True)
        Rules.AddRule(SMTPDomainColumns.PollForMessages, PollForMessages, False, True)
        Rules.AddRule(SMTPDomainColumns.PollInterval, PollInterval, False, True)
        Rules.AddRule(SMTPDomainColumns.AliasMode, AliasMode, False, True)
        If Rules.Count = 0 Then Rules = Nothing
        Return Rules
    End Function

    Private Function GetValues() As Configuration.AdapterBase.ColumnValues
        Dim Values As New Configuration.AdapterBase.ColumnValues
        Values.AddValue(SMTPDomainColumns.DomainName, DomainName, False, True)
        Values.AddValue(SMTPDomainColumns.Account, AccountName, False, True)
        Values.AddValue(SMTPDomainColumns.Status, Status, False, True)
        Values.AddValue(SMTPDomainColumns.RedirectionStatus, DomainRedirectionStatus, False, True)
        Values.AddValue(SMTPDomainColumns.RedirectionHosts, DomainRedirectionHosts, False, True)
        Values.AddValue(SMTPDomainColumns.RetainMode, RetainMode, False, True)
        Values.AddValue(SMTPDomainColumns.PollForMessages, PollForMessages, False, True)
        Values.AddValue(SMTPDomainColumns.UpStreamHost, UpStreamHost, False, True)
        Values.AddValue(SMTPDomainColumns.PollInterval, PollInterval, False, True)
        Values.AddValue(SMTPDomainColumns.AliasMode, AliasMode, False, True)
        Values.AddValue(SMTPDomainColumns.[Alias], AliasName, False, True)
        Return Values
    End Function

    Private Sub GetProperties()
        DomainName = ProviderObject.GetPropertyAsString(SMTPDomainColumns.DomainName, "")
        AccountName = ProviderObject.GetPropertyAsString(SMTPDomainColumns.Account, "")
        Status = ProviderObject.GetPropertyAsInteger(SMTPDomainColumns.Status, 0)
        DomainRedirectionStatus = ProviderObject.GetPropertyAsInteger(SMTPDomainColumns.RedirectionStatus, 0)
        DomainRedirectionHosts = ProviderObject.GetPropertyAsString(SMTPDomainColumns.RedirectionHosts, "")
        RetainMode = ProviderObject.GetPropertyAsInteger(SMTPDomainColumns.RetainMode, 0)
        PollForMessages = ProviderObject.GetPropertyAsInteger(SMTPDomainColumns.PollForMessages, 0)
        UpStreamHost = ProviderObject.GetPropertyAsString(SMTPDomainColumns.UpStreamHost, "")
        PollInterval = ProviderObject.GetPropertyAsInteger(SMTPDomainColumns.PollInterval, 0)
        AliasMode = ProviderObject.GetPropertyAsInteger(SMTPDomainColumns.AliasMode, 0)
        AliasName = ProviderObject.GetPropertyAsString(SMTPDomainColumns.[Alias], "")
    End Sub

    Public Function FindFirstDomain() As Integer
        ProviderInit()
        If ProviderObject.FindFirst(GetMatchingRules()) Then
            GetProperties()
            Return RETVAL_SUCCESS
        End If
        Return RETVAL_ERROR
    End Function

    ''' <summary>Continues the enumeration FindFirstDomain started on this instance.</summary>
    Public Function FindNextDomain() As Integer
        ProviderInit()
        If ProviderObject.FindNext() Then
            GetProperties()
            Return RETVAL_SUCCESS
        End If
        Return RETVAL_ERROR
    End Function

    Public Function GetDomain() As Integer
        ProviderInit()
        GetDomain = If(ProviderObject.GetFirst(GetMatchingRules()), RETVAL_SUCCESS, RETVAL_ERROR)
        If GetDomain = RETVAL_SUCCESS Then GetProperties()
        ProviderObject.QueryConnectionClose()
    End Function

    Public Function AddDomain() As Integer
        ProviderInit()
        Return If(ProviderObject.Add(GetValues(), True), RETVAL_SUCCESS, RETVAL_ERROR)
    End Function

    ''' <summary>Removes every domain matching the current properties.</summary>
    Public Function RemoveDomain() As Integer
        ProviderInit()
        Return If(ProviderObject.Delete(GetMatchingRules(), False, True), RETVAL_SUCCESS, RETVAL_ERROR)
    End Function

    ''' <summary>
    ''' The domain matched by the current properties gets the new name, status, redirection and
    ''' account; the properties take the new values only if the edit succeeds.
    ''' </summary>
    Public Function EditDomain(ByVal NewDomainName As String, ByVal NewStatus As Long, ByVal NewRedirectionStatus As Long, ByVal NewRedirectionHosts As String, ByVal NewAccountName As String) As Integer
        Dim Values As New Configuration.AdapterBase.ColumnValues
        ProviderInit()
        Values.AddValue(SMTPDomainColumns.DomainName, NewDomainName, False, True)
        Values.AddValue(SMTPDomainColumns.Status, NewStatus, False, True)
        Values.AddValue(SMTPDomainColumns.RedirectionStatus, NewRedirectionStatus, False, True)
        Values.AddValue(SMTPDomainColumns.RedirectionHosts, NewRedirectionHosts, False, True)
        Values.AddValue(SMTPDomainColumns.Account, NewAccountName, False, True)
        If Not ProviderObject.Edit(GetMatchingRules(), Values, True) Then Return RETVAL_ERROR
        DomainName = NewDomainName
        Status = NewStatus
        DomainRedirectionStatus = NewRedirectionStatus
        DomainRedirectionHosts = NewRedirectionHosts
        AccountName = NewAccountName
        Return RETVAL_SUCCESS
    End Function

    ''' <summary>True when DomainName is a domain of sHost; Postoffice receives its account.</summary>
    Public Shared Function DomainExists(ByVal DomainName As String, ByRef Postoffice As String, Optional ByVal sHost As String = "") As Boolean
        If String.IsNullOrEmpty(DomainName) Then Return False
        Using oDomain As New Domain
            oDomain.Host = sHost
            oDomain.DomainName = DomainName
            If oDomain.GetDomain() <> RETVAL_SUCCESS Then Return False
            Postoffice = oDomain.AccountName
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Checks the syntax of a domain name: dot-separated labels of letters, digits and inner
    ''' hyphens. Unless bSyntaxOnly, the domain must also exist locally.
    ''' </summary>
    Public Shared Function ValidDomain(ByVal DomainName As String, Optional ByVal bSyntaxOnly As Boolean = False) As Boolean
        If String.IsNullOrEmpty(DomainName) OrElse DomainName.Length > 255 Then Return False
        If Not System.Text.RegularExpressions.Regex.IsMatch(DomainName, "^([A-Za-z0-9]([A-Za-z0-9-]{0,61}[A-Za-z0-9])?\.)*[A-Za-z0-9]([A-Za-z0-9-]{0,61}[A-Za-z0-9])?$") Then Return False
        Return bSyntaxOnly OrElse DomainExists(DomainName, "")
    End Function

End Class
End Namespace
