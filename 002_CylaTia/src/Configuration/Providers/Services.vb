' Provider for the service table. SetState changes a service's running state by sending an edit
' through the provider's Edit call, filtered on the service short name.
Imports CylaTia.Configuration.Schemas

Namespace Configuration.Providers
    Public Class Services
        Inherits ProviderBase
        Public Sub New(ByVal Scope As AdapterBase.ColumnMatchingRules, Optional ByVal sHost As String = Nothing)
            MyBase.New(Schemas.Tables.Service, Scope, , sHost)
        End Sub

        ''' <summary>
        ''' Builds one ShortName rule and one RunningState value, then calls Edit with commit
        ''' requested; any exception becomes False rather than reaching the caller.
        ''' </summary>
        Public Function SetState(ByVal sServiceName As String, ByVal NewState As ServiceStates) As Boolean
            Try
                Dim Scope As New CylaTia.Configuration.AdapterBase.ColumnMatchingRules
                Dim Filter As New CylaTia.Configuration.AdapterBase.ColumnMatchingRule(CylaTia.Configuration.Schemas.ServiceColumns.ShortName, sServiceName, False, False)

                Dim Values As New CylaTia.Configuration.AdapterBase.ColumnValues
                Dim NewValue As New CylaTia.Configuration.AdapterBase.ColumnValue(CylaTia.Configuration.Schemas.ServiceColumns.RunningState, CInt(NewState))
                Values.Add(NewValue)

                Scope.Add(Filter)
                Return Edit(Scope, Values, True)
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Enum Columns
            ShortName = ServiceColumns.ShortName
            Status = ServiceColumns.RunningState
            DisplayName = ServiceColumns.DisplayName
        End Enum

        ''' <summary>
        ''' The numbers equal ServiceControllerStatus Stopped and Running, and ServicesAdapter.Edit
        ''' compares against these members.
        ''' </summary>
        Enum ServiceStates
            Stopped = 1
            Running = 4
        End Enum
    End Class
End Namespace
