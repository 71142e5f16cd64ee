' Provider for the SMTP blacklist table, exposing its target domain, banned domain, status and
' account columns under prefixed enum names and through typed wrappers over the base getter and
' filter.
Imports CylaTia.Configuration.Schemas

Namespace Configuration.Providers
    Public Class SMTPBlacklist
        Inherits ProviderBase

        Public Sub New(ByVal Scope As AdapterBase.ColumnMatchingRules, Optional ByVal sHost As String = Nothing)
            MyBase.New(Schemas.Tables.SMTPBlacklist, Scope, , sHost)
        End Sub

        Public Enum ColumnNames
            SMTPBlackListTargetDomain = SMTPBlacklistColumns.TargetDomainName
            SMTPBlackListBannedDomain = SMTPBlacklistColumns.BannedDomainName
            SMTPBlackListStatus = SMTPBlacklistColumns.Status
            SMTPBlackListAccount = SMTPBlacklistColumns.Account
        End Enum

        Public Function GetProperty(ByVal ColumnId As Schemas.SMTPBlacklistColumns) As String
            Return MyBase.GetPropertyAsString(ColumnId, "")
        End Function

        ''' <summary>
        ''' Restricts filters to blacklist columns and always passes False as the base's third
        ''' argument.
        ''' </summary>
        Public Overloads Sub AddFilter(ByVal ColumnId As Schemas.SMTPBlacklistColumns, ByVal ColumnValue As String)
            MyBase.AddFilter(ColumnId, ColumnValue, False)
        End Sub
    End Class
End Namespace
