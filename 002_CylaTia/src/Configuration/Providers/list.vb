' Two providers bind ProviderBase to the List and ListMember tables. Each has a constructor that
' takes ready-made scope rules and one that builds them from plain names. The second kind adds a
' rule and a matching property only for names that are not empty, then calls SetAdapter once the
' scope is complete. GetProperty and AddFilter narrow the base methods to each table's column
' enum, and GetProperty returns an empty string as the default value.
Imports CylaTia.Configuration.Schemas

Namespace Configuration.Providers
Public Class List
    Inherits ProviderBase
    ''' <summary>
    ''' An empty or Nothing postoffice leaves the scope with no rules, so the adapter is set up
    ''' unscoped.
    ''' </summary>
    Public Sub New(ByVal Postoffice As String, Optional ByVal sHost As String = Nothing)

        Dim Scope As New AdapterBase.ColumnMatchingRules
        If String.IsNullOrEmpty(Postoffice) = False Then
            Scope.AddRule(Schemas.ListColumns.AccountName, Postoffice, False, True, False)
            MyBase.SetProperty(Schemas.ListColumns.AccountName, Postoffice)
        End If
        SetAdapter(Tables.List, Scope, AdapterBase.AdapterAccess.ReadWrite, sHost)
    End Sub

    Public Sub New(ByVal Scope As AdapterBase.ColumnMatchingRules, Optional ByVal sHost As String = Nothing)
        MyBase.New(Tables.List, Scope, AdapterBase.AdapterAccess.ReadWrite, sHost)
    End Sub

    Public Function GetProperty(ByVal ColumnId As Schemas.ListColumns) As String
        Return MyBase.GetPropertyAsString(ColumnId, "")
    End Function

    Public Overloads Sub AddFilter(ByVal ColumnId As Schemas.ListColumns, ByVal ColumnValue As String)
        MyBase.AddFilter(ColumnId, ColumnValue, False)
    End Sub
End Class

Public Class ListMember
    Inherits ProviderBase
    Public Sub New(ByVal Scope As AdapterBase.ColumnMatchingRules, Optional ByVal sHost As String = Nothing)
        MyBase.New(Tables.ListMember, Scope, AdapterBase.AdapterAccess.ReadWrite, sHost)
    End Sub

    ''' <summary>
    ''' Postoffice and list name each become a rule independently, so either can be given alone. The
    ''' list name is stored under the Mailbox column.
    ''' </summary>
    Public Sub New(ByVal Postoffice As String, ByVal ListName As String, Optional ByVal sHost As String = Nothing)

        Dim Scope As New AdapterBase.ColumnMatchingRules
        If String.IsNullOrEmpty(Postoffice) = False Then
            Scope.AddRule(Schemas.ListMemberColumns.PostOffice, Postoffice, False, True, False)
            MyBase.SetProperty(Schemas.ListMemberColumns.PostOffice, Postoffice)
        End If
        If String.IsNullOrEmpty(ListName) = False Then
            Scope.AddRule(Schemas.ListMemberColumns.Mailbox, ListName, False, True, False)
            MyBase.SetProperty(Schemas.ListMemberColumns.Mailbox, ListName)
        End If
        SetAdapter(Tables.ListMember, Scope, AdapterBase.AdapterAccess.ReadWrite, sHost)
    End Sub

    Public Function GetProperty(ByVal ColumnId As Schemas.ListMemberColumns) As String
        Return MyBase.GetPropertyAsString(ColumnId, "")
    End Function


    Public Overloads Sub AddFilter(ByVal ColumnId As Schemas.ListMemberColumns, ByVal ColumnValue As String)
        MyBase.AddFilter(ColumnId, ColumnValue, False)
    End Sub

End Class

End Namespace
