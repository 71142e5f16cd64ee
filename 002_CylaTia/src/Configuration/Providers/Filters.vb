' Manages mailbox filter rows scoped by postoffice account and mailbox, and removes them together
' with their dependent rows. Delete walks every row matching the criteria and purges that row's
' criteria and task rows through FilterCriteria and FilterTask providers. Only after that does it
' delete the filter rows through the base class. The shared DeleteFilter wraps this for a single
' filter id and turns any exception into False, and GetFirst can look a filter up by its entry id
' alone.
Imports CylaTia.Configuration.Schemas
Imports CylaTia.Configuration.AdapterBase

Namespace Configuration.Providers
  Public Class Filters
    Inherits ProviderBase

#Region " Sub New "

    ''' <summary>
    ''' Takes a caller-built scope exactly as given.
    ''' </summary>
    Public Sub New(ByVal Scope As ColumnMatchingRules, Optional ByVal sHost As String = Nothing)
      MyBase.New(Tables.Filters, Scope, AdapterAccess.ReadWrite, sHost)
    End Sub

    ''' <summary>
    ''' A non-empty postoffice or mailbox becomes both a scope rule and a preset property; an empty
    ''' one adds neither.
    ''' </summary>
    Public Sub New(ByVal Postoffice As String, ByVal Mailbox As String, Optional ByVal sHost As String = Nothing)
      Dim CM As New ColumnMatchingRules
      If Not String.IsNullOrEmpty(Postoffice) Then
        CM.AddRule(FilterColumns.Account, Postoffice, False, True, False)
        MyBase.SetProperty(FilterColumns.Account, Postoffice)
      End If
      If Not String.IsNullOrEmpty(Mailbox) Then
        CM.AddRule(FilterColumns.Mailbox, Mailbox, False, True, False)
        MyBase.SetProperty(FilterColumns.Mailbox, Mailbox)
      End If
      Call SetAdapter(Tables.Filters, CM, AdapterAccess.ReadWrite, sHost)
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Return the value of the specified column 
    ''' </summary>
    ''' <param name="ColumnId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function GetProperty(ByVal ColumnId As FilterColumns) As String
      Return Me.GetPropertyAsString(ColumnId)
    End Function

    ''' <summary>
    ''' Add a filter when doing a Find
    ''' </summary>
    ''' <param name="ColumnId">The column to filter on</param>
    ''' <param name="ColumnValue">The value that must be matched</param>
    ''' <remarks></remarks>
    Public Overloads Sub AddFilter(ByVal ColumnId As FilterColumns, ByVal ColumnValue As String)
      Call Me.AddFilter(ColumnId, ColumnValue, False)
    End Sub

#End Region

#Region " Shared "

    ''' <summary>
    ''' Delete the specified filter
    ''' </summary>
    ''' <param name="Postoffice"></param>
    ''' <param name="Mailbox"></param>
    ''' <param name="FilterId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DeleteFilter(ByVal Postoffice As String, _
                                        ByVal Mailbox As String, _
                                        ByVal FilterId As String) As Boolean
      Dim bSuccess As Boolean = True

      Try
        ' The provider is built with the same postoffice and mailbox that CM repeats as rules, and
        ' the FilterEntryID rule narrows the delete to one filter. Because FilterProvider is typed
        ' as Filters, the call reaches the cascading Delete below rather than the base one.
        Dim FilterProvider As New Providers.Filters(Postoffice, Mailbox)
        Dim CM As New ColumnMatchingRules
        CM.AddRule(FilterColumns.Account, Postoffice, False, True, False)
        CM.AddRule(FilterColumns.Mailbox, Mailbox, False, True, False)
        CM.AddRule(FilterColumns.FilterEntryID, FilterId, False, True, False)

        bSuccess = FilterProvider.Delete(CM)
      Catch ex As Exception
        ' Any exception during construction or the cascade is reported as False instead of
        ' reaching the caller.
        bSuccess = False
      End Try

      Return bSuccess
    End Function

#End Region

#Region " Overrides "

    ''' <summary>
    ''' Find the first filter matching the specified Criteria
    ''' </summary>
    ''' <param name="Criteria">The matching criteria collection</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function GetFirst(Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
      Return MyBase.GetFirst(Criteria)
    End Function

    ''' <summary>
    ''' Builds a rule on the entry id alone. For example, sFilterId "42" looks for the first row
    ''' whose FilterEntryID is "42".
    ''' </summary>
    Overloads Function GetFirst(ByVal sFilterId As String) As Boolean
      Dim CM As New ColumnMatchingRules
      CM.AddRule(FilterColumns.FilterEntryID, sFilterId, False, True, False)
      Return MyBase.GetFirst(CM)
    End Function

    ''' <summary>
    ''' Delete
    ''' </summary>
    ''' <param name="Criteria"></param>
    ''' <param name="bDeleteFirstOnly"></param>
    ''' <param name="bCommit"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overloads Function Delete(Optional ByVal Criteria As ColumnMatchingRules = Nothing, Optional ByVal bDeleteFirstOnly As Boolean = False, Optional ByVal bCommit As Boolean = True) As Boolean
      ' Delete all the items in this particular filter
      '
      Dim Postoffice As String = Criteria.GetRuleValueById(FilterColumns.Account)
      ' Postoffice and mailbox are read from the criteria so that the child providers below are
      ' scoped to the same account and mailbox as the filters being removed.
      Dim Mailbox As String = Criteria.GetRuleValueById(FilterColumns.Mailbox)

      If FindFirst(Criteria) Then
        Const CriteriaIdCol As FilterColumns = FilterColumns.CriteriaId
        Const FilterIdCol As FilterColumns = FilterColumns.FilterEntryID
        Const RelatedFilterIdCol As FilterColumns = FilterColumns.ActionID

        ' Runs one pass per matching filter row. FindNext advances the same current row that the
        ' GetPropertyAsString calls read.
        Do
          Dim FilterId As String = GetPropertyAsString(FilterIdCol)
          Dim CriteriaId As String = GetPropertyAsString(CriteriaIdCol)
          Dim RelatedFilterId As String = GetPropertyAsString(RelatedFilterIdCol)

          ' The keys fall back in a chain: an empty criteria id takes the filter id, then an empty
          ' action id takes the resulting criteria id. For example, FilterEntryID "F7" with both
          ' other columns empty purges criteria and tasks keyed "F7".
          If String.IsNullOrEmpty(CriteriaId) Then CriteriaId = FilterId
          If String.IsNullOrEmpty(RelatedFilterId) Then RelatedFilterId = CriteriaId

          ' Using disposes each child provider after its Purge, once per loop pass, with the task
          ' provider finishing before the criteria provider.
          Using clFilterCriteria As New Providers.FilterCriteria(CriteriaId, Postoffice, Mailbox)
            Call clFilterCriteria.Purge()

            Using clFilterTask As New Providers.FilterTask(RelatedFilterId, Postoffice, Mailbox)
              Call clFilterTask.Purge()
            End Using
          End Using
        Loop While FindNext()
      End If

      ' Dependent rows are cleared first, then the base Delete removes the filter rows using the
      ' original criteria and flags. This step runs even when FindFirst matched nothing.
      Return MyBase.Delete(Criteria, bDeleteFirstOnly, bCommit)
    End Function

#End Region

  End Class
End Namespace
