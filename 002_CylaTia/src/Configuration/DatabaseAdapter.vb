' Stores configuration tables in a database reached through ODBC, and caches tables read from text
' files in memory. DatabaseAdapter maps a table enum to a table name, builds parameterised SELECT,
' UPDATE, INSERT and DELETE statements from column rules and values, and runs them on one
' connection that it opens with retries. Reads work as a cursor: GetFirst or FindFirst opens a
' reader held in a field, FindNext advances it and GetColumnValues copies the current row, while
' every write or new query first closes that reader. A connection must be opened through Connect
' or Open before any query. RowData, TabFileData and FileCache hold a file's non-empty lines, load
' them from disk and keep one copy per path behind a mutex, so callers and the cache never hold
' the same object.
Imports System.Data.Odbc
Imports System.Threading
Imports CylaTia.Administration
Imports CylaTia.Configuration.Providers.Settings

Namespace Configuration
''' <summary>
''' Holds one ODBC connection in sc and at most one open reader in CurrentReader. Every query method
''' shares both, so starting a new query discards the previous cursor. AdapterOwnsConnection decides
''' whether Disconnect may close the connection.
''' </summary>
Public Class DatabaseAdapter : Inherits AdapterBase : Implements IDisposable

''' <summary>
''' Connect creates this on first use. It is set back to Nothing whenever the connection is closed
''' or a connect fails, and IsOpen tests only this reference.
''' </summary>
Private sc As System.Data.Odbc.OdbcConnection = Nothing
''' <summary>
''' The constructor fills this from GetConnectString. A non-null argument to Connect replaces it.
''' </summary>
Public ConnectString As String = ""
Private CurrentReader As OdbcDataReader = Nothing
Public AdapterOwnsConnection As Boolean = True

''' <summary>
''' Shared by all adapters. QueryConnectionClose reads it after each Add and Delete and closes the
''' connection when it reads 1.
''' </summary>
Private Shared AlwaysClose As MonitoredRegistryValue = New MonitoredRegistryValue("SOFTWARE\CylaTia\CylaTia\Providers", "Always Close", 1)


Public Overrides Function Commit() As Boolean
End Function
''' <summary>
''' Any type other than MySQL uses the SQL Server DSN. Registry values that are empty are left out
''' so the DSN's own setting applies. For example, UserName "svc" gives "dsn=CylaTia-SQL
''' Server;Database=CYLATIA;Pooling=true;UID=svc".
''' </summary>
Public Function GetConnectString(Optional ByVal AdapterType As AdapterBase.AdapterType = AdapterBase.AdapterType.Unspecified) As String
    Dim sConnect As String
    Dim sTrust As String
    Dim UserName As String = ""
    Dim Password As String = ""

    ' Each registry read defaults to an empty string, which the IsNullOrEmpty checks below treat
    ' as absent.
    If (AdapterType = AdapterBase.AdapterType.MySQL) Then
        sConnect = "dsn=CylaTia-MySQL"
        sConnect = sConnect & ";Pooling=true"
        UserName = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Address Map\MySQL", "UserName", "", "")
        Password = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Address Map\MySQL", "Password", "", "")
        If (String.IsNullOrEmpty(UserName) = False) Then
            sConnect = sConnect & ";User=" & UserName
        End If
        If (String.IsNullOrEmpty(Password) = False) Then
            sConnect = sConnect & ";Password=" & Password
        End If
    Else
        ' Only this branch names the database in the string. The MySQL branch leaves the database
        ' to the DSN.
        sConnect = "dsn=CylaTia-SQL Server;Database=CYLATIA;Pooling=true"
        UserName = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Address Map\SQL Server", "UserName", "", "")
        Password = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Address Map\SQL Server", "Password", "", "")
        ' Whatever text the registry holds is passed to the driver as is, with no check of its
        ' value.
        sTrust = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Address Map\SQL Server", "Trusted_Connection", "", "")
        If (String.IsNullOrEmpty(UserName) = False) Then
            sConnect = sConnect & ";UID=" & UserName
        End If
        If (String.IsNullOrEmpty(Password) = False) Then
            sConnect = sConnect & ";PWD=" & Password
        End If
        If (String.IsNullOrEmpty(sTrust) = False) Then
            sConnect = sConnect & ";trusted_connection=" & sTrust
        End If
    End If

    Return sConnect
End Function


''' <summary>
''' Builds the connect string for the given type but does not connect, so call Connect or Open
''' before any query. SetActiveTable receives Nothing as its scope.
''' </summary>
Public Sub New(ByVal Table As Schemas.Tables, ByVal Scope As AdapterBase.ColumnMatchingRules, Optional ByVal Access As AdapterBase.AdapterAccess = AdapterBase.AdapterAccess.ReadWrite, Optional ByVal AdapterType As AdapterBase.AdapterType = AdapterBase.AdapterType.Unspecified, Optional ByVal JournalWriter As AdapterBase.ActivityWriter = Nothing)
    MyBase.New(Table, Scope, Access, AdapterType, JournalWriter)
    Me.ConnectString = GetConnectString(AdapterType)
    SetActiveTable(Table, Nothing)
End Sub

''' <summary>
''' Only sets TableName, which every statement builder pastes into the SQL text. The allow and deny
''' variants for SMTP and POP map to the same table, so any difference between them has to come from
''' the criteria.
''' </summary>
Public Overrides Function SetActiveTable(ByVal Table As Schemas.Tables, ByVal Scope As AdapterBase.ColumnMatchingRules, Optional ByVal sHost As String = Nothing) As Boolean
    Select Case Table
        Case Schemas.Tables.AddressMap
            Me.TableName = "address_map"
        Case Schemas.Tables.Auth
            Me.TableName = "auth"
        Case Schemas.Tables.Directory
            Me.TableName = "directory"
        Case Schemas.Tables.Domain
            Me.TableName = "domain"
        Case Schemas.Tables.Postoffice
            Me.TableName = "postoffice"
        Case Schemas.Tables.Mailbox
            Me.TableName = "mailbox"
        Case Schemas.Tables.SMTPAccess, Schemas.Tables.SMTPDeny
            Me.TableName = "smtp_access"
        Case Schemas.Tables.POPAccess, Schemas.Tables.POPDeny
            Me.TableName = "pop_access"
        Case Schemas.Tables.Group
            Me.TableName = "po_group"
        Case Schemas.Tables.GroupMember
            Me.TableName = "group_member"
        Case Schemas.Tables.List
            Me.TableName = "list"
        Case Schemas.Tables.ListMember
            Me.TableName = "list_member"
        Case Schemas.Tables.POPRetrieval
            Me.TableName = "popc"
        Case Schemas.Tables.Options
            Me.TableName = "options"
        Case Schemas.Tables.SMTPBlacklist
            Me.TableName = "smtp_blacklist"
        Case Schemas.Tables.Filters
            Throw New System.NotImplementedException
        Case Schemas.Tables.FilterCriteria
            Throw New System.NotImplementedException
        Case Schemas.Tables.FilterAction
            Throw New System.NotImplementedException
        Case Schemas.Tables.FilterTask
            Throw New System.NotImplementedException
        Case Else
            Throw New System.NotImplementedException
    End Select

End Function

''' <summary>
''' Needs an open connection, because Me.sc must already exist. Inside the Using block the local
''' command named sc hides the field, so Me.sc is the connection and sc is the command.
''' </summary>
Public Overrides Function Initialise() As Boolean
    Using sc As OdbcCommand = Me.sc.CreateCommand
        sc.CommandText = "create database CylaTia"
        sc.CommandTimeout = 15
        sc.CommandType = CommandType.Text
        sc.ExecuteNonQuery()
    End Using

End Function

Public Function Connect(Optional ByVal DatabaseConnectString As String = Nothing, Optional ByVal MaxAttempts As Integer = 10) As Boolean
    If (Not DatabaseConnectString Is Nothing) Then
        Me.ConnectString = DatabaseConnectString
    End If

    'If we already have a connection open then don't want to open a new connection
    If (Not Me.ConnectString Is Nothing) Then
        Try
            ' An existing connection object is reused as it is. A new DatabaseConnectString
            ' therefore only takes effect after the old connection has been released.
            If (Me.sc Is Nothing) Then
                Me.sc = New OdbcConnection(Me.ConnectString)
                AdapterOwnsConnection = True
            End If
            If (Me.sc.State <> ConnectionState.Open) Then
                Dim ErrorCond As Exception = Nothing
                Dim AttemptCount As Integer
                Try
                    sc.Open()
                Catch ex As Exception
                    ErrorCond = ex
                End Try
                ' With the default MaxAttempts of 10, a failing server gets one first attempt plus
                ' ten retries, each after a 5 second sleep. About 50 seconds pass before the error
                ' is thrown, and MaxAttempts 0 skips the retries.
                AttemptCount = 1
                While ((Me.sc.State <> System.Data.ConnectionState.Open) And AttemptCount <= MaxAttempts)
                    Thread.Sleep(5000)
                    GC.Collect()
                    ' The error is cleared before each retry, so only the last attempt's failure
                    ' counts. A success on any retry leaves ErrorCond as Nothing.
                    ErrorCond = Nothing
                    Try
                        sc.Open()
                    Catch ex As Exception
                        ErrorCond = ex
                    End Try
                    AttemptCount += 1
                End While
                If (ErrorCond Is Nothing = False) Then
                    ' Thrown into the outer Catch, which stores it in LastError and disposes the
                    ' connection, so the next Connect starts from a fresh object.
                    Throw ErrorCond
                End If
            End If
            Return True
        Catch ex As Exception
            Me.LastError = New AdapterConnectionFailedException("Connection Failed", ex)
            Connect = False
            If (Me.sc Is Nothing = False) Then
                Me.sc.Dispose()
                Me.sc = Nothing
            End If
        End Try
    Else
        ' With no connect string, no attempt is made and the result is False.
        Connect = False
    End If
End Function

''' <summary>
''' Leaves a connection the adapter does not own untouched, yet still returns True. If Close or
''' Dispose throws, the reference is dropped, ownership is cleared and the result is False.
''' </summary>
Public Function Disconnect() As Boolean
    Dim bRet As Boolean = False

    Try
        If (Me.sc Is Nothing = False) Then
            If (AdapterOwnsConnection) Then
                Me.sc.Close()
                Me.sc.Dispose()
                Me.sc = Nothing
            End If
        End If
        bRet = True
    Catch ex As Exception
        If (AdapterOwnsConnection) Then
            Me.sc = Nothing
        End If
        AdapterOwnsConnection = False
        Me.sc = Nothing
        bRet = False
    End Try

    Return bRet
End Function

Public Function GetCondition(Optional ByVal Criteria As ColumnMatchingRules = Nothing) As String
    Dim sCondition As String = ""
    Return sCondition
End Function
''' <summary>
''' Any positive MaxResults caps the result at one row. For SQL Server the cap is TOP, which must
''' come before the column list; for MySQL it is LIMIT after the WHERE clause; other types get no
''' cap. For example, MySQL with one criterion on mailbox gives SELECT * FROM mailbox WHERE
''' ((col=?)) LIMIT 1.
''' </summary>
Public Function GenerateSelect(ByVal Command As OdbcCommand, Optional ByVal Criteria As ColumnMatchingRules = Nothing, Optional ByVal MaxResults As Integer = 0) As Boolean
    Dim bSuccess As Boolean = True
    Dim sSelect As String = "SELECT "

    If (Me.Type = AdapterType.SQLServer And MaxResults > 0) Then
        'SQL server uses 'TOP '
        sSelect &= " TOP 1"
    End If
    sSelect &= "* FROM "

    sSelect &= Me.TableName
    Command.CommandText = sSelect
    Command.CommandTimeout = 15
    Command.CommandType = CommandType.Text

    ' Must run after CommandText is set, because it appends to it, and before LIMIT is added, so
    ' the cap stays at the end.
    AppendWhereCondition(Command, Criteria)

    If (Me.Type = AdapterType.MySQL And MaxResults > 0) Then
        'MySQL uses LIMIT
        Command.CommandText &= " LIMIT 1"
    End If

    Return bSuccess
End Function
''' <summary>
''' Asks for at most one row and leaves the reader on it in CurrentReader, where GetColumnValues
''' reads it. A missing connection or a failed query is caught, journalled and reported as False.
''' The found or not-found journal line is written only when criteria were given.
''' </summary>
Public Overrides Function GetFirst(Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
    Dim bSuccess As Boolean

    CloseReader()

    Try
        Using sc As OdbcCommand = Me.sc.CreateCommand

            GenerateSelect(sc, Criteria, 1)
            CurrentReader = sc.ExecuteReader()
            bSuccess = CurrentReader.Read()

            If (HasJournal() And Not Criteria Is Nothing) Then
                If (bSuccess) Then
                    AddJournalEntry("DatabaseAdapter: Found item matching criteria " & Criteria.Serialise(AdapterBase.SerialisationFormat.XML), AdapterBase.EventSeverity.Highest)
                Else
                    AddJournalEntry("DatabaseAdapter: Could not find item matching criteria " & Criteria.Serialise(AdapterBase.SerialisationFormat.XML), AdapterBase.EventSeverity.Highest)
                End If
            End If
        End Using

    Catch ex As Exception
        bSuccess = False
        AddJournalEntry("DatabaseAdapter: GetFirst Exception " & ex.ToString(), EventSeverity.Normal)
    End Try

    Return bSuccess
End Function

''' <summary>
''' Add and Delete call this after they run. It closes the connection only while the shared registry
''' value reads 1.
''' </summary>
Public Overrides Sub QueryConnectionClose()
    If (AlwaysClose.GetValue = 1) Then
        Me.Close()
    End If
End Sub
''' <summary>
''' Success only means the UPDATE ran, so a statement that matches no rows still returns True.
''' Unlike Add and Delete, it does not call QueryConnectionClose.
''' </summary>
Public Overrides Function Edit(Optional ByVal Criteria As ColumnMatchingRules = Nothing, Optional ByVal Values As ColumnValues = Nothing, Optional ByVal bCommit As Boolean = True) As Boolean
    CloseReader()

    Dim bSuccess As Boolean = True
    Dim iUpdated As Integer = 0

    Try
        Using sc As OdbcCommand = Me.sc.CreateCommand
            PrepareUpdateCommand(sc, Values, Criteria)
            iUpdated = sc.ExecuteNonQuery()
        End Using
    Catch ex As Exception
        Me.LastError = ex
        AddJournalEntry("DatabaseAdapter:Edit: " & ex.ToString, EventSeverity.Normal)
        bSuccess = False
    End Try
    Return bSuccess
End Function
''' <summary>
''' Unlike GetFirst, it sends no row cap, so FindNext can walk every match through CurrentReader.
''' Exceptions from the query are not caught here and reach the caller. Without a connection it
''' journals the fact and returns False.
''' </summary>
Public Overrides Function FindFirst(Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
    Dim bFound As Boolean = False

    CloseReader()

    If (Not Me.sc Is Nothing) Then
        Using sc As OdbcCommand = Me.sc.CreateCommand
            GenerateSelect(sc, Criteria)
            CurrentReader = sc.ExecuteReader()
            If (Me.CurrentReader.Read()) Then
                bFound = True

                If (Me.HasJournal And Not Criteria Is Nothing) Then
                    Me.AddJournalEntry("DatabaseAdapter: Found item matching criteria " & Criteria.Serialise(AdapterBase.SerialisationFormat.XML), EventSeverity.Highest)
                End If
            End If
        End Using
    Else
        Me.AddJournalEntry("DatabaseAdapter: Not Open", EventSeverity.Normal)
        bFound = False
    End If

    Return bFound
End Function
''' <summary>
''' Criteria is not consulted; this only advances the reader left by GetFirst or FindFirst. With no
''' reader, the null reference is caught and the result is False. After GetFirst the reader holds at
''' most one row, so FindNext then returns False.
''' </summary>
Public Overrides Function FindNext(Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
    Dim bFound As Boolean = False
    Try
        If (Me.CurrentReader.Read()) Then
            bFound = True
        End If
    Catch ex As Exception
        bFound = False
        AddJournalEntry("DatabaseAdapter:FindNext: " & ex.ToString, EventSeverity.Normal)
    End Try
    Return bFound
End Function
''' <summary>
''' With no criteria, no WHERE clause is added, so every row of the table is removed. The journal
''' records the number of affected rows, and QueryConnectionClose may close the connection
''' afterwards.
''' </summary>
Public Overrides Function Delete(Optional ByVal Criteria As ColumnMatchingRules = Nothing, Optional ByVal bDeleteFirstOnly As Boolean = False, Optional ByVal bCommit As Boolean = True) As Boolean
    CloseReader()

    Dim bSuccess As Boolean = True
    Dim iUpdated As Integer = 0

    Try
        If (Not Me.sc Is Nothing) Then
            Using sc As OdbcCommand = Me.sc.CreateCommand
                PrepareDeleteCommand(sc, Criteria)
                iUpdated = sc.ExecuteNonQuery()
                AddJournalEntry("DatabaseAdapter: Delete removed " & iUpdated & " rows", EventSeverity.High)
            End Using
            QueryConnectionClose()
        Else
            bSuccess = False
        End If
    Catch ex As Exception
        Me.LastError = ex
        AddJournalEntry("DatabaseAdapter:Delete: " & ex.ToString, EventSeverity.Normal)
        bSuccess = False
    End Try


    Return bSuccess
End Function

''' <summary>
''' Turns each rule into a bracketed test and joins the tests with AND, binding each value as a
''' parameter rather than pasting it into the text. ODBC binds ? markers by position, so parameters
''' are added in the same order as their markers. A rule whose column index has no definition adds
''' no parameter. Any exception is swallowed and shows only as a False result.
''' </summary>
Private Function AppendWhereCondition(ByVal Command As OdbcCommand, Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
    Dim bSuccess As Boolean = True

    Try
        If (Not Criteria Is Nothing) Then
            Dim sWhere As String = ""
            Dim bFirst As Boolean = True
            For Each Rule As ColumnMatchingRule In Criteria
                If (Not bFirst) Then
                    sWhere &= " AND "
                End If

                Dim Column As AdapterColumnData = Me.GetColumnDefinitonByIndex(Rule.Index)
                If (Not Column Is Nothing) Then
                    Dim Param As OdbcParameter

                    Param = Command.CreateParameter
                    ' For example, a wildcard rule on a string column with the value a*b becomes
                    ' (col LIKE ?) bound to a%b. The * wildcard becomes SQL's %.
                    If (Rule.IsWildcardPattern) Then
                        sWhere &= "(" & Column.ColumnName & " LIKE ?" & ")"
                    Else
                        sWhere &= "(" & Column.ColumnName & "=?" & ")"
                    End If

                    Param.ParameterName = "@" & Column.ColumnName
                    Select Case Column.DataType
                        Case ColumnDataType.String
                            If (Rule.IsWildcardPattern) Then
                                Param.Value = Rule.Value.Replace("*", "%")
                            Else
                                Param.Value = Rule.Value
                            End If
                            Param.DbType = DbType.String
                        Case ColumnDataType.Integer
                            ' TryParse writes the parsed number back into Param.Value by
                            ' reference. Text that is not an Int32, such as 12x, binds 0 instead.
                            If (Int32.TryParse(Rule.Value, Param.Value) = False) Then
                                Param.Value = 0
                            End If
                            Param.DbType = DbType.Int32
                        Case Else
                            Param.Value = Rule.Value
                    End Select
                    Command.Parameters.Add(Param)
                End If
                bFirst = False
            Next
            If (String.IsNullOrEmpty(sWhere) = False) Then
                ' For example, two rules give WHERE ((a=?) AND (b LIKE ?)), with the outer
                ' brackets wrapping the whole joined list.
                Command.CommandText &= " WHERE (" & sWhere & ")"
            End If
        End If
    Catch ex As Exception
        bSuccess = False
    End Try

    Return bSuccess
End Function

''' <summary>
''' Parameters are cleared first, so a reused command does not carry stale values into the
''' positional binding.
''' </summary>
Private Function PrepareDeleteCommand(ByVal Command As OdbcCommand, Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
    Dim bSuccess As Boolean = True

    Command.CommandText = "DELETE from " & Me.TableName
    Command.CommandTimeout = 15
    Command.CommandType = CommandType.Text
    Command.Parameters.Clear()

    AppendWhereCondition(Command, Criteria)

    Return bSuccess
End Function

''' <summary>
''' SET parameters are added before the WHERE parameters, matching the text order UPDATE t SET
''' a=?,b=? WHERE ((c=?)) that positional binding needs. Values with no column definition or an
''' empty column name are skipped without breaking the comma sequence, because bFirst only changes
''' when a column is written.
''' </summary>
Private Function PrepareUpdateCommand(ByVal Command As OdbcCommand, ByVal Values As ColumnValues, Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
    Dim bSuccess As Boolean = True

    Try
        Command.Parameters.Clear()
        Dim sValues As String = ""
        Dim bFirst As Boolean = True
        For Each Val As ColumnValue In Values
            Dim Column As AdapterColumnData = Me.GetColumnDefinitonByIndex(Val.Index)
            If (Not Column Is Nothing) Then
                If (String.IsNullOrEmpty(Column.ColumnName) = False) Then
                    If (Not bFirst) Then
                        sValues += ","
                    End If
                    sValues += Column.ColumnName & "=?"

                    Dim Param As OdbcParameter
                    Param = Command.CreateParameter
                    Param.ParameterName = "@" & Column.ColumnName

                    Select Case Column.DataType
                        Case ColumnDataType.String
                            Param.Value = Val.Value
                            Param.DbType = DbType.String
                        Case ColumnDataType.Integer
                            If (Int32.TryParse(Val.Value, Param.Value) = False) Then
                                Param.Value = 0
                            End If
                            Param.DbType = DbType.Int32
                        Case Else
                            Param.Value = Val.Value
                    End Select

                    Command.Parameters.Add(Param)

                    bFirst = False
                End If
            End If
        Next

        ' Assigned only after the loop, once the SET list is complete. AppendWhereCondition must
        ' come after this line because it appends to this text.
        Command.CommandText = "UPDATE " & Me.TableName & " SET " & sValues
        AppendWhereCondition(Command, Criteria)
        Command.CommandTimeout = 15
        Command.CommandType = CommandType.Text
        bSuccess = True
    Catch ex As Exception
        bSuccess = False
    End Try

    Return bSuccess
End Function

''' <summary>
''' Builds the column list and the marker list in step. For example, two values give INSERT INTO t
''' (a,b) values (?,?), with parameters added in the same order. Integer columns whose text does not
''' parse bind 0.
''' </summary>
Private Function PrepareInsertCommand(ByVal Command As OdbcCommand, ByVal Values As ColumnValues) As Boolean
    Dim bSuccess As Boolean = True

    Try
        Command.Parameters.Clear()
        Dim sValues As String = "("
        Dim sColumns As String = "("
        Dim bFirst As Boolean = True
        For Each Val As ColumnValue In Values
            Dim Column As AdapterColumnData = Me.GetColumnDefinitonByIndex(Val.Index)
            If (Not Column Is Nothing) Then
                If (String.IsNullOrEmpty(Column.ColumnName) = False) Then
                    If (Not bFirst) Then
                        sValues += ","
                        sColumns += ","
                    End If
                    sValues += "?"
                    sColumns += Column.ColumnName

                    Dim Param As OdbcParameter
                    Param = Command.CreateParameter
                    Param.ParameterName = "@" & Column.ColumnName

                    Select Case Column.DataType
                        Case ColumnDataType.String
                            Param.Value = Val.Value
                            Param.DbType = DbType.String
                        Case ColumnDataType.Integer
                            If (Int32.TryParse(Val.Value, Param.Value) = False) Then
                                Param.Value = 0
                            End If
                            Param.DbType = DbType.Int32
                        Case Else
                            Param.Value = Val.Value
                    End Select

                    Command.Parameters.Add(Param)

                    bFirst = False
                End If
            End If
        Next

        sColumns += ")"
        sValues += ")"

        Command.CommandText = "INSERT INTO " & Me.TableName & " " & sColumns & " values " & sValues
        Command.CommandTimeout = 15
        Command.CommandType = CommandType.Text
        bSuccess = True
    Catch ex As Exception
        bSuccess = False
    End Try

    Return bSuccess
End Function


''' <summary>
''' Always leaves CurrentReader as Nothing, even when Close throws, so the next query starts without
''' a cursor.
''' </summary>
Private Sub CloseReader()
    Try
        If (Me.CurrentReader Is Nothing = False) Then
            Me.CurrentReader.Close()
            Me.CurrentReader.Dispose()
        End If
    Catch
        Me.CurrentReader = Nothing
    End Try
    Me.CurrentReader = Nothing
End Sub

''' <summary>
''' Any failure while running the insert, duplicate key or not, is stored in LastError as an
''' AdapterDuplicateItemException. QueryConnectionClose runs after both success and failure. Without
''' a connection, nothing runs and the result is False.
''' </summary>
Public Overrides Function Add(ByVal Values As ColumnValues, Optional ByVal bCommit As Boolean = True) As Boolean
    CloseReader()

    Dim bSuccess As Boolean = True
    Dim iAdded As Integer = 0

    If (Not Me.sc Is Nothing) Then
        Try
            Using sc As OdbcCommand = Me.sc.CreateCommand
                PrepareInsertCommand(sc, Values)
                iAdded = sc.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Me.LastError = New AdapterDuplicateItemException("Add Failed", ex)
            bSuccess = False
        End Try

        QueryConnectionClose()
    Else
        bSuccess = False
    End If

    Return bSuccess
End Function
''' <summary>
''' Copies the reader's current row into one ColumnValue per schema column, keyed by ColumnIndex.
''' Database NULLs, column names the row lacks, and any read or conversion error all become empty
''' strings. Returns Nothing when no query has left a reader, and an empty collection when there is
''' no schema.
''' </summary>
Public Overrides Function GetColumnValues(Optional ByVal ScopeCriteria As ColumnMatchingRules = Nothing) As ColumnValues
    Dim oColumnValues As ColumnValues = Nothing
    If (Not Me.CurrentReader Is Nothing) Then
        Dim FoundRow As IDataRecord = Me.CurrentReader

        oColumnValues = New ColumnValues

        If ((Not Me.Schema Is Nothing)) Then
            For Each Column As AdapterColumnData In Me.Schema.Columns
                Dim value As String = String.Empty

                Try
                    If (FoundRow(Column.ColumnName) IsNot DBNull.Value) Then
                        value = CStr(FoundRow(Column.ColumnName))
                    Else
                        value = String.Empty
                    End If
                Catch ex As System.InvalidCastException
                    value = String.Empty
                Catch ex As Exception
                    value = String.Empty
                End Try

                oColumnValues.Add(New ColumnValue(Column.ColumnIndex, value))
            Next
        End If
    End If

    Return oColumnValues
End Function

''' <summary>
''' bCacheTable is not used here. This is Connect with the stored connect string and ten retries.
''' </summary>
Public Overrides Function Open(ByVal bCacheTable As Boolean) As Boolean

    Open = Me.Connect(Nothing, 10)

End Function

''' <summary>
''' Unlike Disconnect, this closes and drops the connection whatever AdapterOwnsConnection says. It
''' swallows any error from doing so and returns True.
''' </summary>
Public Overrides Function Close() As Boolean
    Dim bSuccess As Boolean = True

    Me.CloseReader()

    If Me.IsOpen() Then
        Try
            Me.sc.Close()
            Me.sc.Dispose()
        Catch
        End Try
        Me.sc = Nothing
    End If

    Return bSuccess
End Function

''' <summary>
''' Tests only that a connection object exists, not its State.
''' </summary>
Public Overrides Function IsOpen() As Boolean
    Return (Me.sc Is Nothing = False)
End Function
Public Overrides Function Purge() As Boolean
    Throw New NotImplementedException
End Function


#Region " IDisposable Support "

Protected disposed As Boolean = False

''' <summary>
''' Works through Disconnect, so a connection the adapter does not own stays open. The disposed flag
''' is set on every call.
''' </summary>
Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposed Then      ' Be tolerant of redundant calls.  

        If Me.IsOpen() Then
            Disconnect()
        End If

        ' Release unmanaged resources.  In this class there aren't any.

    End If
    Me.disposed = True
End Sub

Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
End Sub


#End Region


End Class

''' <summary>
''' Holds one line of a text table. Row holds the text and OrderIndex holds the line's position as a
''' string.
''' </summary>
<CLSCompliant(True)> Public Class RowData

    Public Row As String
    Public OrderIndex As String

    Public Sub New()
    End Sub

    Public Sub New(ByVal Row As String, ByVal Index As String)
        Me.Row = Row
        Me.OrderIndex = Index
    End Sub

    ''' <summary>
    ''' String.Copy makes a separate string for Row. OrderIndex is shared with the original, which
    ''' strings allow because they cannot be changed in place.
    ''' </summary>
    Public Function GetClone() As RowData
        Dim cloneRowData As RowData = New RowData(String.Copy(Row), Me.OrderIndex)
        Return cloneRowData
    End Function

    Public Function GetRow() As String
        Dim sRow As String
        sRow = Me.Row
        Return sRow
    End Function

End Class

''' <summary>
''' Holds a file's rows together with the file's last write time. FileName and LockFilePath are
''' carried into deep clones.
''' </summary>
Public Class TabFileData : Inherits List(Of RowData)

    Public LastModified As Date
    Private LockFilePath As String
    Private FileName As String

    ''' <summary>
    ''' The deep copy makes new RowData objects that hold the same strings, so replacing row fields
    ''' in the copy leaves the original alone. MemberwiseClone copies fields only, so a shallow copy
    ''' shares the original's internal item storage and its RowData objects.
    ''' </summary>
    Public Function GetClone(Optional ByVal bDeepCopy As Boolean = True) As TabFileData
        Dim oThis As TabFileData = Me

        If bDeepCopy = True Then
            Dim CloneTabFileData As TabFileData

            CloneTabFileData = New TabFileData(Me.FileName, Me.LockFilePath)
            For Each rdOneRow As RowData In oThis
                CloneTabFileData.Add(New RowData(rdOneRow.Row, rdOneRow.OrderIndex))
            Next
            CloneTabFileData.LastModified = Me.LastModified
            Return CloneTabFileData
        Else
            Return oThis.MemberwiseClone()
        End If
    End Function

    Public Sub New(ByVal FileName As String, ByVal LockFilePath As String)
        Me.FileName = FileName
        Me.LockFilePath = LockFilePath
    End Sub

    ''' <summary>
    ''' FileLines is cleared only after the file has opened, then refilled with the non-empty lines
    ''' numbered from 1. For example, the lines a, an empty line and b give row a with index 1 and
    ''' row b with index 2. A missing file counts as success, with the fixed LastModified date set
    ''' below and FileLines left as it was. Any other failure returns False.
    ''' </summary>
    Public Shared Function LoadTableFromDisk(ByVal sFileName As String, ByRef FileLines As TabFileData) As Boolean
        Dim bRet As Boolean = False
        Dim LineRead As String
        Try
            Using FileStream As New IO.FileStream(sFileName, IO.FileMode.Open, IO.FileAccess.Read)
                FileLines.Clear()
                Dim Index As Integer = 0
                Using Reader As New IO.StreamReader(FileStream)
                    Do While Reader.EndOfStream = False
                        LineRead = Reader.ReadLine
                        If String.IsNullOrEmpty(LineRead) = False Then
                            Index = Index + 1
                            FileLines.Add(New RowData(LineRead, Index))
                        End If
                    Loop
                End Using
            End Using
            bRet = True

            Try
                ' The UTC write time is read after the file has been closed. A failure here is
                ' ignored and the load still counts as successful.
                FileLines.LastModified = System.IO.File.GetLastWriteTimeUtc(sFileName)
            Catch ex As Exception

            End Try
        Catch ex As IO.FileNotFoundException
            FileLines.LastModified = DateSerial(1970, 1, 1)
            bRet = True
        Catch ex As Exception
            bRet = False
        End Try
        Return bRet
    End Function

End Class

''' <summary>
''' Maps lower-cased file paths to TabFileData. The unnamed Mutex makes threads of this process take
''' turns in UpdateCache and TryGetData; it is not shared with other processes.
''' </summary>
Public Class FileCache : Inherits Dictionary(Of String, TabFileData)
    Private mutex As System.Threading.Mutex
    Public Sub New()

        mutex = New Mutex

    End Sub
    ''' <summary>
    ''' Takes no lock of its own and relies on its caller; TryGetData calls it while holding the
    ''' mutex. Adding a path that is already present makes Dictionary.Add throw, which gives False.
    ''' </summary>
    Public Function AddTableFileData(ByVal sPath As String, ByRef Data As TabFileData) As Boolean
        Dim bRet As Boolean = True
        Try
            Me.Add(sPath.ToLowerInvariant, Data)
        Catch ex As Exception
            bRet = False
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Replaces the entry with a deep clone, so later changes to Data do not reach the cache.
    ''' </summary>
    Public Function UpdateCache(ByVal sPath As String, ByVal Data As TabFileData) As Boolean
        Dim bSuccess As Boolean = True
        Dim sFilePath As String

        sFilePath = sPath.ToLowerInvariant

        Try

            mutex.WaitOne()
            Me.Remove(sFilePath)
            Dim ClonedData As TabFileData
            ClonedData = Data.GetClone

            Me.Add(sFilePath, ClonedData)

        Catch ex As Exception
            bSuccess = False
        Finally
            mutex.ReleaseMutex()
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' The caller's Data and the cached table are always separate objects, so edits on one side do
    ''' not leak into the other. bReload clears the object the caller passed in, drops the cached
    ''' entry and reads the file again. A missing file still returns True with no rows, and that
    ''' empty table is cached.
    ''' </summary>
    Public Function TryGetData(ByVal sPath As String, ByVal sLockFilePath As String, ByRef Data As TabFileData, Optional ByVal bReload As Boolean = False) As Boolean
        Dim bRet As Boolean
        Dim sFilePath As String

        Try

            sFilePath = sPath.ToLowerInvariant

            mutex.WaitOne()
            If (bReload) Then
                If (Data Is Nothing = False) Then
                    Data.Clear()
                End If
                Me.Remove(sFilePath)
                bRet = False
            Else
                Dim Cached As TabFileData = Nothing
                bRet = Me.TryGetValue(sFilePath, Cached)
                If (bRet) Then
                    Data = Cached.GetClone
                End If
            End If

            If (bRet = False) Then
                ' The cache is keyed by the lower-cased path; the file keeps its own case.
                Data = New TabFileData(sPath, sLockFilePath)
                bRet = TabFileData.LoadTableFromDisk(sPath, Data)
                If (bRet) Then
                    bRet = Me.AddTableFileData(sFilePath, Data.GetClone)
                End If
            End If

        Catch ex As Exception
            bRet = False
        Finally
            mutex.ReleaseMutex()
        End Try

        Return bRet

    End Function


End Class

End Namespace
