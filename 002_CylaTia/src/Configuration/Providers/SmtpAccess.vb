' Provider for the SMTP access table. It adds a shared registry setting for the default access
' authorization that is reread periodically, and a constructor that scopes the provider to one
' mode value.
Imports CylaTia.Configuration.Schemas

Namespace Configuration.Providers
    Public Class SMTPAccess
        Inherits ProviderBase
        ''' <summary>
        ''' Created at type initialisation, so the registry is read the first time the class is
        ''' used. GetValue rereads it once more than 60 seconds have passed, with 0 passed as the
        ''' default.
        ''' </summary>
        Public Shared AccessMode As New Settings.MonitoredRegistryValue("SOFTWARE\CylaTia\CylaTia\Connectors\SMTP", "Default Access Authorization", 0)

        Public Sub New(ByVal Scope As AdapterBase.ColumnMatchingRules, Optional ByVal sHost As String = Nothing)
            MyBase.New(Schemas.Tables.SMTPAccess, Scope, , sHost)
        End Sub


        ''' <summary>
        ''' The rule and the preset both use column 4 with the same Mode. The adapter is then bound
        ''' with read-write access here rather than through the base constructor.
        ''' </summary>
        Public Sub New(ByVal Mode As Integer, Optional ByVal sHost As String = Nothing)
            Dim Scope As New AdapterBase.ColumnMatchingRules
            Scope.AddRule(4, Mode, False, True)
            MyBase.SetProperty(4, Mode)
            Me.SetAdapter(Schemas.Tables.SMTPAccess, Scope, AdapterBase.AdapterAccess.ReadWrite, sHost)
        End Sub
        ''' <summary>
        ''' The access table's columns under the names the administration wrapper uses.
        ''' </summary>
        Public Enum ColumnNames
            AddressMask = ProtocolAccessColumns.AddressMask
            Status = ProtocolAccessColumns.Status
            Right = ProtocolAccessColumns.AccessRight
            Account = ProtocolAccessColumns.Account
            Mode = ProtocolAccessColumns.Mode
        End Enum

        Public Function GetProperty(ByVal ColumnId As Schemas.ProtocolAccessColumns) As String
            Return MyBase.GetPropertyAsString(ColumnId, "")
        End Function
        Public Overloads Sub AddFilter(ByVal ColumnId As Schemas.ProtocolAccessColumns, ByVal ColumnValue As String)
            MyBase.AddFilter(ColumnId, ColumnValue, False)
        End Sub
    End Class
End Namespace
