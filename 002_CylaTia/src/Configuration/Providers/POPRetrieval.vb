Namespace Configuration
    ''' <summary>
    ''' The POP retrieval table's columns under the names the administration wrapper uses.
    ''' </summary>
    Public Enum ColumnType
        Status = Schemas.POPRetreivalColumns.Status
        LocalPostoffice = Schemas.POPRetreivalColumns.LocalPostoffice
        LocalMailbox = Schemas.POPRetreivalColumns.LocalMailbox
        PopAPOP = Schemas.POPRetreivalColumns.APOP
        PopPort = Schemas.POPRetreivalColumns.Port
        MailServer = Schemas.POPRetreivalColumns.MailServer
        UserName = Schemas.POPRetreivalColumns.UserName
        Password = Schemas.POPRetreivalColumns.Password
        PopDownloadNewOnly = Schemas.POPRetreivalColumns.DownloadNewOnly
        PopCheckEvery = Schemas.POPRetreivalColumns.CheckEvery
        PopLastUsed = Schemas.POPRetreivalColumns.LastUsed
        LeaveOnServer = Schemas.POPRetreivalColumns.LeaveOnServer
        PopDownloadedMessageFile = Schemas.POPRetreivalColumns.DownloadedMessagesFile
    End Enum
End Namespace

Namespace Configuration.Providers
    ''' <summary>
    ''' Provider for the POP retrieval table (popretreiver.tab), scoped to a local postoffice and
    ''' mailbox when they are given.
    ''' </summary>
    Public Class POPRetrieval
        Inherits ProviderBase

        Public Sub New(ByVal Postoffice As String, ByVal Mailbox As String, Optional ByVal sHost As String = Nothing)
            Dim Scope As New AdapterBase.ColumnMatchingRules
            Scope.AddRule(ColumnType.LocalPostoffice, Postoffice, False, True, False)
            Scope.AddRule(ColumnType.LocalMailbox, Mailbox, False, True, False)
            If Scope.Count = 0 Then Scope = Nothing
            Me.SetAdapter(Schemas.Tables.POPRetrieval, Scope, AdapterBase.AdapterAccess.ReadWrite, sHost)
            ConfigureWriter()
        End Sub
    End Class
End Namespace
