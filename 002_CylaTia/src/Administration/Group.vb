Imports CylaTia.Administration.Providers
Imports CylaTia.Configuration.Schemas

Namespace Administration
''' <summary>
''' Wraps the Group configuration provider. The properties are the search criteria and receive
''' each record found; an empty string or -1 means "any".
''' </summary>
<CLSCompliant(True)> Public Class Group
    Inherits ProviderAdapterBase

    Public Property Host() As String
    Public Property GroupName() As String = ""
    Public Property GroupFile() As String = ""
    Public Property GroupStatus() As Long = -1
    Public Property Postoffice() As String = ""
    Public Property RecipientAddress() As String = ""

    Public Overrides Sub ProviderInit()
        If ProviderObject Is Nothing Then
            ProviderObject = New Configuration.Providers.Group(CType(Nothing, Configuration.AdapterBase.ColumnMatchingRules), Host)
        End If
    End Sub

    ''' <summary>
    ''' The provider takes Host in ProviderInit, so there is no current host to set.
    ''' </summary>
    Public Function SetHost() As Integer
        Return RETVAL_SUCCESS
    End Function

    Private Function GetMatchingRules() As Configuration.AdapterBase.ColumnMatchingRules
        Dim Rules As New Configuration.AdapterBase.ColumnMatchingRules
        If Not String.IsNullOrEmpty(GroupName) Then Rules.AddRule(GroupColumns.GroupName, GroupName, False, True, False)
        If Not String.IsNullOrEmpty(GroupFile) Then Rules.AddRule(GroupColumns.GroupFile, GroupFile, False, True, False)
        If Not String.IsNullOrEmpty(Postoffice) Then Rules.AddRule(GroupColumns.Postoffice, Postoffice, False, True, False)
        If Not String.IsNullOrEmpty(RecipientAddress) Then Rules.AddRule(GroupColumns.RecipientAddress, RecipientAddress, False, True, False)
        Rules.AddRule(GroupColumns.GroupStatus, GroupStatus, False, True)
        If Rules.Count = 0 Then Rules = Nothing
        Return Rules
    End Function

    Private Sub GetProperties()
        GroupName = ProviderObject.GetPropertyAsString(GroupColumns.GroupName, "")
        GroupFile = ProviderObject.GetPropertyAsString(GroupColumns.GroupFile, "")
        GroupStatus = ProviderObject.GetPropertyAsInteger(GroupColumns.GroupStatus, 0)
        Postoffice = ProviderObject.GetPropertyAsString(GroupColumns.Postoffice, "")
        RecipientAddress = ProviderObject.GetPropertyAsString(GroupColumns.RecipientAddress, "")
    End Sub

    Public Function FindFirstGroup() As Integer
        ProviderInit()
        If ProviderObject.FindFirst(GetMatchingRules()) Then
            GetProperties()
            Return RETVAL_SUCCESS
        End If
        Return RETVAL_ERROR
    End Function

    ''' <summary>Continues the enumeration FindFirstGroup started on this instance.</summary>
    Public Function FindNextGroup() As Integer
        ProviderInit()
        If ProviderObject.FindNext() Then
            GetProperties()
            Return RETVAL_SUCCESS
        End If
        Return RETVAL_ERROR
    End Function

    Public Function AddGroup() As Integer
        Dim Values As New Configuration.AdapterBase.ColumnValues
        ProviderInit()
        Values.AddValue(GroupColumns.GroupName, GroupName, False, True)
        Values.AddValue(GroupColumns.GroupFile, GroupFile, False, True)
        Values.AddValue(GroupColumns.GroupStatus, GroupStatus, False, True)
        Values.AddValue(GroupColumns.Postoffice, Postoffice, False, True)
        Values.AddValue(GroupColumns.RecipientAddress, RecipientAddress, False, True)
        Return If(ProviderObject.Add(Values, True), RETVAL_SUCCESS, RETVAL_ERROR)
    End Function

    ''' <summary>Removes every group matching the current properties.</summary>
    Public Function RemoveGroup() As Integer
        ProviderInit()
        Return If(ProviderObject.Delete(GetMatchingRules(), False, True), RETVAL_SUCCESS, RETVAL_ERROR)
    End Function

End Class
End Namespace
