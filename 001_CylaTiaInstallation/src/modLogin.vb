' Manages local Windows accounts and groups for the installer by three routes: NetApi32 and
' advapi32 calls over hand-declared structures with Integer pointer fields, ADSI WinNT provider
' objects through DirectoryEntry, and NET command lines built with QuoteArgument and started with
' Shell or ShellCommand. The native routines turn .NET strings into null-terminated UTF-16 byte
' arrays and pass the first element by reference. They read results by copying from NetApi-owned
' memory with RtlMoveMemory or lstrcpyW before releasing it with NetApiBufferFree. Failures come
' back as logged messages, message boxes, raised errors, exceptions or return codes depending on
' the routine, so each caller must check differently.
Imports CylaTia.Platform
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.Compatibility
Imports System.Text
Imports System.DirectoryServices

Public Module modLogin

    ' ++++++++++++++++++++++++++++++++
    ' For user enumeration
    ' ++++++++++++++++++++++++++++++++
    Private Const USER_PRIV_MASK As Integer = &H3
    ''' <summary>
    ''' Privilege levels for the dwPriv field of TUser1; AddUserAccount sets USER_PRIV_USER.
    ''' </summary>
    Private Const USER_PRIV_GUEST As Integer = &H0
    Private Const USER_PRIV_USER As Integer = &H1
    Private Const USER_PRIV_ADMIN As Integer = &H2

    ''' <summary>
    ''' Account flag bits. They occupy distinct bits, so AddUserAccount can combine them with + and
    ''' get the same value as Or: &amp;H200 + &amp;H1 + &amp;H10000 = &amp;H10201.
    ''' </summary>
    Private Const UF_SCRIPT As Integer = &H1
    Private Const UF_ACCOUNTDISABLE As Integer = &H2
    Private Const UF_HOMEDIR_REQUIRED As Integer = &H8
    Private Const UF_LOCKOUT As Integer = &H10
    Private Const UF_PASSWD_NOTREQD As Integer = &H20
    Private Const UF_PASSWD_CANT_CHANGE As Integer = &H40
    Private Const UF_NORMAL_ACCOUNT As Integer = &H200
    Private Const ERROR_ACCESS_DENIED As Integer = 5&


    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++
    ' User and Group definitions
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++

    Public Const NERR_BASE As Integer = 2100
    ''' <summary>
    ''' NetApi error codes are offsets from NERR_BASE.
    ''' </summary>
    Private Const NERR_GroupExists As Integer = (NERR_BASE + 123)
    Private Const NERR_NotPrimary As Integer = (NERR_BASE + 126)
    ''' <summary>
    ''' Public so callers can recognise the status AddUserAccount returns when the account already
    ''' exists: 2100 + 124 = 2224.
    ''' </summary>
    Public Const NERR_UserExists As Integer = (NERR_BASE + 124)
    Private Const NERR_PasswordTooShort As Integer = (NERR_BASE + 145)
    Private Const NERR_InvalidComputer As Integer = (NERR_BASE + 251)
    Private Const NERR_Success As Integer = 0&

    Private Const constUserInfoLevel3 As Integer = 3
    Private Const TIMEQ_FOREVER As Integer = -1

    Private Const MAX_PATH As Integer = 260&

    ' Given in winnt.h 
    Private Const DOMAIN_GROUP_RID_USERS As Integer = 513

    Private Const USER_MAXSTORAGE_UNLIMITED As Integer = -1
    Private Const LocalGroupMembersInfo3 As Integer = 3

    Private Const MAX_RESOURCES As Integer = 256

    Private Const NOT_A_CONTAINER As Integer = -1

    Private Const RESOURCE_GLOBALNET As Integer = &H2

    Private Const RESOURCETYPE_ANY As Integer = &H0
    Private Const RESOURCEUSAGE_ALL As Integer = &H0

    Private Const NO_ERROR As Integer = 0&

    ' Capability flags
    Private Const RESOURCE_ENUM_ALL As Integer = &HFFFF

    ''' <summary>
    ''' Logon type and provider values for LogonUser; Login uses the network logon type with the
    ''' default provider.
    ''' </summary>
    Private Const LOGON32_PROVIDER_DEFAULT As Integer = 0
    Private Const LOGON32_PROVIDER_WINNT35 As Integer = 1
    Private Const LOGON32_LOGON_INTERACTIVE As Integer = 2
    Private Const LOGON32_LOGON_NETWORK As Integer = 3
    Private Const LOGON32_LOGON_BATCH As Integer = 4
    Private Const LOGON32_LOGON_SERVICE As Integer = 5

    Private Const UF_DONT_EXPIRE_PASSWD As Integer = &H10000

    Private Const STILL_ACTIVE As Integer = &H103
    Private Const UF_SERVER_TRUST_ACCOUNT As Integer = &H2000


    Private Const PROCESS_QUERY_INFORMATION As Integer = (&H400)


    Private Const UF_TEMP_DUPLICATE_ACCOUNT As Integer = &H100
    Private Const UF_INTERDOMAIN_TRUST_ACCOUNT As Integer = &H800
    Private Const UF_WORKSTATION_TRUST_ACCOUNT As Integer = &H1000

    ' ++++++++++++++++++++++++++++++++
    ' For changing passwords
    ' ++++++++++++++++++++++++++++++++
    Public PasswordChangeAttemptCount As Long = 0

    ''' <summary>
    ''' lstrcpyW under another name, copying a UTF-16 byte array to a raw address; AddUserAccount
    ''' uses it to fill buffers obtained from NetAPIBufferAllocate.
    ''' </summary>
    Private Declare Function StrToPtr Lib "kernel32" Alias "lstrcpyW" (ByVal Ptr As Integer, ByRef Source As Byte) As Integer
    Private Declare Function NetUserAdd Lib "NETAPI32.DLL" (ByRef ServerName As Byte, ByVal Level As Integer, ByRef Buffer As USER_INFO_3, ByRef parm_err As Integer) As Integer
    Private Declare Function NetUserDel Lib "NETAPI32.DLL" (ByRef ServerName As Byte, ByRef Username As Byte) As Integer
    ''' <summary>
    ''' Second declaration of NetUserAdd, so the buffer can be passed as the level-1 TUser1 layout
    ''' instead of USER_INFO_3.
    ''' </summary>
    Private Declare Function NetUserAdd1 Lib "NETAPI32.DLL" Alias "NetUserAdd" _
        (ByRef ServerName As Byte, _
         ByVal Level As Integer, _
         ByRef Buffer As TUser1, _
         ByRef lParmError As Integer) As Integer

    ''' <summary>
    ''' Allocate and free pair for NetApi-owned memory; the buffers handed back by NetGetDCName,
    ''' NetUserEnum and NetUserGetInfo in this module are released through NetAPIBufferFree.
    ''' </summary>
    Private Declare Function NetAPIBufferAllocate Lib "NETAPI32.DLL" Alias "NetApiBufferAllocate" (ByVal ByteCount As Integer, ByRef Ptr As Integer) As Integer
    Private Declare Function NetAPIBufferFree Lib "NETAPI32.DLL" Alias "NetApiBufferFree" (ByVal Ptr As Integer) As Integer


    Private Declare Function NetGetDCName Lib "NETAPI32.DLL" (ByVal sServerName As String, ByVal sDomainName As String, ByVal LPTR As Integer) As Integer
    Private Declare Function lstrcpyW Lib "kernel32.dll" (ByRef bRet As Byte, ByVal LPTR As Integer) As Integer

    Private Declare Function NetLocalGroupAddMembers Lib "Netapi32" _
         (ByVal psServer As Integer, _
         ByVal psLocalGroupName As Integer, _
         ByVal Level As Integer, _
         ByRef pPtrBuffer As Integer, _
         ByVal membercount As Integer) As Integer
    Private Declare Function NetServerSetInfo Lib "Netapi32" _
         (ByRef sServerName As Byte, _
         ByVal lLevel As Integer, _
         ByRef vBuffer As Integer, _
         ByRef ParmError As Integer) As Integer

    Private Structure SERVER_INFO_1005
        Dim sv1005_comment As Integer
    End Structure

    ' For accounts
    Public Structure TUser1
        Dim ptrName As Integer                         '  Pointer to Logon Name
        Dim ptrPassword As Integer                         '   Pointer to Password
        Dim dwPasswordAge As Integer
        Dim dwPriv As Integer
        Dim ptrHomeDir As Integer                              '   Pointer to home directory string
        Dim ptrComment As Integer                              '   Pointer to comment
        Dim dwFlags As Integer
        Dim ptrScriptHomeDir  As Integer
    End Structure

    Private Declare Function LogonUser Lib "advapi32" Alias "LogonUserA" (ByVal lpszUsername As String, ByVal lpszDomain As String, ByVal lpszPassword As String, ByVal dwLogonType As Integer, ByVal dwLogonProvider As Integer, ByRef phToken As Integer) As Integer

    Private Structure USER_INFO_3
        Dim usri3_name As Integer
        Dim usri3_password As Integer
        Dim usri3_password_age As Integer
        Dim usri3_priv As Integer
        Dim usri3_home_dir As Integer
        Dim usri3_comment As Integer
        Dim usri3_flags As Integer
        Dim usri3_script_path As Integer
        Dim usri3_auth_flags As Integer
        Dim usri3_full_name As Integer
        Dim usri3_usr_comment As Integer
        Dim usri3_parms As Integer
        Dim usri3_workstations As Integer
        Dim usri3_last_logon As Integer
        Dim usri3_last_logoff As Integer
        Dim usri3_acct_expires As Integer
        Dim usri3_max_storage As Integer
        Dim usri3_units_per_week As Integer
        Dim usri3_logon_hours As Integer
        Dim usri3_bad_pw_count As Integer
        Dim usri3_num_logons As Integer
        Dim usri3_logon_server As Integer
        Dim usri3_country_code As Integer
        Dim usri3_code_page As Integer
        Dim usri3_user_id As Integer
        Dim usri3_primary_group_id As Integer
        Dim usri3_profile As Integer
        Dim usri3_home_dir_drive As Integer
        Dim usri3_password_expired As Integer
    End Structure

    Private Structure LOCALGROUP_MEMBERS_INFO_3
        Dim DomainAndName As Integer
    End Structure

    ''' <summary>
    ''' RtlMoveMemory is declared three times with different ByRef targets. The same copy can then
    ''' fill an Integer, a USER_INFO_10_API or a USERINFO_2_API straight from an unmanaged address.
    ''' </summary>
    Private Declare Sub CopyMem Lib "kernel32" Alias "RtlMoveMemory" (ByRef pTo As Integer, ByRef uFrom As Integer, ByVal lSize As Integer)

    ''' <summary>
    ''' Four Integer fields, so Len gives 16 bytes per entry; GetLoggedOnUsers relies on that size
    ''' to copy the whole level-10 array from NetUserEnum in one move, and reads Name as UTF-16.
    ''' </summary>
    Private Structure USER_INFO_10_API
        Dim Name As Integer            'lpwstr    -> Ascii name
        Dim Comment As Integer         'lpwstr    -> Ascii comment
        Dim UsrComment As Integer      'lpwstr    -> Ascii User comment
        Dim FullName As Integer        'lpwstr    -> Ascii Full name
    End Structure

    Private Declare Sub CopyMem Lib "kernel32" Alias "RtlMoveMemory" (ByRef pTo As USER_INFO_10_API, ByRef uFrom As Integer, ByVal lSize As Integer)

    ''' <summary>
    ''' Level-2 user record filled by NetUserGetInfo; GetLoggedOnUsers reads only last_logon and
    ''' last_logoff from it.
    ''' </summary>
    Private Structure USERINFO_2_API
        Dim usri2_name As Integer
        Dim usri2_password As Integer
        Dim usri2_password_age As Integer
        Dim usri2_priv As Integer
        Dim usri2_home_dir As Integer
        Dim usri2_comment As Integer
        Dim usri2_flags As Integer
        Dim usri2_script_path As Integer
        Dim usri2_auth_flags As Integer
        Dim usri2_full_name As Integer
        Dim usri2_usr_comment As Integer
        Dim usri2_parms As Integer
        Dim usri2_workstations As Integer
        Dim usri2_last_logon As Integer
        Dim usri2_last_logoff As Integer
        Dim usri2_acct_expires As Integer
        Dim usri2_max_storage As Integer
        Dim usri2_units_per_week As Integer
        Dim usri2_logon_hours As Integer
        Dim usri2_bad_pw_count As Integer
        Dim usri2_num_logons As Integer
        Dim usri2_logon_server As Integer
        Dim usri2_country_code As Integer
        Dim usri2_code_page As Integer
    End Structure

    Private Declare Sub CopyMem Lib "kernel32" Alias "RtlMoveMemory" (ByRef pTo As USERINFO_2_API, ByRef uFrom As Integer, ByVal lSize As Integer)

    Private Structure USER_INFO_1003
        Dim usri1003_password As Integer  ' LPTSTR  Pointer to new user password.
    End Structure

    ''' <summary>
    ''' ANSI length and copy routines, used only by PointerToAsciiStr.
    ''' </summary>
    Private Declare Function StrLenA Lib "kernel32" Alias "lstrlenA" (ByVal Ptr As Integer) As Integer
    Private Declare Function StrCopyA Lib "kernel32" Alias "lstrcpyA" (ByVal RetVal As String, ByVal Ptr As Integer) As Integer

    Private Structure NETRESOURCE
        Dim dwScope As Integer
        Dim dwType As Integer
        Dim dwDisplayType As Integer
        Dim dwUsage As Integer
        Dim pLocalName As Integer
        Dim pRemoteName As Integer
        Dim pComment As Integer
        Dim pProvider As Integer
    End Structure

    Private Declare Function WNetEnumResource Lib "mpr.dll" Alias _
      "WNetEnumResourceA" ( _
         ByVal pEnumHwnd As Integer, _
         ByRef lpcCount As Integer, _
         ByRef lpBuffer As NETRESOURCE, _
         ByRef lpBufferSize As Integer) As Integer

    Private Declare Function WNetCloseEnum Lib "mpr.dll" _
              (ByVal p_lngEnumHwnd As Integer) As Integer
    Private Declare Function NetUserGetInfo Lib "NETAPI32.DLL" (ByRef ServerName As Byte, ByRef Username As Byte, ByVal Level As Integer, ByRef Buffer As Integer) As Integer

    Private Declare Function NetUserEnum Lib "NETAPI32.DLL" (ByRef ServerName As Byte, ByVal Level As Integer, ByVal Filter_Renamed As Integer, ByRef Buffer As Integer, ByVal PrefMaxLen As Integer, ByRef EntriesRead As Integer, ByRef TotalEntries As Integer, ByRef ResumeHwnd As Integer) As Integer
    Private Declare Function StrLenW Lib "kernel32" Alias "lstrlenW" (ByVal Ptr As Integer) As Integer
    Private Declare Function NetUserChangePassword Lib "NETAPI32.DLL" (ByVal DomainName As String, ByVal Username As String, ByVal OldPassword As String, ByVal NewPassword As String) As Integer
    Private Declare Function NetUserSetInfo Lib "NETAPI32.DLL" (ByVal ServerName As String, ByVal Username As String, ByVal Level As Integer, ByRef UserInfo As USER_INFO_1003, ByRef ParmError As Integer) As Integer


    Private Declare Function LookupAccountName Lib "advapi32" Alias "LookupAccountNameA" (ByVal lpSystemName As String, ByVal lpAccountName As String, ByRef Sid As Byte, ByRef cbSid As Integer, ByVal DomainName As String, ByRef cbDomainName As Integer, ByRef peUse As Integer) As Integer

    ''' <summary>
    ''' Asks NetGetDCName for the domain controller name and raises error -2147217504 with the
    ''' NetApi status when the call fails. Otherwise it copies the returned UTF-16 string into a
    ''' 101-byte local buffer, releases the NetApi buffer and returns the text before the first null
    ''' character.
    ''' </summary>
    Public Function GetPrimaryDCName(ByVal DName As String) As String

        Dim bRetString As String

        Dim bRet(100) As Byte
        Dim bRetPtr As Integer
        Dim bDomain() As Byte
        Dim retValue As String
        Dim lRetValue As Integer

        Dim tString As String
        Dim tPtr As String


        bDomain = System.Text.Encoding.Unicode.GetBytes(DName + Chr(0))

        tPtr = CStr(0)
        tString = bDomain(0)

        lRetValue = NetGetDCName(tPtr, tString, bRetPtr)
        If lRetValue <> 0 Then
            Err.Raise(-2147217504, "CNetworkInfo", lRetValue)

            GetPrimaryDCName = ""
            Exit Function
        End If

        ' The copy must happen before NetAPIBufferFree, because the pointer no longer refers to
        ' valid memory once the buffer is released.
        lstrcpyW(bRet(0), bRetPtr)
        lRetValue = NetAPIBufferFree(bRetPtr)

        bRetString = System.Text.Encoding.Unicode.GetString(bRet)
        ' The whole byte buffer is decoded, so unused bytes become null characters; for a
        ' 5-character name Left$ keeps only the 5 characters before the first null.
        retValue = Left$(bRetString, InStr(bRetString, Chr(0)) - 1)
        GetPrimaryDCName = retValue

    End Function

    ''' <summary>
    ''' Adds a user to a group through the ADSI WinNT provider on the given computer, looking both
    ''' up as children of the computer object and invoking the group's Add with the user's ADsPath.
    ''' Returns True whenever it reaches the end; lookup or Add failures reach the caller as
    ''' exceptions.
    ''' </summary>
    Function AddUserToLocal(ByVal xi_strGroupName As String, ByVal xi_strUserName As String, ByVal xi_strServerName As String) As Boolean
        Dim DomainAndUserName As String
        Dim Domain As String
        Dim User As String

        Dim lngReturn As Integer
        Dim lngParmError As Integer

        Dim UserInfo3 As LOCALGROUP_MEMBERS_INFO_3
        Dim lngPtr As Integer

        Dim bDomainAndUserName() As Byte
        Dim bGroupName() As Byte

        Dim lngDataPtr As Integer
        Dim lngDataLen As Integer
        Dim bNullByte(0) As Byte
        Dim plngBuffer As Integer

        Dim oADAccount As DirectoryEntry
        Dim oGroup As DirectoryEntry
        Dim oserver As New DirectoryEntry("WinNT://" + xi_strServerName + ",computer")
        oADAccount = oserver.Children.Find(xi_strUserName, "user")
        oGroup = oserver.Children.Find(xi_strGroupName, "group")
        ' The WinNT group's Add takes the member's ADsPath, not its bare name.
        oGroup.Invoke("Add", New Object() {oADAccount.Path.ToString()})

        AddUserToLocal = True
    End Function

    ''' <summary>
    ''' Checks a user name and password with LogonUser, using a network logon and the default
    ''' provider, and returns True when the call succeeds. Under On Error Resume Next a failing call
    ''' leaves lngResult at 0, so it yields False instead of raising.
    ''' </summary>
    Public Function Login(ByVal xi_strUserID As String, ByVal xi_strPassword As String) As Boolean
        On Error Resume Next

        Dim strLoginValue As String

        Dim lngResult As Integer
        Dim lngToken As Integer

        strLoginValue = CStr(0)

        lngResult = LogonUser(xi_strUserID, strLoginValue, xi_strPassword, LOGON32_LOGON_NETWORK, LOGON32_PROVIDER_DEFAULT, lngToken)

        If (lngResult = 0) Then
            Login = False
        Else
            Login = True
        End If

        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Reads a null-terminated ANSI string at a raw address. lstrlenA gives its length, lstrcpyA
    ''' copies it into a space-filled buffer one character longer, and the text is cut at the first
    ''' null. A zero pointer or zero length gives an empty string.
    ''' </summary>
    Private Function PointerToAsciiStr(ByVal xi_lngPtrToString As Integer) As String
        On Error Resume Next
        Dim bRetString As String
        Dim lngStringLen As Integer
        Dim lngResult As Integer

        Dim lngPosOfNull As Integer

        lngStringLen = StrLenA(xi_lngPtrToString)

        If xi_lngPtrToString > 0 And lngStringLen > 0 Then
            bRetString = Space$(lngStringLen + 1)
            lngResult = StrCopyA(bRetString, xi_lngPtrToString)
            lngPosOfNull = InStr(bRetString, Chr(0))

            If lngPosOfNull > 0 Then
                PointerToAsciiStr = Left$(bRetString, lngPosOfNull - 1)
                Exit Function
            End If

            PointerToAsciiStr = bRetString
            Exit Function
        End If

        PointerToAsciiStr = ""

    End Function

    ''' <summary>
    ''' Reports each account's logon state in message boxes. One NetUserEnum call at level 10, with
    ''' a preferred size of 16384 bytes, lists the accounts. For each name, NetUserGetInfo at level
    ''' 2 supplies the last logon and logoff values that decide which message appears. Only the
    ''' entries returned by that single call are processed, because lngResumeHwnd is never passed to
    ''' a further NetUserEnum call.
    ''' </summary>
    Public Sub GetLoggedOnUsers(ByVal ServerName As String)
        Dim bServerName() As Byte
        Dim bUsername() As Byte


        Dim strUsers() As USER_INFO_10_API

        Dim lngServer As Integer
        Dim lngResumeHwnd As Integer
        Dim lngBufferPtr As Integer
        Dim lngUserinfo As Integer
        Dim lngError As Integer
        Dim lngEntriesRead As Integer
        Dim lngTotalEntries As Integer

        Dim lngLoop As Integer
        Dim lngLastSeen As Integer
        Dim lngLastUsed As Integer
        Dim strUsername As String

        Dim udtUserinfo2 As USERINFO_2_API

        If ServerName = "" Then
            ' An empty string has the effect of getting all users 
            ' rather than getting all users on a particular server.
            bServerName = System.Text.Encoding.Unicode.GetBytes(Chr(0))
        Else
            ' Remote names need the \\ prefix: for server HOST the bytes encode \\HOST followed by
            ' a null.
            bServerName = System.Text.Encoding.Unicode.GetBytes("\\" + ServerName + Chr(0))
        End If

        lngError = NetUserEnum(bServerName(0), 10, 0, lngBufferPtr, 16384, lngEntriesRead, lngTotalEntries, lngResumeHwnd)
        If lngError <> 0 Then
            MsgBox("Had an error with NetUserEnum, " & lngError, MsgBoxStyle.Information, "GetLoggedOnUsers")
            Exit Sub
        End If

        ' Exits before ReDim because zero entries would give an upper bound of -1, leaving no
        ' strUsers(0) for CopyMem to target.
        If lngEntriesRead < 1 Then
            Exit Sub
        End If
        ReDim strUsers(lngEntriesRead - 1)

        ' Copies the whole level-10 array at once: 3 entries take 3 × 16 = 48 bytes.
        CopyMem(strUsers(0), lngBufferPtr, Len(strUsers(0)) * lngEntriesRead)

        For lngLoop = 0 To lngEntriesRead - 1
            ' For each user find the last time they logged on & 
            ' off.
            strUsername = PointerToUnicodeStr(strUsers(lngLoop).Name)

            bUsername = System.Text.Encoding.Unicode.GetBytes(strUsername & Chr(0))
            ' The same server name bytes used for the enumeration target the per-user lookup.
            lngError = NetUserGetInfo(bServerName(0), bUsername(0), 2, lngUserinfo)

            If lngError <> 0 Then
                MsgBox("Had an error with NetUserGetInfo, " & lngError, MsgBoxStyle.Information, "GetLoggedOnUsers")
                Exit Sub
            End If

            CopyMem(udtUserinfo2, lngUserinfo, Len(udtUserinfo2))

            lngLastUsed = udtUserinfo2.usri2_last_logon
            lngLastSeen = udtUserinfo2.usri2_last_logoff
            ' Both values zero counts as never logged in. A logoff earlier than the logon counts
            ' as still logged in (logoff 100, logon 200). Anything else counts as logged out.
            If lngLastSeen = 0 And lngLastUsed = 0 Then
                MsgBox(" **** " & strUsername & " has NEVER logged in")
            ElseIf lngLastSeen < lngLastUsed Then
                MsgBox(strUsername & " is still logged in -- " & lngLastSeen & ", " & lngLastUsed)
            Else
                MsgBox(" **** " & strUsername & " is NOT logged in")
            End If
            ' Each level-2 buffer is released inside the loop, before the next NetUserGetInfo
            ' overwrites lngUserinfo.
            If lngUserinfo <> 0 Then
                NetAPIBufferFree(lngUserinfo)
            End If
        Next lngLoop

        If lngBufferPtr <> 0 Then
            NetAPIBufferFree(lngBufferPtr)
        End If
    End Sub

    ''' <summary>
    ''' Reads a null-terminated UTF-16 string at a raw address. lstrlenW returns characters, doubled
    ''' to a byte count ("abc" gives 6), and those bytes are copied into an array and decoded. A
    ''' zero pointer or zero length leaves the function value unassigned, so the result is Nothing.
    ''' </summary>
    Private Function PointerToUnicodeStr(ByRef lpUnicodeStr As Integer) As String
        On Error Resume Next
        Dim bRetString() As Byte
        Dim lngByteCount As Integer
        Dim strRetString As String

        If lpUnicodeStr Then
            lngByteCount = StrLenW(lpUnicodeStr) * 2
            If lngByteCount Then
                ReDim bRetString(lngByteCount - 1)
                CopyMem(bRetString(0), lpUnicodeStr, lngByteCount)

                strRetString = System.Text.Encoding.Unicode.GetString(bRetString)
                PointerToUnicodeStr = strRetString
            End If
        End If
    End Function

    ''' <summary>
    ''' Sets a new password through the ADSI WinNT user object's SetPassword and commits it,
    ''' returning True on success. On any exception it returns False, increments the shared
    ''' PasswordChangeAttemptCount and logs the message with any inner message. It shows a message
    ''' box only when bShowUI is set, an inner message exists and the counter has just reached 1.
    ''' </summary>
    Public Function ChangePassword(ByRef strUserName As String, ByRef strDomain As String, ByRef strOldPwl As String, ByRef strNewPwl As String, Optional ByVal bShowUI As Boolean = False) As Boolean

        Dim bPasswordChanged As Boolean = False

        Try

            Dim oDirectory As DirectoryEntry = New DirectoryEntry("WinNT://" + strDomain + "/" + strUserName + ",user")

            Try
                oDirectory.Invoke("SetPassword", New Object() {strNewPwl})
                oDirectory.CommitChanges()
                bPasswordChanged = True
            Finally
                ' Dispose runs even when SetPassword or CommitChanges throws; the exception then
                ' reaches the outer Catch.
                If oDirectory IsNot Nothing Then
                    CType(oDirectory, IDisposable).Dispose()
                End If
            End Try

        Catch ex As Exception
            bPasswordChanged = False
            PasswordChangeAttemptCount = PasswordChangeAttemptCount + 1

            Dim LogMessage As String = "Unable to set password for " + strDomain + "\" + strUserName + ". Exception: " + ex.Message
            If ex.InnerException IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                LogMessage = LogMessage + ". Inner Exception: " + ex.InnerException.Message

                If bShowUI And PasswordChangeAttemptCount = 1 Then
                    MsgBox("The password was not able to be set. The following exception occurred: " + ex.InnerException.Message, MsgBoxStyle.Exclamation, "Password Change Status")
                End If

            End If

            LogActivity(0, LogMessage)
        End Try

        Return bPasswordChanged

    End Function


    ''' <summary>
    ''' Wraps a value in double quotes under the Windows command-line escaping rule. Backslashes
    ''' stay as typed unless a quote follows; before a quote they are doubled and one more escapes
    ''' it, and a trailing run is doubled so the closing quote still ends the argument. Nothing is
    ''' treated as empty, giving a pair of quotes.
    ''' </summary>
    Private Function QuoteArgument(ByVal value As String) As String
        If value Is Nothing Then value = ""
        Dim sb As New StringBuilder("""")
        Dim backslashes As Integer = 0
        ' Backslashes are counted, not written, until the next character shows whether they need
        ' doubling.
        For Each c As Char In value
            If c = "\"c Then
                backslashes += 1
            ElseIf c = """"c Then
                ' For the input a\"b the counter is 1 at the quote, so 1 × 2 + 1 = 3 backslashes
                ' precede it and the result is "a\\\"b".
                sb.Append("\"c, backslashes * 2 + 1)
                sb.Append(c)
                backslashes = 0
            Else
                sb.Append("\"c, backslashes)
                sb.Append(c)
                backslashes = 0
            End If
        Next
        ' A trailing run is doubled because the closing quote follows: C:\dir\ becomes "C:\dir\\".
        sb.Append("\"c, backslashes * 2)
        sb.Append(""""c)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Runs NET USER with /ADD and /EXPIRES:NEVER through ShellCommand. It then runs NET USER again
    ''' with the same name and password, so an account that already existed still receives this
    ''' password. A raised error is logged with its number and description.
    ''' </summary>
    Public Function ForceCreateLogon(ByRef LogonID As String, ByRef Password As String) As Integer
        On Error GoTo ErrorHandler

        Dim Command As String

        Command = "NET USER " & QuoteArgument(LogonID) & " " & QuoteArgument(Password) & " /ADD /EXPIRES:NEVER"
        ShellCommand(Command)
        ' Open This up
        Command = "NET USER " & QuoteArgument(LogonID) & " " & QuoteArgument(Password)
        ShellCommand(Command)
        Exit Function
ErrorHandler:
        LogActivity(0, "Error creating logon for " & LogonID & ". Error (" & Err.Number & "): " & Err.Description)

    End Function

    ''' <summary>
    ''' Starts NET USER for an existing account, setting its password and /EXPIRES:NEVER without
    ''' /ADD. Shell returns once the process has started, so the result says only whether it
    ''' started: a nonzero process ID gives True, which converts to -1, otherwise 0. A Shell error
    ''' is logged.
    ''' </summary>
    Public Function CreateLogon(ByRef LogonID As String, ByRef Password As String) As Integer
        On Error GoTo ErrorHandler

        Return Shell("NET USER " & QuoteArgument(LogonID) & " " & QuoteArgument(Password) & " /EXPIRES:NEVER", AppWinStyle.MinimizedFocus) <> 0

ErrorHandler:
        LogActivity(0, "Error creating logon for " & LogonID & ". Error (" & Err.Number & "): " & Err.Description)

    End Function

    ''' <summary>
    ''' Starts NET1 USER and then NET USER with /DELETE for the same name, without waiting for
    ''' either. The returned value reflects only the second launch, which is -1 when it started.
    ''' </summary>
    Public Function RemoveLogon(ByRef LogonID As String) As Integer
        On Error GoTo ErrorHandler
        RemoveLogon = Shell("NET1 USER " & QuoteArgument(LogonID) & " /DELETE", AppWinStyle.MinimizedFocus) <> 0
        Return Shell("NET USER " & QuoteArgument(LogonID) & " /DELETE", AppWinStyle.MinimizedFocus) <> 0


ErrorHandler:
        LogActivity(0, "Error creating logon for " & LogonID & ". Error (" & Err.Number & "): " & Err.Description)

    End Function

    ''' <summary>
    ''' Creates a local group through the ADSI WinNT provider on this machine, falling back to
    ''' GetNodeName when Environment.MachineName is empty. Any exception from CommitChanges is
    ''' swallowed, so the caller cannot tell whether the group was saved; binding or Create failures
    ''' still propagate.
    ''' </summary>
    Public Sub CreateWindowsGroup(ByVal GroupName As String)
        Dim oChild As DirectoryEntry
        Dim oServer As DirectoryEntry
        Dim ex As Exception

        Dim sServer As String = Environment.MachineName
        If sServer = "" Then
            sServer = GetNodeName()
        End If

        oServer = New DirectoryEntry("WinNT://" + sServer)
        oChild = oServer.Invoke("Create", New Object() {"group", GroupName})

        Try
            oChild.CommitChanges()
        Catch ex
        End Try

    End Sub


    ''' <summary>
    ''' Turns the Boolean from modIISLibrary.AddUserToGroup into 1 or 0.
    ''' </summary>
    Public Function AddLogonToGroup_Ex(ByRef LogonID As String, ByRef Group As String) As Integer

        Return IIf(modIISLibrary.AddUserToGroup(LogonID, Group), 1, 0)

    End Function

    ''' <summary>
    ''' Logs the request, then starts NET LOCALGROUP with /ADD when NET.EXE is in the Windows system
    ''' directory, and otherwise falls back to AddLogonToGroup_Ex. Success comes back as -1 from the
    ''' Shell route (process started) but as 1 from the fallback, so callers should test for
    ''' nonzero. Errors are logged and give 0.
    ''' </summary>
    Public Function AddLogonToGroup(ByRef LogonID As String, ByRef Group As String) As Integer
        On Error GoTo ErrorHandler
        Dim lngReturnCode As Integer

        LogActivity(0, "Adding " & LogonID & " to group " & Group)


        If FileExists(GetWindowsSystemDirectory() & "\NET.EXE") Then
            AddLogonToGroup = Shell("NET LOCALGROUP " & QuoteArgument(Group) & " /ADD " & QuoteArgument(LogonID), AppWinStyle.MinimizedFocus) <> 0
            Exit Function
        End If

        AddLogonToGroup = AddLogonToGroup_Ex(LogonID, Group)
        Exit Function
ErrorHandler:
        On Error Resume Next
        LogActivity(0, "Error adding " & LogonID & " to group " & Group & " using NET.EXE. Error (" & Err.Number & "): " & Err.Description)

    End Function

    ''' <summary>
    ''' Creates a local account with NetUserAdd at level 1. Name, password and comment are encoded
    ''' as null-terminated UTF-16 and copied into NetApi-allocated buffers whose addresses go into a
    ''' TUser1. The buffers are freed after the call whatever its result. Returns the NetApi status:
    ''' 0 and NERR_UserExists (2224) pass silently, and any other status is logged.
    ''' </summary>
    Public Function AddUserAccount(ByVal sSName As String, ByVal sUName As String, ByVal sPWD As String, ByVal sHomeDir As String, ByVal sComment As String) As Integer
        Dim bServer() As Byte
        Dim bUser() As Byte
        Dim bPwd() As Byte
        Dim bHome() As Byte
        Dim bComment() As Byte

        Dim lReturn As Integer
        Dim lParmError As Integer
        Dim lHomePtr As Integer
        Dim lCommentPtr As Integer
        Dim lScriptPtr As Integer
        Dim lNamePtr As Integer
        Dim lPwdPtr As Integer

        Dim lRetval As Integer

        ' The server name must carry the \\ prefix: HOST becomes \\HOST, while \\HOST is kept as
        ' is.
        If Left$(sSName, 2) <> "\\" Then
            bServer = System.Text.Encoding.Unicode.GetBytes("\\" + sSName + Chr(0))
        Else
            bServer = System.Text.Encoding.Unicode.GetBytes(sSName + Chr(0))
        End If
        bUser = System.Text.Encoding.Unicode.GetBytes(sUName + Chr(0))
        bPwd = System.Text.Encoding.Unicode.GetBytes(sPWD + Chr(0))
        bComment = System.Text.Encoding.Unicode.GetBytes(sComment + Chr(0))
        ' Convert all the string bytes into
        ' Addressable memory
        ' But the API expects DWORDs instead of strings so fake it
        lReturn = NetAPIBufferAllocate(UBound(bUser) + 1, lNamePtr)
        ' Buffer sizes are byte counts: a 4-character password plus its null is 10 bytes, UBound 9
        ' + 1.
        lReturn = NetAPIBufferAllocate(UBound(bPwd) + 1, lPwdPtr)
        lReturn = NetAPIBufferAllocate(UBound(bComment) + 1, lCommentPtr)
        ' lstrcpyW copies each string, including its null terminator, into the matching allocated
        ' buffer.
        lReturn = StrToPtr(lNamePtr, bUser(0))
        lReturn = StrToPtr(lPwdPtr, bPwd(0))
        lReturn = StrToPtr(lCommentPtr, bComment(0))
        ' set up user structure
        Dim U1 As TUser1
        U1.ptrName = lNamePtr
        U1.ptrPassword = lPwdPtr
        U1.dwPasswordAge = 3
        U1.dwPriv = USER_PRIV_USER
        U1.ptrHomeDir = 0
        U1.ptrComment = lCommentPtr
        U1.dwFlags = UF_NORMAL_ACCOUNT + UF_SCRIPT + UF_DONT_EXPIRE_PASSWD
        U1.ptrScriptHomeDir = 0

        ' Level 1 matches the TUser1 layout passed as the buffer.
        lReturn = NetUserAdd1(bServer(0), 1, U1, lRetval)

        AddUserAccount = lReturn
        Select Case lReturn
            Case 0
            Case NERR_UserExists
            Case Else
                LogActivity(0, "Could not add " & sUName & " account for CylaTia. Error:" & lReturn)
        End Select


        ' Finally free up the allocated buffers
        lReturn = NetAPIBufferFree(lNamePtr)
        lReturn = NetAPIBufferFree(lPwdPtr)
        lReturn = NetAPIBufferFree(lCommentPtr)
    End Function

    ''' <summary>
    ''' Resolves an account name with LookupAccountName in two calls: the first, with zero sizes,
    ''' reports the SID and domain buffer sizes, and the second fills them. The resolved domain is
    ''' returned through the ByRef sDomainName. Returns True only when the final call succeeds; if
    ''' the first call reports no SID size, the result is False.
    ''' </summary>
    Public Function ValidateUser(ByRef sAccountName As String, Optional ByRef sDomainName As String = "", Optional ByVal sSystemName As String = "") As Boolean

        Dim InfoArray() As Byte
        Dim RetVal As Integer
        Dim RSize As Integer
        Dim DomainSize As Integer = 0
        Dim UseType As Integer


        ' An empty system name becomes Nothing, which LookupAccountName takes as the local
        ' computer.
        If Len(sSystemName) = 0 Then
            sSystemName = Nothing
        End If

        sDomainName = Nothing

        RetVal = LookupAccountName(sSystemName, sAccountName, _
                                   CByte(0), RSize, sDomainName, _
                                   DomainSize, UseType)

        ' The sizing call is expected to fail with the sizes filled in, so a failure with a
        ' positive SID size is the cue to allocate and call again.
        If RetVal = 0 And RSize > 0 Then
            sDomainName = Space$(DomainSize)
            ReDim InfoArray(RSize - 1)

            RetVal = LookupAccountName(sSystemName, sAccountName, _
                                       InfoArray(0), RSize, sDomainName, _
                                       DomainSize, UseType)

            ' After a successful call DomainSize holds the domain name length, which trims the
            ' space-filled tail of the buffer.
            If RetVal > 0 AndAlso DomainSize > 0 Then
                sDomainName = Left$(sDomainName, DomainSize)
            End If
        End If

        ValidateUser = CBool(RetVal)
    End Function

End Module
