' Postoffice is a provider bound to the Postoffice table whose add and delete also create or
' remove the postoffice's directories on disk. The base table operation always runs first, and the
' directory work happens only when it returns True. For an add, the postoffice name is read from
' the column values that were added. For a delete, it is read from the criteria passed in. The
' directory helpers swallow every IO exception, so they always return True. A separate static path
' writes audit lines into one file per UTC day.
Imports CylaTia.Administration
Imports CylaTia.Administration.RegistryAccess

Imports System.Runtime.CompilerServices

Namespace Configuration.Providers
Public Class Postoffice
    Inherits ProviderBase

    ''' <summary>
    ''' Each member has the same number as its schema column, so it can be passed wherever a column
    ''' index is expected.
    ''' </summary>
    Public Enum PostofficeProviderColumns
        Name = Schemas.PostofficesColumns.Name
        Status = Schemas.PostofficesColumns.Status
        Account = Schemas.PostofficesColumns.Account
    End Enum

    ''' <summary>
    ''' Passing no scope makes the whole table the target, and the omitted access argument falls
    ''' back to ReadWrite in the base constructor.
    ''' </summary>
    Sub New(Optional ByVal sHost As String = Nothing)
        MyBase.New(Schemas.Tables.Postoffice, Nothing, , sHost)
    End Sub

    Sub New(ByVal Scope As AdapterBase.ColumnMatchingRules, Optional ByVal sHost As String = Nothing)
        MyBase.New(Schemas.Tables.Postoffice, Scope, , sHost)
    End Sub

    Public Shared Function AuditChanges() As Boolean
        Dim bAudit As Boolean

        ' The registry is read on every call, unlike the base logging status, which is cached. A
        ' missing value defaults to 1, so auditing is on unless it is switched off.
        bAudit = GetRegistryLong("SOFTWARE\cylatia\cylatia\providers", "Audit Changes", 1) = 1

        Return bAudit
    End Function

    Public Shared Function AuditEvent(ByVal sPostoffice As String, ByVal EventType As AuditEvents, ByVal EventData As String) As Boolean
        Dim pSeverity As AuditSeverity
        Dim sDir As String
        Dim sLogFile As String
        Dim oEx As System.Exception

        If AuditChanges() = False Then
            Return False
        End If

        ' Every audit line carries the fixed NORMAL severity, whose value is 5.
        pSeverity = AuditSeverity.AUDIT_SEVERITY_NORMAL

        sDir = GetMailConfigDirectory() & "\Audit\" & sPostoffice

        Try
            If System.IO.Directory.Exists(sDir) = False Then
                System.IO.Directory.CreateDirectory(sDir)
            End If

        Catch oEx
        End Try

        ' The file name uses the six-digit UTC yyMMdd date, so all events for one postoffice on
        ' one UTC day share a file.
        sLogFile = "AUDIT-" & System.DateTime.UtcNow.ToString("yyMMdd") & ".log"

        Using oFile As System.IO.StreamWriter = System.IO.File.AppendText(sDir & "\" & sLogFile)

            ' Concatenating an enum with & writes its number, not its name, so a quota event gives
            ' "[11.5]" after the sortable timestamp and a tab.
            oFile.WriteLine(System.DateTime.UtcNow.ToString("s") & vbTab _
                            & "[" & EventType & "." & pSeverity & "] " & EventData)
        End Using
    End Function

    'Overload standard functions to make assuming column values easier.
    Public Overloads Function GetProperty(ByVal ColumnId As Schemas.PostofficesColumns) As String
        ' A missing column yields the empty-string default of GetPropertyAsString rather than
        ' Nothing.
        Return GetPropertyAsString(ColumnId)
    End Function

    Public Overloads Sub AddFilter(ByVal ColumnId As Schemas.PostofficesColumns, ByVal ColumnValue As String)
        ' No case flag is passed, so every filter added here matches without regard to case.
        MyBase.AddFilter(ColumnId, ColumnValue)
    End Sub

    Public Function CreatePostofficeStore(ByVal sPostoffice As String) As Boolean
        Dim bRet As Boolean = True

        Dim oException As Exception
        Dim sDir, sMailRoot As String

        sMailRoot = GetMailRoot()
        ' Visual Basic does not escape backslashes, so each "\\" puts two backslash characters
        ' into the path.
        sMailRoot = sMailRoot & "\\" & sPostoffice & "\\MAILROOT"

        sDir = sMailRoot

        Try
            ' CreateDirectory also creates any missing parent folders, and any error is ignored,
            ' so the result stays True.
            System.IO.Directory.CreateDirectory(sDir)
        Catch oException
        End Try


        Return bRet
    End Function

    Public Function RemovePostofficeStore(ByVal sPostoffice As String) As Boolean
        Dim bRet As Boolean = True

        Dim oException As Exception
        Dim sDir, sMailRoot As String

        sMailRoot = GetMailRoot()
        sMailRoot = sMailRoot & "\\" & sPostoffice & "\\MAILROOT"

        sDir = sMailRoot

        Try
            ' Without the recursive flag, Directory.Delete removes only an empty directory; a
            ' non-empty store throws, and the exception is silently ignored.
            System.IO.Directory.Delete(sDir)
        Catch oException
        End Try

        Return bRet
    End Function

    Public Function RemovePostofficeConfig(ByVal sPostoffice As String) As Boolean
        Dim bRet As Boolean = True

        Dim oException As Exception
        Dim sDir, sConfigDir As String

        sConfigDir = GetMailConfigDirectory()
        sDir = sConfigDir & "\\POSTOFFICES\\" & sPostoffice

        Try
            System.IO.Directory.Delete(sDir)
        Catch oException
        End Try

        Return bRet
    End Function

    Public Function CreatePostofficeConfig(ByVal sPostoffice As String) As Boolean
        Dim bRet As Boolean = True

        Try
            Dim oException As Exception
            Dim sDir, sNewPostoffice, sPostofficesDir, sConfigDir As String

            sConfigDir = GetMailConfigDirectory()
            ' The configuration tree holds one folder per postoffice under POSTOFFICES, next to
            ' the DEFAULT.MAI file.
            sPostofficesDir = sConfigDir & "\POSTOFFICES"
            sDir = sPostofficesDir & "\" & sPostoffice
            sNewPostoffice = sDir

            ' Each step has its own Try, so a failure in one step does not stop the later
            ' subfolders from being created.
            Try
                System.IO.Directory.CreateDirectory(sDir)
            Catch oException
            End Try

            Try
                System.IO.File.Copy(sPostofficesDir & "\DEFAULT.MAI", sDir)
            Catch oException
            End Try

            Try
                System.IO.Directory.CreateDirectory(sNewPostoffice & "\MAILBOXES")
            Catch oException
            End Try

            Try
                System.IO.Directory.CreateDirectory(sNewPostoffice & "\GROUPS")
            Catch oException
            End Try

            Try
                System.IO.Directory.CreateDirectory(sNewPostoffice & "\LISTS")
            Catch oException
            End Try

            Try
                System.IO.Directory.CreateDirectory(sNewPostoffice & "\RULES")
            Catch oException
            End Try

            Try
                System.IO.Directory.CreateDirectory(sNewPostoffice & "\ANNOTATIONS")
            Catch oException
            End Try

        Catch oException As Exception
        End Try

        Return bRet
    End Function

    Public Shadows Function GetPostoffice(ByVal Values As AdapterBase.ColumnValues) As String
        Dim sPostoffice As String

        ' The name comes from the Name column of the supplied values, the same column that the Add
        ' overloads fill.
        sPostoffice = Values.GetByIndex(Schemas.PostofficesColumns.Name).Value
        If String.IsNullOrEmpty(sPostoffice) Then
            sPostoffice = Values.GetByIndex(Schemas.PostofficesColumns.Name).Value
        End If

        Return sPostoffice
    End Function

    Public Shadows Function GetPostoffice(ByVal Criteria As AdapterBase.ColumnMatchingRules) As String
        Dim sPostoffice As String

        sPostoffice = Criteria.GetRuleValueById(Schemas.PostofficesColumns.Name)
        If String.IsNullOrEmpty(sPostoffice) Then
            sPostoffice = Criteria.GetRuleValueById(Schemas.PostofficesColumns.Name)
        End If

        Return sPostoffice
    End Function

    Public Overloads Function Add(ByVal sName As String, _
                                   Optional ByVal bCommit As Boolean = True) As Boolean
        Dim ValueItems As New AdapterBase.ColumnValues

        ' The row gets the name and the Administration folder type, and the other overload then
        ' adds it and builds the directories.
        ValueItems.AddValue(Schemas.PostofficesColumns.Name, sName)
        ValueItems.AddValue(Schemas.PostofficesColumns.Name, sName)
        ValueItems.AddValue(Schemas.PostofficesColumns.FolderType, Schemas.POFolderTypes.Administration)

        Return Add(ValueItems, bCommit)
    End Function

    Public Overloads Function Add(ByVal Values As AdapterBase.ColumnValues, _
                                    Optional ByVal bCommit As Boolean = True) As Boolean

        Dim bRet As Boolean
        Dim sPostoffice As String

        ' The base Add opens the adapter before writing, and on failure no directories are
        ' touched.
        bRet = MyBase.Add(Values, bCommit)

        If bRet Then
            sPostoffice = GetPostoffice(Values)

            If Not (String.IsNullOrEmpty(sPostoffice)) Then
                CreatePostofficeConfig(sPostoffice)
                CreatePostofficeStore(sPostoffice)
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Only the table row changes here; no directory is renamed to match a new name.
    ''' </summary>
    Public Overloads Function Edit(Optional ByVal Criteria As AdapterBase.ColumnMatchingRules = Nothing, _
                                    Optional ByVal Values As AdapterBase.ColumnValues = Nothing, _
                                    Optional ByVal bCommit As Boolean = True) As Boolean
        Return MyBase.Edit(Criteria, Values, bCommit)
    End Function

    Public Overloads Function Delete(ByVal sName As String, _
                                        Optional ByVal bCommit As Boolean = True) As Boolean

        Dim rule As New AdapterBase.ColumnMatchingRules

        ' The match ignores case, and the True passed to Delete removes only the first matching
        ' row.
        rule.AddRule(Schemas.PostofficesColumns.Name, sName, False)

        Return Delete(rule, True, bCommit)
    End Function


    Public Overloads Function Delete(Optional ByVal Criteria As AdapterBase.ColumnMatchingRules = Nothing, _
                                    Optional ByVal bDeleteFirstOnly As Boolean = False, _
                                    Optional ByVal bCommit As Boolean = True) As Boolean

        Dim bRet As Boolean
        Dim sPostoffice As String

        bRet = MyBase.Delete(Criteria, bDeleteFirstOnly, bCommit)

        If bRet Then
            ' The name is taken from the criteria passed in, so directories are removed only when
            ' those criteria contain a Name rule.
            sPostoffice = GetPostoffice(Criteria)

            If Not (String.IsNullOrEmpty(sPostoffice)) Then
                RemovePostofficeConfig(sPostoffice)
                RemovePostofficeStore(sPostoffice)
            End If
        End If

        Return bRet
    End Function

End Class
End Namespace
