Imports Microsoft.Win32
Imports System.Text
Imports CylaTia.Administration.modRegistry
Imports CylaTia.Administration
Namespace Configuration
''' <summary>
''' A class used for accessing data in the registry
''' </summary>
Public Class RegistryAdapter
    Inherits AdapterBase
    Implements IDisposable

    Private lngKeyHandle As Integer = 0, _
    iResult As Integer = 0 , _
    iCurIdx As Integer = 0

    Private CurrentValues As ColumnValues = Nothing
    Private oKey As RegistryKey = Nothing
    Public Path As String = ""
    Private RegistryQueryType As Schemas.SettingsTypes = Schemas.SettingsTypes.Undefined

    Public SettingScope As Schemas.SettingsScopes = Schemas.SettingsScopes.Computer


    ''' <summary>
    ''' Initialise
    ''' </summary>
    Sub New(ByVal Table As Schemas.Tables, ByVal Scope As ColumnMatchingRules, Optional ByVal Access As AdapterAccess = AdapterAccess.ReadWrite, Optional ByVal AdapterType As AdapterType = AdapterType.Unspecified, Optional ByVal JournalWriter As ActivityWriter = Nothing)
        MyBase.New(Table, Scope, Access, AdapterType, JournalWriter)
    End Sub

    Public Overrides Function SetActiveTable(ByVal Table As Schemas.Tables, ByVal Scope As ColumnMatchingRules, Optional ByVal sHost As String = Nothing) As Boolean
        Throw New System.NotImplementedException()
    End Function

    Public Overrides Function Initialise() As Boolean
        Throw New System.NotImplementedException()
    End Function

    Public Overrides Function Commit() As Boolean
    End Function

    Public Overrides Function GetFirst(Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
        'Set the first index
        iCurIdx = 0
        'Get the next

        GetFirst = FindNext(Criteria)
    End Function

    ''' <summary>
    ''' Returns the relevant base for users or computer scope according to the parameter
    ''' </summary>
    Public Function GetKeyRootFromScope(ByVal Scope As Schemas.SettingsScopes) As Integer
        If Scope = Schemas.SettingsScopes.User Then
            Return HKEY_CURRENT_USER
        Else
            Return HKEY_LOCAL_MACHINE
        End If
    End Function

    ''' <summary>
    ''' Tries to get the scope from the values object  = first value
    ''' </summary>
    Private Function TryGetKeyFromValue(ByVal Values As ColumnValues, ByRef KeyFromValue As Integer) As Boolean
        ' Column 0 must parse as an integer scope. If it is missing or not numeric, the function
        ' returns False and Add refuses to write.
        Dim Value As ColumnValue = Values.GetByIndex(0)
        Dim Scope As Schemas.SettingsScopes

        'first
        TryGetKeyFromValue = False
        KeyFromValue = HKEY_LOCAL_MACHINE
        If Value Is Nothing = False Then
            If Integer.TryParse(Value.Value, Scope) = True Then
                'Correctly qualified int
                KeyFromValue = GetKeyRootFromScope(Scope)
                TryGetKeyFromValue = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Tries to retrieve the key from the criteria object = first value
    ''' </summary>
    Private Function TryGetKeyFromCriteria(ByVal Criteria As ColumnMatchingRules, ByRef KeyFromCriteria As Integer) As Boolean
        Dim Index As String = Criteria.GetRuleValueById(0)
        Dim Scope As Integer

        'first 
        TryGetKeyFromCriteria = False
        KeyFromCriteria = HKEY_LOCAL_MACHINE
        If String.IsNullOrEmpty(Index) Then
            If Integer.TryParse(Index, Scope) = False Then
                KeyFromCriteria = GetKeyRootFromScope(Scope)
                TryGetKeyFromCriteria = True
            End If
        Else
            KeyFromCriteria = GetKeyRootFromScope(SettingScope)
            TryGetKeyFromCriteria = True
        End If
    End Function

    Public Overrides Function Purge() As Boolean
        Throw New System.NotImplementedException()
    End Function

    Public Overrides Function Edit(Optional ByVal Criteria As ColumnMatchingRules = Nothing, Optional ByVal Values As ColumnValues = Nothing, Optional ByVal bCommit As Boolean = True) As Boolean
        Try
            Dim Key As String = Criteria.GetRuleValueById(1)
            Dim Value As String = Criteria.GetRuleValueById(3)
            Dim ValueData As String = String.Empty

            Dim vVal As ColumnValue = Values.GetByIndex(2)
            If vVal Is Nothing = False Then
                ValueData = vVal.Value
            End If

            Dim Type As Integer = REG_SZ
            Dim vType As ColumnValue = Values.GetByIndex(4)
            Dim eType As Schemas.SettingsTypes = Schemas.SettingsTypes.Undefined

            If vType Is Nothing = False Then
                Try
                    ' An unrecognised type name falls back to a string. Only NumericValue is
                    ' written as REG_DWORD; everything else is REG_SZ.
                    eType = System.Enum.Parse(GetType(Schemas.SettingsTypes), vType.Value, True)
                Catch ex As Exception
                    eType = Schemas.SettingsTypes.StringValue
                End Try

                If eType = Schemas.SettingsTypes.NumericValue Then
                    Type = REG_DWORD
                End If
            End If

            'If the scope is a template then we cannot set a value for it

            If eType = Schemas.SettingsTypes.Container Then
                ' Container entries are keys, not values, so they cannot be written. The exception
                ' ends in the Catch below and Edit returns False.
                Throw New NotImplementedException
            End If

            Dim OurKey As Integer = HKEY_LOCAL_MACHINE
            If TryGetKeyFromCriteria(Criteria, OurKey) Then
                ' UpdateKey signals success with -1.
                Edit = (RegistryAccess.UpdateKey(OurKey, Key, Value, ValueData, Type) = -1)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Overrides Function FindFirst(Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
        'To retrieve the first key just return as the 'current' index
        FindFirst = False
        ' Resetting the index restarts enumeration at the first key or value.
        iCurIdx = 0
        FindFirst = FindNext(Criteria)
    End Function


    ''' <summary>
    ''' Retrieves the next key or value of the key specified
    ''' </summary>
    Public Overrides Function FindNext(Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
        Dim bRet As Boolean = False
        Dim QueryType As Schemas.SettingsTypes = RegistryQueryType
        Try
            Dim lngDataLen As Integer = 0, _
                lngRet As Integer = 0
            Dim sb As StringBuilder = Nothing
            Dim sName = String.Empty

            Select Case QueryType
                Case Schemas.SettingsTypes.Container        'Must be key 
                    'This method allows us to scan the registry under the path(s) specified.
                    Dim sKeyNames() As String = oKey.GetSubKeyNames()

                    If iCurIdx < sKeyNames.Length Then
                        lngRet = ERROR_SUCCESS
                        sName = sKeyNames(iCurIdx)
                        bRet = True
                    Else
                        lngRet = ERROR_BADKEY
                        bRet = False
                    End If

                Case Schemas.SettingsTypes.StringValue, Schemas.SettingsTypes.NumericValue
                    'If the data sought is a single instace of a string or a numeric then we need to gain access via a pre-existing knowledge
                    'of the variable name.  It may also be wise to use this technique for all datatypes, because a cylic buffer will also
                    'require no additional calls to the RegQueryInfoKey which can be *somewhat* ambiguous.
                    'Eg. the fact that there may be a security or system restore issue will have the effect of limiting the number of keys returned
                    'by the query
                    sName = Criteria.GetRuleValueById(3)
                    Dim oData As Object = oKey.GetValue(sName)

                    ' lngDataLen holds the registry value type: a DWORD is read as a number, any
                    ' other value as text.
                    If oData Is Nothing Then
                        lngRet = ERROR_BADKEY
                    Else
                        lngRet = ERROR_SUCCESS
                        If TypeOf oData Is Integer Then lngDataLen = REG_DWORD Else lngDataLen = REG_SZ
                        sb = New StringBuilder(Convert.ToString(oData))
                    End If

                    'Set at this point as the operation succeeded
                    If iCurIdx >= 1 Then
                        bRet = False
                    Else
                        bRet = True
                    End If


                Case Else 'Retrieve the next value according to the query type
                    'If no type was specified, assume this is indeterminate, so get all values
                    Dim sValueNames() As String = oKey.GetValueNames()

                    lngRet = ERROR_BADKEY
                    If iCurIdx < sValueNames.Length Then
                        lngRet = ERROR_SUCCESS
                        sName = sValueNames(iCurIdx)

                        ' A DWORD is reported as the number, any other value as text.
                        Dim oData As Object = oKey.GetValue(sName)
                        If TypeOf oData Is Integer Then lngDataLen = REG_DWORD Else lngDataLen = REG_SZ
                        sb = New StringBuilder(Convert.ToString(oData))
                    End If

                    bRet = True
            End Select

            'If there was a name to add then add it, otherwise quit enumeration
            If lngRet = ERROR_SUCCESS Or lngRet = ERROR_MORE_DATA Then
                If CurrentValues Is Nothing Then
                    CurrentValues = New ColumnValues
                End If
                CurrentValues.Clear()
                ' Row layout: column 3 is the value or key name, 4 the settings type, 2 the data.
                ' Criteria use the same ids (1 is the key path, 0 the scope), so rows can be fed
                ' back to Edit or Delete.
                CurrentValues.AddValue(3, sName, True, True)
          
                ' Enumerated values report their real type: REG_DWORD becomes NumericValue and
                ' every other registry type becomes StringValue. Container rows keep their type.
                If QueryType <> Schemas.SettingsTypes.Container Then
                    If lngDataLen = REG_DWORD Then
                        'If the type is numeric, dipslay numeric
                        QueryType = Schemas.SettingsTypes.NumericValue
                    Else
                        'Otherwise take this to be the string equivalent
                        QueryType = Schemas.SettingsTypes.StringValue
                    End If
                End If

                CurrentValues.AddValue(4, CType(QueryType, Long), False, True)

                If sb Is Nothing = False Then
                    CurrentValues.AddValue(2, sb.ToString, True, True)
                Else
                    CurrentValues.AddValue(2, "", True, True)
                End If

            Else 'Exit  iteration
                bRet = False
            End If

            ' The index advances even when the call fails, so GetFirst or FindFirst must reset it
            ' before enumerating again.
            iCurIdx += 1

            'Registry values may be added or removed during the iteration, therefore not necessarily retrieving the item at index 0 
            'If we are iterating preserve the index

        Catch ex As Exception
            bRet = False
            AddJournalEntry("RegistryAdapter:FindNext: " & ex.ToString, EventSeverity.Normal)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Deletes the registry value according to the path (Criteria value 1) and value (Critieria value 3)
    ''' </summary>
    Public Overrides Function Delete(Optional ByVal Criteria As ColumnMatchingRules = Nothing, Optional ByVal bDeleteFirstOnly As Boolean = False, Optional ByVal bCommit As Boolean = True) As Boolean
        Dim c As Integer = 0
        Dim objType As Schemas.SettingsTypes
        Dim sKeyPath As String
        Dim sValue As String
        Dim nScope As Integer

        'Retrieve the variable type from the scope
        Try
            ' Delete takes the type and hive from the adapter's Scope rules, but the key path and
            ' value name from Criteria.
            objType = System.Enum.Parse(GetType(Schemas.SettingsTypes), Scope.GetRuleValueById(4), True)
        Catch ex As Exception
            objType = Schemas.SettingsTypes.Undefined
        End Try

        'Retrieve the key, value and scope
        sValue = Criteria.GetRuleValueById(3)
        nScope = HKEY_LOCAL_MACHINE
        Integer.TryParse(Scope.GetRuleValueById(0), nScope)
        ' A scope value of 1 is mapped to HKEY_CURRENT_USER, any other to HKEY_LOCAL_MACHINE.
        If nScope = 1 Then
            nScope = HKEY_CURRENT_USER
        Else
            nScope = HKEY_LOCAL_MACHINE
        End If

        sKeyPath = Criteria.GetRuleValueById(1)

        'If the object retrieved was a template key, then quit
        If objType = Schemas.SettingsTypes.Container Then
            ' Delete has no Try block, so this exception reaches the caller. Add and Edit catch
            ' theirs and return False.
            Throw New NotImplementedException
        End If

        'Delete the key accordingly
        c = RegistryAccess.DeleteRegistryValue(sKeyPath, sValue, nScope)
        ' Success here means ERROR_SUCCESS, whereas Add and Edit treat a return of -1 from
        ' UpdateKey as success.
        Delete = (c = ERROR_SUCCESS)
    End Function


    ''' <summary>
    ''' If the value exists update, otherwise, add it
    ''' </summary>
    Public Overrides Function Add(ByVal Values As ColumnValues, Optional ByVal bCommit As Boolean = True) As Boolean
        Dim iRet As Integer = 0
        Try
            Dim nKeyFromValue As Integer = HKEY_LOCAL_MACHINE
            If TryGetKeyFromValue(Values, nKeyFromValue) Then
                ' When column 1 is absent, the value goes under the path opened by Open.
                Dim Key As String = Path
                Dim vKey As ColumnValue = Values.GetByIndex(1)
                If vKey Is Nothing = False Then
                    Key = vKey.Value
                End If

                Dim Value As String = String.Empty
                Dim vVal As ColumnValue = Values.GetByIndex(3)
                If vVal Is Nothing = False Then
                    Value = vVal.Value
                End If

                Dim ValueData As String = String.Empty
                vVal = Values.GetByIndex(2)
                If vVal Is Nothing = False Then
                    ValueData = vVal.Value
                End If

                Dim Type As Integer = REG_SZ
                Dim vType As ColumnValue = Values.GetByIndex(4)
                Dim eType As Schemas.SettingsTypes = Schemas.SettingsTypes.Undefined

                If vType Is Nothing = False Then
                    Try
                        eType = System.Enum.Parse(GetType(Schemas.SettingsTypes), vType.Value, True)
                    Catch ex As Exception
                        eType = Schemas.SettingsTypes.StringValue
                    End Try

                    If eType = Schemas.SettingsTypes.NumericValue Then
                        Type = REG_DWORD
                    End If
                End If

                'If the type is a container, then what ?   We cannot add a template
                If eType = Schemas.SettingsTypes.Container Then
                    ' A container cannot be added as a value. This is caught below and Add returns
                    ' False.
                    Throw New NotImplementedException
                End If

                iRet = RegistryAccess.UpdateKey(nKeyFromValue, Key, Value, ValueData, Type)
                Add = (iRet = -1)
            Else
                ' Raised when column 0 holds no usable scope. It is caught below, so Add returns
                ' False.
                Throw New Exception("No Key Specified")
            End If
        Catch ex As Exception
            Add = False
        End Try
    End Function

    Public Overrides Function GetColumnValues(Optional ByVal ScopeCriteria As ColumnMatchingRules = Nothing) As ColumnValues
        ' Returns an empty set rather than Nothing before the first successful FindNext.
        If CurrentValues Is Nothing Then
            CurrentValues = New ColumnValues
        End If
        Return CurrentValues
    End Function

    ''' <summary>
    ''' Opens the registry adapter and gains a handle to the key specified
    ''' </summary>
    Public Overrides Function Open(ByVal bCacheTable As Boolean) As Boolean
        If Scope Is Nothing = False Then
            ' Rule 1 of the scope is the key path below the hive. It is also the default key for
            ' Add.
            Path = Scope.GetRuleValueById(1)
            'Odd hack to enable sorting used in the XML management studio, otherwise not required in normal console mode.
            'May throw an exception if the enumeration value is not available, but is possible to be set all the same
            Try
                ' Rule 4 selects the query mode for FindNext. A missing or unparseable value
                ' leaves it Undefined, which enumerates every value under the key.
                Dim SettingsType As String = Scope.GetRuleValueById(4)
                If String.IsNullOrEmpty(SettingsType) = False Then
                    RegistryQueryType = System.Enum.Parse(GetType(Schemas.SettingsTypes), SettingsType, True)
                Else
                    RegistryQueryType = Schemas.SettingsTypes.Undefined
                End If
            Catch ex As Exception
                RegistryQueryType = Schemas.SettingsTypes.Undefined
            End Try

            ' The 32-bit view the native call asked for is the Wow6432Node redirection that
            ' OpenRegistryKey applies.
            Dim iScope As Integer = HKEY_LOCAL_MACHINE
            If TryGetKeyFromCriteria(Scope, iScope) Then
                ' The key is kept for FindNext and released by Close.
                oKey = OpenRegistryKey(iScope, Path, Access = AdapterAccess.ReadWrite)
                Return oKey IsNot Nothing
            Else
                Return False
            End If

        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Closes the registry
    ''' </summary>
    Public Overrides Function Close() As Boolean
        Close = True
        If IsOpen() Then
            Try
                oKey.Close()
                ' The key is cleared even if closing throws, so IsOpen reports closed afterwards.
                oKey = Nothing
            Catch ex As Exception
                oKey = Nothing
            End Try
        End If
        ' The query mode and path are cleared, so a reused adapter must call Open again.
        RegistryQueryType = Schemas.SettingsTypes.Undefined
        Path = String.Empty
    End Function

    ''' <summary>
    ''' Returns whether or not the adapter is open
    ''' </summary>
    Public Overrides Function IsOpen() As Boolean
        ' No key means Open has not succeeded or Close has run.
        IsOpen = (oKey IsNot Nothing)
    End Function

    'implement IDisposable
    Protected disposed As Boolean = False
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        'Process only if mananged and unmanaged resources have
        'not been disposed. 
        If Not Me.disposed Then
            'Release managed resources. 
            If disposing Then
                IsOpen()
            End If
        End If
        Me.disposed = True
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Public Overrides Sub QueryConnectionClose()

    End Sub
End Class
End Namespace
