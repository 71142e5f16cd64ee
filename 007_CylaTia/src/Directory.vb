' Wraps a directory module and a store library in a class with a COM ProgId that looks up, adds,
' edits and removes directory entries and lists contacts as a DataView. Entry methods copy the
' public fields into a modDirectory.IDIRECTORYENTRYTYPE structure and call the matching
' modDirectory routine; for get, find and add they copy the structure back, so the same fields
' carry both the request and the result. ListDirectory fills a Contacts table either from the
' store's directory enumeration, filtered by the Account post office, or from an LDAP search. It
' then hands the table to FilterTable, which deletes rows that fail the Filter pattern.
' GetStorePropName maps the column names given in FilterParameters to the store property names
' that are read for each row.
Imports System.Runtime.InteropServices
Imports PriraTo

''' <summary>
''' The ProgId lets COM clients create this class under that name through interop.
''' </summary>
<ProgIdAttribute("Directory_NET.Directory")> _
Public Class Directory
    Inherits StoreItemBase
    ''' <summary>
    ''' Property names for display name, email address and distribution list id; none of them is
    ''' read elsewhere in this class.
    ''' </summary>
    Public Const gc_PRS_DISPLAY_NAME = "PRS_DISPLAYNAME"
    Public Const gc_PRS_EMAIL_ADDRESS = "PRS_EMAIL_ADDRESS"

    Public Const gc_PRS_DLID = "PRS_DLID"

    ''' <summary>
    ''' Tags used as property names on directory entries. ListDirectory filters the enumeration on
    ''' POSTOFFICE and fills the MessageID column from DIRECTORYID; DISPLAYNAME and PR_NICKNAME feed
    ''' FullName and Nickname.
    ''' </summary>
    Public Const gc_MEPROP_POSTOFFICE_TAG = "POSTOFFICE"
    Public Const gc_MEPROP_DIRECTORYID_TAG = "DIRECTORYID"
    Public Const gc_MEPROP_DLID_TAG = "DLID"
    Public Const gc_MEPROP_MAILBOX_TAG = "MAILBOX"
    Public Const gc_MEPROP_FOLDER_TAG = "FOLDER"
    Public Const gc_MEPROP_PROTOCOL_TAG = "PROTOCOL"
    Public Const gc_MEPROP_EMAIL_TAG = "EMAIL"
    Public Const gc_MEPROP_DISPLAYNAME_TAG = "DISPLAYNAME"
    Public Const gc_MEPROP_NICKNAME_TAG = "PR_NICKNAME"
    ''' <summary>
    ''' Holds the same text as gc_PROP_EMAIL_ADDRESS, so either constant names the same store
    ''' property.
    ''' </summary>
    Public Const gc_MEPROP_EMAIL_BNP = "PR_EMAIL_ADDRESS"

    ''' <summary>
    ''' Store property names passed to VB_DirectoryEntry_GetProperty, both in the fixed columns of
    ''' ListDirectory and through the GetStorePropName mapping.
    ''' </summary>
    Public Const gc_PROP_ITEMID = "ME_ITEM_ID"
    Public Const gc_PROP_COMPANY_NAME = "PR_COMPANY_NAME"
    Public Const gc_PROP_EMAIL_ADDRESS = "PR_EMAIL_ADDRESS"
    Public Const gc_PROP_BNP_Email1Address = "PR_BNP_Email1Address"
    Public Const gc_PROP_DEPARTMENT_NAME = "PR_DEPARTMENT_NAME"
    Public Const gc_PROP_DISPLAY_NAME = "PR_DISPLAY_NAME"
    Public Const gc_PROP_GIVEN_NAME = "PR_GIVEN_NAME"
    Public Const gc_PROP_MIDDLE_NAME = "PR_MIDDLE_NAME"
    Public Const gc_PROP_NORMALIZED_SUBJECT = "PR_NORMALIZED_SUBJECT"
    Public Const gc_PROP_SUBJECT = "PR_SUBJECT"
    Public Const gc_PROP_SURNAME = "PR_SURNAME"
    Public Const gc_PROP_TITLE = "PR_TITLE"

    Public Const gc_PROP_DISPLAY_NAME_PREFIX = "PR_DISPLAY_NAME_PREFIX"
    Public Const gc_PROP_CELLULAR_TELEPHONE_NUMBER = "PR_CELLULAR_TELEPHONE_NUMBER"
    Public Const gc_PROP_HOME_TELEPHONE_NUMBER = "PR_HOME_TELEPHONE_NUMBER"
    Public Const gc_PROP_OFFICE_TELEPHONE_NUMBER = "PR_OFFICE_TELEPHONE_NUMBER"

    Public Const gc_PROP_STATE_OR_PROVINCE = "PR_STATE_OR_PROVINCE"
    Public Const gc_PROP_COUNTRY = "PR_COUNTRY"
    Public Const gc_PROP_STREET_ADDRESS = "PR_STREET_ADDRESS"
    Public Const gc_PROP_LOCALITY = "PR_LOCALITY"
    Public Const gc_PROP_POSTAL_CODE = "PR_POSTAL_CODE"

    Public Const gc_PROP_HOME_STATE_OR_PROVINCE = "PR_HOME_STATE_OR_PROVINCE"
    Public Const gc_PROP_HOME_COUNTRY = "PR_HOME_COUNTRY"
    Public Const gc_PROP_HOME_STREET_ADDRESS = "PR_HOME_STREET_ADDRESS"
    Public Const gc_PROP_HOME_LOCALITY = "PR_HOME_LOCALITY"
    Public Const gc_PROP_HOME_POSTAL_CODE = "PR_HOME_POSTAL_CODE"

    Public Const gc_PROP_OTHER_STATE_OR_PROVINCE = "PR_OTHER_STATE_OR_PROVINCE"
    Public Const gc_PROP_OTHER_COUNTRY = "PR_OTHER_COUNTRY"
    Public Const gc_PROP_OTHER_STREET_ADDRESS = "PR_OTHER_STREET_ADDRESS"
    Public Const gc_PROP_OTHER_LOCALITY = "PR_OTHER_LOCALITY"
    Public Const gc_PROP_OTHER_POSTAL_CODE = "PR_OTHER_POSTAL_CODE"

    Public Const gc_PROP_NOTE = "PR_NOTE"
    Public Const gc_PROP_PAGER_TELEPHONE_NUMBER = "PR_PAGER_TELEPHONE_NUMBER"

    Public Const gc_PROP_BUSINESS_FAX_NUMBER = "PR_BUSINESS_FAX_NUMBER"

    Public Const gc_PROP_BIRTHDAY = "PR_BIRTHDAY"
    Public Const gc_PROP_ASSISTANT = "PR_ASSISTANT"
    Public Const gc_PROP_BUSINESS_HOME_PAGE = "PR_BUSINESS_HOME_PAGE"
    Public Const gc_PROP_MSMESSENGER = "PR_MSMESSENGER"

    Public Const gc_PROP_BNP_Email2Address = "PR_BNP_Email2Address"
    Public Const gc_PROP_BNP_Email3Address = "PR_BNP_Email3Address"

    ''' <summary>
    ''' Entry fields that are mirrored into an IDIRECTORYENTRYTYPE on every entry call. Get, find
    ''' and add overwrite them with what the module returns; remove and edit leave them unchanged.
    ''' </summary>
    Public DirectoryEntryID As String
    Public DisplayName As String
    ''' <summary>
    ''' Besides its role in entries, Account is the post office value that ListDirectory filters the
    ''' store enumeration on.
    ''' </summary>
    Public Account As String
    Public MailAddress As String
    Public DirectoryLocatorID As String
    Public EntryType As Integer
    Public Host As String

    ''' <summary>
    ''' Paging state for ListDirectory. It clamps TopRecord to zero or more, resets RecordsPerPage
    ''' to 10 when the value is outside 1 to 300, and counts the rows it adds in NumRecords.
    ''' </summary>
    Public SortOrder As String
    Public TopRecord As Integer
    Public RecordsPerPage As Integer
    Public [NumRecords] As Integer

    ''' <summary>
    ''' Filter is the pattern FilterTable applies. FilterParameters is a comma-separated list of
    ''' column names to match it against. Both start as "" so that the Length checks in
    ''' ListDirectory and FilterTable don't meet Nothing.
    ''' </summary>
    Public [Filter] As String = ""
    Public [FilterParameters] As String = ""

    ''' <summary>
    ''' Passes the Host field to the module and returns the module's status code.
    ''' </summary>
    Public Function SetHost() As Integer
        Return modDirectory.SetCurrentHost(Host)
    End Function
    ''' <summary>
    ''' Reads one entry. The current fields go in as the key, and the module's answer comes back
    ''' into the same fields, converted with NonCString. The return value is the module's status
    ''' code.
    ''' </summary>
    Public Function GetDirectory() As Integer
        Dim topDirectoryEntry As modDirectory.IDIRECTORYENTRYTYPE

        ' Each string is converted with CString before it goes into the structure, and with
        ' NonCString when it is read back.
        topDirectoryEntry.DirectoryEntryID = CString(DirectoryEntryID)
        topDirectoryEntry.DisplayName = CString(DisplayName)
        topDirectoryEntry.EntryType = EntryType
        topDirectoryEntry.Account = CString(Account)
        topDirectoryEntry.MailAddress = CString(MailAddress)
        topDirectoryEntry.DirectoryLocatorID = CString(DirectoryLocatorID)

        Dim vRetVal As Integer
        vRetVal = modDirectory.DirectoryGet(topDirectoryEntry)

        DirectoryEntryID = NonCString(topDirectoryEntry.DirectoryEntryID)
        DisplayName = NonCString(topDirectoryEntry.DisplayName)
        EntryType = topDirectoryEntry.EntryType
        Account = NonCString(topDirectoryEntry.Account)
        MailAddress = NonCString(topDirectoryEntry.MailAddress)
        DirectoryLocatorID = NonCString(topDirectoryEntry.DirectoryLocatorID)

        Return vRetVal
    End Function
    ''' <summary>
    ''' Starts an enumeration with the current fields as the query and loads the first result into
    ''' the fields. FindNextDirectory continues from there, using the fields as they stand after
    ''' this call.
    ''' </summary>
    Public Function FindFirstDirectory() As Integer
        Dim topDirectoryEntry As modDirectory.IDIRECTORYENTRYTYPE

        topDirectoryEntry.DirectoryEntryID = CString(DirectoryEntryID)
        topDirectoryEntry.DisplayName = CString(DisplayName)
        topDirectoryEntry.EntryType = EntryType
        topDirectoryEntry.Account = CString(Account)
        topDirectoryEntry.MailAddress = CString(MailAddress)
        topDirectoryEntry.DirectoryLocatorID = CString(DirectoryLocatorID)

        Dim vRetVal As Integer
        vRetVal = modDirectory.DirectoryFindFirst(topDirectoryEntry)

        DirectoryEntryID = NonCString(topDirectoryEntry.DirectoryEntryID)
        DisplayName = NonCString(topDirectoryEntry.DisplayName)
        EntryType = topDirectoryEntry.EntryType
        Account = NonCString(topDirectoryEntry.Account)
        MailAddress = NonCString(topDirectoryEntry.MailAddress)
        DirectoryLocatorID = NonCString(topDirectoryEntry.DirectoryLocatorID)

        Return vRetVal
    End Function
    ''' <summary>
    ''' Continues the enumeration started by FindFirstDirectory. The refreshed fields are sent back
    ''' in, so they must not be changed between calls if the module relies on them.
    ''' </summary>
    Public Function FindNextDirectory() As Integer
        Dim topDirectoryEntry As modDirectory.IDIRECTORYENTRYTYPE

        topDirectoryEntry.DirectoryEntryID = CString(DirectoryEntryID)
        topDirectoryEntry.DisplayName = CString(DisplayName)
        topDirectoryEntry.EntryType = EntryType
        topDirectoryEntry.Account = CString(Account)
        topDirectoryEntry.MailAddress = CString(MailAddress)
        topDirectoryEntry.DirectoryLocatorID = CString(DirectoryLocatorID)

        Dim vRetVal As Integer
        vRetVal = modDirectory.DirectoryFindNext(topDirectoryEntry)

        DirectoryEntryID = NonCString(topDirectoryEntry.DirectoryEntryID)
        DisplayName = NonCString(topDirectoryEntry.DisplayName)
        EntryType = topDirectoryEntry.EntryType
        Account = NonCString(topDirectoryEntry.Account)
        MailAddress = NonCString(topDirectoryEntry.MailAddress)
        DirectoryLocatorID = NonCString(topDirectoryEntry.DirectoryLocatorID)

        Return vRetVal
    End Function
    ''' <summary>
    ''' Adds an entry built from the fields, then copies the structure back. Any values the module
    ''' fills in, such as an assigned entry id, become visible in the fields afterwards.
    ''' </summary>
    Public Function AddDirectory() As Integer
        Dim vRetVal As Integer
        Dim topDirectoryEntry As modDirectory.IDIRECTORYENTRYTYPE

        topDirectoryEntry.DirectoryEntryID = CString(DirectoryEntryID)
        topDirectoryEntry.DisplayName = CString(DisplayName)
        topDirectoryEntry.EntryType = EntryType
        topDirectoryEntry.Account = CString(Account)
        topDirectoryEntry.MailAddress = CString(MailAddress)
        topDirectoryEntry.DirectoryLocatorID = CString(DirectoryLocatorID)

        vRetVal = modDirectory.DirectoryAdd(topDirectoryEntry)

        DirectoryEntryID = NonCString(topDirectoryEntry.DirectoryEntryID)
        DisplayName = NonCString(topDirectoryEntry.DisplayName)
        EntryType = topDirectoryEntry.EntryType
        Account = NonCString(topDirectoryEntry.Account)
        MailAddress = NonCString(topDirectoryEntry.MailAddress)
        DirectoryLocatorID = NonCString(topDirectoryEntry.DirectoryLocatorID)

        Return vRetVal
    End Function
    ''' <summary>
    ''' Removes the entry described by the fields. Nothing is copied back, so the fields still hold
    ''' the removed entry's values.
    ''' </summary>
    Public Function RemoveDirectory() As Integer
        Dim vRetVal As Integer
        Dim topDirectoryEntry As modDirectory.IDIRECTORYENTRYTYPE

        topDirectoryEntry.DirectoryEntryID = CString(DirectoryEntryID)
        topDirectoryEntry.DisplayName = CString(DisplayName)
        topDirectoryEntry.EntryType = EntryType
        topDirectoryEntry.Account = CString(Account)
        topDirectoryEntry.MailAddress = CString(MailAddress)
        topDirectoryEntry.DirectoryLocatorID = CString(DirectoryLocatorID)

        vRetVal = modDirectory.DirectoryRemove(topDirectoryEntry)

        Return vRetVal
    End Function
    ''' <summary>
    ''' Sends two structures: the old entry, taken from the current fields, identifies what to
    ''' change, and the new one is built from the parameters. The instance fields are not updated to
    ''' the new values, so call GetDirectory afterwards if they must reflect the edit.
    ''' </summary>
    Public Function EditDirectory(ByVal NewDirectoryEntryID As String, ByVal NewEntryType As Integer, ByVal NewDirectoryLocatorID As String, ByVal NewAccount As String, ByVal NewMailAddress As String, ByVal NewDisplayName As String) As Integer
        Dim topDirectoryEntry As modDirectory.IDIRECTORYENTRYTYPE
        topDirectoryEntry.DirectoryEntryID = CString(DirectoryEntryID)
        topDirectoryEntry.DisplayName = CString(DisplayName)
        topDirectoryEntry.EntryType = EntryType
        topDirectoryEntry.Account = CString(Account)
        topDirectoryEntry.MailAddress = CString(MailAddress)
        topDirectoryEntry.DirectoryLocatorID = CString(DirectoryLocatorID)

        Dim newDirectoryEntry As modDirectory.IDIRECTORYENTRYTYPE
        newDirectoryEntry.DirectoryEntryID = CString(NewDirectoryEntryID)
        newDirectoryEntry.DisplayName = CString(NewDisplayName)
        newDirectoryEntry.EntryType = NewEntryType
        newDirectoryEntry.Account = CString(NewAccount)
        newDirectoryEntry.MailAddress = CString(NewMailAddress)
        newDirectoryEntry.DirectoryLocatorID = CString(NewDirectoryLocatorID)

        Dim vRetVal As Integer
        vRetVal = modDirectory.DirectoryEdit(topDirectoryEntry, newDirectoryEntry)

        Return vRetVal
    End Function
    ''' <summary>
    ''' Forwards the position to the module and returns its status code unchanged.
    ''' </summary>
    Public Function SetPosition(ByVal Position As Integer) As Integer
        Dim vRetVal As Integer
        vRetVal = modDirectory.SetPosition(Position)
        Return vRetVal
    End Function
    Public Function GetLength() As Integer
        Dim vRetVal As Integer
        Dim topDirectoryEntry As modDirectory.IDIRECTORYENTRYTYPE

        topDirectoryEntry.DirectoryEntryID = CString(DirectoryEntryID)
        topDirectoryEntry.DisplayName = CString(DisplayName)
        topDirectoryEntry.EntryType = EntryType
        topDirectoryEntry.Account = CString(Account)
        topDirectoryEntry.MailAddress = CString(MailAddress)
        topDirectoryEntry.DirectoryLocatorID = CString(DirectoryLocatorID)

        vRetVal = modDirectory.DirectoryRemove(topDirectoryEntry)

        Return vRetVal
    End Function

    ''' <summary>
    ''' Deletes, in place, each row of DT that fails the pattern, and always returns 1. The Filter
    ''' parameter shadows the Filter field: the field decides whether any filtering happens, while
    ''' the parameter is the pattern that gets matched. Rows are tested one by one with a cursor
    ''' that is stepped back after each deletion.
    ''' </summary>
    Public Function FilterTable(ByRef DT As DataTable, ByVal Filter As String) As Integer

        Dim UseFilter As Boolean
        Dim RowOK As Boolean
        Dim rowPos As Integer

        ' UseFilter depends on the Filter field, not the parameter. When the field is empty, every
        ' row stays even if a pattern is passed in.
        UseFilter = Len(Me.Filter) > 0
        RowOK = True

        ' An empty pattern, a missing table or an empty table returns at once. The Do loop below
        ' runs its body before testing, so it needs at least one row.
        If Filter = "" Then Return 1
        If DT Is Nothing Then Return 1
        If DT.Rows.Count = 0 Then Return 1

        Dim itemWhereClause As String

        'for each row
        rowPos = 0
        Do
            RowOK = True

            ' With FilterParameters set, a row is kept when any listed column matches the pattern,
            ' so the columns are ORed. Without it, only FullName_Unicode is tested.
            If UseFilter Then
                ' get each match property and value

                If Filter <> "" And FilterParameters <> "" Then
                    Dim MatchProperty() As String
                    Dim MatchPropertyName As String

                    itemWhereClause = ""
                    ' Names are split on commas and trimmed, so "Email, LastName" tests the Email
                    ' and LastName columns. A name that isn't a column of DT makes the row lookup
                    ' throw, which is why ListDirectory adds a column for each listed name.
                    MatchProperty = FilterParameters.Split(",")

                    ' A row starts out rejected and is kept only if a non-null column matches. A
                    ' row whose listed columns are all DBNull is therefore deleted.
                    RowOK = False

                    If MatchProperty.Length > 0 Then

                        For Each MatchPropertyName In MatchProperty
                            MatchPropertyName = Trim(MatchPropertyName)

                            If DT.Rows(rowPos)(MatchPropertyName) IsNot DBNull.Value Then
                                If PatternMatches(DT.Rows(rowPos)(MatchPropertyName), Filter) Then
                                    RowOK = True
                                Else
                                End If
                            End If
                        Next
                    End If
                Else
                    ' user has not given filter parameters
                    ' when properties are ambiguous we will use specific criterea 
                    If DT.Rows(rowPos)("FullName_Unicode") IsNot DBNull.Value Then
                        ' In this branch a DBNull FullName_Unicode leaves RowOK at True, so rows
                        ' without that value are kept.
                        If PatternMatches(DT.Rows(rowPos)("FullName_Unicode"), Filter) Then
                            RowOK = True
                        Else
                            RowOK = False
                        End If
                    End If
                End If
            End If

            If RowOK = False Then
                ' The rows here were added with Rows.Add and never accepted, so Delete removes
                ' each one from the collection at once, and Rows.Count drops by one.
                DT.Rows(rowPos).Delete()

                ' Deleting the last row makes the count equal rowPos, which ends the loop.
                ' Otherwise the cursor steps back one place so that the row which shifted into
                ' this index is tested next. For example, with 3 rows, rejecting index 1 gives a
                ' count of 2 and rowPos 0, then 1 again, and the former third row is tested.
                ' Rejecting index 2 gives a count of 2, which equals rowPos, and the loop exits.
                If DT.Rows.Count = rowPos Then Exit Do
                rowPos = rowPos - 1
            End If
            rowPos = rowPos + 1
        Loop While rowPos < DT.Rows.Count

        Return 1
    End Function
    ''' <summary>
    ''' Maps a contact column name to the store property that ListDirectory reads for it. Any name
    ''' not listed, including one that differs only in case or spelling, returns "". Callers must
    ''' use the keys exactly as written here, including "StreeAddress" and "HomeStreeAddress".
    ''' </summary>
    Private Function GetStorePropName(ByVal PropName As String) As String
        Dim StorePropName As String = ""
        Select Case PropName
            Case "Email"
                StorePropName = gc_PROP_EMAIL_ADDRESS
            Case "FullName"
                StorePropName = gc_MEPROP_DISPLAYNAME_TAG
            Case "LastName"
                StorePropName = gc_PROP_SURNAME
            Case "FirstName"
                StorePropName = gc_PROP_GIVEN_NAME
            Case "MiddleName"
                StorePropName = gc_PROP_MIDDLE_NAME
            Case "Title"
                StorePropName = gc_PROP_TITLE
            Case "Nickname"
                StorePropName = gc_MEPROP_NICKNAME_TAG

            Case "PhoneW"
                StorePropName = gc_PROP_OFFICE_TELEPHONE_NUMBER
            Case "PhoneH"
                StorePropName = gc_PROP_HOME_TELEPHONE_NUMBER
            Case "PhoneM"
                StorePropName = gc_PROP_CELLULAR_TELEPHONE_NUMBER

            Case "Business"
                StorePropName = gc_PROP_COMPANY_NAME
            Case "Department"
                StorePropName = gc_PROP_DEPARTMENT_NAME
            Case "PhonePager"
                StorePropName = gc_PROP_PAGER_TELEPHONE_NUMBER
            Case "PhoneFax"
                StorePropName = gc_PROP_BUSINESS_FAX_NUMBER

            Case "Birthday"
                StorePropName = gc_PROP_BIRTHDAY
            Case "Assistant"
                StorePropName = gc_PROP_ASSISTANT
            Case "Homepage"
                StorePropName = gc_PROP_BUSINESS_HOME_PAGE

            Case "Messenger"
                StorePropName = gc_PROP_MSMESSENGER

            Case "Country"
                StorePropName = gc_PROP_COUNTRY
            Case "Locality"
                StorePropName = gc_PROP_LOCALITY
            Case "Postcode"
                StorePropName = gc_PROP_POSTAL_CODE
            Case "StreeAddress"
                StorePropName = gc_PROP_STREET_ADDRESS
            Case "Province"
                StorePropName = gc_PROP_STATE_OR_PROVINCE

            Case "HomeCountry"
                StorePropName = gc_PROP_HOME_COUNTRY
            Case "HomeLocality"
                StorePropName = gc_PROP_HOME_LOCALITY
            Case "HomePostcode"
                StorePropName = gc_PROP_HOME_POSTAL_CODE
            Case "HomeStreeAddress"
                StorePropName = gc_PROP_HOME_STREET_ADDRESS
            Case "HomeProvince"
                StorePropName = gc_PROP_HOME_STATE_OR_PROVINCE

        End Select

        Return StorePropName
    End Function
    ''' <summary>
    ''' Any source value other than "CYLATIA" reads from the LDAP directory instead of the store.
    ''' </summary>
    Public Function ListDirectory(Optional ByVal sSource As String = "CYLATIA") As DataView
        Dim vRetVal As Integer
        NumRecords = 0

        Dim vDT As DataTable
        Dim vDR As DataRow
        vDT = New DataTable("Contacts")
        vDT.Columns.Add("MessageID", GetType(String))
        vDT.Columns.Add("Email", GetType(String))
        vDT.Columns.Add("LastName", GetType(String))
        vDT.Columns.Add("FirstName", GetType(String))
        vDT.Columns.Add("Title", GetType(String))
        vDT.Columns.Add("MiddleName", GetType(String))
        vDT.Columns.Add("FullName", GetType(String))
        vDT.Columns.Add("FullName_Unicode", GetType(String))

        vDT.Columns.Add("VCardID", GetType(String))
        vDT.Columns.Add("Nickname", GetType(String))
        vDT.Columns.Add("Nickname_Unicode", GetType(String))

        vDT.Columns.Add("PhoneW", GetType(String))
        vDT.Columns.Add("PhoneH", GetType(String))
        vDT.Columns.Add("PhoneM", GetType(String))

        vDT.Columns.Add("Business", GetType(String))
        vDT.Columns.Add("Department", GetType(String))

        vDT.Columns.Add("ObjectType", GetType(Integer))
        vDT.Columns.Add("Categories", GetType(String))
        vDT.Columns.Add("ModifiedDate", GetType(Integer))

        Dim DV As DataView

        ' These stay Nothing when FilterParameters is empty, and then the per-row loop that fills
        ' extra columns is skipped.
        Dim MatchProperty() As String = Nothing
        Dim MatchPropertyName As String = ""

        If FilterParameters.Length > 0 Then
            MatchProperty = FilterParameters.Split(",")

            If Not MatchProperty Is Nothing Then
                If MatchProperty.Length > 0 Then
                    For Each MatchPropertyName In MatchProperty
                        MatchPropertyName = Trim(MatchPropertyName)
                        Try
                            ' Adding a name that already exists, such as "Email", throws; the
                            ' exception is swallowed and the existing column is used.
                            vDT.Columns.Add(MatchPropertyName, GetType(String))
                        Catch ex As Exception

                        End Try
                    Next
                End If
            End If
        End If

        If TopRecord < 0 Then TopRecord = 0
        ' Or does not short-circuit, but both comparisons are plain integers, so 0, negative
        ' values and anything above 300 all become 10.
        If RecordsPerPage <= 0 Or RecordsPerPage > 300 Then RecordsPerPage = 10

        If sSource = "CYLATIA" Then
            ' The store enumeration is narrowed to entries whose POSTOFFICE equals Account, so
            ' Account must be set before the call. The find calls return an Integer that VB treats
            ' as True when it is non-zero.
            vRetVal = Directory_ClearFilter()
            vRetVal = Directory_SetFilterProperty(gc_MEPROP_POSTOFFICE_TAG, Account)
            vRetVal = StoreLibrary.Directory_FindFirstEntry()
            If vRetVal Then
                Do While vRetVal
                    Me.NumRecords = Me.NumRecords + 1
                    vDR = vDT.NewRow
                    ' Every column is read between one find call and the next, so each row
                    ' describes the entry the enumeration is currently on.
                    vDR.Item("MessageID") = VB_DirectoryEntry_GetProperty("", gc_MEPROP_DIRECTORYID_TAG)
                    vDR.Item("Email") = VB_DirectoryEntry_GetProperty("", gc_PROP_EMAIL_ADDRESS)
                    vDR.Item("LastName") = VB_DirectoryEntry_GetProperty("", gc_PROP_SURNAME)
                    vDR.Item("FirstName") = VB_DirectoryEntry_GetProperty("", gc_PROP_GIVEN_NAME)
                    vDR.Item("MiddleName") = VB_DirectoryEntry_GetProperty("", gc_PROP_MIDDLE_NAME)
                    vDR.Item("Title") = VB_DirectoryEntry_GetProperty("", gc_PROP_TITLE)
                    vDR.Item("FullName") = VB_DirectoryEntry_GetProperty("", gc_MEPROP_DISPLAYNAME_TAG)
                    ' The decoded copy of FullName goes in FullName_Unicode, and FilterTable
                    ' matches against that copy when no FilterParameters are given. Nickname gets
                    ' the same treatment.
                    vDR.Item("FullName_Unicode") = TransferEncoding.DecodeMIMEHeader(vDR("FullName").ToString, "UTF-8", False, False)

                    vDR.Item("VCardID") = VB_DirectoryEntry_GetProperty("", "VCARDID")
                    vDR.Item("Nickname") = VB_DirectoryEntry_GetProperty("", gc_MEPROP_NICKNAME_TAG)
                    vDR.Item("Nickname_Unicode") = TransferEncoding.DecodeMIMEHeader(vDR("Nickname").ToString, "UTF-8", False, False)

                    vDR.Item("PhoneW") = VB_DirectoryEntry_GetProperty("", gc_PROP_OFFICE_TELEPHONE_NUMBER)
                    vDR.Item("PhoneH") = VB_DirectoryEntry_GetProperty("", gc_PROP_HOME_TELEPHONE_NUMBER)
                    vDR.Item("PhoneM") = VB_DirectoryEntry_GetProperty("", gc_PROP_CELLULAR_TELEPHONE_NUMBER)

                    vDR.Item("Business") = VB_DirectoryEntry_GetProperty("", gc_PROP_COMPANY_NAME)
                    vDR.Item("Department") = VB_DirectoryEntry_GetProperty("", gc_PROP_DEPARTMENT_NAME)

                    ' ObjectType is set to 0 for every store row; the LDAP branch leaves it unset.
                    vDR.Item("ObjectType") = 0

                    If Not MatchProperty Is Nothing Then
                        If MatchProperty.Length > 0 Then
                            For Each MatchPropertyName In MatchProperty
                                MatchPropertyName = Trim(MatchPropertyName)
                                Try
                                    ' Each extra column is filled from the store property that
                                    ' GetStorePropName maps it to. A failed read leaves that cell
                                    ' DBNull, and FilterTable then skips the cell.
                                    vDR(MatchPropertyName) = VB_DirectoryEntry_GetProperty("", GetStorePropName(MatchPropertyName))
                                Catch ex As Exception

                                End Try
                            Next
                        End If
                    End If

                    vDT.Rows.Add(vDR)
                    vRetVal = StoreLibrary.Directory_FindNextEntry()
                Loop

                Try
                    ' The enumeration is closed only when the first find succeeded, and an error
                    ' on close is ignored.
                    StoreLibrary.Directory_FindClose()
                Catch ex As Exception

                End Try
            End If
        Else
            ' The non-store branch binds to a local LDAP root with fixed credentials and
            ' AuthenticationTypes.None, then searches it with the default filter.
            Dim entry As System.DirectoryServices.DirectoryEntry = New System.DirectoryServices.DirectoryEntry("LDAP://localhost/o=CYLATIA", "directoryuser@example", "<password>", System.DirectoryServices.AuthenticationTypes.None)

            Dim searcher As New System.DirectoryServices.DirectorySearcher(entry)

            Try
                searcher.PropertiesToLoad.Add("uid")
                searcher.PropertiesToLoad.Add("givenname")
                searcher.PropertiesToLoad.Add("cn")

                ' The result collection is not disposed here. Each value below is read from a
                ' fresh GetDirectoryEntry call, not from the properties loaded into the search
                ' result.
                Dim searchResults As System.DirectoryServices.SearchResultCollection = searcher.FindAll()
                For Each result As System.DirectoryServices.SearchResult In searchResults
                    ' Entries with an empty cn are skipped. Because of the catch below, an
                    ' exception stops the loop but keeps the rows added so far.
                    If (Not (result.GetDirectoryEntry().Properties("cn").Value = "")) Then
                        Me.NumRecords = Me.NumRecords + 1
                        vDR = vDT.NewRow
                        ' MessageID is built from the running counter, so the third accepted entry
                        ' gets "ABCDE3". These ids are not stable across calls.
                        vDR.Item("MessageID") = "ABCDE" & NumRecords
                        vDR.Item("Email") = result.GetDirectoryEntry().Properties("mail").Value
                        vDR.Item("LastName") = result.GetDirectoryEntry().Properties("sn").Value
                        ' cn also fills FullName, VCardID and Nickname, and all three phone
                        ' columns come from mobile.
                        vDR.Item("FirstName") = result.GetDirectoryEntry().Properties("cn").Value
                        vDR.Item("MiddleName") = result.GetDirectoryEntry().Properties("initials").Value
                        vDR.Item("Title") = ""
                        vDR.Item("FullName") = result.GetDirectoryEntry().Properties("cn").Value
                        vDR.Item("FullName_Unicode") = TransferEncoding.DecodeMIMEHeader(vDR.Item("FullName"), "UTF-8", False, False)

                        vDR.Item("VCardID") = result.GetDirectoryEntry().Properties("cn").Value
                        vDR.Item("Nickname") = result.GetDirectoryEntry().Properties("cn").Value
                        vDR.Item("Nickname_Unicode") = TransferEncoding.DecodeMIMEHeader(vDR.Item("Nickname"), "UTF-8", False, False)

                        vDR.Item("PhoneW") = result.GetDirectoryEntry().Properties("mobile").Value
                        vDR.Item("PhoneH") = result.GetDirectoryEntry().Properties("mobile").Value
                        vDR.Item("PhoneM") = result.GetDirectoryEntry().Properties("mobile").Value

                        vDR.Item("Business") = result.GetDirectoryEntry().Properties("o").Value
                        vDR.Item("Department") = result.GetDirectoryEntry().Properties("ou").Value


                        vDT.Rows.Add(vDR)
                    End If
                Next
            Catch ex As Exception
            End Try
        End If

        ' The view wraps the same table, so rows that FilterTable deletes also disappear from the
        ' returned DataView. The filtering is done with the Filter field.
        DV = New DataView(vDT)
        FilterTable(DV.Table, [Filter])

        Return DV
    End Function
    ''' <summary>
    ''' The following methods pass straight through to modDirectory and return its result unchanged.
    ''' ListDirectory uses ClearFilter and SetFilterProperty to narrow the store enumeration.
    ''' </summary>
    Public Function Directory_ClearFilter() As Integer
        Return modDirectory.Directory_ClearFilter()
    End Function
    Public Function Directory_SetFilterProperty(ByVal PropName As String, ByVal PropValue As String) As Integer
        Return modDirectory.Directory_SetFilterProperty(PropName, PropValue)
    End Function
    Public Function Directory_GetEntry() As Integer
        Return modDirectory.Directory_GetEntry()
    End Function
    ''' <summary>
    ''' Overrides the base store item accessor with the same module call as
    ''' DirectoryEntry_GetProperty, but returns the value as Object rather than String.
    ''' </summary>
    Public Overrides Function GetProperty(ByVal ItemKey As String, ByVal PropName As String) As Object
        Return modDirectory.VB_DirectoryEntry_GetProperty(ItemKey, PropName)
    End Function
    Public Function DirectoryEntry_GetProperty(ByVal ItemKey As String, ByVal PropName As String) As String
        Return modDirectory.VB_DirectoryEntry_GetProperty(ItemKey, PropName)
    End Function
    ''' <summary>
    ''' Returns the module's result as a String.
    ''' </summary>
    Public Function DirectoryEntry_SetProperty(ByVal ItemKey As String, ByVal PropName As String, ByVal PropVal As Object) As String
        Return modDirectory.VB_DirectoryEntry_SetProperty(ItemKey, PropName, PropVal)
    End Function
    ''' <summary>
    ''' Clear, Commit, CreateEntry and OpenEntry forward to module routines that take no entry
    ''' fields from this instance.
    ''' </summary>
    Public Function DirectoryEntry_Clear() As Integer
        Return modDirectory.DirectoryEntry_Clear()
    End Function
    Public Function DirectoryEntry_Commit() As Integer
        Return modDirectory.DirectoryEntry_Commit()
    End Function
    Public Function Directory_CreateEntry() As Integer
        Return modDirectory.Directory_CreateEntry()
    End Function
    ''' <summary>
    ''' XMLParams defaults to "" when the caller leaves it out, and is passed to the module as
    ''' given.
    ''' </summary>
    Public Function Directory_OpenEntry(ByVal ItemKey As String, Optional ByVal XMLParams As String = "") As Integer
        Return modDirectory.Directory_OpenEntry(ItemKey, XMLParams)
    End Function

End Class
