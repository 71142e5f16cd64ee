Imports CylaTia.Configuration.Schemas
Imports CylaTia.Configuration.AdapterBase

Namespace Configuration.Providers
  ''' <summary>
  ''' Provider over the GroupMember table; members are scoped by postoffice and group name.
  ''' </summary>
  Public Class GroupMember
    Inherits ProviderBase

    ''' <summary>
    ''' Scope is passed to the base constructor as given.
    ''' </summary>
    Sub New(ByVal Scope As ColumnMatchingRules, Optional ByVal sHost As String = Nothing)
      MyBase.New(Tables.GroupMember, Scope, AdapterAccess.ReadWrite, sHost)
    End Sub

#Region " Sub New "

    Public Sub New(ByVal Postoffice As String, ByVal GroupName As String, Optional ByVal sHost As String = Nothing)
      Dim CM As New ColumnMatchingRules
      ' Postoffice and GroupName each narrow the scope only when non-empty; with both empty, no
      ' rule is added.
      If Not String.IsNullOrEmpty(Postoffice) Then
        CM.AddRule(GroupMemberColumns.Postoffice, Postoffice, False, True, False)
        MyBase.SetProperty(GroupMemberColumns.Postoffice, Postoffice)
      End If
      If Not String.IsNullOrEmpty(GroupName) Then
        ' The group name is stored in the Group column.
        CM.AddRule(GroupMemberColumns.Mailbox, GroupName, False, True, False)
        MyBase.SetProperty(GroupMemberColumns.Mailbox, GroupName)
      End If
      Call SetAdapter(Tables.GroupMember, CM, AdapterAccess.ReadWrite, sHost)
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Return the value of the specified column 
    ''' </summary>
    ''' <param name="ColumnId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetProperty(ByVal ColumnId As GroupMemberColumns) As String
      Return Me.GetPropertyAsString(ColumnId)
    End Function

    ''' <summary>
    ''' Add a filter when doing a Find
    ''' </summary>
    ''' <param name="ColumnId">The column to filter on</param>
    ''' <param name="ColumnValue">The value that must be matched</param>
    ''' <remarks></remarks>
    Public Overloads Sub AddFilter(ByVal ColumnId As GroupMemberColumns, ByVal ColumnValue As String)
      Call MyBase.AddFilter(ColumnId, ColumnValue, False)
    End Sub

#End Region

  End Class
End Namespace
