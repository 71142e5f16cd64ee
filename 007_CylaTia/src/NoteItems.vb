''' <summary>
''' Fills a NoteItemProps from a StoreItem. ID is read directly, StartDate is read and shifted by
''' the optional time-zone offset, and Subject is read with any error ignored; ModifiedDate is left
''' untouched. Returns 0 if reading or shifting the start date failed, otherwise 1.
''' </summary>
Public Class NoteItems

    Public Structure NoteItemProps
        Dim ID As String
        Dim Subject As String
        Dim ModifiedDate As Int32
        Dim StartDate As Date
    End Structure

    Public Function GetNoteItemProps(ByRef AppProps As NoteItemProps, ByVal oStoreItem As StoreItem, Optional lOffset As Long = 0) As Long

        Dim HadError As Boolean = False

        AppProps.ID = CStr(oStoreItem.GetProperty("", "ME_ITEM_ID"))

        Try : AppProps.StartDate = CDate(oStoreItem.GetProperty("", "PR_BNP_StartDate")) : AppProps.StartDate = ApplyTimeZoneOffsetToDate(AppProps.StartDate, "", CInt(lOffset)) : Catch oEx As Exception : HadError = True : End Try

        Try : AppProps.Subject = CStr(oStoreItem.GetProperty("", "PR_SUBJECT")) : Catch oEx As Exception : End Try

        If Not HadError Then : Return 1 : End If
        Return 0

    End Function

End Class
