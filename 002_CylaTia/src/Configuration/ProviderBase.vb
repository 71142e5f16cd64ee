Imports System.Web
Imports System.Threading
Imports CylaTia.Administration
Imports CylaTia.Administration.RegistryAccess

Namespace Configuration
''' <summary>
''' The Base Provider class provides primitive methods for hydrating, querying and
''' updating table data via command strings created on the fly.
''' </summary>
<System.CLSCompliant(True)> _
Public MustInherit Class ProviderBase
    Implements IDisposable

    Public CurrentAdapter As AdapterBase = Nothing
    Private ScopeCriteria As AdapterBase.ColumnMatchingRules = Nothing
    Public Properties As AdapterBase.ColumnValues = Nothing
    ''' <summary>
    ''' When True, GetFirst consults the shared cache for lookups that name every constraint column.
    ''' </summary>
    Public UseCache As Boolean = False
    Public CacheTable As Boolean = False
    'True to pre-load the entire table (or a subset of the table)
    'into cache when the adapter is opened

    Private LastError As System.Exception = Nothing
    ''' <summary>
    ''' Log the fact that an error has occured in the most recent operation
    ''' </summary>
    Public Sub SetLastError(ByVal ex As Exception)
        LastError = ex
    End Sub

    ''' <summary>
    ''' Retrieve the most recent error code logged against this object
    ''' or the error logged by the current underlying adapter.
    ''' </summary>
    Public Function GetLastError() As System.Exception
        Dim ex As System.Exception

        ex = LastError

        ' The provider's own error wins over the adapter's. Only SetLastError changes it, so an
        ' old error keeps being returned until it is replaced or cleared with Nothing.
        If ex Is Nothing Then
            If CurrentAdapter IsNot Nothing Then
                ex = CurrentAdapter.LastError
            End If
        End If

        Return ex
    End Function

    ''' <summary>
    ''' One cache is shared by every provider in the process, whatever its table. Keys hold only
    ''' constraint values, not the table name.
    ''' </summary>
    Private Shared Cache As New CacheProvider
    ''' <summary>
    ''' -1 means the value has not been read yet. Each value is read from the registry once per
    ''' process, so a registry change takes effect only after a restart or after resetting the field
    ''' to -1.
    ''' </summary>
    Public Shared _ProviderLoggingStatus As Integer = -1
    Public Shared _ProviderLoggingDetail As Integer = -1
    Public Shared ProviderLoggingJournal As AdapterBase.ActivityWriter = Nothing

    ''' <summary>
    ''' Determine if a the current provider should activity journal.
    ''' Logging is enabled by the Provider logging configuration values
    ''' set within the registry
    ''' </summary>
    ''' <returns>The current status of the provider logging configuration key</returns>
    Public Shared Function ProviderLoggingEnabled() As Boolean
        ' A missing value reads as 0, so logging is off by default; only the value 1 turns it on.
        If _ProviderLoggingStatus = -1 Then
            _ProviderLoggingStatus = GetRegistryLong("SOFTWARE\cylatia\cylatia\providers", "Logging Status", 0)
        End If

        Return _ProviderLoggingStatus = 1
    End Function

    Public Shared Function GetProviderLoggingDetail() As Integer
        If _ProviderLoggingDetail = -1 Then
            ' A missing value gives a detail level of 10.
            _ProviderLoggingDetail = GetRegistryLong("SOFTWARE\cylatia\cylatia\providers", "Logging Detail", 10)
        End If

        Return _ProviderLoggingDetail
    End Function
    ''' <summary>
    ''' Configure the current function to write a journal entry
    ''' to the systems Provider subdirectory. A new logging sink
    ''' is created per process, per application instance and 
    ''' written to the ProcessLogging stream.
    ''' </summary>
    ''' <returns>True if a logging sink could be configured for 
    ''' use by the current process. False if an error occured
    ''' when configuring the sink.</returns>
    Public Function ConfigureWriter() As Boolean
        Dim sLogDir As String
        Dim stm As System.IO.FileStream
        Dim oDirEx, oFileEx As Exception
        Dim oCurrentProcess As Process

        'Enable logging of all activity from this provider.
        If ProviderLoggingEnabled() Then
            If Not (ActivityWriterIsSet()) Then
                Try

                    'Shared across all providers, as we want a log holistic log 
                    'of the provider activity.
                    If ProviderLoggingJournal Is Nothing Then
                        sLogDir = CylaTia.Administration.GetLoggingDirectory() & "\Providers"
                        Try
                            System.IO.Directory.CreateDirectory(sLogDir)
                        Catch oDirEx
                        End Try

                        'Providers are created on a per process basis as it is difficult to 
                        'maintain pool management between multiple processes
                        oCurrentProcess = Process.GetCurrentProcess
                        ' The file is named after the process name and ID, e.g. "svc-4312.log", so
                        ' two processes running at once do not share a file.
                        sLogDir = sLogDir & "\" & oCurrentProcess.ProcessName & "-" & oCurrentProcess.Id & ".log"

                        'Append the current process ID to the name of the journal
                        stm = New System.IO.FileStream(sLogDir, IO.FileMode.OpenOrCreate)
                        ProviderLoggingJournal = New AdapterBase.ActivityWriter(stm)
                    End If

                    SetActivityWriter(ProviderLoggingJournal, GetProviderLoggingDetail())
                Catch oFileEx
                End Try

            End If
        End If
    End Function

    ''' <summary>
    ''' Set the event log detail in any underlying adapter 
    ''' associated with this object
    ''' </summary>
    Public Sub SetEventLogDetail(ByVal Level As Integer)
        If Not (CurrentAdapter Is Nothing) Then
            CurrentAdapter.EventLogDetail = Level
        End If
    End Sub


    ''' <summary>
    ''' Creates a new instance of the Base Provider.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Create a new provider and configure it to operate against a 
    ''' named table.
    ''' </summary>
    Public Sub New(ByVal Table As Schemas.Tables, ByVal Scope As AdapterBase.ColumnMatchingRules, _
                    Optional ByVal Access As AdapterBase.AdapterAccess = AdapterBase.AdapterAccess.ReadWrite, _
                    Optional ByVal sHost As String = Nothing)
        SetAdapter(Table, Scope, Access, sHost)
        ConfigureWriter()
    End Sub

    ''' <summary>
    ''' Populate the table properties with a set of values. This 
    ''' function can be used to perform single read operations in 
    ''' higher performance.
    ''' </summary>
    Public Sub SetPropertiesFromCache(ByVal CurrentColumnValues As AdapterBase.ColumnValues)
        Properties = CurrentColumnValues
    End Sub

    ''' <summary>
    ''' Attempt to obtain a key from a table scope. A key can be used for caching 
    ''' purposes to ensure that the same record does not need to be repetatively 
    ''' fetched
    ''' </summary>
    ''' <param name="Criteria">
    ''' The scoping criteria
    ''' </param>
    ''' <param name="KeyFromCriteria">
    ''' The resultant key. ‘x’ | ‘y’ for all elements in the constraint set (the set of 
    ''' columns that make up the table key) values (x and y) that can be found within 
    ''' the criteria
    ''' </param>
    ''' <returns>
    ''' TRUE if the key could be resolved using criteria, FALSE otherwise. If FALSE, 
    ''' Key is set to an empty string
    ''' </returns>
    ''' <remarks>One common use is to allow a call to find first as a cache key. 
    ''' Within a cacheable scenario 
    ''' after a call to FindFirst, the credentials and the key constraint 
    ''' values may be recorded. These values are then encoded as a key able of 
    ''' fully extracting the record were the Scope criteria can exhuastively address 
    ''' only the key constraint set. The cache can then be used to low impact 
    ''' requests to FindFirst with these criteria.
    ''' 
    ''' e.g.
    '''  FindFirst(Scope) responds to Scope=address=’x’
    '''  Cache(x)=result of findfirst(Scope) //if x is a key constraint
    '''  FindFirst(NewScope) responds to NewScope=address=’x’
    '''  GetKeyFromCriteria will return x. Cache(x) will contain a result
    ''' </remarks>
    Public Function TryGetKeyFromCriteria(ByVal Criteria As AdapterBase.ColumnMatchingRules, ByRef KeyFromCriteria As String) As Boolean
        KeyFromCriteria = String.Empty

        If Not Criteria Is Nothing Then

            Dim bCriteriaMatched As Boolean = True

            ' The key lists values in constraint-column order, joined by "|". With constraint
            ' columns (A, B), the criteria B='y', A='x' give "x|y". Every constraint column must
            ' appear in the criteria. A table with no constraint columns returns True with an
            ' empty key.
            For Each ConstraintIndex As Integer In CurrentAdapter.Schema.Constraint
                Dim bKeyMatch As Boolean = False

                'See if any criteria can be resolved against a constraint value for 
                'this table. Max complexity is (n*m) where crit count is n and 
                'constarints count is m
                For Each Criterion As AdapterBase.ColumnMatchingRule In Criteria
                    If Criterion.Index = ConstraintIndex Then
                        ' The separator is added only after non-empty text, so an empty first
                        ' value followed by "y" gives "y". A constraint column that appears in two
                        ' rules contributes both values.
                        If Not String.IsNullOrEmpty(KeyFromCriteria) Then KeyFromCriteria &= "|"
                        KeyFromCriteria &= Criterion.Value

                        bKeyMatch = True 'We've resolved the first pass key
                    End If
                Next

                'Short curcuit, if we haven't resolved ALL constraints on the table
                'we cannot uniquely resolve a single row against the key.
                If bKeyMatch = False Then
                    KeyFromCriteria = String.Empty
                    bCriteriaMatched = False
                    Exit For
                End If
            Next

            Return bCriteriaMatched

        Else
            'No criteria - cannot possibly match
            Return False
        End If
    End Function

    ''' <summary>
    ''' Obtain the member of the current active column value set identified
    ''' by the column index
    ''' </summary>
    Public Overridable Function GetPropertyItem(ByVal ColumnIndex As Integer) As AdapterBase.ColumnValue
        Dim ColValue As AdapterBase.ColumnValue = Nothing

        Try

            ' Properties is loaded on first access and kept until a query, Close or
            ' SetPropertiesFromCache replaces it. Any exception in this method yields Nothing.
            If Properties Is Nothing Then
                Properties = GetColumnValues()
            End If

            If Not Properties Is Nothing Then
                ColValue = Properties.GetByIndex(ColumnIndex)

                'If a column value cannot be found, see if it is a meta data column and populate - otherwise 
                'leave the store as null
                If ColValue Is Nothing Then
                    If Not CurrentAdapter Is Nothing Then
                        If Not CurrentAdapter.Schema Is Nothing Then
                            Dim oColItem As AdapterBase.AdapterColumnData
                            oColItem = CurrentAdapter.Schema.Columns(ColumnIndex)

                            ' When a column with a TabProviderIndex of -6 is absent from the row
                            ' values, its value is filled from the OrderIndex in the adapter's row
                            ' metadata.
                            If oColItem.TabProviderIndex = -6 Then
                                Dim rdc As RowData = CurrentAdapter.GetRowMetaData()

                                If Not rdc Is Nothing Then
                                    ColValue = New AdapterBase.ColumnValue
                                    ColValue.Index = ColumnIndex
                                    ColValue.Value = rdc.OrderIndex
                                End If
                            End If
                        End If
                    End If
                End If

            End If

        Catch ex As Exception
            ColValue = Nothing
        End Try

        Return ColValue
    End Function

    ''' <summary>
    ''' Configure the current collection of values.
    ''' </summary>
    Public Overridable Function SetProperty(ByVal ColumnIndex As Integer, ByVal sValue As String) As Boolean
        If Properties Is Nothing Then
            Properties = New AdapterBase.ColumnValues
        End If

        Return Properties.AddValue(ColumnIndex, sValue)
    End Function

    ''' <summary>
    ''' Obtain the member of the current active column value set identified
    ''' by the column index as an integer
    ''' </summary>
    Public Overridable Function GetPropertyAsInteger(ByVal ColumnIndex As Integer, Optional ByVal DefaultValue As Int32 = Nothing) As Integer
        Dim Result As Integer

        ' DefaultValue is also passed as the string default, so both a missing column and
        ' unparseable text end in DefaultValue. For example, "abc" with default 5 gives 5. An
        ' omitted default is 0.
        If Not (Integer.TryParse(GetPropertyAsString(ColumnIndex, DefaultValue.ToString()), Result)) Then
            Result = DefaultValue
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Obtain a named property from the underlying adapter as a string
    ''' </summary>
    Public Overridable Function GetNamedPropertyAsString(ByVal PropertyName As String, _
                                                         Optional ByVal DefaultValue As String = "", _
                                                         Optional ByVal Parameters As Dictionary(Of String, String) = Nothing) As String
        Dim Result As String

        If Not (CurrentAdapter Is Nothing) Then
            Result = CurrentAdapter.GetNamedPropertyAsString(PropertyName, DefaultValue, Parameters)
        Else
            ' Without an adapter the result is an empty string, not DefaultValue.
            Result = ""
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Obtain the member of the current active column value set identified
    ''' by the column index as a string
    ''' </summary>
    Public Overridable Function GetPropertyAsString(ByVal ColumnIndex As Integer, Optional ByVal DefaultValue As String = "") As String
        Dim Result As String

        ' A missing column yields DefaultValue, but an exception yields an empty string.
        Result = DefaultValue

        Try

            Dim ColValue As AdapterBase.ColumnValue = GetPropertyItem(ColumnIndex)

            If Not (ColValue Is Nothing) Then
                Result = ColValue.Value
            End If
        Catch
            Result = ""
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' Clear the restriction applied on the table this provider targets. All
    ''' restrictions are removed, resulting in the whole table being targeted.
    ''' </summary>
    Public Sub ClearRestriction()
        ScopeCriteria = Nothing
    End Sub

    ''' <summary>
    ''' Configure a filter for the current scope performed on a providers table.
    ''' </summary>
    Public Overridable Sub AddFilter(ByVal ColumnId As Integer, _
                                        ByVal ColumnValue As String, _
                                        Optional ByVal bCaseSensitive As Boolean = False)
        If ScopeCriteria Is Nothing Then
            ScopeCriteria = New AdapterBase.ColumnMatchingRules
        End If

        ' Rules accumulate across calls. ClearRestriction drops them, and SetAdapter or FindFirst
        ' with criteria replaces them.
        ScopeCriteria.AddRule(ColumnId, ColumnValue, bCaseSensitive, True, False)
    End Sub

    Public Function SetAdapter(ByVal Table As Schemas.Tables, ByVal Scope As AdapterBase.ColumnMatchingRules, _
                                Optional ByVal Access As AdapterBase.AdapterAccess = AdapterBase.AdapterAccess.ReadWrite, _
                                Optional ByVal sHost As String = Nothing) As Boolean
        ' The shared journal must exist before GetAdapter so that it can be passed in. At this
        ' point CurrentAdapter may still be Nothing, and then the writer is not attached. The
        ' constructor calls ConfigureWriter again, which attaches it if the new adapter has no
        ' journal yet.
        ConfigureWriter()

        Dim bResult As Boolean = True

        Try
            CurrentAdapter = AdapterBase.GetAdapter(Table, Scope, Access, sHost, ProviderLoggingJournal)
            ScopeCriteria = Scope
        Catch oEx As Exception
            bResult = False
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Determine if a logging sink, the activity writer, is set
    ''' on the underlying adapter.
    ''' </summary>
    ''' <returns>True if a writer is set. False otherwise</returns>
    Public Function ActivityWriterIsSet() As Boolean
        Dim bResult As Boolean = False
        Try
            If Not (CurrentAdapter Is Nothing) Then
                bResult = Not (CurrentAdapter.Journal Is Nothing)
            End If
        Catch oEx As Exception
            bResult = False
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Begin journalling activity by setting a logging sink, the 
    ''' activity writer.
    ''' </summary>
    Public Function SetActivityWriter(ByVal Journal As AdapterBase.ActivityWriter, _
                                       Optional ByVal LoggingDetail As Integer = 5) As Boolean
        Dim bResult As Boolean = True
        Try
            If Not (CurrentAdapter Is Nothing) Then
                CurrentAdapter.Journal = Journal
                CurrentAdapter.EventLogDetail = LoggingDetail
            End If

        Catch oEx As Exception
            bResult = False
        End Try

        Return bResult
    End Function

    Public Function Open() As Boolean
        If Not (CurrentAdapter Is Nothing) Then
            ' With CacheTable set, the adapter is reopened on every call so the table is reloaded
            ' into cache. Otherwise an already open adapter is reused.
            If CurrentAdapter.IsOpen = False Or (CacheTable = True) Then
                Return CurrentAdapter.Open(CacheTable)
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    Public Function Commit() As Boolean
        If Not (CurrentAdapter Is Nothing) Then
            ' A closed adapter is not committed.
            If CurrentAdapter.IsOpen Then
                CurrentAdapter.Commit()
            End If
        End If
    End Function

    Private Function ApplyCriteria(ByVal Criteria As AdapterBase.ColumnMatchingRules) As Boolean
        ' The rules are copied to a separate list first because Criteria may be the very
        ' ScopeCriteria that AddFilter appends to. Adding rules to it while enumerating it would
        ' change the collection in the middle of the loop.
        Dim SafeCriteria As New List(Of AdapterBase.ColumnMatchingRule)

        Dim Criterion As AdapterBase.ColumnMatchingRule

        For Each criterion In Criteria
            SafeCriteria.Add(Criterion)
        Next criterion

        For Each criterion In SafeCriteria
            AddFilter(criterion.Index, criterion.Value, criterion.CaseSensitive)
        Next criterion

    End Function

    ''' <summary>
    ''' Record a message to the provider journal
    ''' </summary>
    ''' <param name="sActivity">The text to be logged</param>
    Public Sub JournalActivity(ByVal sActivity As String, _
    Optional ByVal Severity As AdapterBase.EventSeverity = AdapterBase.EventSeverity.Normal)
        Try
            If Not (CurrentAdapter Is Nothing) Then
                If (CurrentAdapter.HasJournal) Then
                    CurrentAdapter.AddJournalEntry("[" & CurrentAdapter.Table.ToString & "]" & sActivity, _
                                                                    Severity)
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Indicate to the underlying adapter to withdraw from the
    ''' query pool and close any active query
    ''' </summary>
    Public Overridable Sub QueryConnectionClose()
        If Not (CurrentAdapter Is Nothing) Then
            CurrentAdapter.QueryConnectionClose()
        End If
    End Sub

    ''' <summary>
    '''  Restrict further operations to meet a given criteria, and find the first row matching
    '''  the criteria
    ''' </summary>
    ''' <param name="Criteria">The criteria on which the rest of the operations should be scoped</param>
    Public Overridable Function GetFirst(Optional ByVal Criteria As AdapterBase.ColumnMatchingRules = Nothing) As Boolean
        Dim bKeyResolved As Boolean
        Dim bSuccess As Boolean
        Dim sKeyFromCriteria As String = String.Empty

        JournalActivity("Invoked[" & CurrentAdapter.Table.ToString() & "]: GetFirst", Severity:=AdapterBase.EventSeverity.Low)

        ' Explicit criteria are added to the scope rather than replacing it, so later FindNext,
        ' Delete(Nothing) and GetColumnValues calls see the accumulated rules. The query itself
        ' uses only Criteria.
        If Criteria Is Nothing Then
            Criteria = ScopeCriteria
        Else
            'Apply the local scope criteria for the object.
            ApplyCriteria(Criteria)
        End If

        'Resolve a cache key from current criteria if possible
        If Not (UseCache) OrElse Not TryGetKeyFromCriteria(Criteria, sKeyFromCriteria) Then
            bKeyResolved = False
        Else
            bKeyResolved = True
        End If

        Dim oCachedObject As CacheEntry = Nothing

        'If we have a key, see if we can find the object in the cache
        If bKeyResolved AndAlso Cache.TryGetCredential(sKeyFromCriteria, oCachedObject) Then
            ' On a hit the adapter is neither opened nor moved; only Properties is replaced. The
            ' adapter's position still reflects any earlier query.
            SetPropertiesFromCache(oCachedObject.Values)

            bSuccess = True

            If CurrentAdapter.HasJournal Then
                CurrentAdapter.AddJournalEntry("Provider[" & CurrentAdapter.Table.ToString() & "] : Item was found in cache " & _
                                                   Criteria.Serialise(AdapterBase.SerialisationFormat.XML), Severity:=AdapterBase.EventSeverity.High)

                CurrentAdapter.AddJournalEntry("Provider[" & CurrentAdapter.Table.ToString() & "]: Cached Properties " & oCachedObject.Values.Serialise(AdapterBase.SerialisationFormat.XML), _
                                               Severity:=AdapterBase.EventSeverity.Highest)
            End If
        Else

            If Open() Then
                'New query being initiated, reset cached table properties.
                Properties = Nothing

                bSuccess = CurrentAdapter.GetFirst(Criteria)

                If CurrentAdapter.HasJournal Then
                    If bSuccess Then
                        CurrentAdapter.AddJournalEntry("Provider[" & CurrentAdapter.Table.ToString() & "]: Found item matching criteria " & _
                                                       Criteria.Serialise(AdapterBase.SerialisationFormat.XML), Severity:=AdapterBase.EventSeverity.High)
                    Else
                        CurrentAdapter.AddJournalEntry("Provider[" & CurrentAdapter.Table.ToString() & "]: Unable to find item matching criteria " & _
                                                       Criteria.Serialise(AdapterBase.SerialisationFormat.XML), Severity:=AdapterBase.EventSeverity.High)
                    End If
                End If
            Else
                'Couldn't open resource, can't do the query
                bSuccess = False

                If CurrentAdapter.HasJournal Then
                    CurrentAdapter.AddJournalEntry("Provider[" & CurrentAdapter.Table.ToString() & "]: Adapter could not be opened", Severity:=AdapterBase.EventSeverity.Normal)

                    Dim ex As Exception = Me.GetLastError
                    If Not (ex Is Nothing) Then
                        CurrentAdapter.AddJournalEntry("Provider[" & CurrentAdapter.Table.ToString() & "]: Exception occured:" & GetLastError().ToString(), Severity:=AdapterBase.EventSeverity.Normal)
                    End If
                End If

            End If

            If bKeyResolved Then
                If bSuccess Then
                    ' Only successful fetches are cached, so a missing row is queried again each
                    ' time. The stored values come from GetColumnValues, which reads with the
                    ' scope criteria.
                    Cache.AddEntry(sKeyFromCriteria, GetColumnValues)
                End If
            End If
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Performs an update on all records matching 
    ''' defined criteria to match a given set of changes.
    ''' </summary>
    ''' <param name="Criteria">Defines which records will be updated.</param>
    ''' <param name="Values">The values to be set against the 
    ''' matching records.</param>
    Public Overridable Function Edit(Optional ByVal Criteria As AdapterBase.ColumnMatchingRules = Nothing, _
                                        Optional ByVal Values As AdapterBase.ColumnValues = Nothing, _
                                        Optional ByVal bCommit As Boolean = True) As Boolean
        JournalActivity("Invoked: Edit", Severity:=AdapterBase.EventSeverity.Low)

        If Open() Then
            Return CurrentAdapter.Edit(Criteria, Values, bCommit)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns a Data table (data view) of all 
    ''' rows matching a given criteria.
    ''' </summary>
    ''' <param name="Criteria">The selection criteria.</param>
    Public Function Fetch(Optional ByVal Criteria As AdapterBase.ColumnMatchingRules = Nothing) As AdapterBase.ValueTable
        Dim TableView As AdapterBase.ValueTable

        TableView = CurrentAdapter.GetTableView(Criteria)

        Return TableView
    End Function
    ''' <summary>
    ''' Restrict the record set to a given scope and advance
    ''' to the first possible value.
    ''' </summary>
    Public Function FindFirst(Optional ByVal Criteria As AdapterBase.ColumnMatchingRules = Nothing) As Boolean

        JournalActivity("Invoked: FindFirst", Severity:=AdapterBase.EventSeverity.Low)

        If Open() Then
            If Not (Criteria Is Nothing) Then
                'Reset the scope for the next time we call findnext
                ScopeCriteria = Criteria
            End If

            FindFirst = CurrentAdapter.FindFirst(ScopeCriteria)
        Else
            FindFirst = False
        End If

        ' Properties is cleared only on success; after a failed search it still holds the previous
        ' row.
        If FindFirst Then
            Properties = Nothing
        End If

    End Function

    Public Function FindNext() As Boolean

        JournalActivity("Invoked: FindNext", Severity:=AdapterBase.EventSeverity.Low)

        ' This does not call Open, so FindFirst or another opening call must come first, and
        ' CurrentAdapter must not be Nothing.
        FindNext = CurrentAdapter.FindNext(ScopeCriteria)

        If FindNext Then
            'Reset the cached properties from last query
            Properties = Nothing
        End If

    End Function

    ''' <summary>
    ''' Delete records matching a give criteria
    ''' </summary>
    ''' <param name="Criteria">Criteria to be applied to the 
    ''' delete operation.</param>
    ''' <param name="bDeleteFirstOnly">
    ''' Only delete the first record matching the criteria. 
    ''' </param>
    ''' <param name="bCommit">True to make the deletion effective
    ''' immediately.</param>
    Public Overridable Function Delete(Optional ByVal Criteria As AdapterBase.ColumnMatchingRules = Nothing, _
                                        Optional ByVal bDeleteFirstOnly As Boolean = False, _
                                        Optional ByVal bCommit As Boolean = True) As Boolean
        JournalActivity("Invoked: Delete", Severity:=AdapterBase.EventSeverity.Low)

        If Open() Then
            ' Nothing falls back to the current scope. If no scope is set either, Nothing is
            ' passed to the adapter.
            If Criteria Is Nothing Then
                Criteria = ScopeCriteria
            End If

            Delete = CurrentAdapter.Delete(Criteria, bDeleteFirstOnly, bCommit)

            'Reset cached properties.
            Properties = Nothing
        Else
            Delete = False
        End If

        Return Delete
    End Function

    ''' <summary>
    ''' Perform a dynamic deletion of all rows in the table and remove
    ''' the table store from the file system
    ''' </summary>
    Public Overridable Function Purge() As Boolean
        ' When Open fails, the function returns False, its default value.
        If Open() Then
            Return CurrentAdapter.Purge
        End If
    End Function

    ''' <summary>
    ''' Begin a table lock
    ''' </summary>
    Public Function BeginLock() As Boolean
        Return CurrentAdapter.BeginLock()
    End Function

    ''' <summary>
    ''' End a currently issued table lock, and flush all
    ''' associated writes to the table.
    ''' </summary>
    Public Function EndLock(Optional ByVal bCommit As Boolean = True) As Boolean
        ' With bCommit, the adapter is closed before the lock is released, so pending writes are
        ' flushed while the table is still locked.
        If bCommit Then
            CurrentAdapter.Close()
        End If
        Return CurrentAdapter.EndLock()
    End Function

    ''' <summary>
    ''' Addition to the current table directly from the value items collection
    ''' </summary>
    ''' <param name="Values">A collection of value items to be used to populate a record.
    ''' Only columns specified will be modified i.e. the columns count may be less than the
    ''' full column count within the schema</param>
    ''' <param name="bCommit">Flush any written changed to the table immediately</param>
    Public Function Add(ByVal Values As AdapterBase.ColumnValues, _
                                    Optional ByVal bCommit As Boolean = True) As Boolean
        JournalActivity("Invoked: Add", Severity:=AdapterBase.EventSeverity.Low)

        If Open() Then
            Return CurrentAdapter.Add(Values, bCommit)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Close the underlying table and reset the cached properties
    ''' </summary>
    Public Function Close() As Boolean
        Try
            Close = True

            If Not (CurrentAdapter Is Nothing) Then
                If CurrentAdapter.IsOpen Then

                    'Close the underling table
                    Properties = Nothing
                    CurrentAdapter.Close()
                End If
            End If

        Catch oEx As Exception
        End Try

    End Function

    ''' <summary>
    ''' Get the values of a record - the subset of record 
    ''' defined by all columns available within the collection
    ''' </summary>
    ''' <returns>A collection of non-filtered values that can 
    ''' be updated with a call to update column values</returns>
    Public Function GetColumnValues() As AdapterBase.ColumnValues
        Return CurrentAdapter.GetColumnValues(ScopeCriteria)
    End Function

    ''' <summary>
    ''' Dispose the provider and remove it from cache queries
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Close runs only on the first Dispose; later calls do nothing more.
        If Not Me.disposed Then
            Close()
        End If

        Me.disposed = True
    End Sub

    Protected disposed As Boolean
    ''' <summary>
    ''' Dispose the provider and remove it from cache queries
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        '// Simply call Dispose(True) from the public Dispose method.
        Me.Dispose(True)

        '// The object has been properly disposed, no finalization is needed.
        GC.SuppressFinalize(Me)

    End Sub
    ''' <summary>
    ''' Holds one cached row together with the UTC time it was stored.
    ''' </summary>
    Public Class CacheEntry
        Public EntryDate As DateTime
        Public Values As AdapterBase.ColumnValues

        ''' <summary>
        ''' Determine if the current cache entry item needs
        ''' to be expired.
        ''' </summary>
        ''' <param name="ExpiryQuantumInSeconds">The maximum age of the stored entry in seconds.</param>
        ''' <returns>True if the entry is stale (had expired).</returns>
        Public Function HasExpired(ByVal ExpiryQuantumInSeconds As Integer) As Boolean
            ' CInt rounds the age to whole seconds. With the 120-second default, an entry 120.4 s
            ' old rounds to 120 and is still valid, while one 120.6 s old rounds to 121 and has
            ' expired.
            Dim ExpiryDelta As Integer = CInt((DateTime.UtcNow - EntryDate.ToUniversalTime()).TotalSeconds)

            Return (ExpiryDelta > ExpiryQuantumInSeconds)
        End Function
    End Class

    Public Class CacheProvider
        Inherits Dictionary(Of String, ProviderBase.CacheEntry)

        ''' <summary>
        ''' An unnamed Mutex serialises access only within this process. It must be released on the
        ''' thread that acquired it, which the Finally blocks do.
        ''' </summary>
        Dim mutex As New Mutex
        ''' <summary>
        ''' The maximum entry age in seconds, checked on each lookup for every table.
        ''' </summary>
        Public EntryExpiry As Integer = 120 '2 Min expiry.
        ''' <summary>
        ''' Add a new cache entry object against the current table
        ''' column values
        ''' </summary>
        Public Function AddEntry(ByVal sKey As String, ByVal Values As AdapterBase.ColumnValues) As Boolean
            Try
                mutex.WaitOne()
                Dim NewEntry As New CacheEntry()
                NewEntry.EntryDate = DateTime.UtcNow
                NewEntry.Values = Values
                Dim ThisEntry As CacheEntry = NewEntry
                Try
                    ' Keys are lower-cased with the invariant culture, so "X|Y" and "x|y" share
                    ' one entry. Removing the old entry first lets a newer fetch replace it and
                    ' restart its age.
                    If ContainsKey(sKey.ToLowerInvariant) Then
                        Remove(sKey.ToLowerInvariant)
                    End If

                    Add(sKey.ToLowerInvariant, ThisEntry)
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            Catch ex As Exception
                'Ignore
                Return False
            Finally
                mutex.ReleaseMutex()
            End Try
        End Function
        ''' <summary>
        ''' Attempt to get the entry associated with the given key
        ''' </summary>
        Public Function TryGetCredential(ByVal sKey As String, ByRef Value As CacheEntry) As Boolean
            Try
                mutex.WaitOne()
                TryGetCredential = TryGetValue(sKey.ToLowerInvariant, Value)

                'Expire any entries older than the expiry period
                If TryGetCredential = True Then
                    ' This class checks expiry only on lookup, so entries that are never looked up
                    ' again stay in the dictionary. On expiry, Value still holds the stale entry,
                    ' so callers must go by the return value.
                    If Value.HasExpired(EntryExpiry) Then
                        Me.Remove(sKey.ToLowerInvariant)
                        TryGetCredential = False
                    End If
                End If
            Catch ex As Exception
                'Ignore
            Finally
                mutex.ReleaseMutex()
            End Try
        End Function
    End Class

    ''' <summary>
    ''' These values are written as numbers into audit lines, so existing values must keep their
    ''' numbers for earlier logs to stay readable.
    ''' </summary>
    Public Enum AuditEvents
        AUDIT_EVENT_SYSTEM_AGENT_ACTION = 1
        AUDIT_EVENT_AUTHENTICATION = 2
        AUDIT_EVENT_MESSAGE_DELETION = 3
        AUDIT_EVENT_FOLDER_RENAME = 4
        AUDIT_EVENT_FOLDER_DELETE = 5
        AUDIT_EVENT_SEND_MESSAGE = 6
        AUDIT_EVENT_MESSAGE_DELIVERY = 7
        AUDIT_EVENT_MESSAGE_SPAMDETECTED = 8
        AUDIT_EVENT_AUTHENTICATION_FAILED = 9
        AUDIT_EVENT_SECURITY_ABUSE = 10
        AUDIT_EVENT_QUOTA = 11
        AUDIT_EVENT_DISPATCH_MESSAGE = 12
        AUDIT_EVENT_FOLDER_CREATE = 13

        AUDIT_EVENT_CREATE_MAILBOX = 111
        AUDIT_EVENT_DELETE_MAILBOX = 112
        AUDIT_EVENT_EDIT_MAILBOX = 113
    End Enum

    ''' <summary>
    ''' The native value of the Providers "Platform" setting.
    ''' </summary>
    Public Enum ProviderMode
        Native = CylaTia.Administration.Providers.PlatformCodes.Native
    End Enum

    Public Enum AuditSeverity
        AUDIT_SEVERITY_LOWEST = 1
        AUDIT_SEVERITY_LOW = 3
        AUDIT_SEVERITY_NORMAL = 5
        AUDIT_SEVERITY_HIGH = 10
    End Enum

End Class
End Namespace
