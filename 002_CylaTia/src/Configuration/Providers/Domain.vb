Imports CylaTia.Configuration.Schemas
Imports CylaTia.Configuration.AdapterBase

Namespace Configuration.Providers
  ''' <summary>
  ''' Provider over the Domain table; its columns are named by SMTPDomainColumns.
  ''' </summary>
  Public Class Domain
    Inherits ProviderBase

#Region " Sub New "

    ''' <summary>
    ''' Scope may be Nothing; it is passed to the base constructor as given.
    ''' </summary>
    Public Sub New(Optional ByVal Scope As ColumnMatchingRules = Nothing, Optional ByVal sHost As String = Nothing)
      MyBase.New(Tables.Domain, Scope, AdapterAccess.ReadWrite, sHost)
    End Sub

    Public Sub New(ByVal Postoffice As String, Optional ByVal sHost As String = Nothing)
      Dim CM As New ColumnMatchingRules
      ' An empty Postoffice adds no rule and sets no property, so the scope is not narrowed to a
      ' postoffice.
      If Not String.IsNullOrEmpty(Postoffice) Then
        CM.AddRule(SMTPDomainColumns.Account, Postoffice, False, True, False)
        SetProperty(SMTPDomainColumns.Account, Postoffice)
      End If
      Call SetAdapter(Tables.Domain, CM, AdapterAccess.ReadWrite, sHost)
    End Sub


#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Return the value of the specified column 
    ''' </summary>
    ''' <param name="ColumnId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function GetProperty(ByVal ColumnId As SMTPDomainColumns) As String
      Return Me.GetPropertyAsString(ColumnId)
    End Function

    ''' <summary>
    ''' Add a filter when doing a Find
    ''' </summary>
    ''' <param name="ColumnId">The column to filter on</param>
    ''' <param name="ColumnValue">The value that must be matched</param>
    ''' <remarks></remarks>
    Public Overloads Sub AddFilter(ByVal ColumnId As SMTPDomainColumns, ByVal ColumnValue As String)
      Call Me.AddFilter(ColumnId, ColumnValue, False)
    End Sub

    ''' <summary>
    ''' Create a domain record
    ''' </summary>
    ''' <param name="Values">Details of the domain name</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function Add(ByVal Values As ColumnValues, Optional ByVal bCommit As Boolean = True) As Boolean
      ' Unlike the Postoffice/Domain overload, no values are checked or filled in here.
      Return MyBase.Add(Values, bCommit)
    End Function

    ''' <summary>
    ''' Create a domain record
    ''' </summary>
    ''' <param name="Postoffice"></param>
    ''' <param name="Domain"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overloads Function Add( _
                           ByVal Postoffice As String, _
                           ByVal Domain As String, _
                           Optional ByVal bCommit As Boolean = True) As Boolean

      Dim Values As New ColumnValues
      ' Both Postoffice and Domain must be non-empty; otherwise nothing is written and False is
      ' returned.
      If Not String.IsNullOrEmpty(Postoffice) And Not String.IsNullOrEmpty(Domain) Then
        Values.AddValue(SMTPDomainColumns.Account, Postoffice, False, True)
        Values.AddValue(SMTPDomainColumns.DomainName, Domain, False, True)
        ' New domains are always created with Status 1, passed as a Long.
        Values.AddValue(SMTPDomainColumns.Status, 1L, False, True)
        Return MyBase.Add(Values, bCommit)
      Else
        Return False
      End If
    End Function

#End Region

  End Class
End Namespace
