' Checks a Windows user name, password and domain by asking the LogonUser API for an interactive
' logon token, then closing the token at once. IsValidWindowsCredentials returns True on success.
' On failure it reports the Win32 error code, which callers can compare with the LoginErrors
' values. LogonType and LogonProvider supply the numeric arguments the API call takes.
Imports System.Runtime.InteropServices

Namespace Configuration
Module WindowsValidation

	''' <summary>
	''' VBByRefStr marshals the strings by reference, and SetLastError lets
	''' Marshal.GetLastWin32Error read the failure code afterwards. A nonzero result means success.
	''' </summary>
	<DllImport("advapi32.dll", SetLastError:=true, CharSet:=CharSet.Auto)> Function LogonUser(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszUsername As  _
	   String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszDomain As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszPassword As String, ByVal dwLogonType As LogonType, ByVal dwLogonProvider As  _
	   LogonProvider, ByRef phToken As IntPtr) As Integer
	End Function
	<DllImport("kernel32.dll", SetLastError:=true, CharSet:=CharSet.Auto)> Function CloseHandle( _
	   ByVal handle As IntPtr) As [Boolean]
	End Function

    ''' <summary>
    ''' Determines whether the incoming string is a valid windows account.
    ''' </summary> 
    Public Function IsValidWindowsCredentials(ByVal Username As String, ByVal Password As String, ByVal Domain As String, ByRef ErrorCode As Integer) As Boolean
        Dim result As Boolean = False
        ErrorCode = 0
        Dim token As New IntPtr
        token = IntPtr.Zero
        ' Any exception, such as the API library failing to load, leaves result False and
        ' ErrorCode 0.
        Try
            ' The arguments follow the API order of user, domain, password, which differs from
            ' this function's parameter order. The Integer result counts as True when it is
            ' nonzero.
            If LogonUser(Username, Domain, Password, LogonType.LOGON32_LOGON_INTERACTIVE, LogonProvider.LOGON32_PROVIDER_DEFAULT, token) Then
                result = True
                ' Only success matters here, so the token is closed at once; otherwise the handle
                ' would stay allocated.
                CloseHandle(token)
            Else
                result = False
                ' Read straight after the failed call, before anything else can change the last
                ' error.
                ErrorCode = Marshal.GetLastWin32Error()
            End If
        Catch
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Named codes that callers can compare against the ErrorCode output.
    ''' </summary>
    Public Enum LoginErrors As Integer
        ERROR_PASSWORD_MUST_CHANGE = 1907
        ERROR_LOGON_FAILURE = 1326
        ERROR_ACCOUNT_RESTRICTION = 1327
        ERROR_ACCOUNT_DISABLED = 1331
        ERROR_INVALID_LOGON_HOURS = 1328
        ERROR_NO_LOGON_SERVERS = 1311
        ERROR_INVALID_WORKSTATION = 1329
        ERROR_ACCOUNT_LOCKED_OUT = 1909
        ERROR_ACCOUNT_EXPIRED = 1793
        ERROR_PASSWORD_EXPIRED = 1330
        ERROR_PRIVILEGE_NOT_HELD = 1314
        ERROR_NO_TRUST_SAM_ACCOUNT = 1787
    End Enum

    ''' <summary>
    ''' Specifies the valid logon types for the LogonUser function.
    ''' </summary>
	Public Enum LogonType As Integer
		''' <summary>
		''' Only the interactive type is used in this module.
		''' </summary>
		LOGON32_LOGON_INTERACTIVE = 2
		LOGON32_LOGON_NETWORK = 3
		LOGON32_LOGON_BATCH = 4
		LOGON32_LOGON_SERVICE = 5
		LOGON32_LOGON_UNLOCK = 7
        LOGON32_LOGON_NETWORK_CLEARTEXT = 8
        LOGON32_LOGON_NEW_CREDENTIALS = 9
	End Enum

    ''' <summary>
    ''' Specifies the valid logon providers for the LogonUser function.
    ''' </summary>
	Public Enum LogonProvider As Integer
		LOGON32_PROVIDER_DEFAULT = 0
		LOGON32_PROVIDER_WINNT35 = 1
		LOGON32_PROVIDER_WINNT40 = 2
		LOGON32_PROVIDER_WINNT50 = 3
	End Enum

End Module
End Namespace
