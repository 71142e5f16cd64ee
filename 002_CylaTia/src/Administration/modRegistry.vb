' Reads, writes and deletes registry values under a root given as a Win32 predefined-key constant,
' working through the managed Microsoft.Win32 registry classes. In a 64-bit process every
' HKEY_LOCAL_MACHINE path gets the same Wow6432Node rewrite before use. SetRegistryString and
' SetRegistryLong pass their values to UpdateKey, which builds a full path from GetKeyRootAsString
' and writes a typed value. DeleteRegistryValue opens the key through OpenRegistryKey, and
' GetRegistryLong reads through the root name. The declarations describe the native ANSI registry
' API alongside these methods.
Imports Microsoft.Win32

Namespace Administration
Module modRegistry

    Public Const ERROR_NONE As Short = 0
    Public Const ERROR_BADKEY As Short = 2
    Public Const ERROR_ACCESS_DENIED As Short = 8
    Private Const REG_OPTION_NON_VOLATILE As Short = 0

    Public Const S_OK As Short = 0
    ''' <summary>
    ''' Native layout for the security argument of RegCreateKeyEx; field order and types must stay
    ''' as they are for marshalling.
    ''' </summary>
    Public Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As IntPtr
        Dim bInheritHandle As Boolean
    End Structure

    Public Const REG_SZ As Short = 1
    Public Const REG_EXPAND_SZ As Short = 2
    Public Const REG_DWORD As Short = 4
    Private Const READ_CONTROL As Integer = 131072
    Public Const KEY_WOW64_64KEY As Integer = &H100
    Public Const KEY_WOW64_32KEY As Integer = &H200
    Public Const KEY_READ As Integer = &H20019
    Private Const KEY_WRITE As Decimal = 131078D
    Private Const KEY_QUERY_VALUE As Short = 1
    Private Const KEY_SET_VALUE As Short = 2
    Private Const KEY_CREATE_SUB_KEY As Short = 4
    Private Const KEY_ENUMERATE_SUB_KEYS As Short = 8
    Private Const KEY_NOTIFY As Short = 16
    Private Const KEY_CREATE_LINK As Short = 32
    Private Const KEY_EXECUTE As Integer = &H20019
    Public Const KEY_ALL_ACCESS As Short = &H3F
    ''' <summary>
    ''' Predefined root handle values; as Integer hex literals they are negative, and the methods
    ''' select on them to pick a managed root or a root name.
    ''' </summary>
    Public Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Public Const HKEY_CURRENT_USER As Integer = &H80000001
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Public Const HKEY_USERS As Integer = &H80000003
    Private Const HKEY_PERFORMANCE_DATA As Integer = &H80000004

    ''' <summary>
    ''' Two 32-bit halves of a 64-bit file time, which RegEnumKeyEx fills with a key's last write
    ''' time.
    ''' </summary>
    Public Structure FILETIME
        Dim intLow As Integer
        Dim intHigh As Integer
    End Structure
    Public Const ERROR_SUCCESS As Short = 0
    Public Const ERROR_MORE_DATA As Short = 234

    ''' <summary>
    ''' ANSI entry points: strings are marshalled as ANSI text and key handles are taken as 32-bit
    ''' Integers.
    ''' </summary>
    Public Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" _
   (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, _
   ByVal samDesired As Integer, ByRef phkResult As IntPtr) As Integer

    ''' <summary>
    ''' RegQueryValueExA is declared three times, differing only in how lpData is marshalled: as an
    ''' Integer pointer (0 asks only for the size), as a string buffer, or as a ByRef Integer for
    ''' DWORD data.
    ''' </summary>
    Public Declare Function RegQueryValueExNULL Lib "advapi32.dll" Alias _
       "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, _
       ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As Integer, _
       ByRef lpcbData As Integer) As Integer

    Public Declare Function RegQueryValueExString Lib "advapi32.dll" Alias _
       "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, _
       ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, _
       ByRef lpcbData As Integer) As Integer

    Public Declare Function RegCloseKey Lib "advapi32.dll" _
       (ByVal hKey As Integer) As Integer

    Public Declare Function RegQueryValueExLong Lib "advapi32.dll" Alias _
      "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, _
      ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As Integer, _
      ByRef lpcbData As Integer) As Integer

    Public Declare Function RegCreateKeyEx Lib "Advapi32" Alias _
       "RegCreateKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, _
       ByVal Reserved As Integer, ByVal lpClass As String, ByVal dwOptions As Integer, _
       ByVal samDesired As Integer, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, _
       ByRef phkResult As Integer, ByRef lpdwDisposition As Integer) As Integer

    Public Declare Function RegSetValueEx Lib "Advapi32" Alias _
       "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, _
       ByVal Reserved As Integer, ByVal dwType As Integer, ByVal lpData As String, _
       ByVal cbData As Integer) As Integer
    Public Declare Function RegSetValueExLong Lib "advapi32.dll" Alias "RegSetValueExA" _
(ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, _
ByVal dwType As Integer, ByRef lpValue As Integer, ByVal cbData As Integer) As Integer
    Public Declare Function RegDeleteKey Lib "advapi32.dll" Alias "RegDeleteKeyA" _
(ByVal hKey As Integer, ByVal lpSubKey As String) As Integer
    Public Declare Function RegDeleteValue Lib "advapi32.dll" Alias "RegDeleteValueA" _
       (ByVal hKey As Integer, ByVal lpValueName As String) As Integer
    Public Declare Function RegEnumKeyEx Lib "advapi32.dll" Alias "RegEnumKeyExA" _
      (ByVal hKey As Integer, ByVal dwIndex As Integer, ByVal lpName As String, _
      ByRef lpcbName As Integer, ByVal lpReserved As Integer, _
      ByVal lpClass As String, ByRef lpcbClass As Integer, _
      ByRef lpftLastWriteTime As FILETIME) As Integer
    ''' <summary>
    ''' RegEnumValueA is declared twice so value data can go into a StringBuilder buffer or straight
    ''' into an Integer.
    ''' </summary>
    Public Declare Function RegEnumValue Lib "advapi32.dll" Alias "RegEnumValueA" _
(ByVal hKey As Integer, ByVal dwIndex As Integer, ByVal lpValueName As String, _
ByRef lpcbValueName As Integer, ByVal lpReserved As Integer, ByRef lpType As Integer, _
ByVal lpData As System.Text.StringBuilder, ByRef lpcbData As Integer) As Integer
    Public Declare Function RegEnumValueDWORD Lib "advapi32.dll" Alias "RegEnumValueA" _
(ByVal hKey As Integer, ByVal dwIndex As Integer, ByVal lpValueName As String, _
ByRef lpcbValueName As Integer, ByVal lpReserved As Integer, ByRef lpType As Integer, _
ByRef lpData As Integer, ByRef lpcbData As Integer) As Integer

    Public Function DeleteRegistryValue(ByVal sKeyName As String, ByVal szValueName As String, Optional ByVal hKey As Integer = HKEY_LOCAL_MACHINE) As Integer
        Dim lResult As Integer
        Dim lRegResult As Integer
        Dim lphKey As IntPtr

        ' Any failing statement is skipped and execution continues with the next, so errors do not
        ' reach the caller; a denied open, for instance, leaves oKey Nothing and the result
        ' ERROR_BADKEY.
        On Error Resume Next

        'make sure we use the right registry (x86/x64)
        If hKey = HKEY_LOCAL_MACHINE Then
            ' Only HKLM paths in a 64-bit process are redirected. The first CylaTia\CylaTia
            ' gains a Wow6432Node prefix unless the path already names Wow6432Node in any case.
            ' For example, SOFTWARE\CylaTia\CylaTia\Mail becomes
            ' SOFTWARE\Wow6432Node\CylaTia\CylaTia\Mail. Paths without that text are left
            ' unchanged.
            If IntPtr.Size > 4 Then
                ' The Wow6432Node test also makes the rewrite idempotent, so OpenRegistryKey
                ' applying it again to the rewritten path leaves it unchanged.
                If InStr(1, sKeyName, "Wow6432Node", CompareMethod.Text) <= 0 Then
                    sKeyName = Replace(sKeyName, "CylaTia\CylaTia", "Wow6432Node\CylaTia\CylaTia", 1, 1, CompareMethod.Text)
                End If
            End If
        End If

        ' Deleted through the managed registry; a missing key or value gives ERROR_BADKEY.
        Dim oKey As RegistryKey = OpenRegistryKey(hKey, sKeyName, True)

        ' Stays ERROR_BADKEY for a missing key and for a missing value alike.
        lResult = ERROR_BADKEY
        If oKey IsNot Nothing Then
            ' GetValue is checked first because DeleteValue(name) throws when the value does not
            ' exist.
            If oKey.GetValue(szValueName) IsNot Nothing Then
                oKey.DeleteValue(szValueName)
                lResult = ERROR_SUCCESS
            End If
            oKey.Close()
        End If
        Return lResult

    End Function

    ''' <summary>
    ''' Returns the DWORD as Integer, or ldefault when the key or value is missing or holds another
    ''' type, so a string "5" or a QWORD gives the default. A Long default outside the Int32 range
    ''' makes Convert.ToInt32 fail, and the error trap then leaves the result at 0.
    ''' </summary>
    Public Function GetRegistryLong( _
ByVal sKeyName As String, _
ByVal szValueName As String, _
Optional ByVal ldefault As Long = 0, Optional ByVal hKey As Integer = HKEY_LOCAL_MACHINE) As Integer

        'returns long from hkey_local_machine/hkey_current_user registry

        Dim lngValSize As Integer
        Dim lngValType As Integer
        Dim lngValue As Integer
        Dim strValue As String
        Dim lngReturnCode As Integer
        Dim lngLastErrorCode As Integer
        Dim lResult As Integer
        Dim lphKey As IntPtr

        On Error Resume Next

        'make sure we read from the right registry (x86/x64)
        If hKey = HKEY_LOCAL_MACHINE Then
            If IntPtr.Size > 4 Then
                If InStr(1, sKeyName, "Wow6432Node", CompareMethod.Text) <= 0 Then
                    sKeyName = Replace(sKeyName, "CylaTia\CylaTia", "Wow6432Node\CylaTia\CylaTia", 1, 1, CompareMethod.Text)
                End If
            End If
        End If

        ' Read through the managed registry; a missing value or one that is not a DWORD gives
        ' the default.
        Dim oValue As Object = Registry.GetValue(GetKeyRootAsString(hKey) & "\" & sKeyName, szValueName, Nothing)

        ' Registry.GetValue returns Nothing both for a missing value and for a missing key, and a
        ' DWORD comes back boxed as Integer.
        If TypeOf oValue Is Integer Then
            GetRegistryLong = CInt(oValue)
        Else
            'return the default value if the value was not an long
            GetRegistryLong = System.Convert.ToInt32(ldefault)
        End If
    End Function

    ''' <summary>
    ''' Opens a key below a root handle constant through the managed registry, with the HKLM
    ''' redirection rule of DeleteRegistryValue. Returns Nothing when the key does not exist.
    ''' </summary>
    Public Function OpenRegistryKey(ByVal hKey As Integer, ByVal sKeyName As String, ByVal bWritable As Boolean) As RegistryKey
        ' No error trap here, so an invalid path or a denied open throws to the caller.
        If hKey = HKEY_LOCAL_MACHINE AndAlso IntPtr.Size > 4 Then
            If InStr(1, sKeyName, "Wow6432Node", CompareMethod.Text) <= 0 Then
                sKeyName = Replace(sKeyName, "CylaTia\CylaTia", "Wow6432Node\CylaTia\CylaTia", 1, 1, CompareMethod.Text)
            End If
        End If

        Select Case hKey
            Case HKEY_CURRENT_USER
                Return Registry.CurrentUser.OpenSubKey(sKeyName, bWritable)
            Case HKEY_LOCAL_MACHINE
                Return Registry.LocalMachine.OpenSubKey(sKeyName, bWritable)
            Case HKEY_USERS
                Return Registry.Users.OpenSubKey(sKeyName, bWritable)
            ' Any other root, HKEY_PERFORMANCE_DATA included, opens under ClassesRoot.
            Case Else
                Return Registry.ClassesRoot.OpenSubKey(sKeyName, bWritable)
        End Select
    End Function

    ''' <summary>
    ''' Gives the root name that Registry.GetValue and Registry.SetValue expect at the start of a
    ''' full path; an unknown constant maps to HKEY_CLASSES_ROOT.
    ''' </summary>
    Private Function GetKeyRootAsString(ByVal KeyRoot As Integer) As String

        Select Case KeyRoot
            Case HKEY_CLASSES_ROOT
                GetKeyRootAsString = "HKEY_CLASSES_ROOT"
            Case HKEY_CURRENT_USER
                GetKeyRootAsString = "HKEY_CURRENT_USER"
            Case HKEY_LOCAL_MACHINE
                GetKeyRootAsString = "HKEY_LOCAL_MACHINE"
            Case HKEY_USERS
                GetKeyRootAsString = "HKEY_USERS"
            Case HKEY_PERFORMANCE_DATA
                GetKeyRootAsString = "HKEY_PERFORMANCE_DATA"
            Case Else
                GetKeyRootAsString = "HKEY_CLASSES_ROOT"
        End Select
    End Function

    ''' <summary>
    ''' Writes one value of the given REG_ type, and Registry.SetValue creates the key if needed.
    ''' Returns True on success and False on any exception, such as denied access or DWORD text that
    ''' is not a number.
    ''' </summary>
    Public Function UpdateKey(ByVal KeyRoot As Integer, ByVal KeyName As String, _
                              ByVal SubKeyName As String, ByVal SubKeyValue As String, _
                              ByVal lType As Integer) As Boolean

        Dim lStr As String

        If KeyRoot = HKEY_LOCAL_MACHINE Then
            If IntPtr.Size > 4 Then
                If InStr(1, KeyName, "Wow6432Node", CompareMethod.Text) <= 0 Then
                    KeyName = Replace(KeyName, "CylaTia\CylaTia", "Wow6432Node\CylaTia\CylaTia", 1, 1, CompareMethod.Text)
                End If
            End If
        End If

        ' For example, HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\CylaTia\CylaTia\Mail after
        ' redirection.
        lStr = GetKeyRootAsString(KeyRoot) & "\" & KeyName
        Try
            Select Case lType
                Case REG_DWORD
                    Dim lNum As Integer
                    ' "42" becomes 42, "-1" is stored as the 32-bit pattern of -1, and "abc"
                    ' throws a FormatException that ends as False.
                    lNum = Convert.ToInt32(SubKeyValue)
                    Registry.SetValue(lStr, SubKeyName, lNum, RegistryValueKind.DWord)
                Case REG_SZ
                    Registry.SetValue(lStr, SubKeyName, SubKeyValue, RegistryValueKind.String)
                Case REG_EXPAND_SZ
                    Registry.SetValue(lStr, SubKeyName, SubKeyValue, RegistryValueKind.ExpandString)
                ' An unrecognised lType is written as a plain string, not rejected.
                Case Else
                    Registry.SetValue(lStr, SubKeyName, SubKeyValue, RegistryValueKind.String)
            End Select
            UpdateKey = True
        Catch ex As Exception
            UpdateKey = False
        End Try
    End Function

    ''' <summary>
    ''' Returns 1 on success and 0 on failure, the reverse of DeleteRegistryValue's ERROR_SUCCESS =
    ''' 0, so callers must test for 1.
    ''' </summary>
    Public Function SetRegistryString(ByVal sKeyName As String, ByVal szValueName As String, ByVal szValue As String, Optional ByVal hKey As Integer = HKEY_LOCAL_MACHINE) As Integer
        Dim lResult As Integer

        lResult = 0
        If UpdateKey(hKey, sKeyName, szValueName, szValue, REG_SZ) Then
            lResult = 1
        End If

        Return lResult
    End Function
    Public Function SetRegistryLong(ByVal sKeyName As String, ByVal szValueName As String, ByVal Value As Integer, Optional ByVal hKey As Integer = HKEY_LOCAL_MACHINE) As Integer

        Dim lResult As Integer

        lResult = 0
        ' Value is implicitly turned into decimal text for UpdateKey's string parameter and parsed
        ' back there; 300 goes out as "300" and is stored as DWORD 300.
        If UpdateKey(hKey, sKeyName, szValueName, Value, REG_DWORD) Then
            lResult = 1
        End If

        Return lResult
    End Function
End Module
End Namespace
