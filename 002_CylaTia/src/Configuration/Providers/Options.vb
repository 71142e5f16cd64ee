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

        Private Shared Function GetMailboxRules(ByVal sPostoffice As String, ByVal sMailbox As String) As AdapterBase.ColumnMatchingRules
            Dim Rules As New AdapterBase.ColumnMatchingRules
            Rules.AddRule(Schemas.OptionsColumns.Scope, Schemas.OptionsScope.Mailbox, False, True)
            Rules.AddRule(Schemas.OptionsColumns.Query, sPostoffice & "/" & sMailbox, False, True, False)
            Return Rules
        End Function

        ''' <summary>
        ''' The mailbox's value of the option, or sDefault when it has none.
        ''' </summary>
        Public Shared Function GetMailboxOption(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sOption As String, Optional ByVal sDefault As String = "") As String
            Dim Rules As AdapterBase.ColumnMatchingRules = GetMailboxRules(sPostoffice, sMailbox)
            Rules.AddRule(Schemas.OptionsColumns.OptionName, sOption, False, True, False)

            Using oOptions As New Options(Rules)
                If oOptions.GetFirst(Rules) Then
                    Return oOptions.GetPropertyAsString(Schemas.OptionsColumns.OptionValue, sDefault)
                End If
            End Using

            Return sDefault
        End Function

        ''' <summary>
        ''' Replaces the mailbox's value of the option, as SystemOption.SetOption does.
        ''' </summary>
        Public Shared Function SetMailboxOption(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sOption As String, ByVal sValue As String) As Boolean
            Dim Rules As AdapterBase.ColumnMatchingRules = GetMailboxRules(sPostoffice, sMailbox)
            Dim Values As New AdapterBase.ColumnValues
            Values.AddValue(Schemas.OptionsColumns.Scope, Schemas.OptionsScope.Mailbox, False, True)
            Values.AddValue(Schemas.OptionsColumns.Query, sPostoffice & "/" & sMailbox, False, True)
            Values.AddValue(Schemas.OptionsColumns.OptionName, sOption, False, True)
            Values.AddValue(Schemas.OptionsColumns.OptionValue, sValue, True, True)

            Using oOptions As New Options(Rules)
                Rules.AddRule(Schemas.OptionsColumns.OptionName, sOption, False, True, False)
                oOptions.Delete(Rules, False, False)
                Return oOptions.Add(Values, True)
            End Using
        End Function
    End Class
End Namespace
