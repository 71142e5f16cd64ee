' Reads and writes configuration options stored as name=value text files, and presents them
' through the AdapterBase row interface, where each row is one name and its value. SetActiveTable
' turns the table and scope rules into a folder and a file name. LoadTable then fills NamedValues
' from disk, or from this adapter's IniFileCache. FindFirst and FindNext walk the pairs with a
' stored enumerator, while Edit, Add and Delete change them in memory and set bHasChanges. Close
' writes the table back through SaveTable when the adapter is writable. Edit, Delete and the Find
' methods expect NamedValues to be loaded by Open or LoadTable first, but Add loads it itself when
' it is missing.
Imports CylaTia.Administration
Imports CylaTia.Configuration
Imports CylaTia.Configuration.Schemas
Imports System.IO

Namespace Configuration
''' <summary>
''' Each adapter is bound to one file, which SetActiveTable fixes in the constructor. To use another
''' scope, call SetActiveTable again before LoadTable.
''' </summary>
Public Class INIFileAdapter
    Inherits AdapterBase

    'Used to limit disk access by allowing frequently used configuration tables to be entirely cached in memory
    Public Class IniFileCache
        Inherits Dictionary(Of String, IniFileData)
        ''' <summary>
        ''' Guards UpdateCache and TryGetData. A Mutex can be re-entered by the thread that holds
        ''' it, and each WaitOne here is paired with a ReleaseMutex in a Finally block.
        ''' </summary>
        Private mutex As New Threading.Mutex

        ''' <summary>
        ''' Keys are lower-cased, so paths that differ only in case share one entry. This method
        ''' takes no lock of its own; TryGetData calls it while holding the mutex. It returns False
        ''' instead of throwing when the key is already present, because Dictionary.Add rejects
        ''' duplicates.
        ''' </summary>
        Public Function AddTableFileData(ByVal sPath As String, ByRef Data As IniFileData) As Boolean
            AddTableFileData = True
            Try

                Me.Add(sPath.ToLowerInvariant, Data)
            Catch ex As Exception
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Replaces any entry for the path with a clone, so later edits to the caller's Data do not
        ''' alter the cached copy. Returns False if cloning or adding fails, and the mutex is
        ''' released either way.
        ''' </summary>
        Public Function UpdateCache(ByVal sPath As String, ByVal Data As IniFileData) As Boolean
            Dim bResult As Boolean = True
            Dim sTable As String = sPath.ToLowerInvariant
            Try
                mutex.WaitOne()
                Me.Remove(sTable)
                Dim clone As IniFileData = Data.GetClone
                Me.Add(sTable, clone)
            Catch ex As Exception
                bResult = False
            Finally
                mutex.ReleaseMutex()
            End Try
            Return bResult
        End Function

        ''' <summary>
        ''' On a hit, Data receives a deep clone, so the caller can change or clear it without
        ''' touching the cache. With bReload, the caller's Data is emptied and the entry is dropped,
        ''' which forces a disk read. On a miss, the file is read into a new IniFileData and a clone
        ''' is stored; the result is False if the read or the store fails. Example:
        ''' C:\Cfg\Global.sys and c:\cfg\global.sys resolve to the same entry.
        ''' </summary>
        Public Function TryGetData(ByVal sPath As String, ByRef Data As IniFileData, Optional ByVal bReload As Boolean = False) As Boolean
            Try
                Dim sTable As String = sPath.ToLowerInvariant
                mutex.WaitOne()
                If bReload = True Then
                    If Not Data Is Nothing Then
                        Data.Clear()
                    End If
                    Me.Remove(sTable)
                    TryGetData = False
                Else
                    Dim clone As IniFileData = Nothing
                    TryGetData = Me.TryGetValue(sTable, clone)
                    If TryGetData = True Then
                        Data = clone.GetClone
                    End If
                End If

                ' Reached on a miss and after a reload. The disk load runs while the mutex is
                ' held, so other callers on this cache wait rather than reading the file at the
                ' same time.
                If TryGetData = False Then
                    Data = New IniFileData(sTable)
                    TryGetData = INIFileAdapter.LoadTable(sTable, Data, IO.FileAccess.Read)
                    If TryGetData Then
                        ' A second clone goes into the cache, so the Data returned to the caller
                        ' stays independent of the cached copy.
                        TryGetData = AddTableFileData(sTable, Data.GetClone)
                    End If
                End If

            Catch ex As Exception
                Return False
            Finally
                mutex.ReleaseMutex()
            End Try

        End Function

    End Class

    ''' <summary>
    ''' Holds one file's name/value pairs, the file name they came from, and the file's last write
    ''' time in UTC when the adapter's LoadTable or SaveTable sets it.
    ''' </summary>
    Public Class IniFileData
        Inherits Dictionary(Of String, String)
        Public LastModified As DateTime
        Public FileName As String
        Public Sub New(ByVal sFileName As String)
            FileName = sFileName
        End Sub
        ''' <summary>
        ''' The default deep copy builds a new dictionary with the same pairs, file name and
        ''' LastModified, so the copy and the original can change independently. The shallow form
        ''' uses MemberwiseClone, which copies fields only, so the clone refers to the same internal
        ''' entry storage as the original.
        ''' </summary>
        Public Overloads Function GetClone(Optional ByVal bDeepCopy As Boolean = True) As IniFileData
            Dim NewValues As IniFileData
            If bDeepCopy Then
                NewValues = New IniFileData(FileName)
                For Each Item As KeyValuePair(Of String, String) In Me
                    NewValues.Add(Item.Key, Item.Value)
                Next
                NewValues.LastModified = Me.LastModified
                GetClone = NewValues
            Else
                GetClone = Me.MemberwiseClone
            End If
        End Function
    End Class

    'Current file data
    Public NamedValues As IniFileData
    ''' <summary>
    ''' Folder holding the table file. SetActiveTable rebuilds it from the config directory on each
    ''' call.
    ''' </summary>
    Public FolderPath As String
    ''' <summary>
    ''' Cursor for the FindFirst/FindNext walk. Adding, editing or removing a name after FindFirst
    ''' invalidates it, and a Dictionary enumerator then throws on the next MoveNext.
    ''' </summary>
    Private NamedValuesEnumerator As Dictionary(Of String, String).Enumerator
    ''' <summary>
    ''' Set by Edit, Add and Delete, and cleared by a disk load and by a successful SaveTable. Close
    ''' saves only while it is True.
    ''' </summary>
    Public bHasChanges As Boolean = False
    ''' <summary>
    ''' Pair at the current cursor position; GetColumnValues builds its row from it.
    ''' </summary>
    Private CurrentNamedValuePair As KeyValuePair(Of String, String)
    ''' <summary>
    ''' An instance field, so cached tables are shared only by LoadTable calls on this adapter, not
    ''' across adapters.
    ''' </summary>
    Public FileDataCache As New IniFileCache


    'Used to load the tables into memory before configuration data is changed 
    Private bCacheTable As Boolean = False

    ''' <summary>
    ''' Resolves the file location immediately. A table other than Options therefore throws
    ''' NotImplementedException from the constructor, and a section name that escapes its folder
    ''' throws ArgumentException.
    ''' </summary>
    Public Sub New(ByVal Table As Schemas.Tables, ByVal Scope As AdapterBase.ColumnMatchingRules, Optional ByVal Access As AdapterBase.AdapterAccess = AdapterBase.AdapterAccess.ReadWrite, Optional ByVal AdapterType As AdapterBase.AdapterType = AdapterBase.AdapterType.Unspecified, Optional ByVal JournalWriter As AdapterBase.ActivityWriter = Nothing)
        MyBase.New(Table, Scope, Access, AdapterType, JournalWriter)
        SetActiveTable(Table, Scope)

    End Sub

    Public Overrides Function Purge() As Boolean
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Works as an upsert: the name from the criteria replaces any existing entry, and a missing
    ''' value column stores an empty string. bHasChanges is set before the criteria are checked, so
    ''' it becomes True even when Edit returns False for missing criteria.
    ''' </summary>
    Public Overrides Function Edit(Optional ByVal Criteria As AdapterBase.ColumnMatchingRules = Nothing, Optional ByVal Values As AdapterBase.ColumnValues = Nothing, Optional ByVal bCommit As Boolean = True) As Boolean

        bHasChanges = True
        Dim sValue As String
        Dim ValueItem As ColumnValue
        Dim Criteriaitem As ColumnMatchingRule

        If Criteria Is Nothing Then
            Exit Function
        End If
        Criteriaitem = Me.GetColumnCriteria(ConfigurationColumns.IniValuesName, Criteria)
        If Criteriaitem Is Nothing Then
            Exit Function
        End If

        sValue = ""

        ValueItem = Me.GetColumnValueByIndex(ConfigurationColumns.IniValuesValue, Values)
        If ValueItem Is Nothing Then
            'Column value not set for edit
            'Set the value to ""
        Else
            sValue = ValueItem.Value
        End If

        ' Remove comes first because Add alone throws when the name already exists. Remove on an
        ' absent name just returns False.
        NamedValues.Remove(Criteriaitem.Value)
        NamedValues.Add(Criteriaitem.Value, sValue)

        Edit = True
    End Function

    ''' <summary>
    ''' Takes a fresh enumerator each time, so the walk restarts from the first pair. FindNext then
    ''' continues from wherever this cursor stands.
    ''' </summary>
    Public Overrides Function FindFirst(Optional ByVal Criteria As AdapterBase.ColumnMatchingRules = Nothing) As Boolean
        NamedValuesEnumerator = NamedValues.GetEnumerator
        FindFirst = FindNext(Criteria)
    End Function

    Public Overrides Function GetFirst(Optional ByVal Criteria As AdapterBase.ColumnMatchingRules = Nothing) As Boolean
        Return FindFirst(Criteria)
    End Function

    ''' <summary>
    ''' Without a name rule, or with an empty one, this steps once. With a name rule it keeps
    ''' stepping until a key equals the name, and returns False when the pairs run out. Example:
    ''' with keys a, b, c and name b after FindFirst, it moves to a (no match), then to b, and
    ''' returns True with b current. Because names are unique, another FindNext with the same rule
    ''' reaches the end and returns False.
    ''' </summary>
    Public Overrides Function FindNext(Optional ByVal Criteria As AdapterBase.ColumnMatchingRules = Nothing) As Boolean
        FindNext = NamedValuesEnumerator.MoveNext
        ' Read before the MoveNext result is checked. When that result is False the loop below
        ' does not run, so the value is never used as a match.
        CurrentNamedValuePair = NamedValuesEnumerator.Current

        If Criteria IsNot Nothing Then
            Dim sValue As String
            sValue = Criteria.GetRuleValueById(ConfigurationColumns.IniValuesName)
            If String.IsNullOrEmpty(sValue) = False Then
                While FindNext
                    If CurrentNamedValuePair.Key = sValue Then
                        Exit While
                    End If
                    FindNext = NamedValuesEnumerator.MoveNext
                    If FindNext Then
                        CurrentNamedValuePair = NamedValuesEnumerator.Current
                    End If
                End While
            End If
        End If
        Return FindNext
    End Function

    ''' <summary>
    ''' Returns True whenever criteria are given, whether or not the name existed, and returns False
    ''' (the default) when they are Nothing. Removing an absent name does not throw.
    ''' </summary>
    Public Overrides Function Delete(Optional ByVal Criteria As AdapterBase.ColumnMatchingRules = Nothing, Optional ByVal bDeleteFirstOnly As Boolean = False, Optional ByVal bCommit As Boolean = True) As Boolean
        bHasChanges = True
        Dim sValue As String
        If Criteria IsNot Nothing Then

            Dim ColumnCriteria As ColumnMatchingRule = GetColumnCriteria(ConfigurationColumns.IniValuesName, Criteria)

            If ColumnCriteria IsNot Nothing Then

                bHasChanges = True
                NamedValues.Remove(ColumnCriteria.Value)
            End If
            Delete = True
        End If
    End Function

    ''' <summary>
    ''' Loads the table without caching when it is not open. A missing value column means the name
    ''' is deleted instead. Adding a name that already exists throws inside Dictionary.Add and is
    ''' reported as False; Edit is the method that overwrites.
    ''' </summary>
    Public Overrides Function Add(ByVal Values As AdapterBase.ColumnValues, Optional ByVal bCommit As Boolean = True) As Boolean
        bHasChanges = True
        Dim sCriteria As String
        Dim sValue As String
        Dim CriteriaItem As ColumnValue
        Dim ValueItem As ColumnValue

        Add = False

        Try
            If NamedValues Is Nothing Then
                Me.LoadTable(FileAccess.Read, False)
            End If
            If NamedValues Is Nothing Then
                NamedValues = New Dictionary(Of String, String)
            End If

            CriteriaItem = GetColumnValueByIndex(ConfigurationColumns.IniValuesName, Values)
            ValueItem = GetColumnValueByIndex(ConfigurationColumns.IniValuesValue, Values)

            If ValueItem Is Nothing Then
                Try
                    NamedValues.Remove(CriteriaItem.Value)
                Catch ex As Exception
                    'Assume its not found
                End Try
            Else
                NamedValues.Add(CriteriaItem.Value, ValueItem.Value)
            End If
            bHasChanges = True
            Add = True
        Catch ex As Exception
            Add = False
        End Try
    End Function

    Public Overrides Function Initialise() As Boolean
        Throw New NotImplementedException
    End Function


    ''' <summary>
    ''' Maps the ScopeType rule text: "1" gives Postoffice and "2" gives Mailbox. "0", any other
    ''' value and a missing scope all fall back to SystemGlobal.
    ''' </summary>
    Private Function GetScope(ByVal Scope As ColumnMatchingRules) As OptionsScope
        If Scope Is Nothing Then
            Return OptionsScope.SystemGlobal
        Else
            Select Case Scope.GetRuleValueById(ConfigurationColumns.ScopeType)
                Case "0"
                    Return OptionsScope.SystemGlobal
                Case "1"
                    Return OptionsScope.Postoffice
                Case "2"
                    Return OptionsScope.Mailbox
                Case Else
                    Return OptionsScope.SystemGlobal
            End Select
        End If
    End Function

    ''' <summary>
    ''' Only the Options table is handled; any other table throws NotImplementedException. The file
    ''' is FolderPath\TableName.sys. Each caller-supplied name segment is checked with
    ''' IsWithinFolder before use, so a name such as ..\x that resolves outside the expected folder
    ''' raises ArgumentException. Failures creating folders are ignored here and surface later, when
    ''' the file is read or written.
    ''' </summary>
    Public Overrides Function SetActiveTable(ByVal Table As Schemas.Tables, ByVal Scope As AdapterBase.ColumnMatchingRules, Optional ByVal sHost As String = Nothing) As Boolean
        SetActiveTable = True
        'Get the path for the config store 
        FolderPath = GetMailConfigDirectory("")
        Select Case Table
            Case Schemas.Tables.Options
                'Get the scope and set the filename and folder path accordingly
                Dim sSection As String = Scope.GetRuleValueById(ConfigurationColumns.SectionName)
                Dim TableScope As OptionsScope = GetScope(Scope)
                Select Case TableScope
                    Case OptionsScope.SystemGlobal
                        ' Example: section smtp gives <config>\smtp.sys, and no section gives
                        ' <config>\global.sys.
                        TableName = Scope.GetRuleValueById(ConfigurationColumns.SectionName)
                        If String.IsNullOrEmpty(TableName) Then
                            TableName = "global"
                        End If
                        If Not IsWithinFolder(FolderPath, FolderPath & "\" & TableName) Then
                            Throw New ArgumentException("Invalid section name")
                        End If

                    Case OptionsScope.Postoffice

                        ' Sets the default only while TableName is still empty, so a name set by
                        ' an earlier call on this adapter is kept.
                        If String.IsNullOrEmpty(TableName) Then
                            TableName = "postoffice"
                        End If
                        Dim sPostoffice As String = ""
                        'Get the additional path details
                        If Scope Is Nothing = False Then
                            'Get the scope record
                            sPostoffice = Scope.GetRuleValueById(ConfigurationColumns.SectionName)
                        End If
                        'Mail server configuration data resides in sub-folders as defined by the 1 or 2 scope elements as folder names
                        'The manager moves a file to the correct folder on move/rename actions
                        FolderPath = FolderPath & "\postoffices"
                        Try
                            IO.Directory.CreateDirectory(FolderPath)
                        Catch ex As Exception

                        End Try
                        If String.IsNullOrEmpty(sPostoffice) = False Then
                            If Not IsWithinFolder(FolderPath, FolderPath & "\" & sPostoffice) Then
                                Throw New ArgumentException("Invalid postoffice name")
                            End If
                            FolderPath = FolderPath & "\" & sPostoffice
                        Else
                            ' Without a postoffice name, the file goes into an error subfolder
                            ' rather than into postoffices itself.
                            FolderPath = FolderPath & "\error"
                        End If
                        Try
                            IO.Directory.CreateDirectory(FolderPath)
                        Catch ex As Exception

                        End Try

                    Case OptionsScope.Mailbox
                        Dim sMailbox As String = ""
                        'Get the additional path details
                        If Scope Is Nothing = False Then
                            'Get the scope record
                            sMailbox = Scope.GetRuleValueById(ConfigurationColumns.SectionName)
                        End If

                        Dim Tokens() As String

                        ' The section must read postoffice/mailbox. Example: sales/jo gives
                        ' <config>\postoffices\sales\mailboxes\jo.sys, and sales/ gives
                        ' <config>\postoffices\sales\mailbox.sys. Segments after the second are
                        ' ignored. Without a slash, neither FolderPath nor TableName is changed
                        ' here.
                        If String.IsNullOrEmpty(sMailbox) = False AndAlso sMailbox.Contains("/") Then
                            Tokens = sMailbox.Split("/"c)

                            'Mail server configuration data resides in sub-folders as defined by the 1 or 2 scope elements as folder names
                            'The manager moves a file to the correct folder on move/rename actions

                            FolderPath = FolderPath & "\postoffices"
                            Try
                                IO.Directory.CreateDirectory(FolderPath)
                            Catch ex As Exception

                            End Try
                            If Not IsWithinFolder(FolderPath, FolderPath & "\" & Tokens(0)) Then
                                Throw New ArgumentException("Invalid postoffice name")
                            End If
                            FolderPath = FolderPath & "\" & Tokens(0)
                            Try
                                IO.Directory.CreateDirectory(FolderPath)
                            Catch ex As Exception

                            End Try
                            If String.IsNullOrEmpty(Tokens(1)) = False Then

                                ' Checked against the mailboxes folder before FolderPath is
                                ' extended, so the path that was checked is the path that gets
                                ' used.
                                If Not IsWithinFolder(FolderPath & "\mailboxes", FolderPath & "\mailboxes\" & Tokens(1)) Then
                                    Throw New ArgumentException("Invalid mailbox name")
                                End If
                                FolderPath = FolderPath & "\mailboxes"
                                Try
                                    IO.Directory.CreateDirectory(FolderPath)
                                Catch ex As Exception

                                End Try

                                TableName = Tokens(1)
                            Else
                                TableName = "mailbox"
                            End If
                        End If
                End Select
                'Set the extension type
                Extension = ".sys"
            Case Else
                Throw New NotImplementedException
        End Select

    End Function


    ''' <summary>
    ''' Name and value always come first, taken from the current pair. Scope rules other than name
    ''' and value are appended only when the schema has more than these two columns.
    ''' </summary>
    Public Overrides Function GetColumnValues(Optional ByVal ScopeCriteria As AdapterBase.ColumnMatchingRules = Nothing) As AdapterBase.ColumnValues
        'Override base method so that the key and val data are returned in the column values to match the schema
        GetColumnValues = New ColumnValues

        GetColumnValues.Add(New ColumnValue(Schemas.ConfigurationColumns.IniValuesName, CurrentNamedValuePair.Key))
        GetColumnValues.Add(New ColumnValue(Schemas.ConfigurationColumns.IniValuesValue, CurrentNamedValuePair.Value))

        'Now add the scope details
        If GetColumnValues.Count < Me.Schema.Columns.Length Then

            If ScopeCriteria Is Nothing = False AndAlso ScopeCriteria.Count > 0 Then

                Dim Rule As ColumnMatchingRule

                For i As Integer = 0 To ScopeCriteria.Count - 1
                    Rule = ScopeCriteria.Item(i)
                    If Not Rule.Index = ConfigurationColumns.IniValuesName AndAlso Not Rule.Index = ConfigurationColumns.IniValuesValue Then
                        GetColumnValues.Add(New ColumnValue(Rule.Index, Rule.Value))
                    End If
                Next
            End If
        End If
    End Function

    ''' <summary>
    ''' Example: FolderPath C:\cfg\postoffices\sales and TableName postoffice give
    ''' C:\cfg\postoffices\sales\postoffice.sys.
    ''' </summary>
    Public Function GetTableFileName() As String
        GetTableFileName = FolderPath & "\" & TableName & Extension
    End Function

    ''' <summary>
    ''' Both paths are normalised with GetFullPath, which resolves . and .. segments, then compared
    ''' ignoring case. The trailing separator stops a sibling such as C:\cfg2 from passing for base
    ''' C:\cfg. The length test rejects the base itself, as happens when the name is empty. Example:
    ''' base C:\cfg and path C:\cfg\..\x normalise to C:\cfg\ and C:\x, so the result is False.
    ''' </summary>
    Private Shared Function IsWithinFolder(ByVal sBase As String, ByVal sPath As String) As Boolean
        Dim sRoot As String = Path.GetFullPath(sBase & "\")
        If Not sRoot.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            sRoot = sRoot & Path.DirectorySeparatorChar
        End If
        Dim sFull As String = Path.GetFullPath(sPath)
        Return sFull.Length > sRoot.Length AndAlso sFull.StartsWith(sRoot, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Appends each line containing = to NamedValues, split at the first = only, so values may
    ''' themselves contain =. Lines without =, such as the [General] header that SaveTable writes,
    ''' are skipped, and a repeated name keeps its first value. Returns True whether or not the file
    ''' exists, so a missing file loads as an empty table.
    ''' </summary>
    Public Shared Overloads Function LoadTable(ByVal sFileName As String, ByVal NamedValues As Dictionary(Of String, String), Optional ByVal FileAccess As IO.FileAccess = IO.FileAccess.Read) As Boolean
        If IO.File.Exists(sFileName) Then
            Using s As New FileStream(sFileName, FileMode.Open, IO.FileAccess.Read)
                'Read the file
                Using r As New StreamReader(s)
                    Dim sLine As String
                    Dim Namevalue() As String
                    While r.EndOfStream = False
                        sLine = r.ReadLine
                        If String.IsNullOrEmpty(sLine) = False AndAlso sLine.Contains("=") = True Then
                            Namevalue = sLine.Split(New Char() {"="c}, 2)
                            Try
                                NamedValues.Add(Namevalue(0), Namevalue(1))
                            Catch ex As Exception
                                'Report error
                            End Try
                        End If
                    End While
                End Using
            End Using
            Return True
        End If
        Return True
    End Function

    ''' <summary>
    ''' With CacheTable, a hit in FileDataCache supplies a clone and no further disk read follows.
    ''' Otherwise a fresh IniFileData is read from the file, bHasChanges is cleared and LastModified
    ''' is set to the file's UTC write time. A FileNotFoundException counts as success with a
    ''' journal entry, while other failures return False.
    ''' </summary>
    Public Overloads Function LoadTable(Optional ByVal FileAccess As IO.FileAccess = IO.FileAccess.Read, Optional ByVal CacheTable As Boolean = False) As Boolean

        Dim sFileName As String
        sFileName = GetTableFileName()

        LoadTable = False
        Me.bCacheTable = CacheTable

        'Check to see if the data is currently cached and grab it from there if its not old
        If bCacheTable Then
            LoadTable = Me.FileDataCache.TryGetData(sFileName, NamedValues, False)
        End If

        'The cached data is out of date, fetch it from the disk
        If Not LoadTable Then
            ' Replaces the old NamedValues rather than clearing it, so a copy handed out earlier
            ' is not emptied.
            NamedValues = New IniFileData(sFileName)
            NamedValues.Clear()
            Try
                If INIFileAdapter.LoadTable(sFileName, NamedValues, FileAccess) Then
                    LoadTable = True
                    Me.bHasChanges = False
                    Try
                        NamedValues.LastModified = System.IO.File.GetLastWriteTimeUtc(sFileName)
                    Catch ex As Exception
                        'Log attempt to get errors
                    End Try
                Else
                    LoadTable = False
                End If

            Catch ex As IO.FileNotFoundException
                'File doesn't exist, yuk but there it is
                LoadTable = True
                AddJournalEntry("File Not Found", EventSeverity.Normal)

            Catch ex As Exception
                LoadTable = False
                AddJournalEntry(ex.ToString, EventSeverity.Normal)

            End Try
        End If

    End Function

    ''' <summary>
    ''' FileMode.Create truncates, so the file is rewritten whole: a [General] header, then one
    ''' name=value line per entry in enumeration order. An empty table deletes the file instead. On
    ''' success bHasChanges is cleared. On any failure, including NamedValues being Nothing, it
    ''' returns False and bHasChanges keeps its value. FileDataCache is not updated here.
    ''' </summary>
    Public Function SaveTable() As Boolean
        SaveTable = True
        Dim sFileName As String = GetTableFileName()
        Try
            If NamedValues.Count > 0 Then
                Using s As New FileStream(sFileName, FileMode.Create, FileAccess.Write)
                    Using w As New StreamWriter(s)
                        w.WriteLine("[General]")
                        'Write the file
                        For Each NamedValue As KeyValuePair(Of String, String) In NamedValues
                            w.WriteLine(NamedValue.Key & "=" & NamedValue.Value)
                        Next 'Next NamedValue
                    End Using
                End Using
                'Try and update the date so we dont get out of date remove caches
                NamedValues.LastModified = System.IO.File.GetLastWriteTimeUtc(sFileName)


            Else
                'Delete the config file if all the named values are removed
                Try
                    IO.File.Delete(sFileName)
                Catch ex As Exception
                    'dont worry
                End Try
            End If
            bHasChanges = False
        Catch ex As Exception
            SaveTable = False
        End Try
    End Function

    ''' <summary>
    ''' Read-only adapters open the file for reading and all others for read and write. bCacheTable
    ''' decides whether FileDataCache is consulted.
    ''' </summary>
    Public Overrides Function Open(ByVal bCacheTable As Boolean) As Boolean
        Return Me.LoadTable(IIf(Me.Access = AdapterAccess.Read, FileAccess.Read, FileAccess.ReadWrite), bCacheTable)
    End Function

    ''' <summary>
    ''' Writes back only for writable adapters with pending changes, and returns True whatever
    ''' SaveTable reports. Clearing NamedValues does not affect FileDataCache, which holds separate
    ''' clones. Afterwards IsOpen returns False.
    ''' </summary>
    Public Overrides Function Close() As Boolean
        If Me.Access <> AdapterAccess.Read Then
            If Me.bHasChanges Then
                SaveTable()
            End If
        End If

        If NamedValues IsNot Nothing Then
            NamedValues.Clear()
            NamedValues = Nothing
        End If
        Try
            ' Runs even when FindFirst never did; any exception is ignored.
            NamedValuesEnumerator.Dispose()
        Catch ex As Exception
            'don't worry
        End Try

        Return True
    End Function

    Public Overloads Overrides Function IsOpen() As Boolean
        Return Not NamedValues Is Nothing
    End Function
    ''' <summary>
    ''' Has no body, so it returns False. Changes reach the file only through SaveTable.
    ''' </summary>
    Public Overrides Function Commit() As Boolean
    End Function
    ''' <summary>
    ''' Does nothing, since the table file is not held open between calls.
    ''' </summary>
    Public Overrides Sub QueryConnectionClose()
    End Sub

End Class
End Namespace
