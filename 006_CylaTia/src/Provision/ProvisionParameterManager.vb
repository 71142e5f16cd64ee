' Holds provisioning options as an ordered list of name/value pairs in which a name may repeat,
' for example when a delimited string is split into several values. Lookups by name upper-case
' both sides and return either the first match or all matches in insertion order. They return
' Nothing rather than an empty result when no name matches.
Namespace Provision
Public Class ProvisionParameterManager
    Public Parameters As New List(Of ProvisionParameter)

    Public Sub Clear()
        Parameters.Clear()
    End Sub

    ' Adds a new provisioning parameter to the collection
    Public Sub SetItemsFromString(ByVal Name As String, ByVal Values As String, Optional ByVal Delimiter As String = Nothing, Optional ByVal AllowDuplicates As Boolean = True)

        Try
            If Delimiter IsNot Nothing Then
                ' Each split piece becomes its own parameter under the same name; for example,
                ' Values "a;b" with Delimiter ";" adds two entries named Name, with values "a" and
                ' "b".
                SetItemsFromStringArray(Name, Split(Values, Delimiter))
            Else
                Parameters.Add(New ProvisionParameter(Name, Values))
            End If
        Catch ex As Exception

        End Try


    End Sub

    Public Function ItemExists(ByVal Name As String) As Boolean
        For Each p As ProvisionParameter In Parameters
            ' Compares the stored names with =, without the upper-casing that the Get methods
            ' apply.
            If p.Name = Name Then
                Return True
            End If
        Next 
        Return False
    End Function

    Public Sub SetItem(ByVal Name As String, ByVal Value As String, Optional ByVal AllowDuplicates As Boolean = True)
        ' With AllowDuplicates False, the first value stored under a name is kept and later ones
        ' are dropped silently.
        If Not AllowDuplicates Then
            If ItemExists(Name) Then
                Exit Sub
            End If
        End If

        Parameters.Add(New ProvisionParameter(Name, Value))
    End Sub

    Public Sub SetItemsFromStringArray(ByVal Name As String, ByVal Values() As String)
        Try
            For Each sValue As String In Values
                Dim prop As New ProvisionParameter(Name, sValue)
                Parameters.Add(prop)
            Next
        Catch ex As Exception

        End Try

    End Sub

    Public Function GetItemByName(ByVal strName As String) As String
        GetItemByName = Nothing
        Dim sName As String = UCase(strName)
        For Each p As ProvisionParameter In Parameters
            If UCase(p.Name) = sName Then
                Return p.Value
            End If
        Next
    End Function

    Public Function GetItemsByName(ByVal strName As String) As List(Of String)
        GetItemsByName = Nothing
        Dim matches As New List(Of String)

        Dim sName As String = UCase(strName)
        For Each p As ProvisionParameter In Parameters
            If UCase(p.Name) = sName Then
                matches.Add(p.Value)
            End If
        Next
        ' Callers must check for Nothing, because no match gives Nothing rather than an empty
        ' list.
        If matches.Count > 0 Then
            Return matches
        End If
    End Function

    Public Function GetItemsArrayByName(ByVal strName As String) As String()
        GetItemsArrayByName = Nothing
        Dim matches As List(Of String) = GetItemsByName(strName)
        If matches IsNot Nothing Then
            Return matches.ToArray()
        End If
    End Function
End Class
End Namespace
