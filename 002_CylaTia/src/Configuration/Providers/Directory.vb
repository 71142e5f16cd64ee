Imports CylaTia.Configuration.Schemas
Imports CylaTia.Configuration.AdapterBase

Namespace Configuration.Providers
  ''' <summary>
  ''' Provider over the Directory table, opened read-write.
  ''' </summary>
  Public Class Directory
    Inherits ProviderBase

    Sub New(ByVal Postoffice As String, Optional ByVal sHost As String = Nothing)
      Dim CM As New ColumnMatchingRules
      ' The Postoffice rule is added even when the value is empty, and no property is preset,
      ' unlike the postoffice constructors of the other providers.
      CM.AddRule(DirectoryColumns.Account, Postoffice, False, True, False)
      Call SetAdapter(Tables.Directory, CM, AdapterAccess.ReadWrite, sHost)
    End Sub

    Sub New(ByVal Scope As ColumnMatchingRules, Optional ByVal sHost As String = Nothing)
      MyBase.New(Tables.Directory, Scope, AdapterAccess.ReadWrite, sHost)
    End Sub

    ''' <summary>
    ''' Return the value of the specified column 
    ''' </summary>
    ''' <param name="ColumnId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <summary>
    ''' The Directory table's columns under the names the administration wrapper uses.
    ''' </summary>
    Public Enum Columns
      DirectoryEntryID = DirectoryColumns.DirectoryEntryID
      EntryType = DirectoryColumns.EntryType
      DisplayName = DirectoryColumns.DisplayName
      Postoffice = DirectoryColumns.Account
      LocatorID = DirectoryColumns.DirectoryLocatorID
      Address = DirectoryColumns.MailAddress
    End Enum

    Function GetProperty(ByVal ColumnId As DirectoryColumns) As String
      Return Me.GetPropertyAsString(ColumnId)
    End Function

    ''' <summary>
    ''' Add a filter when doing a Find
    ''' </summary>
    ''' <param name="ColumnId">The column to filter on</param>
    ''' <param name="ColumnValue">The value that must be matched</param>
    ''' <remarks></remarks>
    Public Overloads Sub AddFilter(ByVal ColumnId As DirectoryColumns, ByVal ColumnValue As String)
      ' False is passed as the third argument, as in every typed AddFilter wrapper here.
      Call MyBase.AddFilter(ColumnId, ColumnValue, False)
    End Sub
  End Class
End Namespace
