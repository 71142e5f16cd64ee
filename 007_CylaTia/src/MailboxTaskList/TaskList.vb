' Builds a DataView of task items from a mailbox folder through StoreLibrary, one row per item
' that passes a status or due-date filter. ListTasks rejects names containing "..", defaults the
' folder to "\Inbox" and calls LoadTaskDVFromProvider. That method opens the folder, walks it with
' FindFirstItem/FindNextItem, and reads each item's properties through ItemMatchesFilter and the
' Get…PropertyForDataRow helpers, which are called only inside that walk. It then closes the
' iteration and the folder. Other members map folder names to physical paths under the postoffice
' root, normalise contact-style columns, filter rows by full name and append XML elements.
Imports System.Xml

Namespace MailboxTaskList
<System.Runtime.InteropServices.ProgId("TaskLists_NET.TaskList")> _
Public Class TaskList
    Private Const mTableName As String = "Tasks"

    Public Postoffice As String
    Public UserName As String
    Public Password As String
    Public RelativeFolderPath As String
    Public SortOrder As String
    Public TopRecord, RecordsPerPage, NumRecords As Integer
    Public ParentFolderPath As String
    Public PostofficeRootPath As String
    Public Filter As String = ""
    ''' <summary>
    ''' Starts at -1 and is reset to -1 on each load. It receives the StoreFolder_Open result when
    ''' that result is non-zero.
    ''' </summary>
    Public IndexResult As Long = -1
    Dim UseIndexFiles As Integer
    Const ForWriting As Short = 2
    Const ForReading As Short = 1

    Const NODE_ELEMENT As Short = 1

    ''' <summary>
    ''' Defines the task table's columns. LoadTaskDVFromProvider fills exactly these names, so a
    ''' column added here also needs a matching assignment there.
    ''' </summary>
    Private Sub AddColumnsMessagesTable(ByRef oTable As DataTable)
        oTable.Columns.Add("MessageID", GetType(String))
        oTable.Columns.Add("Subject", GetType(String))
        oTable.Columns.Add("Importance", GetType(String))
        oTable.Columns.Add("ModifiedDate", GetType(String))
        oTable.Columns.Add("Status", GetType(Integer))
        oTable.Columns.Add("Attachments", GetType(String))
        oTable.Columns.Add("Size", GetType(String))
        oTable.Columns.Add("ReadStatus", GetType(String))
        oTable.Columns.Add("StartDate", GetType(Date))
        oTable.Columns.Add("DueDate", GetType(Date))
        oTable.Columns.Add("Mileage", GetType(String))
        oTable.Columns.Add("Company", GetType(String))
        oTable.Columns.Add("BillingInformation", GetType(String))
        oTable.Columns.Add("PercentComplete", GetType(Double))
        oTable.Columns.Add("Complete", GetType(String))
        oTable.Columns.Add("TotalWork", GetType(String))
        oTable.Columns.Add("ActualWork", GetType(String))
        oTable.Columns.Add("Sensitivity", GetType(Integer))


    End Sub

    ''' <summary>
    ''' Renames known source columns, compared in uppercase, to display names, then adds any of the
    ''' six contact columns still missing. For example, columns "id" and "FN" become "MessageID" and
    ''' "FullName", and Nickname, Email, PhoneM, PhoneH and PhoneW are appended. The returned
    ''' dwError is never assigned, so it is 0.
    ''' </summary>
    Public Function dvSetColumnNames(ByRef oDVC As DataColumnCollection) As Long
        Dim iLoop As Integer
        Dim bFoundNickname As Boolean = False
        Dim bFoundHomeVoice As Boolean = False
        Dim bFoundWorkVoice As Boolean = False
        Dim bFoundCellPhone As Boolean = False
        Dim bFoundEMail As Boolean = False
        Dim bFoundFullName As Boolean = False
        Dim sCol As String
        Dim dwError As Long

        For iLoop = 0 To oDVC.Count - 1
            sCol = UCase(oDVC.Item(iLoop).ColumnName)
            Select Case sCol
                Case "ID"
                    oDVC.Item(iLoop).ColumnName = "MessageID"
                Case "EMAIL_PREF_INTERNET"
                    oDVC.Item(iLoop).ColumnName = "Email"
                    bFoundEMail = True
                Case "FN"
                    oDVC.Item(iLoop).ColumnName = "FullName"
                    bFoundFullName = True
                Case "NICKNAME"
                    oDVC.Item(iLoop).ColumnName = "Nickname"
                    bFoundNickname = True
                Case "TEL_CELL_VOICE"
                    oDVC.Item(iLoop).ColumnName = "PhoneM"
                    bFoundCellPhone = True
                Case "TEL_HOME_VOICE"
                    oDVC.Item(iLoop).ColumnName = "PhoneH"
                    bFoundHomeVoice = True
                Case "TEL_WORK_VOICE"
                    oDVC.Item(iLoop).ColumnName = "PhoneW"
                    bFoundWorkVoice = True
            End Select
        Next

        If bFoundNickname = False Then
            ' Need to add a nickname column
            oDVC.Add("Nickname", GetType(String))
        End If

        If bFoundEMail = False Then
            ' Need to add an E-Mail address column
            oDVC.Add("Email", GetType(String))
        End If

        If bFoundFullName = False Then
            ' Need to add a full name column
            oDVC.Add("FullName", GetType(String))
        End If
        If bFoundCellPhone = False Then
            oDVC.Add("PhoneM", GetType(String))
        End If

        If bFoundHomeVoice = False Then
            oDVC.Add("PhoneH", GetType(String))
        End If
        If bFoundWorkVoice = False Then
            oDVC.Add("PhoneW", GetType(String))
        End If

        dvSetColumnNames = dwError
    End Function

    ''' <summary>
    ''' Filtering happens only when the Filter field is non-empty, but the pattern comes from the
    ''' Filter parameter. The match is a case-insensitive VB Like test on FullName, so "j*" keeps
    ''' "John" and drops "Mary". Rows with a null FullName are kept. Always returns 1.
    ''' </summary>
    Public Function FilterTable(ByRef DT As DataTable, ByVal Filter As String) As Integer
        Dim Counter As Integer
        Dim Add As Boolean
        Dim bFilter As Boolean


        bFilter = Len(Me.Filter) > 0
        For Counter = 0 To DT.Rows.Count - 1
            Add = True

            ' FULL NAME
            If bFilter Then
                If DT.Rows(Counter).Item("FullName") IsNot DBNull.Value Then
                    If Not LCase(DT.Rows(Counter).Item("FullName")) Like LCase(Filter) Then
                        Add = False
                    End If
                End If
            End If

            If Add = False Then
                ' Remove the row
                DT.Rows(Counter).Delete()
                ' When the deleted row was at the last index the loop ends; otherwise the counter
                ' steps back so the same index is examined again.
                If DT.Rows.Count = Counter Then
                    ' That was the last row
                    Exit For
                Else
                    Counter = Counter - 1
                End If
            Else
            End If
        Next
        FilterTable = 1
    End Function

    ''' <summary>
    ''' Reads the property as an Integer and returns it converted to a String.
    ''' </summary>
    Function GetIntegerPropertyForDataRow(ByVal sPropName As String) As String
        Dim oMsg As New StoreItem
        Dim IntegerValue As Integer


        ' Check the open type
        oMsg.MessageClass = 3

        IntegerValue = oMsg.GetProperty("", sPropName)

        GetIntegerPropertyForDataRow = IntegerValue

    End Function
    Function GetPropertyForDataRow(ByVal sPropName As String) As String
        Dim oMsg As New StoreItem
        Dim sValue As String


        ' Check the open type
        oMsg.MessageClass = 3

        sValue = oMsg.GetProperty("", sPropName)
        ' String values go through the JavaScript-safe encoder before reaching the row.
        GetPropertyForDataRow = ARPDev.TransferEncoding.EncodeJSSafeString(sValue)
    End Function

    Function GetDatePropertyForDataRow(ByVal sPropName As String) As Date
        Dim oMsg As New StoreItem

        ' Check the open type
        oMsg.MessageClass = 3

        GetDatePropertyForDataRow = oMsg.GetProperty("", sPropName)
    End Function

    ''' <summary>
    ''' Filter 0 keeps all items, 1 keeps status 0 or 1, 2 keeps items due before today that are not
    ''' status 2, and 3 keeps status 2. Any other value keeps everything. For example, status 0 with
    ''' a due date of yesterday passes filters 1 and 2.
    ''' </summary>
    Private Function ItemMatchesFilter(ByVal Filter As Integer) As Boolean
        Dim Status As Integer
        Dim DueDate As Date
        ItemMatchesFilter = True
        ' Check the open type
        Dim oStoreItem As StoreItem = New StoreItem
        oStoreItem.MessageClass = 3

        Status = oStoreItem.GetProperty("", "PR_BNP_Status")
        DueDate = oStoreItem.GetProperty("", "PR_BNP_DueDate")

        Select Case Filter
            Case 0
                ' All
                ItemMatchesFilter = True
            Case 1
                ' Active
                ItemMatchesFilter = (Status = 0) Or (Status = 1)
            Case 2
                ' Overdue
                ItemMatchesFilter = (DueDate < Date.Today) And Not (Status = 2)

            Case 3
                ' Complete
                ItemMatchesFilter = (Status = 2)

        End Select

    End Function
    Private Function LoadTaskDVFromProvider(ByVal Filter As Integer) As DataView
        Dim oDataRow As DataRow
        Dim oDataTable As New DataTable(mTableName)
        Dim dwError As Long = 0
        ' Start or due dates equal to any of these three fixed dates are stored as dtNull, and
        ' other dates are shifted by the time-zone offset.
        Dim dtMax As Object = Date.ParseExact("2038-01-18-17-14-07", "yyyy-MM-dd-HH-mm-ss", System.Globalization.CultureInfo.InvariantCulture)
        Dim dtZero As Object = Date.ParseExact("1970-01-01-00-00-00", "yyyy-MM-dd-HH-mm-ss", System.Globalization.CultureInfo.InvariantCulture)
        Dim dtNull As Object = Date.ParseExact("4501-01-01-00-00-00", "yyyy-MM-dd-HH-mm-ss", System.Globalization.CultureInfo.InvariantCulture)
        Try
            AddColumnsMessagesTable(oDataTable)
            IndexResult = -1

            ' Items are read only when this call returns non-zero, and that value is kept in
            ' IndexResult.
            dwError = StoreLibrary.StoreFolder_Open(Postoffice, UserName, RelativeFolderPath, 3, 1)

            If dwError <> 0 Then
                IndexResult = dwError

                ' Need to have an iterator  - initialise it ... 
                Try
                    If StoreLibrary.StoreFolder_FindFirstItem() = 1 Then
                        Dim minutesOffset As Long = 0
                        Dim userTimeZone As InteropTimeZoneInfo
                        userTimeZone = AppointmentItems.GetUserTimeZone(Postoffice, UserName)
                        If Not userTimeZone Is Nothing Then
                            ' The offset is the negated standard UTC offset in minutes, so a zone
                            ' at UTC+1 gives -60. The same value is applied to every item's dates,
                            ' whatever their daylight-saving state.
                            minutesOffset = -userTimeZone.StandardUtcOffset.TotalMinutes
                        End If
                        Do
                            ' An exception on one item skips that item only, and the loop moves on
                            ' to the next.
                            Try
                                If ItemMatchesFilter(Filter) Then
                                    oDataRow = oDataTable.NewRow
                                    oDataRow.Item("MessageID") = GetPropertyForDataRow("ME_ITEM_ID")
                                    Dim startDate As Date = GetDatePropertyForDataRow("PR_BNP_StartDate")
                                    Dim timeOffset As Integer = 0
                                    If Not userTimeZone Is Nothing Then
                                        timeOffset = -userTimeZone.GetUtcOffset(startDate, DateTimeKind.Utc).TotalMinutes
                                    End If
                                    ' A failing start date leaves the column null, and the row is
                                    ' still added.
                                    Try
                                        If startDate = dtMax Or startDate = dtNull Or startDate = dtZero Then
                                            oDataRow.Item("StartDate") = dtNull
                                        Else
                                            oDataRow.Item("StartDate") = modTime.ApplyTimeZoneOffsetToDate(startDate, "", minutesOffset)
                                        End If
                                    Catch
                                    End Try

                                    Try
                                        Dim dueDate As Date = GetDatePropertyForDataRow("PR_BNP_DueDate")
                                        If dueDate = dtMax Or dueDate = dtNull Or dueDate = dtZero Then
                                            oDataRow.Item("DueDate") = dtNull
                                        Else
                                            oDataRow.Item("DueDate") = modTime.ApplyTimeZoneOffsetToDate(dueDate, "", minutesOffset)
                                        End If
                                    Catch
                                    End Try

                                    oDataRow.Item("Subject") = GetPropertyForDataRow("PR_SUBJECT")
                                    oDataRow.Item("Importance") = GetIntegerPropertyForDataRow("PR_IMPORTANCE")
                                    oDataRow.Item("ModifiedDate") = GetPropertyForDataRow("ME_ITEM_MODIFIEDDATE")
                                    oDataRow.Item("Status") = GetPropertyForDataRow("PR_BNP_Status")

                                    oDataRow.Item("Attachments") = GetPropertyForDataRow("PR_ME_NumAttachments")

                                    oDataRow.Item("Size") = GetPropertyForDataRow("PR_MESSAGE_SIZE")
                                    oDataRow.Item("ReadStatus") = GetPropertyForDataRow("PR_ME_ReadStatus")

                                    oDataRow.Item("Mileage") = GetPropertyForDataRow("PR_BNP_Mileage")
                                    oDataRow.Item("Company") = GetPropertyForDataRow("PR_BNP_Companies")
                                    oDataRow.Item("BillingInformation") = GetPropertyForDataRow("PR_BNP_BillingInformation")
                                    oDataRow.Item("PercentComplete") = GetPropertyForDataRow("PR_BNP_PercentComplete")
                                    oDataRow.Item("Complete") = GetPropertyForDataRow("PR_BNP_Complete")
                                    oDataRow.Item("TotalWork") = GetPropertyForDataRow("PR_BNP_TotalWork")
                                    oDataRow.Item("ActualWork") = GetPropertyForDataRow("PR_BNP_ActualWork")
                                    oDataRow.Item("Sensitivity") = GetPropertyForDataRow("PR_SENSITIVITY")
                                    oDataTable.Rows.Add(oDataRow)
                                End If
                            Catch ex As Exception

                            End Try
                        Loop While StoreLibrary.StoreFolder_FindNextItem() = 1
                    Else
                    End If
                Catch ex As Exception

                Finally
                    ' Runs even after an exception, so the iteration is always released before the
                    ' folder is closed.
                    dwError = StoreLibrary.StoreFolder_FindClose()
                End Try
                dwError = StoreLibrary.StoreFolder_Close()
            End If
        Catch ex As Exception

        Finally
            ' Set in Finally, so the caller always gets a DataView, holding whatever rows were
            ' added before any failure.
            LoadTaskDVFromProvider = New DataView(oDataTable)
        End Try
    End Function
    ''' <summary>
    ''' Has a side effect: an empty RelativeFolderPath is set to "\Inbox". A user folder maps under
    ''' MAILROOT, so "Tasks" becomes root\MAILROOT\&lt;UserName&gt;\Tasks. Public folders map under
    ''' PUBROOT: "\Public\Shared" drops its first eight characters and becomes root\PUBROOT\Shared.
    ''' The public test checks RelativeFolderPath itself, so "Public\x" without a leading backslash
    ''' is treated as a user folder.
    ''' </summary>
    Public Function GetCurrentFolder() As String
        Dim sCurrentFolder As String
        sCurrentFolder = RelativeFolderPath
        If Len(RelativeFolderPath) <= 0 Then
            sCurrentFolder = "\Inbox"
            RelativeFolderPath = "\Inbox"
        End If
        If Left(sCurrentFolder, 1) <> "\" And Left(sCurrentFolder, 1) <> "/" Then
            sCurrentFolder = "\" & sCurrentFolder
        End If

        If InStr(1, RelativeFolderPath.ToUpperInvariant, "\PUBLIC") = 1 Then
            ' Is a public folder
            If RelativeFolderPath.ToUpperInvariant = "\PUBLIC" Then
                ' Root
                sCurrentFolder = GetPostofficeRootPath() & "\PUBROOT"
            Else
                sCurrentFolder = GetPostofficeRootPath() & "\PUBROOT\" & Mid(sCurrentFolder, 9)
            End If
        Else
            sCurrentFolder = GetPostofficeRootPath() & "\MAILROOT\" & UserName & sCurrentFolder
        End If

        GetCurrentFolder = sCurrentFolder
    End Function

    ''' <summary>
    ''' Returns Nothing without loading when the postoffice, user name or folder contains "..".
    ''' NumRecords is reset to 0, and errors from the index-setting check are ignored.
    ''' </summary>
    Public Function ListTasks(ByVal Filter As Integer) As DataView
        If InStr(1, Postoffice, "..") Then Exit Function
        If InStr(1, UserName, "..") Then Exit Function
        If InStr(1, RelativeFolderPath, "..") Then Exit Function

        If Len(RelativeFolderPath) = 0 Then RelativeFolderPath = "\Inbox"

        NumRecords = 0

        On Error Resume Next
        UseIndexFiles = modStore.IndexFilesEnabled()

        ListTasks = LoadTaskDVFromProvider(Filter)
    End Function

    Public Function GetMailRoot() As String
        GetMailRoot = Common.GetMailRoot
    End Function

    ''' <summary>
    ''' ReScan is passed by reference, so ScanTasks can change the caller's variable.
    ''' </summary>
    Public Function IndexTasks(ByRef ReScan As Boolean) As Integer
        Dim sParentFolderPath As String
        sParentFolderPath = CString(ParentFolderPath)
        IndexTasks = modStore.ScanTasks(sParentFolderPath, ReScan)
    End Function

    ''' <summary>
    ''' Appends a child element named ElementName holding ElementValue as text. Errors are
    ''' suppressed by On Error Resume Next, so a bad element name adds nothing and raises nothing.
    ''' </summary>
    Public Sub AddElement(ByRef oXMLDOMDoc As Xml.XmlDocument, ByRef oMessageRoot As XmlElement, ByVal ElementName As String, ByVal ElementValue As String)
        On Error Resume Next
        Dim oNode As XmlElement
        oNode = oXMLDOMDoc.CreateNode(CType(NODE_ELEMENT, XmlNodeType), ElementName, "")
        oNode.InnerText = ElementValue
        oMessageRoot.AppendChild(oNode)
        oNode = Nothing
    End Sub

    ''' <summary>
    ''' Resolves the postoffice root once and caches it in PostofficeRootPath. A value set
    ''' beforehand is used without lookup.
    ''' </summary>
    Private Function GetPostofficeRootPath() As String
        If Len(PostofficeRootPath) > 0 Then
            GetPostofficeRootPath = PostofficeRootPath
        Else
            PostofficeRootPath = Common.GetPostofficeRoot(Postoffice)
            GetPostofficeRootPath = PostofficeRootPath
        End If

    End Function
End Class
End Namespace
