' Reads, writes and deletes registry keys and values, mostly under HKEY_LOCAL_MACHINE. On a 64-bit
' process, paths containing SOFTWARE\CylaTia are rewritten to the Wow6432Node branch unless a
' nonzero ProcessorArchitecture argument is passed. The read helpers follow the advapi32 pattern:
' open a key to get an integer handle, ask RegQueryValueExNULL for the value's type and size,
' allocate a null-filled buffer of that size, query again to fill it, then close the handle. The
' API-named functions run on Microsoft.Win32.Registry, and OpenKeys with NextHandle is the shared
' state mapping handles to open RegistryKey objects. Writes skip the handle layer and go through
' UpdateKey and Registry.SetValue.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Public Module modRegistry
    ''' <summary>
    ''' Matches the last parameter of RegEnumKeyEx; that function never writes it.
    ''' </summary>
    Public Structure FILETIME
        Dim intLow As Integer
        Dim intHigh As Integer
    End Structure

    ''' <summary>
    ''' Passed by reference to the RegCreateKeyEx declaration.
    ''' </summary>
    Public Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As Integer
        Dim bInheritHandle As Boolean
    End Structure

    Private Const REG_OPTION_NON_VOLATILE As Short = 0 ' Parameter not used according to MS.

    ''' <summary>
    ''' These hexadecimal literals are negative as Integer, so &amp;H80000000 is -2147483648. KeyOf
    ''' recognises the first four and maps them straight to the predefined Registry roots.
    ''' </summary>
    Public Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Public Const HKEY_CURRENT_USER As Integer = &H80000001
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Public Const HKEY_USERS As Integer = &H80000003
    Public Const HKEY_PERFORMANCE_DATA As Integer = &H80000004

    Public Const ERROR_SUCCESS As Short = 0
    Public Const ERROR_FILE_NOT_FOUND As Short = 2
    Public Const ERROR_MORE_DATA As Short = 234

    Public Const SYNCHRONIZE As Integer = &H100000

    Public Const STANDARD_RIGHTS_READ As Integer = &H20000
    Public Const STANDARD_RIGHTS_WRITE As Integer = &H20000
    Public Const STANDARD_RIGHTS_EXECUTE As Integer = &H20000

    Public Const STANDARD_RIGHTS_REQUIRED As Integer = &HF0000

    Public Const STANDARD_RIGHTS_ALL As Integer = &H1F0000

    Public Const KEY_QUERY_VALUE As Integer = &H1
    Public Const KEY_SET_VALUE As Integer = &H2
    Public Const KEY_CREATE_SUB_KEY As Integer = &H4
    Public Const KEY_ENUMERATE_SUB_KEYS As Integer = &H8
    Public Const KEY_NOTIFY As Integer = &H10
    Public Const KEY_CREATE_LINK As Integer = &H20
    ''' <summary>
    ''' Combines STANDARD_RIGHTS_READ with the query, enumerate and notify bits: &amp;H20000 Or
    ''' &amp;H1 Or &amp;H8 Or &amp;H10 = &amp;H20019. It has neither KEY_SET_VALUE nor
    ''' KEY_CREATE_SUB_KEY, so RegOpenKeyEx opens keys read-only with it.
    ''' </summary>
    Public Const KEY_READ As Integer = &H20019

    ''' <summary>
    ''' &amp;H3F is the six KEY_ bits above combined. Because it includes the set-value and
    ''' create-subkey bits, RegOpenKeyEx opens a writable key, which the delete helpers need.
    ''' </summary>
    Private Const KEY_ALL_ACCESS As Integer = &H3F

    Public Declare Function RegEnumValue Lib "advapi32.dll" Alias "RegEnumValueA" (ByVal hKey As Integer, ByVal dwIndex As Integer, ByVal lpValueName As String, ByRef lpcbValueName As Integer, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As Integer, ByRef lpcbData As Integer) As Integer

    Public Declare Function RegCreateKeyEx Lib "advapi32" Alias "RegCreateKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal Reserved As Integer, ByVal lpClass As String, ByVal dwOptions As Integer, ByVal samDesired As Integer, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, ByRef phkResult As Integer, ByRef lpdwDisposition As Integer) As Integer

    Public Declare Function RegSetValueEx Lib "advapi32" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByVal lpData As String, ByVal cbData As Integer) As Integer

    ''' <summary>
    ''' Uses the same advapi32 entry point as RegSetValueEx, but passes the data as an Integer by
    ''' reference so a DWORD can be written instead of a string buffer.
    ''' </summary>
    Public Declare Function RegSetValueExLong Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByRef lpValue As Integer, ByVal cbData As Integer) As Integer



    ''' <summary>
    ''' advapi32 does not exist under Mono: these keep the advapi32 names and signatures (string buffers
    ''' are ByRef so they can be filled) and do the work on Microsoft.Win32.Registry. A handle stands
    ''' for an opened RegistryKey.
    ''' </summary>
    Private ReadOnly OpenKeys As New Dictionary(Of Integer, RegistryKey)
    ''' <summary>
    ''' Handles start at 1 and only increase, so 0 is never issued. A handle variable left at 0
    ''' after a failed open is not found by KeyOf or RegCloseKey.
    ''' </summary>
    Private NextHandle As Integer = 1

    ''' <summary>
    ''' Resolves a handle to a RegistryKey. The four predefined roots come straight from Registry;
    ''' every other value must be a live entry in OpenKeys, or the dictionary lookup raises
    ''' KeyNotFoundException. HKEY_PERFORMANCE_DATA is not mapped here, so it takes the lookup path
    ''' too.
    ''' </summary>
    Private Function KeyOf(ByVal hKey As Integer) As RegistryKey
        Select Case hKey
            Case HKEY_CLASSES_ROOT : Return Registry.ClassesRoot
            Case HKEY_CURRENT_USER : Return Registry.CurrentUser
            Case HKEY_LOCAL_MACHINE : Return Registry.LocalMachine
            Case HKEY_USERS : Return Registry.Users
        End Select
        Return OpenKeys(hKey)
    End Function

    Public Function RegOpenKeyEx(ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
        Try
            ' The key opens writable only if samDesired contains KEY_SET_VALUE or
            ' KEY_CREATE_SUB_KEY. For example, KEY_READ And 6 = 0 gives read-only, while
            ' KEY_ALL_ACCESS And 6 = 6 gives writable. A missing subkey gives Nothing rather than
            ' an exception.
            Dim Key As RegistryKey = KeyOf(hKey).OpenSubKey(lpSubKey, (samDesired And (KEY_SET_VALUE Or KEY_CREATE_SUB_KEY)) <> 0)
            If Key Is Nothing Then Return ERROR_FILE_NOT_FOUND
            ' Issues the next handle number and records the open key under it. The entry stays in
            ' OpenKeys until RegCloseKey removes it.
            phkResult = NextHandle
            NextHandle += 1
            OpenKeys(phkResult) = Key
            Return ERROR_SUCCESS
        Catch ex As Exception
            ' Any exception, including an unknown parent handle from KeyOf, is reported as access
            ' denied.
            Return 5 ' ERROR_ACCESS_DENIED
        End Try
    End Function

    Public Function RegCloseKey(ByVal hKey As Integer) As Integer
        ' Closing a handle that was never issued or is already closed, such as 0, reports
        ' ERROR_INVALID_HANDLE and changes nothing.
        If Not OpenKeys.ContainsKey(hKey) Then Return 6 ' ERROR_INVALID_HANDLE
        OpenKeys(hKey).Close()
        OpenKeys.Remove(hKey)
        Return ERROR_SUCCESS
    End Function

    ''' <summary>
    ''' Gives the name of subkey dwIndex and its length in lpcbName; 259 when there are no more.
    ''' </summary>
    Public Function RegEnumKeyEx(ByVal hKey As Integer, ByVal dwIndex As Integer, ByRef lpName As String, ByRef lpcbName As Integer, ByVal lpReserved As Integer, ByVal lpClass As String, ByRef lpcbClass As Integer, ByRef lpftLastWriteTime As FILETIME) As Integer
        Dim Names() As String = KeyOf(hKey).GetSubKeyNames()
        If dwIndex >= Names.Length Then Return 259 ' ERROR_NO_MORE_ITEMS
        ' The buffer must leave room for a terminator. A three-character name needs lpcbName of at
        ' least 4; with lpcbName 3 the call returns ERROR_MORE_DATA and lpName is untouched.
        If Names(dwIndex).Length >= lpcbName Then Return ERROR_MORE_DATA
        ' Pads the name with nulls to the caller's buffer length. For "Abc" with lpcbName 10,
        ' lpName becomes "Abc" and seven nulls, and lpcbName becomes 3.
        lpName = Names(dwIndex) & New String(vbNullChar, lpcbName - Names(dwIndex).Length)
        lpcbName = Names(dwIndex).Length
        Return ERROR_SUCCESS
    End Function

    ''' <summary>
    ''' The type and the size in bytes (a string counts its terminator) of a value.
    ''' </summary>
    Public Function RegQueryValueExNULL(ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As Integer, ByRef lpcbData As Integer) As Integer
        ' DoNotExpandEnvironmentNames keeps %VAR% text unexpanded, so the size reported matches
        ' the stored string. A missing value returns ERROR_FILE_NOT_FOUND and leaves lpType and
        ' lpcbData as they were.
        Dim Value As Object = KeyOf(hKey).GetValue(lpValueName, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames)
        If Value Is Nothing Then Return ERROR_FILE_NOT_FOUND
        If TypeOf Value Is Integer Then
            lpType = REG_DWORD : lpcbData = 4
        ElseIf TypeOf Value Is Byte() Then
            lpType = REG_BINARY : lpcbData = CType(Value, Byte()).Length
        Else
            ' Any value that is neither Integer nor Byte() is treated as a string. Its type is 2
            ' for an expandable string, otherwise REG_SZ, and its size is its character count plus
            ' one: "abc" gives 4.
            lpType = IIf(KeyOf(hKey).GetValueKind(lpValueName) = RegistryValueKind.ExpandString, 2, REG_SZ) : lpcbData = Len(CStr(Value)) + 1
        End If
        Return ERROR_SUCCESS
    End Function

    Public Function RegQueryValueExString(ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As String, ByRef lpcbData As Integer) As Integer
        Dim lRet As Integer = RegQueryValueExNULL(hKey, lpValueName, 0, lpType, 0, lpcbData)
        ' The result is the stored string plus a terminator, cut to the length of the caller's
        ' buffer but at least 1. With value "abc" and a four-null buffer, lpData becomes "abc"
        ' followed by one null; a shorter buffer cuts off the end of the text.
        If lRet = ERROR_SUCCESS Then lpData = Left(CStr(KeyOf(hKey).GetValue(lpValueName, "", RegistryValueOptions.DoNotExpandEnvironmentNames)) & vbNullChar, Math.Max(Len(lpData), 1))
        Return lRet
    End Function

    Public Function RegQueryValueExLong(ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As Integer, ByRef lpcbData As Integer) As Integer
        Dim lRet As Integer = RegQueryValueExNULL(hKey, lpValueName, 0, lpType, 0, lpcbData)
        ' Sets lpData only for a DWORD. For any other type the call still returns ERROR_SUCCESS
        ' with lpData unchanged, so callers must check lpType.
        If lRet = ERROR_SUCCESS And lpType = REG_DWORD Then lpData = CInt(KeyOf(hKey).GetValue(lpValueName))
        Return lRet
    End Function

    ''' <summary>
    ''' Fails, as advapi32 does, on a key that still has subkeys.
    ''' </summary>
    Public Function RegDeleteKey(ByVal hKey As Integer, ByVal lpSubKey As String) As Integer
        Try
            ' With throwOnMissingSubKey True, a missing subkey raises ArgumentException, which
            ' maps to ERROR_FILE_NOT_FOUND. A subkey that still has children raises
            ' InvalidOperationException, which falls to the general handler and returns 5.
            KeyOf(hKey).DeleteSubKey(lpSubKey, True)
            Return ERROR_SUCCESS
        Catch ex As ArgumentException
            Return ERROR_FILE_NOT_FOUND
        Catch ex As Exception
            Return 5 ' ERROR_ACCESS_DENIED
        End Try
    End Function

    Public Function RegDeleteValue(ByVal hKey As Integer, ByVal lpValueName As String) As Integer
        Try
            ' A missing value raises ArgumentException, reported as ERROR_FILE_NOT_FOUND; any
            ' other failure, including a handle KeyOf cannot resolve, reports 5.
            KeyOf(hKey).DeleteValue(lpValueName, True)
            Return ERROR_SUCCESS
        Catch ex As ArgumentException
            Return ERROR_FILE_NOT_FOUND
        Catch ex As Exception
            Return 5 ' ERROR_ACCESS_DENIED
        End Try
    End Function

    Public Const REG_DWORD As Short = 4                         ' 32-bit number.
    Public Const REG_BINARY As Short = 3                     ' Free form binary
    Public Const REG_SZ As Short = 1                         ' Null terminated string.

    ''' <summary>
    ''' A ProcessorArchitecture of 0 means apply the Wow6432Node redirection when the process is
    ''' 64-bit (IntPtr.Size 8). Any other value reads the path exactly as given.
    ''' </summary>
    Public Function GetRegistryString(ByVal sKeyName As String, ByVal szValueName As String, Optional ByVal ProcessorArchitecture As Integer = 0) As String
        If (ProcessorArchitecture = 0) Then
            If (IntPtr.Size > 4) Then
                ' Regex.Escape is needed because the backslash is a regex metacharacter.
                ' IgnoreCase also redirects "Software\CylaTia". The plain Replace used elsewhere
                ' in this module only matches the exact upper-case spelling.
                sKeyName = Regex.Replace(sKeyName, Regex.Escape("SOFTWARE\CylaTia"), "SOFTWARE\Wow6432Node\CylaTia", RegexOptions.IgnoreCase)
            End If
        End If

        On Error Resume Next
        Dim lResult, lValueType, lRet As Integer
        Dim lHandle As Integer
        Dim sValue As String
        Dim lDataBufferSize As Integer

        ' If the open fails, lHandle stays 0. The queries below then raise from KeyOf, On Error
        ' Resume Next carries on, lDataBufferSize stays 0 and the function returns an empty
        ' string.
        lResult = RegOpenKeyEx(HKEY_LOCAL_MACHINE, sKeyName, 0, KEY_READ, lHandle)
        lRet = RegQueryValueExNULL(lHandle, szValueName, 0, lValueType, 0, lDataBufferSize)
        ' Get/create the key value and keysize
        sValue = New String(vbNullChar, lDataBufferSize)
        ' For "abc" the size query gave 4, so a four-null buffer is filled to "abc" plus a null.
        ' The InStr test below cuts at the first null and returns "abc".
        lRet = RegQueryValueExString(lHandle, szValueName, 0, lValueType, sValue, lDataBufferSize)
        If InStr(sValue, vbNullChar) > 0 Then
            GetRegistryString = Left(sValue, InStr(sValue, vbNullChar) - 1)
        Else
            GetRegistryString = sValue
        End If
        RegCloseKey(lHandle)
    End Function

    ''' <summary>
    ''' Redirects on the same terms as GetRegistryString but with plain Replace, so only the exact
    ''' upper-case "SOFTWARE\CylaTia" is rewritten.
    ''' </summary>
    Public Function RegistryKeyExists(ByVal sKeyName As String, Optional ByVal ProcessorArchitecture As Integer = 0) As Boolean
        On Error Resume Next
        Dim iRc As Integer
        Dim iKeyHandle As Integer

        If (ProcessorArchitecture = 0) Then
            If ((IntPtr.Size > 4)) Then
                sKeyName = Replace(sKeyName, "SOFTWARE\CylaTia", "SOFTWARE\Wow6432Node\CylaTia")
            End If
        End If

        iRc = RegOpenKeyEx(HKEY_LOCAL_MACHINE, sKeyName, 0, KEY_READ, iKeyHandle)
        ' Only ERROR_FILE_NOT_FOUND counts as absent. An open that fails with 5 still reports the
        ' key as existing.
        RegistryKeyExists = Not (iRc = ERROR_FILE_NOT_FOUND)

        RegCloseKey(iKeyHandle)
    End Function
    ''' <summary>
    ''' lType is ByVal, so the value type written by the query stays local. The function tests only
    ''' for presence, not whether the value has the type passed in.
    ''' </summary>
    Public Function RegistryKeyValueExists(ByVal sKeyName As String, ByVal sValueName As String, Optional ByVal lType As Integer = 4, Optional ByVal ProcessorArchitecture As Integer = 0) As Boolean
        On Error Resume Next
        Dim lResult, lRet As Integer
        Dim lDataBufferSize As Integer
        Dim lHandle As Integer
        Dim bStatus As Boolean

        ' Starts as True and is cleared only when the open or the query reports
        ' ERROR_FILE_NOT_FOUND. Any other failure, or an error skipped by On Error Resume Next,
        ' leaves it True.
        bStatus = True

        If (ProcessorArchitecture = 0) Then
            If ((IntPtr.Size > 4)) Then
                sKeyName = Replace(sKeyName, "SOFTWARE\CylaTia", "SOFTWARE\Wow6432Node\CylaTia")
            End If
        End If

        lResult = RegOpenKeyEx(HKEY_LOCAL_MACHINE, sKeyName, 0, KEY_READ, lHandle)

        If (lResult = ERROR_FILE_NOT_FOUND) Then
            bStatus = False
        Else
            lRet = RegQueryValueExNULL(lHandle, sValueName, 0, lType, 0, lDataBufferSize)
            If lRet = ERROR_FILE_NOT_FOUND Then
                bStatus = False
            End If
        End If


        RegCloseKey(lHandle)

        RegistryKeyValueExists = bStatus
    End Function
    ''' <summary>
    ''' Reads from HKEY_CLASSES_ROOT with no Wow6432Node rewrite.
    ''' </summary>
    Public Function GetHKCRRegistryString(ByVal sKeyName As String, ByVal szValueName As String) As String
        On Error Resume Next
        Dim lResult, lValueType, lRet As Integer
        Dim lHandle As Integer
        Dim sValue As String
        Dim lDataBufferSize As Integer

        lResult = RegOpenKeyEx(HKEY_CLASSES_ROOT, sKeyName, 0, KEY_READ, lHandle)
        lRet = RegQueryValueExNULL(lHandle, szValueName, 0, lValueType, 0, lDataBufferSize)
        ' Get/create the key value and keysize
        sValue = New String(vbNullChar, lDataBufferSize)
        lRet = RegQueryValueExString(lHandle, szValueName, 0, lValueType, sValue, lDataBufferSize)
        ' Drops the terminator by length rather than by searching for a null: size 4 for "abc"
        ' gives Left of 3 characters. When the value is missing, the size stays 0 and Left with -1
        ' raises an error. Resume Next skips the assignment, so the function returns Nothing.
        GetHKCRRegistryString = Left(sValue, lDataBufferSize - 1)
        RegCloseKey(lHandle)
    End Function

    ''' <summary>
    ''' Same steps as GetHKCRRegistryString against HKEY_CURRENT_USER, including returning Nothing
    ''' when the value is missing, and no path rewrite.
    ''' </summary>
    Public Function GetHKCURegistryString(ByVal sKeyName As String, ByVal szValueName As String) As String
        On Error Resume Next
        Dim lResult, lRet, lValueType As Integer
        Dim lHandle As Integer
        Dim sValue As String
        Dim lDataBufferSize As Integer

        lResult = RegOpenKeyEx(HKEY_CURRENT_USER, sKeyName, 0, KEY_READ, lHandle)
        lRet = RegQueryValueExNULL(lHandle, szValueName, 0, lValueType, 0, lDataBufferSize)
        ' Get/create the key value and keysize
        sValue = New String(vbNullChar, lDataBufferSize)
        lRet = RegQueryValueExString(lHandle, szValueName, 0, lValueType, sValue, lDataBufferSize)
        GetHKCURegistryString = Left(sValue, lDataBufferSize - 1)
        RegCloseKey(lHandle)
    End Function
    ''' <summary>
    ''' Same steps against HKEY_USERS, where sKeyName usually starts with a user's SID subkey; no
    ''' path rewrite.
    ''' </summary>
    Public Function GetHKURegistryString(ByVal sKeyName As String, ByVal szValueName As String) As String
        On Error Resume Next
        Dim lResult, lValueType, lRet As Integer
        Dim lHandle As Integer
        Dim sValue As String
        Dim lDataBufferSize As Integer

        lResult = RegOpenKeyEx(HKEY_USERS, sKeyName, 0, KEY_READ, lHandle)
        lRet = RegQueryValueExNULL(lHandle, szValueName, 0, lValueType, 0, lDataBufferSize)
        ' Get/create the key value and keysize
        sValue = New String(vbNullChar, lDataBufferSize)
        lRet = RegQueryValueExString(lHandle, szValueName, 0, lValueType, sValue, lDataBufferSize)
        GetHKURegistryString = Left(sValue, lDataBufferSize - 1)
        RegCloseKey(lHandle)
    End Function

    Public Function DeleteRegistryValue(ByVal sKeyName As String, ByVal szValueName As String, Optional ByVal ProcessorArchitecture As Integer = 0) As Integer
        On Error Resume Next
        Dim lResult, lValueType As Integer

        If (ProcessorArchitecture = 0) Then
            If ((IntPtr.Size > 4)) Then
                sKeyName = Replace(sKeyName, "SOFTWARE\CylaTia", "SOFTWARE\Wow6432Node\CylaTia")
            End If
        End If

        ' lValueType is used as the key handle here. KEY_ALL_ACCESS is needed so RegOpenKeyEx
        ' opens the key writable; a read-only key would make DeleteValue fail.
        lResult = RegOpenKeyEx(HKEY_LOCAL_MACHINE, sKeyName, 0, KEY_ALL_ACCESS, lValueType)
        lResult = RegDeleteValue(lValueType, szValueName)
        RegCloseKey(lValueType)
        ' Returns 0 on success, 2 when the value is missing, or 5 otherwise. A failed open leaves
        ' handle 0, which RegDeleteValue reports as 5.
        DeleteRegistryValue = lResult
    End Function

    ''' <summary>
    ''' NodeRoot is the parent key under HKEY_LOCAL_MACHINE and is the only part redirected.
    ''' sKeyName is the child deleted beneath it and must have no subkeys of its own.
    ''' </summary>
    Public Function DeleteRegistryKey(ByVal NodeRoot As String, ByVal sKeyName As String, Optional ByVal ProcessorArchitecture As Integer = 0) As Integer
        On Error Resume Next
        Dim lResult, lValueType As Integer
        If (ProcessorArchitecture = 0) Then
            If ((IntPtr.Size > 4)) Then
                NodeRoot = Replace(NodeRoot, "SOFTWARE\CylaTia", "SOFTWARE\Wow6432Node\CylaTia")
            End If
        End If

        lResult = RegOpenKeyEx(HKEY_LOCAL_MACHINE, NodeRoot, 0, KEY_ALL_ACCESS, lValueType)
        lResult = RegDeleteKey(lValueType, sKeyName)
        RegCloseKey(lValueType)
        DeleteRegistryKey = lResult
    End Function
    ''' <summary>
    ''' Returns the DWORD stored in the value. Any missing key, missing value or non-DWORD type
    ''' gives 0, so a stored 0 cannot be told apart from absence.
    ''' </summary>
    Public Function GetRegistryLong(ByVal sKeyName As String, ByVal szValueName As String, Optional ByVal ProcessorArchitecture As Integer = 0) As Integer
        On Error Resume Next
        Dim lResult, lValueType, lRet As Integer
        Dim lHandle As Integer
        Dim lDataBufferSize As Integer
        Dim lValue As Integer

        If (ProcessorArchitecture = 0) Then
            If (IntPtr.Size > 4) Then
                sKeyName = Regex.Replace(sKeyName, Regex.Escape("SOFTWARE\CylaTia"), "SOFTWARE\Wow6432Node\CylaTia", RegexOptions.IgnoreCase)
            End If
        End If

        lResult = RegOpenKeyEx(HKEY_LOCAL_MACHINE, sKeyName, 0, KEY_READ, lHandle)
        lRet = RegQueryValueExNULL(lHandle, szValueName, 0, lValueType, 0, lDataBufferSize)
        ' Get/create the key value and keysize
        Dim sValue As String = New String(vbNullChar, lDataBufferSize)
        ' lValueType still holds its initial 0 if the type query failed, so that case also falls
        ' to Case Else.
        Select Case lValueType
            Case REG_DWORD
                lRet = RegQueryValueExLong(lHandle, szValueName, 0, lValueType, lValue, lDataBufferSize)
                GetRegistryLong = lValue
            Case Else
                GetRegistryLong = 0
        End Select

        RegCloseKey(lHandle)
    End Function

    ''' <summary>
    ''' Turns a root handle into the name prefix Registry.SetValue expects. An unrecognised handle
    ''' falls back to "HKEY_CLASSES_ROOT".
    ''' </summary>
    Private Function GetKeyRootAsString(ByVal KeyRoot As Integer) As String
        Dim key As String

        Select Case KeyRoot

            Case HKEY_CLASSES_ROOT

                key = "HKEY_CLASSES_ROOT"

            Case HKEY_CURRENT_USER

                key = "HKEY_CURRENT_USER"

            Case HKEY_LOCAL_MACHINE

                key = "HKEY_LOCAL_MACHINE"

            Case HKEY_USERS

                key = "HKEY_USERS"

            Case HKEY_PERFORMANCE_DATA

                key = "HKEY_PERFORMANCE_DATA"

            Case Else

                key = "HKEY_CLASSES_ROOT"

        End Select

        GetKeyRootAsString = key

    End Function

    ''' <summary>
    ''' Only HKEY_LOCAL_MACHINE paths get the Wow6432Node rewrite; keys under other roots are
    ''' written exactly as named. Registry.SetValue creates any missing key on the path.
    ''' </summary>
    Public Function UpdateKey(ByRef KeyRoot As Integer, ByRef sKeyName As String, ByRef SubKeyName As String, ByRef SubKeyValue As String, ByVal lType As Integer, Optional ByVal ProcessorArchitecture As Integer = 0) As Boolean
        Dim sKeyRoot As String
        Dim lAdjustedSubKeyName As String

        lAdjustedSubKeyName = sKeyName

        If (KeyRoot = HKEY_LOCAL_MACHINE) Then
            If (ProcessorArchitecture = 0) Then
                If (IntPtr.Size > 4) Then
                    lAdjustedSubKeyName = Replace(lAdjustedSubKeyName, "SOFTWARE\CylaTia", "SOFTWARE\Wow6432Node\CylaTia")
                End If
            End If
        End If

        ' Builds the full path that Registry.SetValue expects, for example
        ' "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\CylaTia\Name".
        sKeyRoot = GetKeyRootAsString(KeyRoot) & "\" & lAdjustedSubKeyName

        Try
            Select Case lType
                Case REG_DWORD
                    ' The value arrives as text and is converted here. For example, "42" writes
                    ' DWORD 42, while non-numeric or out-of-range text raises an exception and the
                    ' function returns False.
                    Dim value As Integer = Convert.ToInt32(SubKeyValue)
                    Microsoft.Win32.Registry.SetValue(sKeyRoot, SubKeyName, value, RegistryValueKind.DWord)
                Case REG_SZ
                    Microsoft.Win32.Registry.SetValue(sKeyRoot, SubKeyName, SubKeyValue, RegistryValueKind.String)
                ' 2 is the same expandable-string type code that RegQueryValueExNULL reports.
                Case 2
                    Microsoft.Win32.Registry.SetValue(sKeyRoot, SubKeyName, SubKeyValue, RegistryValueKind.ExpandString)
                ' Any unknown type code, including REG_BINARY, is stored as a plain string.
                Case Else
                    Microsoft.Win32.Registry.SetValue(sKeyRoot, SubKeyName, SubKeyValue, RegistryValueKind.String)
            End Select
            UpdateKey = True

        Catch e As Exception
            UpdateKey = False
            ' If we reach here, we had some kind of failure
        End Try
    End Function

    ''' <summary>
    ''' Always writes under HKEY_LOCAL_MACHINE with UpdateKey's default redirection. The success
    ''' flag is discarded, so callers cannot detect a failed write.
    ''' </summary>
    Public Sub SetRegistryString(ByVal sPath As String, ByVal sKey As String, ByVal sValue As String, Optional ByRef lType As Integer = REG_SZ)
        On Error Resume Next
        Dim lMj As Integer
        lMj = HKEY_LOCAL_MACHINE
        Call UpdateKey(lMj, sPath, sKey, sValue, lType)
    End Sub

    Public Function SetRegistryLong(ByVal sKeyName As String, ByVal szValueName As String, ByVal Value As Integer) As Integer
        Dim lResult As Integer = 0
        Dim lMj As Integer
        lMj = HKEY_LOCAL_MACHINE
        ' Value is converted to a string to fit UpdateKey's String parameter, and UpdateKey
        ' converts it back with Convert.ToInt32: 42 becomes "42" and is stored as DWORD 42. The
        ' result is 1 on success and 0 on failure.
        If (UpdateKey(lMj, sKeyName, szValueName, Value, 4)) Then
            lResult = 1
        End If
        SetRegistryLong = lResult
    End Function

End Module
