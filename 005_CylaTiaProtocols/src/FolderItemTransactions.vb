' Holds sync changes as two parallel lists, and AddItem appends each create-or-update entry with
' its choice at the same index.
Imports CylaTia.Protocols.EWS

Class FolderItemTransactions

    Public CreateOrUpdateTypeList As New List(Of SyncFolderItemsCreateOrUpdateType)
    Public Choice As New List(Of ItemsChoiceType1)

    ''' <summary>
    ''' Count reads Choice only, so it matches the pair count while lists change only through
    ''' AddItem.
    ''' </summary>
    Public Function Count() As Integer
        Return Choice.Count
    End Function

    Public Sub AddItem(ByVal createOrUpdate As SyncFolderItemsCreateOrUpdateType, ByVal itemChoice As ItemsChoiceType1)

        CreateOrUpdateTypeList.Add(createOrUpdate)
        Choice.Add(itemChoice)

    End Sub

End Class
