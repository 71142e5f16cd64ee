Namespace Configuration.Providers
    ''' <summary>
    ''' Provider for the Options table: name=value settings of the system, a postoffice or a
    ''' mailbox (Scope 0, 1, 2; Query names the postoffice or "postoffice/mailbox").
    ''' </summary>
    Public Class Options
        Inherits ProviderBase

        Public Sub New(ByVal Rules As AdapterBase.ColumnMatchingRules, Optional ByVal sHost As String = Nothing, _
                       Optional ByVal Access As AdapterBase.AdapterAccess = AdapterBase.AdapterAccess.ReadWrite, _
                       Optional ByVal bUseCache As Boolean = False)
            MyBase.New(Schemas.Tables.Options, Rules, Access, sHost)
            UseCache = bUseCache
        End Sub

        ''' <summary>
        ''' The mailbox's value of the option, or sDefault when it has none.
        ''' </summary>
        Public Shared Function GetMailboxOption(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sOption As String, Optional ByVal sDefault As String = "") As String
            Return Administration.Options.GetMailboxOption(sPostoffice, sMailbox, sOption, sDefault)
        End Function

        ''' <summary>
        ''' Replaces the mailbox's value of the option.
        ''' </summary>
        Public Shared Function SetMailboxOption(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sOption As String, ByVal sValue As String) As Boolean
            Return Administration.Options.SetOption(Nothing, Schemas.OptionsScope.Mailbox, sPostoffice & "/" & sMailbox, sOption, sValue) = 1
        End Function
    End Class
End Namespace
