' Loads the contacts of one mailbox folder into a DataTable exposed as a DataView, then filters
' it, turns it into address suggestions or display/value lists, and moves contacts in and out as
' CSV text. A caller sets the public fields (Postoffice, UserName, RelativeFolderPath, Filter,
' FilterParameters, GroupMode) and calls ListContacts, which builds the table through
' AddColumnsMessagesTable and LoadDVFromIndex, may append group rows, and prunes rows with
' FilterTable. GetAddressAutoSuggestions and GetAddressesDS consume that view afterwards.
' FilterParameters is shared state: it decides which extra columns exist, which store properties
' are read, which columns the filter tests and how display text is built. ExportContacts
' overwrites FilterParameters and GroupMode before listing, while ImportContacts parses a CSV file
' with GetRow and saves each non-empty line as a Contact.
Imports CylaTia.Common
Imports System.Xml
Imports CylaTia.Administration
Imports System.Web
Imports PriraTo
Imports System.Text.RegularExpressions

Namespace MailboxContact

    ''' <summary>
    ''' Exposed to COM under the ProgId Contacts_NET.Contacts. All input travels in public fields,
    ''' so one instance carries its settings from call to call, including the changes that
    ''' ListContacts and ExportContacts make to them.
    ''' </summary>
    <System.Runtime.InteropServices.ProgId("Contacts_NET.Contacts")>
    Public Class ContactsEx
        ''' <summary>
        ''' Postoffice and UserName pick the mailbox for every store, group and contact call.
        ''' ListContacts returns Nothing if either of them, or RelativeFolderPath, contains two dots
        ''' in a row.
        ''' </summary>
        Public Postoffice As String
        Public UserName As String
        Public Password As String
        ''' <summary>
        ''' Folder relative to the mailbox, expected to begin with a backslash. ListContacts and
        ''' GetCurrentFolder replace an empty value with \Inbox and write it back here.
        ''' </summary>
        Public RelativeFolderPath As String
        Public SortOrder As String
        Public TopRecord As Integer
        Public RecordsPerPage As Integer
        ''' <summary>
        ''' Reset to 0 at the start of each ListContacts call.
        ''' </summary>
        Public NumRecords As Integer
        Public ParentFolderPath As String
        ''' <summary>
        ''' Cache for GetPostofficeRootPath. Once it is filled it is returned as it stands, so
        ''' changing Postoffice afterwards does not change the root used for folder paths unless
        ''' this field is cleared.
        ''' </summary>
        Public PostofficeRootPath As String

        ''' <summary>
        ''' Search text applied by FilterTable during ListContacts. When it is empty or "*", every
        ''' row is kept.
        ''' </summary>
        Public Filter As String = ""
        ''' <summary>
        ''' Comma-separated column names; spaces around each name are ignored. When set, these names
        ''' are added as columns, and LoadDVFromIndex reads only those properties plus Email.
        ''' FilterTable then matches only those columns, and GetAddressesDS and
        ''' GetAddressAutoSuggestions build display text from them. Example: "FullName, PhoneM".
        ''' </summary>
        Public FilterParameters As String = ""
        ''' <summary>
        ''' A nonzero value makes ListContacts append one row per contact group, with ObjectType 20,
        ''' after the folder's contacts.
        ''' </summary>
        Public GroupMode As Integer = 0
        ''' <summary>
        ''' Folder handle from the last LoadDVFromIndex call whose open returned nonzero, or -1 when
        ''' the open failed or returned 0.
        ''' </summary>
        Public IndexResult As Long = -1

        ''' <summary>
        ''' Set by ListContacts from IndexFilesEnabled() on each call.
        ''' </summary>
        Private UseIndexFiles As Integer

        Const ForWriting As Short = 2
        Const ForReading As Short = 1
        Const NODE_ELEMENT As Short = 1

        ''' <summary>
        ''' Adds the fixed contact columns, then one String column per name in FilterParameters,
        ''' split on commas and trimmed. Example: with "FullName, Company" the FullName column
        ''' already exists, so its DuplicateNameException is swallowed and only Company is added.
        ''' The parameter shadows the field of the same name; LoadDVFromIndex passes the field.
        ''' </summary>
        Private Sub AddColumnsMessagesTable(ByRef oTable As DataTable, Optional ByVal FilterParameters As String = "")
            oTable.Columns.Add("MessageID", GetType(String))
            oTable.Columns.Add("Email", GetType(String))
            oTable.Columns.Add("LastName", GetType(String))
            oTable.Columns.Add("FirstName", GetType(String))
            oTable.Columns.Add("Title", GetType(String))
            oTable.Columns.Add("MiddleName", GetType(String))
            oTable.Columns.Add("FullName", GetType(String))
            oTable.Columns.Add("FullName_Unicode", GetType(String))
            oTable.Columns.Add("VCardID", GetType(String))
            oTable.Columns.Add("Nickname", GetType(String))
            oTable.Columns.Add("Nickname_Unicode", GetType(String))
            oTable.Columns.Add("PhoneW", GetType(String))
            oTable.Columns.Add("PhoneH", GetType(String))
            oTable.Columns.Add("PhoneM", GetType(String))
            oTable.Columns.Add("Business", GetType(String))
            oTable.Columns.Add("Business_Unicode", GetType(String))
            oTable.Columns.Add("Department", GetType(String))
            oTable.Columns.Add("Groups", GetType(String))
            ' ObjectType tells entries apart: LoadDVFromIndex writes 0 for contacts and
            ' ListContacts writes 20 for group rows.
            oTable.Columns.Add("ObjectType", GetType(Int32))
            ' This is an Int32 column, so the store's modified-date string is converted when a row
            ' is filled. A value that does not convert makes that row's fill throw, and
            ' LoadDVFromIndex skips the row.
            oTable.Columns.Add("ModifiedDate", GetType(Int32))
            oTable.Columns.Add("Categories", GetType(String))
            ' Filled only by LoadDVFromIndex when bGetVCardProperties is set and FilterParameters
            ' is empty, as 1 or 0. Otherwise it stays DBNull.
            oTable.Columns.Add("HasPicture", GetType(Int32))

            If FilterParameters <> "" Then
                Dim Params() As String
                Dim sParam As String
                Dim oException As Exception

                Params = FilterParameters.Split(",")
                sParam = ""

                If Params.Length > 0 Then
                    For Each sParam In Params
                        sParam = Trim(sParam)

                        Try
                            oTable.Columns.Add(sParam, GetType(String))
                        Catch oException
                            ' If the column already exists, it will raise an error.
                        End Try

                    Next

                End If
            End If
        End Sub

        ''' <summary>
        ''' Renames columns of an existing collection, compared in upper case, to the names this
        ''' class uses: ID becomes MessageID, EMAIL_PREF_INTERNET becomes Email, FN becomes
        ''' FullName, NICKNAME becomes Nickname, and the three TEL_*_VOICE names become PhoneM,
        ''' PhoneH and PhoneW. Each of the last six targets that no rename produced is then added as
        ''' an empty String column. Example: columns id and fn become MessageID and FullName, and
        ''' Nickname, Email, PhoneM, PhoneH and PhoneW are added. A missing ID adds no MessageID. No
        ''' return value is set, so it returns 0.
        ''' </summary>
        Public Function dvSetColumnNames(ByRef oDVC As DataColumnCollection) As Long
            Dim sColName As String
            Dim s As Integer
            Dim HasNickname As Boolean = False
            Dim HasEmail As Boolean = False
            Dim HasHome As Boolean = False
            Dim HasMobile As Boolean = False
            Dim HasBusiness As Boolean = False
            Dim HasFullName As Boolean = False

            For s = 0 To oDVC.Count - 1
                sColName = UCase(oDVC(s).ColumnName)
                Select Case sColName
                    Case "ID"
                        oDVC(s).ColumnName = "MessageID"
                    Case "EMAIL_PREF_INTERNET"
                        oDVC(s).ColumnName = "Email"
                        HasEmail = True

                    Case "FN"
                        oDVC(s).ColumnName = "FullName"
                        HasFullName = True

                    Case "NICKNAME"
                        oDVC(s).ColumnName = "Nickname"
                        HasNickname = True

                    Case "TEL_CELL_VOICE"
                        oDVC(s).ColumnName = "PhoneM"
                        HasMobile = True

                    Case "TEL_HOME_VOICE"
                        oDVC(s).ColumnName = "PhoneH"
                        HasHome = True

                    Case "TEL_WORK_VOICE"
                        oDVC(s).ColumnName = "PhoneW"
                        HasBusiness = True

                End Select
            Next

            If Not HasNickname Then oDVC.Add("Nickname", GetType(String))
            If Not HasEmail Then oDVC.Add("Email", GetType(String))
            If Not HasFullName Then oDVC.Add("FullName", GetType(String))
            If Not HasMobile Then oDVC.Add("PhoneM", GetType(String))
            If Not HasHome Then oDVC.Add("PhoneH", GetType(String))
            If Not HasBusiness Then oDVC.Add("PhoneW", GetType(String))

        End Function

        ''' <summary>
        ''' Deletes in place every row that does not match Filter, then returns 1. Each tested
        ''' non-null column is checked with PatternMatches, and one match keeps the row. When both
        ''' Filter and FilterParameters are non-empty, the tested columns are those listed in
        ''' FilterParameters. Otherwise they are FullName_Unicode, Nickname_Unicode, Email and
        ''' PhoneM. A Nothing table is left alone.
        ''' </summary>
        Public Function FilterTable(ByRef DT As DataTable, ByVal Filter As String) As Integer
            ' Filtering needs the instance's Filter field to be non-empty and the Filter argument
            ' to differ from "*". When filtering is off, every row keeps DoAdd True and nothing is
            ' deleted.
            Dim DoFilter As Boolean = Len(Me.Filter) > 0 And Filter <> "*"
            Dim DoAdd As Boolean

            If Not IsNothing(DT) Then
                DoAdd = False
                For i As Integer = 0 To DT.Rows.Count - 1

                    DoAdd = True
                    If DoFilter Then
                        ' An exception inside the tests, such as a FilterParameters name with no
                        ' column in the table, leaves DoAdd as it stood. A row whose check throws
                        ' before any match is therefore deleted.
                        Try
                            If Not String.IsNullOrEmpty(Filter) And Not String.IsNullOrEmpty(FilterParameters) Then
                                Dim ParameterString As String = ""
                                Dim Params() As String
                                Dim Param As String
                                Params = FilterParameters.Split(",")
                                DoAdd = False
                                If Params.Length <= 0 Then
                                Else
                                    For Each Param In Params
                                        Param = Trim(Param)
                                        ' A row is kept if any listed column matches. Example:
                                        ' with "FullName, PhoneM", a filter found only in the
                                        ' phone number still keeps the row.
                                        If DT.Rows(i)(Param) IsNot DBNull.Value Then
                                            If PatternMatches(DT.Rows(i)(Param), Filter) Then
                                                DoAdd = True
                                            End If
                                        End If
                                    Next
                                End If
                            Else
                                DoAdd = False
                                If DT.Rows(i)("FullName_Unicode") IsNot DBNull.Value Then
                                    If PatternMatches(DT.Rows(i)("FullName_Unicode"), Filter) Then
                                        DoAdd = True
                                    End If
                                End If

                                If DT.Rows(i)("Nickname_Unicode") IsNot DBNull.Value Then
                                    If PatternMatches(DT.Rows(i)("Nickname_Unicode"), Filter) Then
                                        DoAdd = True
                                    End If
                                End If

                                If DT.Rows(i)("Email") IsNot DBNull.Value Then
                                    If PatternMatches(DT.Rows(i)("Email"), Filter) Then
                                        DoAdd = True
                                    End If
                                End If

                                If DT.Rows(i)("PhoneM") IsNot DBNull.Value Then
                                    If PatternMatches(DT.Rows(i)("PhoneM"), Filter) Then
                                        DoAdd = True
                                    End If
                                End If

                            End If
                        Catch ex As Exception

                        End Try

                    End If

                    ' For rows still in the Added state, as every row built by LoadDVFromIndex and
                    ' ListContacts is, Delete removes the row outright and the next row moves down
                    ' to index i. Stepping i back makes the loop test it next. Example: with rows
                    ' 0 to 3 and row 1 deleted, old row 2 becomes row 1 and is tested on the
                    ' following pass.
                    If Not DoAdd Then
                        DT.Rows(i).Delete()
                        ' The For bound was fixed when the loop began. Once deletions leave no row
                        ' at index i, the loop must end here, or the next pass would index past
                        ' the last row.
                        If DT.Rows.Count = i Then Exit For
                        i = i - 1
                    End If
                Next
            End If
            Return 1
        End Function

        ''' <summary>
        ''' Reads one property through a new StoreItem, passing an empty item argument, and returns
        ''' it passed through EncodeJSSafeString. Table cells filled this way hold that encoded form
        ''' rather than the raw store value.
        ''' </summary>
        Public Function GetPropertyForDataRow(ByVal sPropName As String) As String

            Dim oStoreItem As New StoreItem
            Dim sRetval As String

            oStoreItem.MessageClass = 1

            sRetval = oStoreItem.GetProperty("", sPropName)
            Return TransferEncoding.EncodeJSSafeString(sRetval)
        End Function

        ''' <summary>
        ''' Maps a column name of this class to the store property that LoadDVFromIndex reads for
        ''' it, for example Postcode to PR_POSTAL_CODE. A name not listed yields an empty string,
        ''' and that empty string is still passed on to the property read.
        ''' </summary>
        Private Function GetStorePropName(ByVal PropName As String) As String
            GetStorePropName = ""
            Select Case PropName
                Case "Email" : GetStorePropName = "PR_EMAIL_ADDRESS"
                Case "FullName" : GetStorePropName = "PR_DISPLAY_NAME"
                Case "LastName" : GetStorePropName = "PR_SURNAME"
                Case "FirstName" : GetStorePropName = "PR_GIVEN_NAME"
                Case "MiddleName" : GetStorePropName = "PR_MIDDLE_NAME"
                Case "Title" : GetStorePropName = "PR_TITLE"
                Case "Prefix" : GetStorePropName = "PR_DISPLAY_NAME_PREFIX"
                Case "Nickname" : GetStorePropName = "PR_NICKNAME"
                Case "PhoneW" : GetStorePropName = "PR_OFFICE_TELEPHONE_NUMBER"
                Case "PhoneH" : GetStorePropName = "PR_HOME_TELEPHONE_NUMBER"
                Case "PhoneM" : GetStorePropName = "PR_CELLULAR_TELEPHONE_NUMBER"
                Case "Business" : GetStorePropName = "PR_COMPANY_NAME"
                Case "Department" : GetStorePropName = "PR_DEPARTMENT_NAME"
                Case "PhonePager" : GetStorePropName = "PR_PAGER_TELEPHONE_NUMBER"
                Case "PhoneFax" : GetStorePropName = "PR_BUSINESS_FAX_NUMBER"
                Case "Birthday" : GetStorePropName = "PR_BIRTHDAY"
                Case "Assistant" : GetStorePropName = "PR_ASSISTANT"
                Case "Homepage" : GetStorePropName = "PR_BUSINESS_HOME_PAGE"
                Case "Messenger" : GetStorePropName = "PR_MSMESSENGER"
                Case "Country" : GetStorePropName = "PR_COUNTRY"
                Case "Locality" : GetStorePropName = "PR_LOCALITY"
                Case "Postcode" : GetStorePropName = "PR_POSTAL_CODE"
                Case "StreeAddress" : GetStorePropName = "PR_STREET_ADDRESS"
                Case "Province" : GetStorePropName = "PR_STATE_OR_PROVINCE"
                Case "Notes" : GetStorePropName = "PR_NOTE_UNICODE"
            End Select
        End Function


        ''' <summary>
        ''' Builds a fresh Contacts table from the store folder and always assigns dvCylaTia, even
        ''' when the folder can't be opened; the view is then empty. An item that throws while being
        ''' read is skipped, and the remaining items are still loaded.
        ''' </summary>
        Private Function LoadDVFromIndex(ByRef dvCylaTia As DataView, ByVal sFolderPath As String, ByRef oMEAOSP As StoreFolders, Optional ByVal bGetVCardProperties As Boolean = False) As DataView
            Dim hQuery As Long

            Dim oDT As New DataTable("Contacts")
            Dim oDR As DataRow

            ' The table's extra columns and the properties read below both come from
            ' FilterParameters, so each listed name is both a column and a store read.
            AddColumnsMessagesTable(oDT, FilterParameters)

            hQuery = 0

            ' IndexResult stays -1 unless the folder below opens with a nonzero handle.
            IndexResult = -1

            Dim oStoreItem As New StoreItem

            Try
                ' The folder is opened from the Postoffice, UserName and RelativeFolderPath
                ' fields. If the open throws, it is logged under LIST_CONTACTS-LoadDVFromIndex and
                ' treated like a zero handle, which skips the reading and closing below.
                hQuery = oStoreItem.OpenFolder(Postoffice, UserName, RelativeFolderPath, 1, 1)
            Catch ex As Exception
                LogAction(11, "LIST_CONTACTS-LoadDVFromIndex", Postoffice, UserName, "", 0, 0)
                hQuery = 0
            End Try

            If hQuery <> 0 Then
                Try
                    IndexResult = hQuery

                    ' Items are walked with FindFirstItem and FindNextItem until either returns
                    ' something other than 1. The property reads for a row sit between these calls
                    ' and pass no item identifier, so they must stay inside the loop, before the
                    ' next advance.
                    If StoreLibrary.StoreFolder_FindFirstItem() = 1 Then
                        Do
                            ' A failure anywhere while filling a row drops only that row, because
                            ' Rows.Add is reached only after every read has succeeded.
                            Try
                                oDR = oDT.NewRow

                                ' When FilterParameters is set, only Email and the listed
                                ' properties are read. Email is read here whenever the list does
                                ' not already contain "email" in any letter case, so the Email
                                ' column is filled either way.
                                If (FilterParameters.Length > 0) Then
                                    If InStr(FilterParameters, "email", CompareMethod.Text) = 0 Then
                                        oDR("Email") = GetPropertyForDataRow("PR_EMAIL_ADDRESS")
                                    End If

                                    Dim Params() As String
                                    Dim sParam As String
                                    Params = FilterParameters.Split(",")
                                    sParam = ""
                                    Dim sParamValue As String
                                    sParamValue = ""

                                    If Params.Length > 0 Then
                                        For Each sParam In Params
                                            sParam = Trim(sParam)

                                            ' Each listed name goes through GetStorePropName. For
                                            ' FullName, Nickname and Business, the MIME-decoded
                                            ' value also goes into the matching _Unicode column.
                                            ' Example: "FullName, PhoneM" reads PR_DISPLAY_NAME
                                            ' and PR_CELLULAR_TELEPHONE_NUMBER and fills FullName,
                                            ' FullName_Unicode and PhoneM.
                                            sParamValue = GetPropertyForDataRow(GetStorePropName(sParam))

                                            oDR(sParam) = sParamValue
                                            If sParam = "FullName" Or sParam = "Nickname" Or sParam = "Business" Then
                                                oDR(sParam & "_Unicode") = TransferEncoding.DecodeMIMEHeader(sParamValue, "UTF-8", False, False)
                                            End If
                                        Next
                                    End If

                                Else

                                    ' Without FilterParameters a fixed set is read: the email
                                    ' address, display name, nickname, three phone numbers and
                                    ' company. The display name and nickname also get decoded
                                    ' _Unicode copies.
                                    oDR("Email") = GetPropertyForDataRow("PR_EMAIL_ADDRESS")
                                    oDR("FullName") = GetPropertyForDataRow("PR_DISPLAY_NAME")
                                    oDR("FullName_Unicode") = TransferEncoding.DecodeMIMEHeader(oDR("FullName"), "UTF-8", False, False)
                                    oDR("Nickname") = GetPropertyForDataRow("PR_NICKNAME")
                                    oDR("Nickname_Unicode") = TransferEncoding.DecodeMIMEHeader(oDR("Nickname"), "UTF-8", False, False)
                                    oDR("PhoneM") = GetPropertyForDataRow("PR_CELLULAR_TELEPHONE_NUMBER")
                                    oDR("PhoneH") = GetPropertyForDataRow("PR_HOME_TELEPHONE_NUMBER")
                                    oDR("PhoneW") = GetPropertyForDataRow("PR_OFFICE_TELEPHONE_NUMBER")
                                    oDR("Business") = GetPropertyForDataRow("PR_COMPANY_NAME")
                                    ' Business_Unicode receives the Business value unchanged,
                                    ' without the MIME decoding applied to FullName and Nickname.
                                    oDR("Business_Unicode") = oDR("Business")
                                    ' The photo check uses a second StoreItem and only asks
                                    ' whether PR_ATTACHMENT_CONTACTPHOTO is non-empty.
                                    If bGetVCardProperties Then
                                        Dim oStoreItem2 As New StoreItem
                                        oStoreItem2.MessageClass = 1
                                        If Not String.IsNullOrEmpty(oStoreItem2.GetProperty("", "PR_ATTACHMENT_CONTACTPHOTO")) Then
                                            oDR("HasPicture") = 1
                                        Else
                                            oDR("HasPicture") = 0
                                        End If
                                    End If
                                    ' Categories has its own Try, so a failing read leaves the
                                    ' cell DBNull but keeps the row.
                                    Try
                                        oDR("Categories") = GetPropertyForDataRow("PR_CATEGORIES")
                                    Catch ex As Exception

                                    End Try
                                End If

                                ' MessageID, ModifiedDate and ObjectType 0 are set on both
                                ' branches.
                                oDR("MessageID") = GetPropertyForDataRow("ME_ITEM_ID")
                                oDR("ModifiedDate") = GetPropertyForDataRow("ME_ITEM_MODIFIEDDATE")
                                oDR("ObjectType") = 0
                                oDT.Rows.Add(oDR)

                            Catch ex As Exception

                            End Try

                        Loop Until (StoreLibrary.StoreFolder_FindNextItem() <> 1)
                    End If

                    ' FindClose runs after the walk. CloseFolder runs after that even if the walk
                    ' threw, because the outer Try ends before it.
                    hQuery = StoreLibrary.StoreFolder_FindClose()

                Catch ex As Exception

                End Try

                hQuery = oStoreItem.CloseFolder()
            End If

            ' The view wraps the new table, so rows that FilterTable later deletes through
            ' dvCurrentFolder.Table disappear from the view as well.
            dvCylaTia = New DataView(oDT)
            Return dvCylaTia
        End Function

        ''' <summary>
        ''' Builds the absolute folder path from RelativeFolderPath. An empty value becomes \Inbox
        ''' and is stored back, and a missing leading slash or backslash is added. A path whose
        ''' upper-cased RelativeFolderPath starts with \PUBLIC maps under &lt;root&gt;\PUBROOT; any
        ''' other path goes under &lt;root&gt;\MAILROOT\&lt;UserName&gt;. Example: "Contacts" for
        ''' user ann gives &lt;root&gt;\MAILROOT\ann\Contacts.
        ''' </summary>
        Public Function GetCurrentFolder() As String
            Dim sFolderPath As String

            sFolderPath = RelativeFolderPath
            If Len(RelativeFolderPath) <= 0 Then
                sFolderPath = "\Inbox"
                RelativeFolderPath = "\Inbox"
            End If

            If Left(sFolderPath, 1) <> "\" And Left(sFolderPath, 1) <> "/" Then sFolderPath = "\" & sFolderPath

            ' The public test is made on RelativeFolderPath, not on the slash-prefixed copy, so
            ' "Public\Shared" without a leading backslash is treated as a mailbox folder.
            If (InStr(1, RelativeFolderPath.ToUpperInvariant(), "\PUBLIC") = 1) Then

                If RelativeFolderPath.ToUpperInvariant() = "\PUBLIC" Then
                    sFolderPath = GetPostofficeRootPath() & "\PUBROOT"
                Else
                    ' Mid from position 9 drops the eight characters of "\Public\", so
                    ' "\Public\Shared" gives <root>\PUBROOT\Shared.
                    sFolderPath = GetPostofficeRootPath() & "\PUBROOT\" & Mid(sFolderPath, 9)
                End If
            Else
                sFolderPath = GetPostofficeRootPath() & "\" & "MAILROOT\" & UserName & sFolderPath
            End If
            Return sFolderPath
        End Function

        ''' <summary>
        ''' Builds the contact view for the configured folder. It loads the folder through
        ''' LoadDVFromIndex, appends group rows when GroupMode is nonzero, then applies FilterTable
        ''' with the Filter field. It returns Nothing when a path field contains "..", when the
        ''' folder path does not start with a backslash, or on an unexpected error, which is logged
        ''' as LIST_CONTACTS-DOM_CREATION_ERROR. Failures in the group and filter steps are
        ''' swallowed, so the view may come back without group rows or unfiltered.
        ''' </summary>
        Public Function ListContacts(Optional ByVal bGetVCardProperties As Boolean = False) As System.Data.DataView
            ' Rejecting ".." in any of the three fields keeps the folder paths built from them
            ' from climbing out of the mailbox directories.
            If InStr(1, Postoffice, "..") Then Return Nothing
            If InStr(1, UserName, "..") Then Return Nothing
            If InStr(1, RelativeFolderPath, "..") Then Return Nothing

            Dim sFolderPath As String = ""
            Dim oContact As New Contact
            Dim oMEAOSP As StoreFolders
            Dim oDR As DataRow

            ListContacts = Nothing

            sFolderPath = RelativeFolderPath
            If Len(RelativeFolderPath) <= 0 Then
                sFolderPath = "\Inbox"
                RelativeFolderPath = "\Inbox"
            End If
            NumRecords = 0

            Try
                Dim dvWrk, dvCurrentFolder As DataView
                Dim CurrentFolder As String

                oMEAOSP = New StoreFolders
                dvCurrentFolder = Nothing

                ' Only a backslash is accepted as the first character here, while GetCurrentFolder
                ' also accepts a forward slash. A path such as "/Inbox" therefore ends the call
                ' with Nothing.
                If Left(sFolderPath, 1) <> "\" Then
                    ListContacts = Nothing
                    Exit Function
                End If

                sFolderPath = GetPostofficeRootPath() & "\" & "MAILROOT\" & UserName & sFolderPath
                UseIndexFiles = IndexFilesEnabled()

                CurrentFolder = GetCurrentFolder()

                ' LoadDVFromIndex assigns dvCurrentFolder through its ByRef argument, so the view
                ' exists even when the folder could not be opened.
                LoadDVFromIndex(dvCurrentFolder, CurrentFolder, oMEAOSP, bGetVCardProperties)

                ' add groups folders for group mode list.
                If GroupMode <> 0 Then
                    ' dvWrk is for group folders.
                    Dim oGroups As New ContactGroups
                    ' The group list is read from the same mailbox and relative folder.
                    oGroups.Postoffice = Postoffice
                    oGroups.UserName = UserName
                    oGroups.RelativeFolderPath = RelativeFolderPath

                    Try
                        dvWrk = New DataView()

                        dvWrk = oGroups.ListGroups("")

                        If Not IsNothing(dvWrk) Then

                            For Each oSourceRow As DataRow In dvWrk.Table.Rows
                                Try
                                    oDR = dvCurrentFolder.Table.NewRow
                                    ' Each group becomes a row: the group ID as MessageID, and the
                                    ' group name as FullName, decoded FullName_Unicode and Email.
                                    ' FilterTable and the address methods can therefore match a
                                    ' group by its name. A group whose row fails to build is
                                    ' skipped.
                                    If oSourceRow("ID") Is DBNull.Value Then
                                        oDR("MessageID") = ""
                                    Else
                                        oDR("MessageID") = oSourceRow("ID")
                                    End If
                                    If oSourceRow("Name") Is DBNull.Value Then
                                        oDR("FullName") = ""
                                    Else
                                        oDR("FullName") = oSourceRow("Name")
                                        oDR("FullName_Unicode") = TransferEncoding.DecodeMIMEHeader(oDR("FullName"), "UTF-8", False, False)
                                    End If
                                    If oSourceRow("Name") Is DBNull.Value Then
                                        oDR("Email") = ""
                                    Else
                                        oDR("Email") = oSourceRow("Name")
                                    End If
                                    oDR("ObjectType") = 20
                                    oDR("ModifiedDate") = oSourceRow("ModifiedDate")
                                    dvCurrentFolder.Table.Rows.Add(oDR)
                                Catch ex As Exception

                                End Try
                            Next
                        End If
                    Catch ex As Exception

                    End Try

                End If

                Try
                    ' Filtering runs after the groups are appended, so group rows are kept or
                    ' deleted by the same rules as contacts.
                    FilterTable(dvCurrentFolder.Table, Filter)
                Catch ex As Exception

                End Try
                ListContacts = dvCurrentFolder
            Catch oException As Exception
                Console.WriteLine("CylaTia - ListContacts(): DOMDocument object creation error(" & Err.Number & "): " _
                    & Err.Description)
                LogAction(11, "LIST_CONTACTS-DOM_CREATION_ERROR", Postoffice, UserName, "", 0, 0)
                Err.Number = 0
                ListContacts = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Gets address information for autosuggestion based on a collection of contacts, and a collection of addresses.  This 
        ''' loops through the contacts collection and adds extra information to the supplied addresses collection.
        ''' </summary>
        ''' <param name="DV">DataView containing contacts</param>
        ''' <param name="PartialAddress">First part of email address</param>
        ''' <param name="Suggestions">Sorted list containing suggested addresses - key is actual address and value is formatted display name</param>
        ''' <returns>1</returns>
        ''' <remarks>
        ''' Look up contact information for any contacts matching the partially-supplied address.
        ''' For example, given a partial address of "user@exa" this function would add a suggestion like 
        ''' <pre>     "Display Name" <user@example.net></pre>
        ''' to the suggestions, even though the partialy supplied address "user@exa" would potentially never match a nickname or fullname
        ''' field, nor would the partial address be listed in the contact's address list.  The partial address must match either 
        ''' the email address, nickname or fullname fields to be a suggestion match.
        ''' To determine if the match is in any field (as opposed to only the address beginning with the partial address), a regular 
        ''' expression is used with the "ISMATCH" to determine if the match character occurs anywhere in the email address, nickname 
        ''' or fullname fields.
        ''' </remarks>
        Public Shared Function GetAddressAutoSuggestions(ByRef DV As DataView, ByVal PartialAddress As String, ByRef Suggestions As SortedList, Optional ByVal FilterParameters As String = "") As Integer
            'user, display name

            Dim sContactNameEx As String = Nothing, sContactNickname As String = Nothing, sContactName As String = Nothing
            Dim I As Integer
            Dim sContactAddress As String
            Dim sFilterList() As String
            Dim sFilterParam As String
            Dim sParamValue As String
            Dim sFilterValue As String
            Dim Ismatch1, ismatch2, ismatch3 As Boolean

            ' The partial address is matched literally, wherever it occurs in a field.
            If PartialAddress IsNot Nothing Then
                PartialAddress = Regex.Escape(PartialAddress)
            End If

            ' Each contact is handled in its own Try, so a failing contact is logged and skipped.
            ' Only rows with a non-null Email can give a suggestion. Suggestions are keyed by that
            ' address, so an address already present is not added again.
            For I = 0 To DV.Count - 1
                sContactAddress = Nothing
                sContactName = Nothing
                sContactNickname = Nothing
                sContactNameEx = Nothing
                Try
                    If DV.Item(I).Item("Email") IsNot DBNull.Value Then
                        sContactAddress = DV.Item(I).Item("Email")
                        ' With FilterParameters set, the display value is built from the decoded
                        ' non-empty values of the listed columns, joined with ", ". The match is
                        ' tested on the address and on that joined text. Example: "FullName,
                        ' PhoneM" with the values Ann Lee and 555 gives "Ann Lee, 555".
                        If FilterParameters <> "" Then

                            sFilterValue = ""
                            sFilterParam = ""
                            sFilterList = FilterParameters.Split(",")
                            If sFilterList.Length > 0 Then
                                sParamValue = ""
                                For Each sFilterParam In sFilterList
                                    sFilterParam = Trim(sFilterParam)
                                    sParamValue = DV.Item(I).Item(sFilterParam)
                                    If sParamValue IsNot DBNull.Value And sParamValue <> "" Then
                                        sParamValue = TransferEncoding.DecodeMIMEHeader(sParamValue, "UTF-8", False, False)
                                        sFilterValue = sFilterValue & sParamValue & ", "

                                    End If

                                Next

                                ' Only the &#39; sequence is turned back into an apostrophe; other
                                ' encoded characters stay as they are.
                                If (InStr(sFilterValue, "&#39", CompareMethod.Binary) > 0) Then
                                    sFilterValue = Replace(sFilterValue, "&#39;", "'")
                                End If
                                If Right(sFilterValue, 2) = ", " Then
                                    'trim off the ", " from the end.
                                    sFilterValue = Left(sFilterValue, sFilterValue.Length - 2)
                                End If
                            End If

                            ismatch1 = False
                            ismatch2 = False

                            If (Not sContactAddress Is Nothing) Then
                                ismatch1 = Regex.IsMatch(sContactAddress, PartialAddress, RegexOptions.IgnoreCase)
                            End If

                            If sFilterValue <> "" Then
                                ismatch2 = Regex.IsMatch(sFilterValue, PartialAddress, RegexOptions.IgnoreCase)
                            End If

                            If (ismatch1 = True) Or (ismatch2 = True) Then
                                If Not Suggestions.ContainsKey(sContactAddress) Then
                                    Suggestions.Add(sContactAddress, sFilterValue)
                                End If
                            End If

                        Else

                            ' Without FilterParameters, the display name is the decoded FullName,
                            ' or the address itself when FullName is null.
                            If DV.Item(I).Item("FullName") IsNot DBNull.Value Then
                                sContactName = TransferEncoding.DecodeMIMEHeader(DV.Item(I).Item("FullName"), "UTF-8", False, False)
                            Else
                                sContactName = sContactAddress
                            End If

                            If (InStr(sContactName, "&#39", CompareMethod.Binary) > 0) Then
                                sContactName = Replace(sContactName, "&#39;", "'")
                            End If
                            If DV.Item(I).Item("NickName") IsNot DBNull.Value Then
                                sContactNickname = Trim(TransferEncoding.DecodeMIMEHeader(DV.Item(I).Item("NickName"), "UTF-8", False, False))
                            End If
                            If (InStr(sContactNickname, "&#39", CompareMethod.Binary) > 0) Then
                                sContactNickname = Replace(sContactNickname, "&#39;", "'")
                            End If
                            ismatch1 = False
                            ismatch2 = False
                            ismatch3 = False

                            If (Not sContactAddress Is Nothing) Then
                                ismatch1 = Regex.IsMatch(sContactAddress, PartialAddress, RegexOptions.IgnoreCase)
                            End If

                            If (Not sContactName Is Nothing) Then
                                ismatch2 = Regex.IsMatch(sContactName, PartialAddress, RegexOptions.IgnoreCase)
                            End If

                            If (Not sContactNickname Is Nothing) Then
                                ismatch3 = Regex.IsMatch(sContactNickname, PartialAddress, RegexOptions.IgnoreCase)
                            End If

                            If (ismatch1 = True) Or (ismatch2 = True) Or (ismatch3 = True) Then

                                If sContactName.Length > 0 Then
                                    sContactNameEx = """" & sContactName & """"
                                End If
                                If (Not sContactNickname Is Nothing) Then
                                    If Regex.IsMatch(sContactNickname, PartialAddress, RegexOptions.IgnoreCase) Then
                                        If sContactNickname.Length > 0 Then
                                            If String.IsNullOrEmpty(sContactNameEx) Then
                                                sContactNameEx = """" & sContactNickname & """"
                                            Else
                                                sContactNameEx = sContactNameEx & " " & "(" & sContactNickname & ")"
                                            End If
                                        End If
                                    End If
                                End If
                                If String.IsNullOrEmpty(sContactNameEx) Then
                                    sContactNameEx = "<" & sContactAddress & ">"
                                Else
                                    sContactNameEx = sContactNameEx & " " & "<" & sContactAddress & ">"
                                End If

                                If Not Suggestions.ContainsKey(sContactAddress) Then
                                    Suggestions.Add(sContactAddress, sContactNameEx)
                                End If
                            End If

                        End If

                    End If
                Catch oException As Exception
                    'Caught an exception on a particular contact.  Log an error but skip that contact.
                    LogException(oException, "CylaTia", "")
                End Try
            Next

            ' Returns 1 whatever happened; results are reported only through Suggestions.
            Return 1
        End Function

        ''' <summary>
        ''' Turns a contact view into a table of Display and Value pairs inside a new DataSet, and
        ''' returns Nothing for a Nothing view. Rows are read from the view's underlying table, so a
        ''' Sort or RowFilter on the view has no effect on order or membership.
        ''' </summary>
        Public Function GetAddressesDS(ByRef oContactsDV As DataView, Optional ByVal FilterParameters As String = "") As DataSet
            Dim sAddress As String = Nothing, sContactName As String = Nothing, sParamValue As String
            Dim oContactRowCollection As DataRowCollection
            Dim oDT As New DataTable("Addresses")
            Dim oDS As DataSet
            Dim oRow As DataRow
            Dim oContactRow As DataRow
            Dim sFilterList() As String
            Dim sFilterParam As String

            oDT.Columns.Add("Display", GetType(String))
            oDT.Columns.Add("Value", GetType(String))

            If IsNothing(oContactsDV) Then
                Return Nothing
            End If

            oContactRowCollection = oContactsDV.Table.Rows

            For Each oContactRow In oContactRowCollection

                oRow = oDT.NewRow()
                sFilterList = FilterParameters.Split(",")

                ' With FilterParameters, every contact gives a row. Value is the Email when
                ' present, and Display is the decoded non-empty values of the listed columns
                ' joined with ", ". A contact with none of those values keeps a null Display, and
                ' one without Email keeps a null Value.
                If (FilterParameters.Length > 0 And sFilterList.Length > 0) Then

                    If (Not oContactRow("Email") Is DBNull.Value) Then
                        sAddress = oContactRow("Email")
                        oRow("Value") = sAddress
                    End If

                    Dim sFilterValue As String = ""

                    For Each sFilterParam In sFilterList

                        Try

                            sFilterParam = Trim(sFilterParam)
                            sParamValue = ""
                            ' A listed name with no column throws here and is skipped, so the
                            ' other listed columns still contribute.
                            If oContactRow(sFilterParam) IsNot DBNull.Value Then
                                sParamValue = oContactRow(sFilterParam)
                                If sParamValue <> "" Then
                                    'this parameter value exists on current row. add it to the filter value
                                    sParamValue = TransferEncoding.DecodeMIMEHeader(sParamValue, "UTF-8", False, False)
                                    sFilterValue = sFilterValue & sParamValue & ", "
                                End If
                            End If
                        Catch ex As Exception

                        End Try

                    Next

                    If (InStr(sFilterValue, "&#39;", CompareMethod.Binary) > 0) Then
                        sFilterValue = Replace(sFilterValue, "&#39;", "'")
                    End If

                    If Right(sFilterValue, 2) = ", " Then
                        'trim off the ", " from the end.
                        oRow("Display") = Left(sFilterValue, sFilterValue.Length - 2)
                    End If

                    oDT.Rows.Add(oRow)

                Else

                    ' Original code with no FilterParameters
                    If (Not oContactRow("Email") Is DBNull.Value) Then
                        ' Without FilterParameters, only contacts with an Email give a row.
                        ' Display is the decoded full name, or the address when FullName is null
                        ' or empty. Value is the address with &#39; turned back into an
                        ' apostrophe.
                        sAddress = oContactRow("Email")
                        sContactName = oContactRow("FullName")
                        If (InStr(sAddress, "&#39;", CompareMethod.Binary) > 0) Then
                            sAddress = Replace(sAddress, "&#39;", "'")
                        End If
                        If (InStr(sContactName, "&#39;", CompareMethod.Binary) > 0) Then
                            sContactName = Replace(sContactName, "&#39;", "'")
                        End If
                        If oContactRow("FullName") Is DBNull.Value Then
                            oRow("Display") = sAddress
                            oRow("Value") = sAddress
                            oDT.Rows.Add(oRow)
                        Else

                            If Len(CStr(oContactRow("FullName"))) <= 0 Then
                                oRow("Display") = sAddress
                                oRow("Value") = sAddress
                                oDT.Rows.Add(oRow)
                            Else
                                oRow("Display") = TransferEncoding.DecodeMIMEHeader(sContactName, "UTF-8", False, False)
                                oRow("Value") = sAddress
                                oDT.Rows.Add(oRow)
                            End If

                        End If
                    End If

                End If

            Next

            oDS = New DataSet
            oDS.Tables.Add(oDT)

            GetAddressesDS = oDS

        End Function

        Public Function GetMailRoot() As String
            GetMailRoot = Common.GetMailRoot()
        End Function

        ''' <summary>
        ''' Reads a CSV contact file at FilePath &amp; FileName, maps header titles to column
        ''' positions, and saves one Contact for each data line that has any of the tested fields
        ''' filled. It returns 1 on success and 0 when the header names none of the key columns
        ''' checked below. It also returns 0, after logging IMPORT_CONTACTS-ERROR, when any step
        ''' raises an error.
        ''' </summary>
        Public Function ImportContacts(ByVal AttachmentContentType As String,
                                ByVal FilePath As String,
                                ByVal FileName As String) As Integer

            Dim oContact As Contact
            Dim sFullName As String, temp As String, temp2 As String
            Dim sLine As String
            Dim Email As Short, EMailW As Integer, LastName As Short, FirstName As Short, Title As Short, FullName As Integer
            Dim MidName As Short, NickName As Short, PhoneW As Short, PhoneH As Short, PhoneM As Short, PhoneWF As Short, PhoneHF As Short
            Dim Business As Short, Department As Short, Groups As Short, PhonePager As Short, Birthday As Short, AssistantName As Short
            Dim Homepage As Short, HomeStreet As Short, HomeCity As Short, HomeState As Short, HomePostcode As Short, HomeCountry As Short
            Dim Notes As Short

            ' Errors jump to ErrorHandler at the end. The file is read with Encoding.Default.
            On Error GoTo ErrorHandler

            Dim oContactFile As New System.IO.FileInfo(FilePath & FileName)
            Dim oContactFileStream As System.IO.StreamReader
            oContactFileStream = New System.IO.StreamReader(oContactFile.OpenRead(), System.Text.Encoding.Default)
            sLine = oContactFileStream.ReadLine()
            Dim I As Integer
            I = 1
            temp = "fill"

            ' Header cells are read left to right at 1-based positions until GetRow returns an
            ' empty cell, so any column after the first empty title is ignored. A position left at
            ' 0 marks an absent column, and GetRow returns an empty string for it. Example: "First
            ' Name,Last Name,E-mail Address" sets FirstName 1, LastName 2 and EMailW 3.
            While Len(temp) > 0
                temp = GetRow(sLine, ",", I)
                Select Case temp.ToUpper()
                    Case "E-MAIL"
                        Email = I
                    Case "E-MAIL ADDRESS"
                        EMailW = I
                    Case "LAST NAME"
                        LastName = I
                    Case "FIRST NAME"
                        FirstName = I
                    Case "TITLE"
                        Title = I
                    Case "NAME"
                        FullName = I
                    Case "MIDDLE NAME"
                        MidName = I
                    Case "NICKNAME"
                        NickName = I
                    Case "BUSINESS PHONE"
                        PhoneW = I
                    Case "HOME PHONE"
                        PhoneH = I
                    Case "MOBILE PHONE"
                        PhoneM = I
                    Case "BUSINESS FAX"
                        PhoneWF = I
                    Case "HOME FAX"
                        PhoneHF = I
                    Case "COMPANY"
                        Business = I
                    Case "DEPARTMENT"
                        Department = I
                    Case "GROUPS"
                        Groups = I
                    Case "PAGER"
                        PhonePager = I
                    Case "BIRTHDAY"
                        Birthday = I

                    Case "ASSISTANT'S NAME"
                        AssistantName = I

                    Case "WEB PAGE"
                        Homepage = I


                    Case "HOME STREET"
                        HomeStreet = I

                    Case "HOME CITY"
                        HomeCity = I

                    Case "HOME STATE"
                        HomeState = I

                    Case "HOME POSTAL CODE"
                        HomePostcode = I

                    Case "HOME COUNTRY"
                        HomeCountry = I

                    Case "NOTES"
                        Notes = I


                End Select
                I = I + 1
            End While

            ' The positions are summed, so the file is refused only when none of these eight
            ' titles was found. A header with only a Name column or only phone columns is refused
            ' too.
            If (Email + EMailW + LastName + Title + FirstName + Business + Department + Groups = 0) Then
                oContactFileStream.Close()
                Return 0
            End If

            While Not oContactFileStream.EndOfStream
                sLine = oContactFileStream.ReadLine()
                Dim bEmpty As Boolean = True
                oContact = New Contact
                With oContact
                    .Postoffice = Postoffice
                    .UserName = UserName
                    ' Each line gets a new unique ID from the Contact before its fields are set.
                    .MessageID = .GetUniqueContactID()
                    temp = GetRow(sLine, ",", Email)
                    temp2 = GetRow(sLine, ",", EMailW)
                    ' The E-mail Address column wins over E-mail when its value is non-empty.
                    If Len(temp2) > 0 Then .EMail = temp2 Else .EMail = temp
                    .LastName = GetRow(sLine, ",", LastName)
                    .FirstName = GetRow(sLine, ",", FirstName)
                    .Title = GetRow(sLine, ",", Title)
                    sFullName = GetRow(sLine, ",", FullName)
                    ' Without a Name value, FullName is built from the first and last name. First
                    ' name Ann and last name Lee give "Ann Lee"; when only one of them is present,
                    ' that one is used alone.
                    If Len(sFullName) = 0 Then
                        .FullName = .FirstName

                        If Len(.LastName) > 0 Then
                            If Len(.FullName) > 0 Then
                                .FullName = .FullName & " " & .LastName
                            Else
                                .FullName = .LastName
                            End If
                        End If
                    Else
                        .FullName = sFullName
                    End If
                    .MiddleName = GetRow(sLine, ",", MidName)
                    .NickName = GetRow(sLine, ",", NickName)

                    .PhoneW = GetRow(sLine, ",", PhoneW)
                    .PhoneH = GetRow(sLine, ",", PhoneH)
                    .PhoneM = GetRow(sLine, ",", PhoneM)
                    .PhoneHF = GetRow(sLine, ",", PhoneHF)
                    .PhoneWF = GetRow(sLine, ",", PhoneWF)

                    .Business = GetRow(sLine, ",", Business)
                    .Department = GetRow(sLine, ",", Department)
                    .Groups = GetRow(sLine, ",", Groups)
                    .PhonePager = GetRow(sLine, ",", PhonePager)

                    .Birthday = GetRow(sLine, ",", Birthday)
                    .AssistantName = GetRow(sLine, ",", AssistantName)
                    .Homepage = GetRow(sLine, ",", Homepage)


                    .HomeStreet = GetRow(sLine, ",", HomeStreet)


                    .HomeCity = GetRow(sLine, ",", HomeCity)

                    .HomeState = GetRow(sLine, ",", HomeState)

                    .HomePostCode = GetRow(sLine, ",", HomePostcode)
                    .HomeCountry = GetRow(sLine, ",", HomeCountry)
                    .Notes = GetRow(sLine, ",", Notes)

                    ' A line counts as a contact only if one of these thirteen fields is
                    ' non-empty. Address, birthday, notes, fax, pager, web page and assistant
                    ' fields on their own do not get a line saved.
                    If (Len(.FirstName) > 0 Or Len(.LastName) > 0 Or Len(.MiddleName) > 0 Or Len(.FullName) > 0 Or
                        Len(.NickName) > 0 Or Len(.EMail) > 0 Or Len(.Title) > 0 Or Len(.PhoneH) > 0 Or Len(.PhoneW) > 0 _
                        Or Len(.PhoneM) > 0 Or Len(.Business) > 0 Or Len(.Department) > 0 Or Len(.Groups) > 0) Then bEmpty = False


                End With

                If bEmpty = False Then
                    oContact.SaveContact()
                End If


            End While

            oContactFileStream.Close()
            oContactFileStream = Nothing

            ImportContacts = 1
            Exit Function

ErrorHandler:
            Console.WriteLine("Error importing contacts (PO: " & Postoffice & ", MB: " & UserName & "):" & Err.Description & " ")
            ImportContacts = 0
            Err.Number = 0

            ' The error handler reports to the console and to the log, with the file path, and the
            ' function returns 0.
            LogAction(11, "IMPORT_CONTACTS-ERROR", Postoffice, UserName, "Contacts file: " & FilePath & FileName, 0, 0)
            On Error Resume Next
        End Function

        ''' <summary>
        ''' Maps a CSV column title, in any letter case, to a column name of this class, or to an
        ''' empty string if the title is unknown. ExportContacts builds FilterParameters from these
        ''' names, and GetStorePropName turns each into a store property; for example Home City
        ''' becomes Locality, then PR_LOCALITY. Title maps to Prefix, not to the Title column.
        ''' </summary>
        Private Function GetPropName(ByVal PropTitle As String) As String
            GetPropName = ""
            Select Case PropTitle.ToUpper()
                Case "TITLE" : GetPropName = "Prefix"
                Case "FIRST NAME" : GetPropName = "FirstName"
                Case "MIDDLE NAME" : GetPropName = "MiddleName"
                Case "LAST NAME" : GetPropName = "LastName"
                Case "E-MAIL ADDRESS" : GetPropName = "Email"
                Case "HOME PHONE" : GetPropName = "PhoneH"
                Case "MOBILE PHONE" : GetPropName = "PhoneM"
                Case "BUSINESS PHONE" : GetPropName = "PhoneW"
                Case "BUSINESS FAX" : GetPropName = "PhoneFax"
                Case "PAGER" : GetPropName = "PhonePager"
                Case "COMPANY" : GetPropName = "Business"
                Case "DEPARTMENT" : GetPropName = "Department"
                Case "WEB PAGE" : GetPropName = "Homepage"
                Case "HOME STREET" : GetPropName = "StreeAddress"
                Case "HOME CITY" : GetPropName = "Locality"
                Case "HOME STATE" : GetPropName = "Province"
                Case "HOME POSTAL CODE" : GetPropName = "Postcode"
                Case "HOME COUNTRY" : GetPropName = "Country"
                Case "BIRTHDAY" : GetPropName = "Birthday"
                Case "ASSISTANT'S NAME" : GetPropName = "Assistant"
                Case "NOTES" : GetPropName = "Notes"
                Case Else : GetPropName = ""
            End Select
        End Function

        ''' <summary>
        ''' Prepares one value for a quoted CSV cell. Every &amp;#39; becomes an apostrophe, and for
        ''' Notes each double quote is also doubled. A Birthday whose slash-separated parts are 1, 1
        ''' and 4501 is emptied, and so is any Birthday that cannot be read as three integers.
        ''' Example: "3/4/1990" is kept, while "March 4", "3/4" and an empty value all become empty.
        ''' </summary>
        Private Function FormatCSVPropVal(ByVal PropName As String, ByVal PropVal As String) As String
            FormatCSVPropVal = PropVal

            PropName = PropName.ToUpper()
            If PropName = "NOTES" Then
                FormatCSVPropVal = FormatCSVPropVal.Replace("&#39;", "'")
                FormatCSVPropVal = FormatCSVPropVal.Replace("""", """""")
            Else
                FormatCSVPropVal = FormatCSVPropVal.Replace("&#39;", "'")
            End If

            If PropName = "BIRTHDAY" Then
                Dim vParts() As String
                Try
                    vParts = PropVal.Split("/")
                    If vParts.Length > 0 Then
                        If CInt(vParts(0)) = 1 And CInt(vParts(1)) = 1 And CInt(vParts(2)) = 4501 Then
                            FormatCSVPropVal = ""
                        End If
                    End If
                Catch oException As Exception
                    FormatCSVPropVal = ""
                End Try
            End If
        End Function


        ''' <summary>
        ''' Produces the contact list as CSV text. The first line is a quoted header row with the
        ''' titles in CSVProps, followed by one quoted line per contact in the same column order;
        ''' every line ends in CR LF. It sets FilterParameters to the mapped names of all titles and
        ''' GroupMode to 0 on this instance, and leaves them that way. Listing goes through
        ''' ListContacts, so a non-empty Filter also limits the export, matched against those listed
        ''' columns.
        ''' </summary>
        Public Function ExportContacts() As String
            Dim Errstr As String
            Dim CSVValue As String
            Dim oContactDV As DataView = Nothing
            Dim iRowCount As Integer

            Dim CSVProps() As String = {"Title", "First Name", "Middle Name", "Last Name", "E-mail Address", "Home Phone",
                            "Mobile Phone", "Company", "Department", "Business Phone", "Business Fax", "Pager",
                            "Web Page", "Home Street", "Home City", "Home State", "Home Postal Code", "Home Country",
                            "Birthday", "Assistant's Name", "Notes"}
            Dim iCol As Integer
            Dim iRow As Integer
            Dim oContactRow As DataRow
            Dim PropName As String, TempStr As String = ""
            Dim PropVal As String
            Dim FilterStr As String

            Errstr = ""

            Dim ExportStr As String = ""

            iRowCount = CSVProps.Length
            PropName = ""
            CSVValue = ""
            FilterStr = ""
            ' Every title in CSVProps has a mapping, so FilterStr lists 21 names in order,
            ' starting "Prefix,FirstName,MiddleName", with no comma after the last one.
            For iCol = 0 To iRowCount - 1
                PropName = GetPropName(CSVProps(iCol))
                If PropName.Length > 0 Then
                    If iCol < iRowCount - 1 Then
                        FilterStr = FilterStr & PropName & ","
                    Else
                        FilterStr = FilterStr & PropName
                    End If
                End If
            Next
            FilterParameters = FilterStr

            GroupMode = 0

            Try
                oContactDV = ListContacts(False)
            Catch ex As Exception
                Return ""
            End Try

            For iCol = 0 To iRowCount - 1
                If iCol < iRowCount - 1 Then
                    ExportStr = ExportStr & """" & CSVProps(iCol) & ""","
                Else
                    ExportStr = ExportStr & """" & CSVProps(iCol) & """"
                End If
            Next
            ExportStr = ExportStr & vbCrLf
            ' Rows are taken in view order. Each cell is formatted, MIME-decoded with an empty
            ' charset argument, and wrapped in double quotes.
            For iRow = 0 To oContactDV.Count - 1
                TempStr = ""
                oContactRow = oContactDV.Item(iRow).Row
                For iCol = 0 To iRowCount - 1
                    PropName = GetPropName(CSVProps(iCol))
                    If PropName.Length > 0 Then
                        ' The value is read through a column that was added because its name is in
                        ' FilterParameters. That is why FilterParameters has to be set before
                        ' ListContacts runs.
                        PropVal = FormatCSVPropVal(PropName, oContactRow.Item(PropName))
                        CSVValue = TransferEncoding.DecodeMIMEHeader(PropVal, "", False, False)
                        If (iCol < iRowCount - 1) Then
                            TempStr = TempStr & """" & CSVValue & ""","
                        Else
                            TempStr = TempStr & """" & CSVValue & """"
                        End If
                    End If
                Next
                ExportStr = ExportStr & TempStr
                ExportStr = ExportStr & vbCrLf
            Next

            Return ExportStr
        End Function

        ''' <summary>
        ''' Returns field ItemNumber of one delimited line with one leading and one trailing double
        ''' quote removed. Position 0 and an empty field both give an empty string. A line whose
        ''' first character is a quote is split by GetListItemEx, any other line by
        ''' modStrings.GetListItem. Example: a field read as "Lee" with its quotes becomes Lee.
        ''' </summary>
        Private Function GetRow(ByRef ItemList As String, ByRef Delimiter As String, ByRef ItemNumber As Integer) As String
            Dim RetVal As String

            GetRow = ""
            RetVal = ""

            ' Position 0 is how ImportContacts marks a header title that was not found.
            If ItemNumber = 0 Then Return ""

            If Left(ItemList, 1) = """" Then
                RetVal = GetListItemEx(ItemList, Delimiter, ItemNumber)
            Else
                RetVal = PriraTo.modStrings.GetListItem(ItemList, Delimiter, ItemNumber)
            End If

            If Left(RetVal, 1) = """" Then RetVal = Right(RetVal, Len(RetVal) - 1)
            If Right(RetVal, 1) = """" Then RetVal = Left(RetVal, Len(RetVal) - 1)

            If String.IsNullOrEmpty(RetVal) Then
                GetRow = ""
            Else
                GetRow = RetVal
            End If
        End Function

        ''' <summary>
        ''' Passes ParentFolderPath through CString and returns whatever ScanContacts reports;
        ''' ReScan is passed on by reference.
        ''' </summary>
        Public Function IndexContacts(ByRef ReScan As Boolean) As Integer
            Dim sPath As String
            sPath = CString(ParentFolderPath)

            IndexContacts = ScanContacts(sPath, ReScan)
        End Function

        ''' <summary>
        ''' Appends a child element with no namespace and the given text to oMessageRoot; InnerText
        ''' escapes markup characters in the value. Any exception, for example from an element name
        ''' that is not a valid XML name, is swallowed and leaves the parent unchanged.
        ''' </summary>
        Public Sub AddElement(ByRef oXMLDOMDoc As XmlDocument, ByRef oMessageRoot As XmlElement, _
          ByVal ElementName As String, ByVal ElementValue As String)

            Try
                Dim oXMLElem As XmlElement

                oXMLElem = oXMLDOMDoc.CreateNode(XmlNodeType.Element, ElementName, "")
                oXMLElem.InnerText = ElementValue

                oMessageRoot.AppendChild(oXMLElem)
                oXMLElem = Nothing
            Catch oException As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Returns the postoffice root path and calls Common.GetPostofficeRoot only while the
        ''' cached field is empty. GetCurrentFolder and ListContacts both build their folder paths
        ''' on this value.
        ''' </summary>
        Private Function GetPostofficeRootPath() As String
            If Len(PostofficeRootPath) > 0 Then
                GetPostofficeRootPath = PostofficeRootPath
                Exit Function
            End If

            PostofficeRootPath = Common.GetPostofficeRoot(Postoffice)
            GetPostofficeRootPath = PostofficeRootPath
        End Function

    End Class

End Namespace
