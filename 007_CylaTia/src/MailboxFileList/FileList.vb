' Lists the items of one mailbox folder as rows of a DataView. Postoffice, UserName and
' RelativeFolderPath must be set before ListFiles is called. ListFiles reads the mailbox's time
' zone, opens the folder through StoreLibrary and walks its items with FindFirstItem and
' FindNextItem. It fills a table whose columns AddColumnsMessagesTable defines. The property
' helpers pass no item ID, and ListFiles calls them only inside that walk.
#Region "Using References"
Imports System.Runtime.InteropServices
Imports CylaTia.Messages
Imports CylaTia.Administration
Imports PriraTo
#End Region

Namespace MailboxFileList
<ProgId("FileLists_NET.FileList")> Public Class FileList

#Region "Member Variables"
    ''' <summary>
    ''' Stays -1 until ListFiles runs, then holds the raw StoreFolder_Open result, where nonzero is
    ''' treated as an opened folder.
    ''' </summary>
    Public IndexResult As Long = -1
    Public Postoffice As String
#End Region

#Region "Public Properties"
    Public UserName As String
    Public RelativeFolderPath As String
#End Region


#Region "Private Methods"

    Private Sub AddColumnsMessagesTable(ByRef oTable As DataTable)
        oTable.Columns.Add("Name", GetType(String))
        oTable.Columns.Add("Size", GetType(Integer))
        oTable.Columns.Add("Type", GetType(String))
        oTable.Columns.Add("ModifiedDate", GetType(DateTime))
        oTable.Columns.Add("ID", GetType(String))
        oTable.Columns.Add("AttachmentName", GetType(String))

    End Sub

    Public Function GetPropertyForDataRow(ByVal sPropName As String) As String
        ' A failing lookup does not raise, so execution continues with Ret unset.
        On Error Resume Next
        Dim oStore As New StoreItem
        oStore.MessageClass = 4
        Dim Ret As String
        Ret = oStore.GetProperty("", sPropName)
        Return TransferEncoding.EncodeJSSafeString(Ret)

    End Function


    ''' <summary>
    ''' On Error comes after the StoreItem is created, so only the lookup's errors are swallowed. A
    ''' failed lookup returns DateTime's default value.
    ''' </summary>
    Public Function GetDatePropertyForDataRow(ByVal sPropName As String) As DateTime
        Dim oStore As New StoreItem

        On Error Resume Next
        oStore.MessageClass = 4
        Dim Ret As DateTime
        Ret = oStore.GetProperty("", sPropName)
        GetDatePropertyForDataRow = Ret
    End Function

    ''' <summary>
    ''' Returns the number as text, which the Integer Size column converts back; a failed lookup
    ''' gives "0".
    ''' </summary>
    Public Function GetIntegerPropertyForDataRow(ByVal sPropName As String) As String
        On Error Resume Next
        Dim oStore As New StoreItem
        oStore.MessageClass = 4
        Dim Ret As Integer
        Ret = oStore.GetProperty("", sPropName)
        Return CStr(Ret)
    End Function

    Private Function GetPostofficeRootPath() As String
        Return Common.GetPostofficeRoot(Postoffice)
    End Function

#End Region

#Region "Public Methods"
    Public Function ListFiles() As DataView

        Dim nOpenFolderReturnValue As Long

        Dim oRow As DataRow
        Dim oTable As DataTable
        Dim oView As DataView = Nothing

        oTable = New DataTable("Files")

        Dim TZOffset As Long = 0, TZMinutes As Long = 0, sTimeZone As String = ""

        Using oMailbox As New Mailbox
            oMailbox.Postoffice = Postoffice
            oMailbox.MailboxName = UserName
            sTimeZone = oMailbox.GetTimeZone
        End Using

        Dim oTimeZone As InteropTimeZoneInfo
        oTimeZone = modTimeZone.GetTimeZonebyID(sTimeZone)

        ' Falls back to the current time zone when the mailbox's zone ID is not recognised.
        If (oTimeZone Is Nothing) Then
            oTimeZone = modTimeZone.GetCurrentTimeZone()
        End If

        Dim ts As TimeSpan

        ' The offset is taken once, for the present moment, and added to every item's date: at
        ' UTC+2, TZOffset is 120, so a stored 10:00 is listed as 12:00.
        ts = oTimeZone.GetUtcOffset(Now, DateTimeKind.Local)
        TZOffset = ts.TotalMinutes

        AddColumnsMessagesTable(oTable)

        ' Reset before the open, so an open that raises leaves -1 rather than the previous call's
        ' value.
        IndexResult = -1

        nOpenFolderReturnValue = StoreLibrary.StoreFolder_Open(Postoffice, _
        UserName, RelativeFolderPath, 4, 1 _
        )

        IndexResult = nOpenFolderReturnValue

        ' A zero result skips the walk, and an empty view with all six columns is returned.
        If nOpenFolderReturnValue <> 0 Then

            ' Errors inside the walk are ignored, so a row is still added with whatever columns
            ' were set before the failure.
            On Error Resume Next

            Dim oRow2 As DataRow, sMessageID As String
            Dim oMessage As CylaTia.Messages.MailMessage
            Dim oDataSet As DataSet
            Dim sAttachmentType As String
            Dim sExt As String

            If StoreLibrary.StoreFolder_FindFirstItem = 1 Then
                Do
                    oRow = oTable.NewRow

                    sMessageID = GetPropertyForDataRow("ME_ITEM_ID")
                    oMessage = New CylaTia.Messages.MailMessage

                    ' For .MAI items, Name comes from the loaded message's subject. Type and
                    ' AttachmentName come from the first two columns of the first attachment row.
                    If (IsMAIFile(sMessageID)) Then
                        oMessage.UserName = UserName
                        oMessage.RelativeFolderPath = RelativeFolderPath.Replace("/", "\")
                        oMessage.MessageID = sMessageID
                        oMessage.Postoffice = Postoffice
                        oDataSet = oMessage.GetAttachments(True, False)
                        oRow2 = oDataSet.Tables(0).Rows(0)
                        oMessage.GetMessage(True, True, False, True, True, True, Common.GetBlockRemoteImages() = 1, "")

                        If oMessage.Subject Is Nothing Then
                            oRow("Name") = ""
                        Else
                            oRow("Name") = oMessage.Subject
                        End If


                        oRow("Type") = oRow2.Item(0)
                        oRow("AttachmentName") = oRow2.Item(1)
                    Else
                        oRow("Name") = GetPropertyForDataRow("ME_ITEM_ID")
                        ' Takes the text after the last dot, so "photo.Final.JPG" gives "jpg" and
                        ' "image/jpg". A name with no dot yields the whole name, which ends up as
                        ' "file".
                        sAttachmentType = GetPropertyForDataRow("ME_ITEM_ID").Split(".")(GetPropertyForDataRow("ME_ITEM_ID").Split(".").Length - 1)
                        sExt = LCase(sAttachmentType)
                        If sExt = "jpg" Or sExt = "gif" Or sExt = "bmp" Then
                            oRow("Type") = "image/" + sExt
                        Else
                            oRow("Type") = "file"
                        End If

                        oRow("AttachmentName") = ""
                    End If

                    oRow("Size") = GetIntegerPropertyForDataRow("PR_MESSAGE_SIZE")
                    oRow("ModifiedDate") = GetDatePropertyForDataRow("PR_LAST_MODIFIED_DATE").AddMinutes(TZOffset)
                    oRow("ID") = GetPropertyForDataRow("ME_ITEM_ID")
                    oTable.Rows.Add(oRow)


                Loop While StoreLibrary.StoreFolder_FindNextItem = 1
            End If

            ' FindClose runs before Close. Their results overwrite the local value unchecked, so
            ' IndexResult keeps the open result.
            nOpenFolderReturnValue = StoreLibrary.StoreFolder_FindClose()

            nOpenFolderReturnValue = StoreLibrary.StoreFolder_Close()

        End If

        oView = New DataView(oTable)
        Return oView

    End Function

    Private Function IsMAIFile(ByVal filename As String) As Boolean
        ' Compares the last dot-separated part case-insensitively, so "a.Mai" matches, and so does
        ' a bare "mai" with no dot.
        Return UCase(filename.Split(".")(filename.Split(".").Length - 1)) = "MAI"
    End Function

#End Region

End Class
End Namespace
