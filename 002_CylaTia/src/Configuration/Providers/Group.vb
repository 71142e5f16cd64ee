Imports CylaTia.Configuration.Schemas
Imports CylaTia.Configuration.AdapterBase

Namespace Configuration.Providers
  ''' <summary>
  ''' Provider over the Group table, opened read-write.
  ''' </summary>
  Public Class Group
    Inherits ProviderBase

#Region " Sub New "

    ''' <summary>
    ''' Scope is passed to the base constructor as given.
    ''' </summary>
    Public Sub New(ByVal Scope As ColumnMatchingRules, Optional ByVal sHost As String = Nothing)
      MyBase.New(Tables.Group, Scope, AdapterAccess.ReadWrite, sHost)
    End Sub

    Public Sub New(ByVal Postoffice As String, Optional ByVal sHost As String = Nothing)
      Dim CM As New ColumnMatchingRules
      ' An empty Postoffice adds no rule and sets no property, so the scope is not narrowed to one
      ' postoffice.
      If Not String.IsNullOrEmpty(Postoffice) Then
        CM.AddRule(GroupColumns.Postoffice, Postoffice, False, True, False)
        MyBase.SetProperty(GroupColumns.Postoffice, Postoffice)
      End If
      Call SetAdapter(Tables.Group, CM, AdapterAccess.ReadWrite, sHost)
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Return the value of the specified column 
    ''' </summary>
    ''' <param name="ColumnId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetProperty(ByVal ColumnId As GroupColumns) As String
      Return Me.GetPropertyAsString(ColumnId)
    End Function

    ''' <summary>
    ''' Add a filter when doing a Find
    ''' </summary>
    ''' <param name="ColumnId">The column to filter on</param>
    ''' <param name="ColumnValue">The value that must be matched</param>
    ''' <remarks></remarks>
    Public Overloads Sub AddFilter(ByVal ColumnId As GroupColumns, ByVal ColumnValue As String)
      ' False is passed as the third argument, as in the other typed AddFilter wrappers.
      Call MyBase.AddFilter(ColumnId, ColumnValue, False)
    End Sub

#End Region

  End Class
End Namespace
