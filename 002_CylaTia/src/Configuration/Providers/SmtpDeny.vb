' Provider for the SMTP deny table. It reads the table with the same access-table column ids as
' SMTPAccess and can be scoped to one mode through the same column 4 rule.
Imports CylaTia.Configuration.Schemas

Namespace Configuration.Providers
    Public Class SMTPDeny
        Inherits ProviderBase
        Public Sub New(ByVal Scope As AdapterBase.ColumnMatchingRules, Optional ByVal sHost As String = Nothing)
            MyBase.New(Schemas.Tables.SMTPDeny, Scope, , sHost)
        End Sub

        ''' <summary>
        ''' Same pattern as SMTPAccess: filter and preset column 4 to Mode, then bind the adapter
        ''' read-write.
        ''' </summary>
        Public Sub New(ByVal Mode As Integer, Optional ByVal sHost As String = Nothing)
            Dim Scope As New AdapterBase.ColumnMatchingRules
            Scope.AddRule(4, Mode, False, True)
            MyBase.SetProperty(4, Mode)
            Me.SetAdapter(Schemas.Tables.SMTPDeny, Scope, AdapterBase.AdapterAccess.ReadWrite, sHost)
        End Sub
        Public Function GetProperty(ByVal ColumnId As Schemas.ProtocolAccessColumns) As String
            Return MyBase.GetPropertyAsString(ColumnId, "")
        End Function
        Public Overloads Sub AddFilter(ByVal ColumnId As Schemas.ProtocolAccessColumns, ByVal ColumnValue As String)
            MyBase.AddFilter(ColumnId, ColumnValue, False)
        End Sub
    End Class
End Namespace
