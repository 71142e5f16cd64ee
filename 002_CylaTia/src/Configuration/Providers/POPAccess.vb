Namespace Configuration.Providers
    ''' <summary>
    ''' Provider for the POP access tables: mode 0 is pop-access, any other mode pop-deny.
    ''' </summary>
    Public Class POPAccess
        Inherits ProviderBase

        Public Enum Column
            AddressMask = Schemas.ProtocolAccessColumns.AddressMask
            Status = Schemas.ProtocolAccessColumns.Status
            Right = Schemas.ProtocolAccessColumns.AccessRight
            Account = Schemas.ProtocolAccessColumns.Account
            Mode = Schemas.ProtocolAccessColumns.Mode
        End Enum

        ''' <summary>
        ''' As SMTPAccess: the Mode column is both filtered on and set, so the instance reads and
        ''' writes within that mode only.
        ''' </summary>
        Public Sub New(ByVal Mode As Integer, Optional ByVal sHost As String = Nothing)
            Dim Scope As New AdapterBase.ColumnMatchingRules
            Scope.AddRule(Column.Mode, Mode, False, True)
            MyBase.SetProperty(Column.Mode, Mode)
            Me.SetAdapter(Schemas.Tables.POPAccess, Scope, AdapterBase.AdapterAccess.ReadWrite, sHost)
            ConfigureWriter()
        End Sub
    End Class
End Namespace
