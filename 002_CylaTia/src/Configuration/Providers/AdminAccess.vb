' Maintains the administrative access table, where each row pairs an address mask with an access
' right, status, account and communication mode, and decides whether a client IP may connect. The
' Add and Delete overloads build values or matching rules from the same five fields with the same
' defaults, so a delete matches an earlier add only when every field agrees. IPAddressIsGranted is
' gated by a registry value shared by all instances. When that value is on, it searches for a
' catch-all mask first and then for the exact client address.
Namespace Configuration.Providers

    Public Class AdminAccess

        Inherits ProviderBase
        ''' <summary>
        ''' Shared by every instance and read from the registry, with a default of 1. A value of 0
        ''' makes IPAddressIsGranted return False without any lookup.
        ''' </summary>
        Shared Public EnforcePermittedAddressRanges As New Settings.MonitoredRegistryValue("SOFTWARE\CylaTia\CylaTia\Services\Administration", "Enforce Permitted Address Ranges", 1)

        Public Sub New(ByVal Scope As AdapterBase.ColumnMatchingRules, Optional ByVal sHost As String = Nothing)
            MyBase.New(Schemas.Tables.AdminAccess, Scope, AdapterBase.AdapterAccess.ReadWrite, sHost)
        End Sub

        ''' <summary>
        ''' The call to Add(Values, True) resolves to the inherited ColumnValues overload, which
        ''' Overloads keeps visible, and commits immediately. Omitted arguments default to CONNECT,
        ''' Allowed, SYSTEM and the admin tool mode.
        ''' </summary>
        Public Overloads Function Add(ByVal AddressMask As String, Optional ByVal AccessRight As String = "CONNECT", Optional ByVal Status As Integer = Schemas.AdminAccessStatus.Allowed, Optional ByVal Account As String = "SYSTEM", Optional ByVal Mode As Integer = Schemas.AdminAccessCommunications.AdminTool) As Boolean
            Dim Values As New AdapterBase.ColumnValues
            Values.AddValue(Schemas.ProtocolAccessColumns.AccessRight, AccessRight, False, True)
            Values.AddValue(Schemas.ProtocolAccessColumns.AddressMask, AddressMask, False, True)
            Values.AddValue(Schemas.ProtocolAccessColumns.Mode, Mode.ToString, False, True)
            Values.AddValue(Schemas.ProtocolAccessColumns.Status, Status.ToString, False, True)
            Values.AddValue(Schemas.ProtocolAccessColumns.Account, Account.ToString, False, True)
            Dim bResult As Boolean = Add(Values, True)
            Return bResult
        End Function

        ''' <summary>
        ''' All five columns are added as rules, so a row is removed only when every one of them
        ''' matches. Rows added with non-default arguments must be deleted with the same arguments.
        ''' </summary>
        Public Overloads Function Delete(ByVal AddressMask As String, Optional ByVal AccessRight As String = "CONNECT", Optional ByVal Status As Integer = Schemas.AdminAccessStatus.Allowed, Optional ByVal Account As String = "SYSTEM", Optional ByVal Mode As Integer = Schemas.AdminAccessCommunications.AdminTool) As Boolean
            Dim Criteria As New AdapterBase.ColumnMatchingRules
            Criteria.AddRule(Schemas.ProtocolAccessColumns.AccessRight, AccessRight, False, True, False)
            Criteria.AddRule(Schemas.ProtocolAccessColumns.AddressMask, AddressMask, False, True, False)
            Criteria.AddRule(Schemas.ProtocolAccessColumns.Mode, Mode.ToString, False, True, False)
            Criteria.AddRule(Schemas.ProtocolAccessColumns.Status, Status.ToString, False, True, False)
            Criteria.AddRule(Schemas.ProtocolAccessColumns.Account, Account.ToString, False, True, False)
            Dim bResult As Boolean = MyBase.Delete(Criteria, False, True)
            Return bResult

        End Function

        Public Function IPAddressIsGranted(ByVal sClientIP As String) As Boolean

            If EnforcePermittedAddressRanges.GetValue = 0 Then
                Return False
            End If

            Dim oCriteria As New AdapterBase.ColumnMatchingRules
            ' A literal "*.*.*.*" row grants every client, so the exact-address lookup is skipped.
            oCriteria.AddRule(Schemas.ProtocolAccessColumns.AddressMask, "*.*.*.*", False, True, False)
            Dim bResult As Boolean = FindFirst(oCriteria)
            If Not bResult Then 'We have no matched addresses at all, check for the specific value:
                ' The rules are cleared so that the second search matches on the client address
                ' alone, not on both masks together.
                oCriteria.Clear()
                oCriteria.AddRule(Schemas.ProtocolAccessColumns.AddressMask, sClientIP, False, True, False)
                bResult = FindFirst(oCriteria)
            End If
            Return bResult
        End Function


#Region "Property Selectors"
        Public Function GetProperty(ByVal ColumnId As Schemas.ProtocolAccessColumns) As String
            Return MyBase.GetPropertyAsString(ColumnId, "")
        End Function
        Public Sub AddFilter(ByVal ColumnId As Schemas.ProtocolAccessColumns, ByVal ColumnValue As String)
            MyBase.AddFilter(ColumnId, ColumnValue)
        End Sub
#End Region

    End Class

End Namespace
