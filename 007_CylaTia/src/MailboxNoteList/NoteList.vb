' Lists the items of one mailbox or public folder as a DataView. ListNotes rejects paths
' containing "..", defaults the folder, then calls LoadNoteDVFromProvider. That method opens the
' folder through StoreLibrary, walks its items with FindFirst/FindNext, and fills a Notes table
' through the Get*PropertyForDataRow helpers. FilterTable can later drop rows whose subject fails
' a Like pattern. GetCurrentFolder maps RelativeFolderPath to a disk path under the postoffice
' root, which GetPostofficeRootPath looks up once and caches in PostofficeRootPath.
Imports System.Runtime.InteropServices
Imports CylaTia.Store
Imports CylaTia.Administration

Namespace MailboxNoteList

    <ProgId("NoteLists_NET.NoteList")> _
    Public Class NoteList

        Private Const mTableName As String = "Notes"
        Public Postoffice As String
        Public UserName As String
        Public Password As String
        Public RelativeFolderPath As String ' relative path from the users root directory, e.g. “\Email\subfolder”
        Public SortOrder As String
        Public TopRecord As Int32
        Public RecordsPerPage As Int32
        Public NumRecords As Int32
        Public ParentFolderPath As String
        Public PostofficeRootPath As String
        Public Filter As String = ""
        ''' <summary>
        ''' Holds -1 until StoreFolder_Open returns nonzero, then holds that return value.
        ''' </summary>
        Public IndexResult As Long = -1
        Private UseIndexFiles As Int32

        Private Const ForWriting As Int16 = 2
        Private Const ForReading As Int16 = 1
        Private Const NODE_ELEMENT As Int16 = 1

        ''' <summary>
        ''' MessageDate is the only Date column; the other four hold strings, so sorting on them
        ''' compares text.
        ''' </summary>
        Private Sub AddColumnsMessagesTable(ByRef oTable As DataTable)
            oTable.Columns.Add("MessageID", GetType(String))
            oTable.Columns.Add("Subject", GetType(String))
            oTable.Columns.Add("ModifiedDate", GetType(String))
            oTable.Columns.Add("Size", GetType(String))
            oTable.Columns.Add("MessageDate", GetType(Date))
        End Sub

        ''' <summary>
        ''' Renames any column named "ID", in any letter case, to MessageID, the name the note table
        ''' uses; always returns 0.
        ''' </summary>
        Public Function dvSetColumnNames(ByRef oDVC As DataColumnCollection) As Long

            Dim i As Int32
            Dim sName As String

            For i = 0 To oDVC.Count - 1
                sName = UCase(oDVC.Item(i).ColumnName)
                If sName = "ID" Then
                    oDVC.Item(i).ColumnName = "MessageID"
                End If

            Next i

            Return 0

        End Function

        ''' <summary>
        ''' The field Me.Filter decides whether any filtering happens, while the Filter argument
        ''' supplies the pattern. Rows with a null Subject are kept. Other rows are kept only if the
        ''' lowercased subject matches the lowercased pattern with Like, so "*memo*" keeps "Weekly
        ''' Memo". Always returns 1.
        ''' </summary>
        Public Function FilterTable(ByRef DT As DataTable, ByVal Filter As String) As Int32


            Dim bFilter As Boolean
            Dim bCheck As Boolean

            bFilter = Len(Me.Filter) > 0
            bCheck = True

            For XX As Integer = 0 To DT.Rows.Count - 1

                ' The For bound is fixed when the loop starts, so once deletions shrink the table
                ' this guard stops the index from running past the last row.
                If XX >= DT.Rows.Count Then Exit For

                bCheck = True

                If bFilter Then
                    If DT.Rows(XX).Item("Subject") IsNot DBNull.Value Then
                        If Not LCase(DT.Rows(XX).Item("Subject")) Like LCase(Filter) Then
                            bCheck = False
                        End If
                    End If

                End If

                If Not bCheck Then
                    DT.Rows(XX).Delete()

                    If (DT.Rows.Count = XX) Then
                        Exit For
                    Else
                        ' When Delete removes the row, the next row shifts into index XX; stepping
                        ' back makes the loop examine that row instead of skipping it.
                        XX -= 1
                    End If
                End If

            Next

            Return 1

        End Function

        Public Function GetIntegerPropertyForDataRow(ByVal sPropName As String) As String
            Dim sResult As String
            Dim oStoreItem As New StoreItem
            Dim iResult As Integer

            oStoreItem.MessageClass = 23
            iResult = CInt(oStoreItem.GetProperty("", sPropName))

            sResult = iResult
            Return sResult

        End Function

        Public Function GetPropertyForDataRow(ByVal sPropName As String) As String
            Dim sResult As String
            Dim oStoreItem As New StoreItem

            oStoreItem.MessageClass = 23
            sResult = CStr(oStoreItem.GetProperty("", sPropName))

            ' The raw property text goes through EncodeJSSafeString, so every column filled by
            ' this getter holds the encoded form.
            Return PriraTo.TransferEncoding.EncodeJSSafeString(sResult)

        End Function

        Public Function GetDatePropertyForDataRow(ByVal sPropName As String) As Date
            Dim dResult As Date
            Dim oStoreItem As New StoreItem

            oStoreItem.MessageClass = 23
            dResult = CDate(oStoreItem.GetProperty("", sPropName))

            Return dResult

        End Function

        Private Function LoadNoteDVFromProvider(ByVal Filter As Integer) As DataView

            Dim lResult As Long
            Dim DR As DataRow

            Dim DT As New DataTable(mTableName)

            ' From here on, any runtime error skips to the next statement, so a failing property
            ' read leaves that cell unset instead of aborting the load.
            On Error Resume Next

            AddColumnsMessagesTable(DT)

            ' Reset before each load, so a failed open leaves -1 behind rather than a previous
            ' folder's result.
            IndexResult = -1

            lResult = StoreLibrary.StoreFolder_Open(Me.Postoffice, Me.UserName, Me.RelativeFolderPath, 23, 1)

            ' Any nonzero open result counts as success. On zero, an empty view with the five
            ' columns is returned.
            If (lResult) Then

                IndexResult = lResult

                If StoreLibrary.StoreFolder_FindFirstItem() = 1 Then

                    Do
                        DR = DT.NewRow()

                        DR("MessageID") = GetPropertyForDataRow("ME_ITEM_ID")
                        DR("Subject") = GetPropertyForDataRow("PR_SUBJECT")
                        DR("Size") = GetPropertyForDataRow("SIZE")
                        ' MessageDate is a Date column receiving encoded text; if that text cannot
                        ' be converted, the error is skipped and the cell stays DBNull.
                        DR("MessageDate") = GetPropertyForDataRow("PR_ME_RECEIVED")
                        DR("ModifiedDate") = GetPropertyForDataRow("ME_ITEM_MODIFIEDDATE")
                        DT.Rows.Add(DR)


                    Loop While StoreLibrary.StoreFolder_FindNextItem() = 1

                End If

                lResult = StoreLibrary.StoreFolder_FindClose()

                lResult = StoreLibrary.StoreFolder_Close()
            End If


            Dim OtherView As New DataView(DT)
            Return OtherView

        End Function

        Public Function GetCurrentFolder() As String
            Dim mRelPath As String = RelativeFolderPath

            If String.IsNullOrEmpty(RelativeFolderPath) Then
                mRelPath = "\Notes"
                RelativeFolderPath = mRelPath
            End If

            ' Example: RelativeFolderPath "Notes" becomes "\Notes" and resolves to the postoffice
            ' root plus "\MAILROOT\", UserName and "\Notes".
            If Not Left(mRelPath, 1) = "\" And Not Left(mRelPath, 1) = "/" Then
                mRelPath = "\" & mRelPath
            End If

            ' The public test looks for "\PUBLIC" as a prefix of the stored RelativeFolderPath.
            ' Mid from position 9 drops the 8 characters of "\PUBLIC\", so "\Public\Shared" maps
            ' to the root plus "\PUBROOT\Shared".
            If InStr(1, RelativeFolderPath.ToUpperInvariant(), "\PUBLIC") = 1 Then
                If RelativeFolderPath.ToUpperInvariant() = "\PUBLIC" Then
                    mRelPath = GetPostofficeRootPath() & "\PUBROOT"
                Else
                    mRelPath = GetPostofficeRootPath() & "\PUBROOT\" & Mid(mRelPath, 9)
                End If
            Else
                mRelPath = GetPostofficeRootPath() & "\MAILROOT\" & UserName & mRelPath
            End If

            Return mRelPath

        End Function

        Public Function ListNotes(ByVal Filter As Int32) As DataView

            ' Any ".." in the postoffice, user or folder returns Nothing, so none of these values
            ' can carry a parent-directory step into StoreFolder_Open.
            If InStr(1, Postoffice, "..") Then
                Return Nothing
            End If

            If InStr(1, UserName, "..") Then
                Return Nothing
            End If

            If InStr(1, RelativeFolderPath, "..") Then
                Return Nothing
            End If

            ' An empty folder defaults to "\Inbox" here, while GetCurrentFolder defaults to
            ' "\Notes".
            If Len(RelativeFolderPath) = 0 Then
                RelativeFolderPath = "\Inbox"
            End If

            NumRecords = 0

            On Error Resume Next

            UseIndexFiles = modStore.IndexFilesEnabled()

            Return LoadNoteDVFromProvider(Filter)

        End Function


        Public Function GetMailRoot() As String

            Return Common.GetMailRoot()

        End Function

        Public Function IndexNotes(ByRef ReScan As Boolean) As Int32

            Dim PostofficeRoot As String

            PostofficeRoot = CString(ParentFolderPath)

        End Function

        Private Function GetPostofficeRootPath() As String

            ' The root is fetched from Common.GetPostofficeRoot only while the cached value is
            ' empty, so an empty lookup result is fetched again on the next call.
            If Len(PostofficeRootPath) > 0 Then
                GetPostofficeRootPath = PostofficeRootPath
                Exit Function
            End If

            GetPostofficeRootPath = Common.GetPostofficeRoot(Postoffice)
            PostofficeRootPath = GetPostofficeRootPath

        End Function

    End Class
End Namespace
