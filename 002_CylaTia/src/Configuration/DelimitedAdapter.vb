' Keeps one configuration table as a tab-separated text file under the mail configuration
' directory, choosing the folder and base file name from the table kind and the scope rule values.
' Rows live in memory in a TabFileData dataset obtained through a shared FileCache, and FindFirst
' reloads it whenever the file's last-write time no longer matches the dataset's LastModified.
' Add, Edit and Delete either change only the dataset when bCommit is False, leaving bHasChanges
' for Commit or Close, or take the .blk lock, refresh the dataset, change it and save. A save
' refreshes the .sav archive, moves the active file to .bak, writes a .tmp file, copies it into
' place and updates the cache. Lock ownership is held in LockStream and bHasExclusiveLock, so each
' BeginLock must be followed by EndLock.
Imports System.IO
Imports CylaTia.Administration

Namespace Configuration

  ''' <summary>
  ''' The Delimited Tab Adapter Class wraps the Standard table structure provided in the CylaTia.
  '''  configuration object model
  ''' </summary>
  Public Class DelimitedAdapter
    Inherits AdapterBase

    ''' <summary>
    ''' Shared by every adapter instance in the process; SaveTable pushes the written dataset back
    ''' into it under the table file name, and loads go through TryGetData with the table and lock
    ''' file names.
    ''' </summary>
    Public Shared FileDataCache As New FileCache

    ''' <summary>
    ''' Folder holding this table, set by SetActiveTable; every derived file name (.tab, .blk, .tmp,
    ''' .sav, .bak) is this folder plus TableName plus a suffix.
    ''' </summary>
    Public FolderPath As String
    ''' <summary>
    ''' Open handle on the .blk file, opened with FileShare.None; while it is not Nothing this
    ''' instance holds the lock, and UnLockAccess closes it and deletes the file.
    ''' </summary>
    Public LockStream As System.IO.Stream = Nothing
    ''' <summary>
    ''' Milliseconds slept between failed attempts to open the lock file.
    ''' </summary>
    Public LockRetryInterval As Integer = 1000
    ''' <summary>
    ''' Milliseconds of summed waiting after which LockAccess gives up; with 1000 and 180000 the
    ''' wait passes the threshold after the 181st failed open, so about three minutes.
    ''' </summary>
    Public LockTimeoutThreshold As Integer = 180000
    ''' <summary>
    ''' True when the in-memory dataset holds changes not yet written; Commit and Close only save
    ''' when it is set, and SaveTable clears it after writing.
    ''' </summary>
    Public bHasChanges As Boolean = False
    ''' <summary>
    ''' Gives the row last positioned by FindNext, or OrderIndex -1 and an empty row before any
    ''' match or after a cursor reset.
    ''' </summary>
    Public Overrides Function GetRowMetaData() As RowData
      Return CurrentRow
    End Function
    ''' <summary>
    ''' The flag is cleared first so LockAccess takes its acquire path instead of the already-owned
    ''' shortcut; whatever LockAccess returns becomes the new ownership flag that EndLock checks.
    ''' </summary>
    Public Overrides Function BeginLock() As Boolean
      bHasExclusiveLock = False

      bHasExclusiveLock = LockAccess()
      Return bHasExclusiveLock
    End Function
    ''' <summary>
    ''' Releases only when BeginLock recorded ownership, and returns False otherwise; the flag must
    ''' be cleared before UnLockAccess because UnLockAccess only closes the stream while the flag is
    ''' False.
    ''' </summary>
    Public Overrides Function EndLock() As Boolean
      Dim bResult As Boolean = False
      If bHasExclusiveLock Then
        bHasExclusiveLock = False
        bResult = UnLockAccess()
      End If
      Return bResult
    End Function

    ''' <summary>
    ''' Resolves the folder and file name at once, so an unsupported table kind or an invalid scope
    ''' value throws from the constructor.
    ''' </summary>
    Public Sub New(ByVal Table As Schemas.Tables, ByVal Scope As ColumnMatchingRules, _
                   Optional ByVal Access As AdapterAccess = AdapterAccess.ReadWrite, Optional ByVal AdapterType As AdapterBase.AdapterType = AdapterBase.AdapterType.Unspecified, _
                   Optional ByVal JournalWriter As ActivityWriter = Nothing)
      MyBase.New(Table, Scope, Access, AdapterType, JournalWriter)
      SetActiveTable(Table, Scope)
    End Sub
    ''' <summary>
    ''' Leaves FolderPath and TableName unset; SetActiveTable has to run before any file operation.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Maps the table kind to a base file name and folder, taking postoffice, mailbox, list, group
    ''' or filter names from scope rule values and passing each through PathSegment; returns True or
    ''' throws.
    ''' </summary>
    Public Overrides Function SetActiveTable(ByVal Table As Schemas.Tables, ByVal Scope As ColumnMatchingRules, Optional ByVal sHost As String = Nothing) As Boolean
      Dim bResult As Boolean = True
      MyBase.Extension = ".tab"

      ' Every table starts at the mail configuration directory; the cases below may add subfolders
      ' to it.
      FolderPath = modConfig.GetMailConfigDirectory("")

      Select Case Table
        Case Schemas.Tables.AddressMap
          TableName = "address-map"
        Case Schemas.Tables.Auth
          TableName = "auth"
        Case Schemas.Tables.Domain
          TableName = "domain"
        Case Schemas.Tables.Postoffice
          TableName = "postoffice"
        Case Schemas.Tables.Mailbox
          TableName = "mailbox"
          ' Without a scope the mailbox table stays at the configuration root.
          If Scope IsNot Nothing Then
            ' Rule 5 names the postoffice folder, so a value of "po1" puts the table at
            ' ...\postoffices\po1\mailbox.tab.
            Dim sPostoffice As String = PathSegment(Scope.GetRuleValueById(5))
            FolderPath = FolderPath & "\postoffices\" & sPostoffice
          End If
        Case Schemas.Tables.SMTPAccess
          ' Scope is required here; rule 4 picks allow or deny, so empty or "0" selects
          ' smtp-access and any other value, such as "1", selects smtp-deny.
          Dim sDenyAccess As String = Scope.GetRuleValueById(4)
          If String.IsNullOrEmpty(sDenyAccess) OrElse sDenyAccess = "0" Then
            TableName = "smtp-access"
          Else
            TableName = "smtp-deny"
          End If
        Case Schemas.Tables.SMTPDeny
          TableName = "smtp-deny"
        Case Schemas.Tables.AdminAccess
          TableName = "admin-access"
        Case Schemas.Tables.POPAccess
          ' Same choice as the SMTP case: empty or "0" in rule 4 gives pop-access, anything else
          ' gives pop-deny.
          Dim sDenyAccess As String = Scope.GetRuleValueById(4)
          If String.IsNullOrEmpty(sDenyAccess) OrElse sDenyAccess = "0" Then
            TableName = "pop-access"
          Else
            TableName = "pop-deny"
          End If
        Case Schemas.Tables.POPDeny
          TableName = "pop-deny"
        Case Schemas.Tables.SMTPBlacklist
          TableName = "smtp-blacklist"
        Case Schemas.Tables.List
          TableName = "list"
          If Scope IsNot Nothing Then
            ' Lists take their postoffice from rule 38 and, unlike mailboxes, refuse a missing
            ' scope.
            Dim sPostoffice As String = PathSegment(Scope.GetRuleValueById(38))
            FolderPath = FolderPath & "\postoffices\" & sPostoffice
          Else
            Throw New Exception("Invalid Paramter")
          End If
        Case Schemas.Tables.Group
          TableName = "group"

          If Scope IsNot Nothing Then
            Dim sPostoffice As String = ""
            ' Groups take their postoffice from rule 4 and also refuse a missing scope.
            sPostoffice = PathSegment(Scope.GetRuleValueById(4))
            FolderPath = FolderPath & "\postoffices\" & sPostoffice
          Else
            Throw New Exception("Invalid Paramter")
          End If
        Case Schemas.Tables.Directory
          TableName = "directory"
          ' Scope is required here; rule 3 names the postoffice folder.
          Dim sPostofficeId As String = PathSegment(Scope.GetRuleValueById(3))
          FolderPath = FolderPath & "\postoffices\" & sPostofficeId
        Case Schemas.Tables.ListMember
          ' Each list has its own member file named after rule 4, so postoffice "po1" and list
          ' "sales" give ...\postoffices\po1\lists\sales.tab.
          Dim sPostOffice As String = PathSegment(Scope.GetRuleValueById(3))
          TableName = PathSegment(Scope.GetRuleValueById(4))
          FolderPath = FolderPath & "\postoffices\" & sPostOffice & "\lists"
        Case Schemas.Tables.GroupMember
          ' Group members use rules 1 and 2 for postoffice and group, stored in the postoffice's
          ' groups folder.
          Dim sPostOffice As String = PathSegment(Scope.GetRuleValueById(1))
          TableName = PathSegment(Scope.GetRuleValueById(2))
          FolderPath = FolderPath & "\postoffices\" & sPostOffice & "\groups"
        Case Schemas.Tables.POPRetrieval
          TableName = "popretreiver"
        Case Schemas.Tables.Options
          Throw New NotImplementedException
        Case Schemas.Tables.Filters
          Dim sMailboxId As String = String.Empty
          Dim sPostofficeId As String = String.Empty

          ' Scope is optional for filters; rule 7 is the postoffice and rule 8 the mailbox.
          If Scope IsNot Nothing Then
            sMailboxId = PathSegment(Scope.GetRuleValueById(8))
            sPostofficeId = PathSegment(Scope.GetRuleValueById(7))
          End If

          ' Three locations: "po1" with mailbox "mb1" gives
          ' ...\postoffices\po1\mailboxes\mb1\rules\filter.tab, "po1" alone gives
          ' ...\postoffices\po1\rules\filter.tab, and no postoffice gives ...\filters\filter.tab
          ' even if a mailbox was given.
          If Not String.IsNullOrEmpty(sPostofficeId) Then

            FolderPath = FolderPath & "\postoffices\" & sPostofficeId

            If Not String.IsNullOrEmpty(sMailboxId) Then
              FolderPath = FolderPath & "\mailboxes\" & sMailboxId & "\rules"
            Else
              FolderPath = FolderPath & "\rules"
            End If
          Else
            FolderPath = FolderPath & "\filters"
          End If

          TableName = "filter"
          ' Only the filter table sets an order column; every other table keeps -1.
          OrderFieldIndex = Schemas.FilterColumns.Order
        Case Schemas.Tables.FilterCriteria
          Dim sMailboxId As String = String.Empty
          Dim sPostofficeId As String = String.Empty
          ' Criteria files sit in a criteria subfolder next to the rules, one file per filter
          ' named after rule 6; scope is mandatory.
          If Scope IsNot Nothing Then
            sPostofficeId = PathSegment(Scope.GetRuleValueById(7))
            sMailboxId = PathSegment(Scope.GetRuleValueById(8))
          Else
            Throw New Exception("Invalid Paramter")
          End If
          If Not String.IsNullOrEmpty(sPostofficeId) Then
            FolderPath = FolderPath & "\postoffices\" & sPostofficeId
            If Not String.IsNullOrEmpty(sMailboxId) Then
              FolderPath = FolderPath & "\mailboxes\" & sMailboxId
            End If
            FolderPath = FolderPath & "\rules\criteria"
          Else
            FolderPath = FolderPath & "\filters\criteria"
          End If

          TableName = PathSegment(Scope.GetRuleValueById(6))
        Case Schemas.Tables.FilterTask
          Dim sMailboxId As String = String.Empty
          Dim sPostofficeId As String = String.Empty
          If Scope IsNot Nothing Then
            ' Actions use rules 6 and 7 for postoffice and mailbox, not 7 and 8 as criteria do,
            ' and the file is named after rule 5.
            sPostofficeId = PathSegment(Scope.GetRuleValueById(6))
            sMailboxId = PathSegment(Scope.GetRuleValueById(7))
          Else
            Throw New Exception("Invalid Parameter")
          End If

          If Not String.IsNullOrEmpty(sPostofficeId) Then
            FolderPath = FolderPath & "\postoffices\" & sPostofficeId
            If Not String.IsNullOrEmpty(sMailboxId) Then
              FolderPath = FolderPath & "\mailboxes\" & sMailboxId
            End If
            FolderPath = FolderPath & "\rules\actions"
          Else
            FolderPath = FolderPath & "\filters\actions"
          End If

          TableName = PathSegment(Scope.GetRuleValueById(5))
        Case Schemas.Tables.Server
          TableName = "server"
        Case Else
          Throw New NotImplementedException
      End Select

      Return bResult
    End Function

    ''' <summary>
    ''' Keeps a scope value to a single folder level: any directory or volume separator, or a value
    ''' made only of dots and spaces such as ".." or " . ", throws ArgumentException. Null or empty
    ''' comes back unchanged so callers can still test for emptiness.
    ''' </summary>
    Private Shared Function PathSegment(ByVal sSegment As String) As String
      If Not String.IsNullOrEmpty(sSegment) Then
        If sSegment.IndexOfAny(New Char() {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar, Path.VolumeSeparatorChar}) >= 0 _
           OrElse sSegment.Trim("."c, " "c).Length = 0 Then
          Throw New ArgumentException("Invalid path segment: " & sSegment)
        End If
      End If
      Return sSegment
    End Function

    ''' <summary>
    ''' The lock is the exclusive open handle on this file, not the file's existence; LockAccess
    ''' creates it and UnLockAccess deletes it.
    ''' </summary>
    Function GetLockFileName() As String
      Dim sResult As String

      sResult = FolderPath & "\" & TableName & ".blk"
      Return sResult
    End Function
    ''' <summary>
    ''' Active table file; Extension is set to ".tab" in SetActiveTable.
    ''' </summary>
    Function GetTableFileName() As String
      Dim sResult As String

      sResult = FolderPath & "\" & TableName & Extension
      Return sResult
    End Function
    ''' <summary>
    ''' SaveTable writes the whole table here first and only then copies it over the active file.
    ''' </summary>
    Function GetInterimTableFileName() As String
      Dim sResult As String

      sResult = FolderPath & "\" & TableName & ".tmp"
      Return sResult
    End Function

    ''' <summary>
    ''' ArchiveTable refreshes this copy only when the active file has grown past it.
    ''' </summary>
    Function GetTableArchiveFileName() As String
      Dim sResult As String

      sResult = FolderPath & "\" & TableName & ".sav"
      Return sResult
    End Function

    ''' <summary>
    ''' BackupTable moves the active file here just before a save, so it holds the previous version.
    ''' </summary>
    Function GetTableBackupFileName() As String
      Dim sResult As String

      sResult = FolderPath & "\" & TableName & ".bak"
      Return sResult
    End Function

    ''' <summary>
    ''' Hands the raw tab row to the base matcher together with this adapter's schema.
    ''' </summary>
    Function RowMatches(ByVal DelimitedRow As String, Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
      Dim bResult As Boolean

      bResult = MyBase.RowMatches(DelimitedRow, Me.Schema, Criteria)

      Return bResult
    End Function

    ''' <summary>
    ''' Clears the cursor the same way FindFirst does before delegating to it.
    ''' </summary>
    Public Overrides Function GetFirst(Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
      IterationIndex = -1
      CurrentRow.OrderIndex = -1
      CurrentRow.Row = String.Empty

      Dim bResult As Boolean = FindFirst(Criteria)

      Return bResult
    End Function

    ''' <summary>
    ''' Does no work and reports False.
    ''' </summary>
    Public Overrides Function Initialise() As Boolean
      Return False
    End Function

    ''' <summary>
    ''' Compares the file's UTC last-write time with the LastModified stamp the dataset carries from
    ''' its last load or save; a missing dataset or any exception counts as changed so callers
    ''' reload.
    ''' </summary>
    Function DataChanged() As Boolean
      Dim bResult As Boolean = False

      Try
        Dim sTableFileName As String = GetTableFileName()
        Dim FileDate As DateTime = IO.File.GetLastWriteTimeUtc(sTableFileName)
        If DataSet IsNot Nothing Then
          bResult = Not (FileDate = DataSet.LastModified)
        Else
          bResult = True
        End If
      Catch ex As Exception
        bResult = True
      End Try

      Return bResult
    End Function

    ''' <summary>
    ''' The local bHasChanges only holds the DataChanged result and leaves the field of that name
    ''' untouched; the result is True on both paths.
    ''' </summary>
    Function EnsureLatestDataset() As Boolean
      Dim bResult As Boolean = True
      Dim bHasChanges As Boolean = DataChanged()
      If bHasChanges Then
        FileDataCache.TryGetData(GetTableFileName, GetLockFileName, DataSet, True)
      Else
        bResult = True
      End If
      Return bResult
    End Function
    ''' <summary>
    ''' Removes matching rows in place and advances the index only past rows kept, since RemoveAt
    ''' shifts later rows down. For rows A, B, C where B and C match: A is kept, B is removed at
    ''' index 1, C moves into index 1 and is removed too. Returns True and sets bHasChanges if any
    ''' row was removed.
    ''' </summary>
    Function DeleteFromTable(Optional ByVal Criteria As ColumnMatchingRules = Nothing, _
                             Optional ByVal bDeleteFirstOnly As Boolean = False, Optional bCommit As Boolean = True) As Boolean
      Dim bResult As Boolean = False
      If DataSet IsNot Nothing Then
        Dim iIndex As Integer
        Dim Count As Integer = DataSet.Count
        iIndex = 0
        While iIndex <= Count - 1
          Dim Row As String = DataSet.Item(iIndex).GetRow
          If RowMatches(Row, Criteria) Then
            DataSet.RemoveAt(iIndex)
            Count = Count - 1
            bResult = True
            bHasChanges = True
            If bDeleteFirstOnly Then
              Exit While
            End If
          Else
            iIndex = iIndex + 1
          End If
        End While
      End If
      Return bResult
    End Function

    ''' <summary>
    ''' With bCommit the delete runs under the lock on a refreshed dataset and saves only if a row
    ''' went; any exception yields False and the Finally always releases the lock. Without bCommit
    ''' only memory changes.
    ''' </summary>
    Public Overrides Function Delete(Optional ByVal Criteria As ColumnMatchingRules = Nothing, _
                                     Optional ByVal bDeleteFirstOnly As Boolean = False, Optional ByVal bCommit As Boolean = True) As Boolean
      Dim bResult As Boolean = False
      If bCommit Then
        Try
          'Get Lock
          BeginLock()
          EnsureLatestDataset()
          bResult = DeleteFromTable(Criteria, bDeleteFirstOnly, bCommit)
          If bResult Then
            SaveTable(False)
          End If
        Catch ex As Exception
          bResult = False
        Finally
          EndLock()
        End Try
      Else
        bResult = DeleteFromTable(Criteria, bDeleteFirstOnly, bCommit)
      End If
      Return bResult
    End Function
    ''' <summary>
    ''' Linear scan that stops at the first match; False when no dataset is loaded.
    ''' </summary>
    Function Exists(Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
      Dim bResult As Boolean = False
      If DataSet IsNot Nothing Then
        For i = 0 To DataSet.Count - 1
          Dim Row As String = DataSet.Item(i).GetRow
          If RowMatches(Row, Criteria) Then
            bResult = True
            Exit For
          End If
        Next i
      End If
      Return bResult
    End Function
    ''' <summary>
    ''' Throws NotImplementedException on every call.
    ''' </summary>
    Public Shared Function GetContainerPath() As Object
      Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Numbers the current row's tab fields from 0; when the row has fewer fields than the schema
    ''' has columns, the scope rule values are appended with their own column indexes. For a
    ''' five-column schema and row "a\tb\tc", indexes 0 to 2 come from the row and the rest from the
    ''' scope.
    ''' </summary>
    Public Overrides Function GetColumnValues(Optional ScopeCriteria As ColumnMatchingRules = Nothing) As ColumnValues
      Dim Columns As String() = Me.GetCurrentRow
      Dim Index As Integer
      Dim Values As New ColumnValues
      Index = 0

      For Each Column In Columns
        Values.Add(New ColumnValue(Index, Column))
        Index = Index + 1
      Next
      If Values.Count < Me.Schema.Columns.Length Then

        If ScopeCriteria IsNot Nothing AndAlso ScopeCriteria.Count > 0 Then
          For i = 0 To ScopeCriteria.Count - 1
            Values.Add(New ColumnValue(ScopeCriteria.Item(i).Index, ScopeCriteria.Item(i).Value))
          Next
        End If
      End If

      Return Values
    End Function
    ''' <summary>
    ''' With a schema constraint the base builds the key criteria; otherwise one rule per key column
    ''' that has a value. Returns Nothing when no key column has a value.
    ''' </summary>
    Private Function GetKeyCriteria(Optional ByVal Values As ColumnValues = Nothing) As ColumnMatchingRules
      Dim Criteria As ColumnMatchingRules
      If Me.Schema.Constraint IsNot Nothing Then
        Criteria = MyBase.GetKeyCriteria(Values)
      Else
        'Build the criteria based on the Primary keys
        Criteria = Nothing
        Dim Column As AdapterColumnData
        For Each Column In Me.Schema.Columns
          If Column.IsKey Then
            Dim Value As ColumnValue = GetColumnValueByIndex(Column.ColumnIndex, Values)
            If Value IsNot Nothing Then
              If Criteria Is Nothing Then
                Criteria = New ColumnMatchingRules
              End If
              Criteria.Add(New ColumnMatchingRule(Value.Index, Value.Value, False, False))
            End If
          End If
        Next
      End If
      Return Criteria
    End Function
    Private Function SerialiseColumnValue(ByVal Value As ColumnValue) As String
      Return Value.Value
    End Function

    ''' <summary>
    ''' Writes the stored columns in schema order, skipping those with a negative TabProviderIndex,
    ''' separated by tabs; a missing value falls back to the column default or stays empty. With
    ''' three stored columns and values "x" and "z" for the first and third, the row is "x\t\tz".
    ''' </summary>
    Function SerialiseRow(ByVal Values As ColumnValues) As String
      Dim oSB As New System.Text.StringBuilder
      Dim iIndex As Integer
      For iIndex = 0 To Me.Schema.Columns.Length - 1
        Dim oColData As AdapterColumnData = Me.Schema.Columns(iIndex)
        If oColData.TabProviderIndex >= 0 Then
          If oSB.Length > 0 Then
            oSB.Append(vbTab)
          End If
          Dim oValue As ColumnValue = GetColumnValueByIndex(iIndex, Values)
          If oValue IsNot Nothing Then
            oSB.Append(SerialiseColumnValue(oValue))
          Else
            If Not String.IsNullOrEmpty(oColData.DefaultValue) Then
              oSB.Append(oColData.DefaultValue)
            End If
          End If
        End If
      Next
      Return oSB.ToString
    End Function

    ''' <summary>
    ''' Builds the file names directly and deletes backup, archive and active files one by one,
    ''' ignoring each failure; the result is always True.
    ''' </summary>
    Public Overrides Function Purge() As Boolean
      Dim bResult As Boolean = True
      Dim sBackupFileName As String = FolderPath & "\" & TableName & ".bak"
      Dim sArchiveFileName As String = FolderPath & "\" & TableName & ".sav"
      Dim sActiveFileName As String = FolderPath & "\" & TableName & ".tab"

      Try
        IO.File.Delete(sBackupFileName)
      Catch ex As Exception

      End Try
      Try
        IO.File.Delete(sArchiveFileName)
      Catch ex As Exception

      End Try

      Try
        IO.File.Delete(sActiveFileName)
      Catch ex As Exception

      End Try
      Return bResult
    End Function
    ''' <summary>
    ''' Set by BeginLock only when LockAccess succeeds, and checked by EndLock before releasing.
    ''' </summary>
    Private bHasExclusiveLock As Boolean = False
    ''' <summary>
    ''' Rows of the table as held in memory; Nothing until a load through FileDataCache fills it.
    ''' </summary>
    Private DataSet As TabFileData = Nothing
    ''' <summary>
    ''' Loads the dataset through the cache if none is held, then appends the serialised row with
    ''' the given order index unless a row already matches the key criteria; a duplicate stores
    ''' AdapterDuplicateItemException in LastError and returns False.
    ''' </summary>
    Function AddToTable(ByVal Values As ColumnValues, ByVal Index As Integer) As Boolean
      Dim bResult As Boolean = False

      If DataSet Is Nothing Then
        'We'll lock this table at a high level such that we can access the whole table and walk it
        FileDataCache.TryGetData(Me.GetTableFileName, Me.GetLockFileName, DataSet, False)
      End If

      'Find old data based on criteria matching the passed in values
      Dim Criteria As ColumnMatchingRules = GetKeyCriteria(Values)
      If Not Exists(Criteria) Then
        DataSet.Add(New RowData(SerialiseRow(Values), Index))
        bHasChanges = True
        bResult = True
      Else
        'Duplicate item exists
        Me.LastError = New AdapterDuplicateItemException("Duplicate item matching: " & Criteria.Serialise(SerialisationFormat.XML))
        bResult = False
      End If
      Return bResult
    End Function
    ''' <summary>
    ''' Saves pending changes under the lock; reports True whether or not anything was written.
    ''' </summary>
    Public Overrides Function Commit() As Boolean
      Dim bResult As Boolean = True

      'Asked to commit, to flush anything pending to disk
      If bHasChanges Then
        BeginLock()
        SaveTable(False)
        EndLock()
      End If

      Return bResult
    End Function
    ''' <summary>
    ''' Same lock, refresh and save sequence as Delete, but without a Try block, so an exception
    ''' propagates; new rows always get order index 0.
    ''' </summary>
    Public Overrides Function Add(ByVal Values As ColumnValues, Optional ByVal bCommit As Boolean = True) As Boolean
      Dim bResult As Boolean = False
      If bCommit Then
        'Get Lock
        BeginLock()
        EnsureLatestDataset()
        bResult = AddToTable(Values, 0)

        If bResult Then
          SaveTable(False)
        End If
        EndLock()
      Else
        bResult = AddToTable(Values, 0)
      End If
      Return bResult
    End Function
    ''' <summary>
    ''' A value whose column has TabProviderIndex -6 is read as a new 1-based position. Each row
    ''' matching the criteria gets its fields overwritten and written back through UpdateRow. If a
    ''' position was parsed, the first matching row moves to NewIndex - 1, clamped at 0, and the
    ''' loop stops: "3" moves it to index 2, "0" or "1" to the top, and a non-numeric value moves
    ''' nothing. Always returns True.
    ''' </summary>
    Function EditTable(Optional ByVal Criteria As ColumnMatchingRules = Nothing, Optional ByVal Values As ColumnValues = Nothing, Optional ByVal bCommit As Boolean = True) As Boolean
      Dim bResult As Boolean = True
      Dim NewIndex As Integer = -1

      For Each oColumnValue As ColumnValue In Values
        If Me.Schema.Columns(oColumnValue.Index).TabProviderIndex = -6 Then
          If Integer.TryParse(oColumnValue.Value, NewIndex) Then
            Exit For
          Else
            NewIndex = -1
            Exit For
          End If
        End If
      Next
      If Values IsNot Nothing Then
        If Me.FindFirst(Criteria) Then
          Do
            Dim Columns As String() = Me.GetCurrentRow
            For Each oColumnValue As ColumnValue In Values
              If Me.Schema.Columns(oColumnValue.Index).TabProviderIndex <> -6 Then

                ' Fields past the row's current field count are not added.
                If oColumnValue.Index < Columns.Length Then
                  Columns(oColumnValue.Index) = oColumnValue.Value
                Else
                  If Me.Schema.Columns(oColumnValue.Index).TabProviderIndex = -2 Then

                  End If
                End If
              End If
            Next
            bHasChanges = True
            Me.UpdateRow(Columns)
            If NewIndex >= 0 Then
              ' The row is taken out at the cursor position and reinserted, so rows between the
              ' two positions shift by one.
              Dim NewRowData As RowData = DataSet(Me.IterationIndex)
              DataSet.RemoveAt(Me.IterationIndex)
              Dim Validatedindex As Integer = NewIndex - 1
              If Validatedindex < 0 Then
                Validatedindex = 0
              End If
              DataSet.Insert(Validatedindex, NewRowData)
              bHasChanges = True
              Exit Do
            End If
          Loop While Me.FindNext(Criteria)
        End If
      End If

      Return bResult
    End Function
    ''' <summary>
    ''' Mirrors Delete; because EditTable always returns True, a committed edit rewrites the file
    ''' even when no row matched.
    ''' </summary>
    Public Overrides Function Edit(Optional ByVal Criteria As ColumnMatchingRules = Nothing, Optional ByVal Values As ColumnValues = Nothing, Optional ByVal bCommit As Boolean = True) As Boolean
      Dim bResult As Boolean = False
      If bCommit Then
        Try
          'Get Lock
          BeginLock()
          EnsureLatestDataset()
          bResult = EditTable(Criteria, Values, bCommit)
          If bResult Then
            SaveTable(False)
          End If
        Catch ex As Exception
          bResult = False
        Finally
          EndLock()
        End Try
      Else
        bResult = EditTable(Criteria, Values, bCommit)
      End If
      Return bResult
    End Function
    ''' <summary>
    ''' Opens the .blk file with FileShare.None so any other open of it fails until it is closed.
    ''' ArgumentException stops at once, a missing folder is created and retried, and other errors
    ''' are retried after LockRetryInterval until the summed wait passes LockTimeoutThreshold.
    ''' Returns True at once when ownership is already recorded, and False when LockStream is
    ''' already open.
    ''' </summary>
    Function LockAccess() As Boolean
      Dim bResult As Boolean = False

      ' 2 cases, already own the lock, or haven't got the lock yet

      If Not Me.bHasExclusiveLock Then
        Dim bSuccess As Boolean = False
        Dim iWait As Integer = 0

        If LockStream Is Nothing Then
          While Not bSuccess
            Try
              LockStream = File.Open(GetLockFileName(), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
              bSuccess = True
              bResult = True
            Catch ex As ArgumentException
              ' Not transient
              bSuccess = False
              Exit While
            Catch ex As DirectoryNotFoundException

              If Not String.IsNullOrEmpty(FolderPath) Then
                Try

                  IO.Directory.CreateDirectory(FolderPath)
                Catch ex2 As Exception
                End Try
              End If
              bSuccess = False
            Catch ex As Exception
              bSuccess = False

            End Try

            ' Wait and retry, or timeout
            If Not bSuccess Then
              ' Ok waiting
              System.Threading.Thread.Sleep(LockRetryInterval)
              iWait = iWait + LockRetryInterval
              If iWait > LockTimeoutThreshold Then
                Exit While
              End If
            End If
          End While
        Else
          'We already have the exclusive lock
          bResult = False
        End If
      Else
        bResult = True
      End If

      Return bResult
    End Function
    ''' <summary>
    ''' Closes the lock stream and deletes the .blk file only while the ownership flag is clear,
    ''' ignoring delete errors; with the flag still set it returns True and releases nothing.
    ''' </summary>
    Function UnLockAccess() As Boolean
      Dim bResult As Boolean = False

      If Not Me.bHasExclusiveLock Then
        Try
          If LockStream IsNot Nothing Then
            LockStream.Close()
            Try
              IO.File.Delete(GetLockFileName)
            Catch ex As Exception

            End Try
            LockStream = Nothing
            bResult = True
          End If
        Catch ex As Exception
          bResult = False
        End Try
      Else
        bResult = True
      End If

      Return bResult
    End Function
    ''' <summary>
    ''' Copies the active file over the archive when there is no archive or the active file is
    ''' longer, so the archive keeps the largest version seen: a 2 KB active file against a 3 KB
    ''' archive is not copied. Any error gives False.
    ''' </summary>
    Function ArchiveTable(Optional ByVal sActiveFileName As String = Nothing) As Boolean
      Dim bResult As Boolean = True
      Try
        If String.IsNullOrEmpty(sActiveFileName) Then
          'Load up the active table name
          sActiveFileName = GetTableFileName()
        End If
        Dim sArchiveFileName As String = GetTableArchiveFileName()

        Try
          Dim dfiCurrent As New IO.FileInfo(sActiveFileName)
          Dim dfiArchive As New IO.FileInfo(sArchiveFileName)

          If Not dfiArchive.Exists OrElse dfiCurrent.Length > dfiArchive.Length Then
            ' ensure archive has latest

            IO.File.Copy(sActiveFileName, sArchiveFileName, True)
          End If

        Catch ex As Exception
          bResult = False
        End Try

      Catch ex As Exception
        bResult = False
      End Try
      Return bResult
    End Function

    ''' <summary>
    ''' Deletes the old backup and then moves the active file to it; if the old backup cannot be
    ''' removed the active file is left alone and False is returned. After a successful move the
    ''' active file is absent until SaveTable copies the interim file in.
    ''' </summary>
    Function BackupTable(Optional ByVal sCurrentFileName As String = Nothing) As Boolean

      If String.IsNullOrEmpty(sCurrentFileName) Then
        'Load up the active table name
        sCurrentFileName = GetTableFileName()
      End If
      Dim bResult As Boolean = True


      Dim sBackupFileName As String = GetTableBackupFileName()
      'MakeBackup
      bResult = True
      Try
        '5. Delete old backup
        IO.File.Delete(sBackupFileName)
      Catch ex As System.IO.FileNotFoundException
        ' ok if misisng
        bResult = True

      Catch ex As Exception
        bResult = False
      End Try

      If bResult Then
        Try

          '6. Move new table to old table position.
          IO.File.Move(sCurrentFileName, sBackupFileName)
          bResult = True
        Catch ex As Exception
          bResult = False
        End Try

      End If
      ' if the old backup could not be removed, leave the original file alone

      Return bResult
    End Function

    ''' <summary>
    ''' Row found by the last FindNext; UpdateRow compares against it to detect that the dataset row
    ''' has changed since.
    ''' </summary>
    Public CurrentRow As New RowData With {.OrderIndex = -1, .Row = String.Empty}
    ''' <summary>
    ''' Dataset index of the current row, -1 before any match; FindNext resumes at one past it.
    ''' </summary>
    Public IterationIndex As Integer = -1

    ''' <summary>
    ''' With bLock it locks only if no lock stream is open and releases only a lock it took itself;
    ''' callers already inside BeginLock pass False.
    ''' </summary>
    Function SaveTable(Optional ByVal bLock As Boolean = True) As Boolean
      Dim bLockedHere As Boolean = False, bResult As Boolean = True

      If bLock AndAlso LockStream Is Nothing Then
        LockAccess()
        bLockedHere = True
      End If

      '** Only do this next bit if we actually have data to write
      If DataSet IsNot Nothing Then
        Dim sTableFileName As String = GetTableFileName()
        Try

          '1. Archive Existing Table if necessary.
          'A. if no previous, no archive
          'B. if previous has length zero, no archive
          'C. if previous has Length > 0 but current archive has Length >= previous, no archive
          'D. Otherwise copy over the previous

          ArchiveTable(sTableFileName)

          '2. Build interim table.
          BackupTable(sTableFileName)
          Dim sTableContentFileName As String = GetInterimTableFileName()
          ' Make the temp file name (absolute name so we can empty it)
          Try
            Dim bSuccess As Boolean = False
            ' The whole contents of the table are written to the interim file first.
            ' If that fails, the dataset is left as it is and the table file is not overwritten.
            Try
              ' Rows are joined by line breaks with none after the last, so three rows give r1,
              ' newline, r2, newline, r3.
              Using fsNew As New IO.FileStream(sTableContentFileName, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)

                Using swUpdate As New IO.StreamWriter(fsNew)
                  Dim itemp As Integer = Me.DataSet.Count
                  Dim i As Integer = 0
                  For Each oRowData In Me.DataSet
                    i = i + 1
                    If i = itemp Then
                      swUpdate.Write(oRowData.GetRow)
                    Else
                      swUpdate.WriteLine(oRowData.GetRow)
                    End If


                  Next

                End Using

              End Using
              bSuccess = True
            Catch ex As Exception
              bSuccess = False
            End Try

            ' Attempt to overwrite file
            If bSuccess Then
              Dim needstocopy As Boolean = False
              ' attempt to copy the interim file over the table file 20 times, then give up
              Dim [try] As Integer = 0
              needstocopy = False
              Do
                Try

                  ' Copy without overwrite needs the target absent, which BackupTable arranges by
                  ' moving the active file away; up to 20 attempts, one second apart.
                  IO.File.Copy(sTableContentFileName, sTableFileName)
                  needstocopy = False
                Catch ex As Exception
                  needstocopy = True
                  System.Threading.Thread.Sleep(1000)
                  [try] += 1
                End Try

              Loop While needstocopy And [try] < 20

              ' attempt to delete the interim file 20 times, then give up
              [try] = 0
              ' The attempt counter is reset, so deletion of the interim file gets its own 20
              ' attempts.
              Dim needstodelete As Boolean = False
              Do
                Try
                  IO.File.Delete(sTableContentFileName)
                  needstodelete = False
                Catch ex As Exception
                  needstodelete = True
                  System.Threading.Thread.Sleep(1000)
                  [try] += 1
                End Try

              Loop While needstodelete And [try] < 20


            End If

          Catch ex As Exception

          End Try
          ' Stamps the dataset with the new file time so DataChanged sees it as current, then
          ' publishes it to the shared cache.
          DataSet.LastModified = IO.File.GetLastWriteTimeUtc(sTableFileName)
          FileDataCache.UpdateCache(sTableFileName, Me.DataSet)

          bHasChanges = False
        Catch ex As Exception
          bResult = False
        End Try
      End If
      If bLock Then
        If bLockedHere Then
          UnLockAccess()
        End If
      End If

      Return bResult
    End Function
    ''' <summary>
    ''' Locks unless bLockTable is False, fetches the dataset through the cache, and releases in
    ''' Finally unless bPersistentLock asks to keep the lock.
    ''' </summary>
    Function LoadTable(Optional ByVal bPersistentLock As Boolean = False, _
                       Optional ByVal FileAccess As FileAccess = IO.FileAccess.Read, Optional bLockTable As Boolean = True) As Boolean
      Dim bResult As Boolean = False
      Try
        Dim bAccess As Boolean = False
        If bLockTable Then
          bAccess = LockAccess()
        Else
          'Emulate locked access
          bAccess = True
        End If


        If bAccess Then
          bResult = FileDataCache.TryGetData(Me.GetTableFileName, Me.GetLockFileName, DataSet, False)
        End If

      Catch ex As Exception
        bResult = False
      Finally
        Try
          If bLockTable AndAlso Not bPersistentLock Then
            UnLockAccess()

          End If
        Catch ex As Exception

        End Try
      End Try
      Return bResult
    End Function
    ''' <summary>
    ''' Holds the filter order column only for the Filters table; -1 otherwise.
    ''' </summary>
    Private OrderFieldIndex As Object = -1
    ''' <summary>
    ''' Resets the cursor, reloads under the lock when the file changed, with errors swallowed and
    ''' the lock always released, then searches from the first row.
    ''' </summary>
    Public Overrides Function FindFirst(Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean

      IterationIndex = -1
      CurrentRow.OrderIndex = -1
      CurrentRow.Row = String.Empty

      Dim bHasChanges As Boolean = DataChanged()
      If bHasChanges Then
        Try
          BeginLock()
          EnsureLatestDataset()
        Catch ex As Exception
        Finally
          EndLock()
        End Try
      End If

      Return FindNext(Criteria)
    End Function
    ''' <summary>
    ''' Scans forward from one past the cursor; a match updates IterationIndex and CurrentRow, no
    ''' match leaves both as they were and returns False.
    ''' </summary>
    Public Overrides Function FindNext(Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
      Dim bResult As Boolean = False
      If DataSet IsNot Nothing Then
        For i = (Me.IterationIndex + 1) To DataSet.Count - 1
          Dim Row As String = DataSet.Item(i).GetRow
          If RowMatches(Row, Criteria) Then
            IterationIndex = i
            Me.CurrentRow.OrderIndex = DataSet.Item(i).OrderIndex
            Me.CurrentRow.Row = DataSet.Item(i).GetRow()
            bResult = True
            Exit For
          End If
        Next i
      End If
      Return bResult
    End Function

    ''' <summary>
    ''' Splits the current row on tabs, so "a\tb" gives {"a", "b"}; returns Nothing when there is no
    ''' current row.
    ''' </summary>
    Function GetCurrentRow() As String()
      Dim Columns As String() = Nothing
      If Not String.IsNullOrEmpty(Me.CurrentRow.Row) Then
        Columns = CurrentRow.Row.Split(Microsoft.VisualBasic.ControlChars.Tab)
      End If
      Return Columns
    End Function

    ' Update the current row based on the iterator status
    Function UpdateRow(ByVal arrColumns As String()) As Boolean
      Dim bResult As Boolean = True
      If DataSet IsNot Nothing Then
        ' Writes only when the dataset row at the cursor still equals the text FindNext recorded;
        ' the joined columns then replace that row's text.
        If DataSet.Item(Me.IterationIndex).GetRow = CurrentRow.Row Then

          DataSet.Item(Me.IterationIndex).Row = String.Join(vbTab, arrColumns)
        Else
          bResult = False
          ' Caller should reposition before updating
        End If
      End If
      Return bResult
    End Function

    ''' <summary>
    ''' Read access loads for reading, anything else for read-write; the lock is released again once
    ''' the data is loaded.
    ''' </summary>
    Public Overrides Function Open(ByVal bCacheTable As Boolean) As Boolean
      Return LoadTable(False, IIf(Me.Access = AdapterAccess.Read, FileAccess.Read, FileAccess.ReadWrite))
    End Function

    ''' <summary>
    ''' Saves pending changes, taking its own lock, unless the adapter is read-only; always returns
    ''' True.
    ''' </summary>
    Public Overrides Function Close() As Boolean
      If Me.Access <> AdapterAccess.Read Then
        If bHasChanges Then
          SaveTable()
        End If
      End If
      Return True
    End Function

    ''' <summary>
    ''' Open means a dataset has been loaded.
    ''' </summary>
    Public Overrides Function IsOpen() As Boolean
      Dim bResult = Not DataSet Is Nothing
      Return bResult
    End Function

    ''' <summary>
    ''' Takes no action.
    ''' </summary>
    Public Overrides Sub QueryConnectionClose()

    End Sub
  End Class
End Namespace
