' Provider bound to the server table, with an enum mapping address, port, display name and status
' onto that table's schema column ids.
Namespace Configuration.Providers
    Public Class Server
        Inherits ProviderBase
        Public Enum ServerProviderColumns
            Address = Schemas.ServerColumns.IPAddress
            Port = Schemas.ServerColumns.Port
            DisplayName = Schemas.ServerColumns.DisplayName
            Status = Schemas.ServerColumns.Status
        End Enum

        Public Sub New(ByVal Scope As AdapterBase.ColumnMatchingRules, Optional ByVal sHost As String = Nothing)
            MyBase.New(Schemas.Tables.Server, Scope, , sHost)
        End Sub
    End Class
End Namespace
