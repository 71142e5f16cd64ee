Imports CylaTia.Administration.Providers
Imports CylaTia.Configuration.Schemas

Namespace Administration
''' <summary>
''' Wraps the Filters configuration provider for one postoffice or mailbox. The properties are
''' the search criteria and receive each filter found; an empty string or -1 means "any".
''' </summary>
<CLSCompliant(True)> Public Class Filter
    Inherits ProviderAdapterBase

    ''' <summary>How the criteria of a filter combine.</summary>
    Public Enum FilterOperators
        OperatorAnd = 0
    End Enum

    Public Property Host() As String
    Public Property FilterEntryID() As String = ""
    Public Property CriteriaID() As String = ""
    Public Property ActionID() As String = ""
    Public Property Description() As String = ""
    Public Property Note() As String = ""
    Public Property Status() As Long = -1
    Public Property Postoffice() As String = ""
    Public Property Mailbox() As String = ""

    ''' <summary>The provider's scope, and so its table, comes from Postoffice and Mailbox at the first call.</summary>
    Public Overrides Sub ProviderInit()
        If ProviderObject Is Nothing Then
            ProviderObject = New Configuration.Providers.Filters(Postoffice, Mailbox, Host)
        End If
    End Sub

    Private Function GetMatchingRules() As Configuration.AdapterBase.ColumnMatchingRules
        Dim Rules As New Configuration.AdapterBase.ColumnMatchingRules
        If Not String.IsNullOrEmpty(FilterEntryID) Then Rules.AddRule(FilterColumns.FilterEntryID, FilterEntryID, False, True, False)
        If Not String.IsNullOrEmpty(CriteriaID) Then Rules.AddRule(FilterColumns.CriteriaID, CriteriaID, False, True, False)
        If Not String.IsNullOrEmpty(ActionID) Then Rules.AddRule(FilterColumns.ActionID, ActionID, False, True, False)
        If Not String.IsNullOrEmpty(Description) Then Rules.AddRule(FilterColumns.Description, Description, False, True, False)
        If Not String.IsNullOrEmpty(Note) Then Rules.AddRule(FilterColumns.Note, Note, False, True, False)
        If Not String.IsNullOrEmpty(Postoffice) Then Rules.AddRule(FilterColumns.Account, Postoffice, False, True, False)
        If Not String.IsNullOrEmpty(Mailbox) Then Rules.AddRule(FilterColumns.Mailbox, Mailbox, False, True, False)
        Rules.AddRule(FilterColumns.Status, Status, False, True)
        If Rules.Count = 0 Then Rules = Nothing
        Return Rules
    End Function

    Private Sub GetProperties()
        FilterEntryID = ProviderObject.GetPropertyAsString(FilterColumns.FilterEntryID, "")
        CriteriaID = ProviderObject.GetPropertyAsString(FilterColumns.CriteriaID, "")
        ActionID = ProviderObject.GetPropertyAsString(FilterColumns.ActionID, "")
        Description = ProviderObject.GetPropertyAsString(FilterColumns.Description, "")
        Note = ProviderObject.GetPropertyAsString(FilterColumns.Note, "")
        Status = ProviderObject.GetPropertyAsInteger(FilterColumns.Status, 0)
        Postoffice = ProviderObject.GetPropertyAsString(FilterColumns.Account, "")
        Mailbox = ProviderObject.GetPropertyAsString(FilterColumns.Mailbox, "")
    End Sub

    Public Function FindFirstFilter() As Integer
        ProviderInit()
        If ProviderObject.FindFirst(GetMatchingRules()) Then
            GetProperties()
            Return RETVAL_SUCCESS
        End If
        Return RETVAL_ERROR
    End Function

    ''' <summary>Continues the enumeration FindFirstFilter started on this instance.</summary>
    Public Function FindNextFilter() As Integer
        ProviderInit()
        If ProviderObject.FindNext() Then
            GetProperties()
            Return RETVAL_SUCCESS
        End If
        Return RETVAL_ERROR
    End Function

    ''' <summary>
    ''' Adds a filter to the postoffice or mailbox. With empty criteria and action ids, readers
    ''' take "CRT" plus the filter id for both.
    ''' </summary>
    Public Shared Function CreateFilter(ByVal Description As String, ByVal Status As Long, ByVal Note As String, ByVal Postoffice As String, ByVal Mailbox As String, ByVal CriteriaID As String, ByVal FilterEntryID As String, ByVal DefaultOperator As FilterOperators, Optional ByVal sHost As String = "") As Integer
        Dim Values As New Configuration.AdapterBase.ColumnValues
        Values.AddValue(FilterColumns.FilterEntryID, FilterEntryID, False, True)
        Values.AddValue(FilterColumns.Status, Status, False, True)
        Values.AddValue(FilterColumns.CriteriaID, CriteriaID, False, True)
        Values.AddValue(FilterColumns.Description, Description, False, True)
        Values.AddValue(FilterColumns.Note, Note, False, True)
        Values.AddValue(FilterColumns.DefaultOperator, CLng(DefaultOperator), True, True)
        Values.AddValue(FilterColumns.Account, Postoffice, False, True)
        Values.AddValue(FilterColumns.Mailbox, Mailbox, False, True)
        Using oProvider As New Configuration.Providers.Filters(Postoffice, Mailbox, sHost)
            Return If(oProvider.Add(Values, True), RETVAL_SUCCESS, RETVAL_ERROR)
        End Using
    End Function

    ''' <summary>
    ''' The VBScript of an advanced criteria: "criteria\&lt;id&gt;.vbs" beside the criteria tables of
    ''' the postoffice, or of the server when Postoffice is empty. Without bFullPath only the file
    ''' name is returned.
    ''' </summary>
    Public Shared Function GetScriptPath(ByVal CriteriaID As String, ByVal Postoffice As String, Optional ByVal bFullPath As Boolean = True, Optional ByVal sHost As String = "") As String
        Dim sFile As String = CriteriaID & ".vbs"
        If Not bFullPath Then Return sFile
        Dim sFolder As String = GetMailConfigDirectory(sHost)
        If String.IsNullOrEmpty(Postoffice) Then
            sFolder = sFolder & "\filters\criteria"
        Else
            sFolder = sFolder & "\postoffices\" & Postoffice & "\rules\criteria"
        End If
        Return sFolder & "\" & sFile
    End Function

    ''' <summary>1 when the criteria has a script, else 0.</summary>
    Public Shared Function GetFilterAdvancedScriptStatus(ByVal CriteriaID As String, ByVal Postoffice As String, Optional ByVal sHost As String = "") As Integer
        If String.IsNullOrEmpty(CriteriaID) Then Return 0
        Return If(System.IO.File.Exists(GetScriptPath(CriteriaID, Postoffice, True, sHost)), 1, 0)
    End Function

    ''' <summary>The script text, or "" when the criteria has none.</summary>
    Public Shared Function LoadScript(ByVal CriteriaID As String, ByVal Postoffice As String, Optional ByVal sHost As String = "") As String
        Dim sPath As String = GetScriptPath(CriteriaID, Postoffice, True, sHost)
        If Not System.IO.File.Exists(sPath) Then Return ""
        Return System.IO.File.ReadAllText(sPath)
    End Function

End Class
End Namespace
