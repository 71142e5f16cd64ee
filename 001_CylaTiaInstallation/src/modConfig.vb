' Holds installer constants (registry access values, error codes, data file names) and getters for
' installation paths and settings stored in the registry. Most getters read one value through
' modRegistry under SOFTWARE\CylaTia\CylaTia, built from GetAppCompanyName and
' GetClientLibraryName. On error they jump to a NoValue label and return a fallback that differs
' per setting. GetMailRootDirectory falls back to GetDataDirectory, so both share one default.
' GetNumCPUs calls the Windows GetSystemInfo API directly, and the two Set functions write
' processing-order strings into agent and connector keys, ignoring any error.
Option Strict Off
Option Explicit On
Public Module modConfig
	
	Public Const gInDebugMode As Boolean = False
	Private Const KEY_READ As Integer = 131097
	Public Const KEY_ALL_ACCESS As Integer = 63
	Private Const S_OK As Short = 0
	Private Const REG_DWORD As Short = 4
	Public Const REG_EXPAND_SZ As Short = 2
	Private Const REG_OPTION_NON_VOLATILE As Short = 0
	Private Const READ_CONTROL As Integer = &H20000
	Private Const KEY_QUERY_VALUE As Integer = &H1
	Private Const KEY_SET_VALUE As Integer = &H2
	Private Const KEY_CREATE_SUB_KEY As Integer = &H4
	Private Const KEY_ENUMERATE_SUB_KEYS As Integer = &H8
	Private Const KEY_NOTIFY As Integer = &H10
	Private Const KEY_CREATE_LINK As Integer = &H20
	Private Const KEY_WRITE As Single = 131078
	Private Const KEY_EXECUTE As Integer = 131097
	Private Const HKEY_CLASSES_ROOT As Integer = &H80000000
	Private Const HKEY_CURRENT_USER As Integer = &H80000001
	Private Const HKEY_USERS As Integer = &H80000003
	Private Const HKEY_PERFORMANCE_DATA As Integer = &H80000004
	Public Const BUFFER_SIZE As Integer = 255
	Private Const ERROR_NONE As Short = 0
	Public Const ERROR_BADDB As Short = 1
	Public Const ERROR_BADKEY As Short = 2
	Public Const ERROR_CANTOPEN As Short = 3
	Public Const ERROR_CANTREAD As Short = 4
	Public Const ERROR_CANTWRITE As Short = 5
	Public Const ERROR_OUTOFMEMORY As Short = 6
	Public Const ERROR_ARENA_TRASHED As Short = 7
	Public Const ERROR_ACCESS_DENIED As Short = 8
	Public Const ERROR_INVALID_PARAMETERS As Short = 87
	Public Const ERROR_NO_MORE_ITEMS As Short = 259
	''' <summary>
	''' File names only, with no directory part.
	''' </summary>
	Public Const gMailBoxRedirFileName As String = "MAILBOX-REDIR.TAB"
	Public Const gAddressMapFileName As String = "ALIASES.TAB"
	Public Const gSMTPDomainsFileName As String = "SMTPDOMAINS.TAB"
	Public Const gSMTPAccessFileName As String = "SMTPACCESS.TAB"
	Public Const gPOPAccountsFileName As String = "POPAccounts.TAB"
	Public Const gSMTPBlockSenderFileName As String = "SMTP-BLOCK.TAB"
	Public Const gDomainRedirFileName As String = "DOMAIN-REDIR.TAB"
	Public Const gSendNewMessagesImmediately As Boolean = True
	
	''' <summary>
	''' Fills SYSTEM_INFO in place, so the structure below must keep the native field layout.
	''' </summary>
	Private Declare Sub GetSystemInfo Lib "kernel32" Alias "GetSystemInfo" (ByRef lpSystemInfo As SYSTEM_INFO)
    Public Declare Function OpenProcess Lib "kernel32.dll" (ByVal dwAccess As Integer, ByVal fInherit As Short, ByVal hObject As Integer) As Integer
	Private Structure SECURITY_ATTRIBUTES
		Dim nLength As Integer
		Dim lpSecurityDescriptor As Integer
		Dim bInheritHandle As Boolean
	End Structure
	''' <summary>
	''' Fields mirror the native record GetSystemInfo writes; dwNumberOrfProcessors is the sixth
	''' field, and adding or removing a field before it would change the count GetNumCPUs reads.
	''' </summary>
	Private Structure SYSTEM_INFO
		Dim dwOemID As Integer
		Dim dwPageSize As Integer
		Dim lpMinimumApplicationAddress As Integer
		Dim lpMaximumApplicationAddress As Integer
		Dim dwActiveProcessorMask As Integer
		Dim dwNumberOrfProcessors As Integer
		Dim dwProcessorType As Integer
		Dim dwAllocationGranularity As Integer
		Dim dwReserved As Integer
	End Structure
	
	Public Function GetClientLibraryName() As String
		' Together with GetAppCompanyName this forms the key path SOFTWARE\CylaTia\CylaTia used by
		' the getters below.
		GetClientLibraryName = "CylaTia"
	End Function
	
	Public Function GetMailConfigDirectory() As String
		
		On Error GoTo NoValue
		
		GetMailConfigDirectory = modRegistry.GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "Configuration Directory", 0)
		Exit Function
		
NoValue: 
		Err.Clear()
		' The fallback is the literal text "Default Value" rather than a directory.
		GetMailConfigDirectory = "Default Value"
		
	End Function
	
	Public Function GetApplicationDirectory(Optional ByRef sHost As String = "") As String
		
		On Error GoTo NoValue
		
		GetApplicationDirectory = modRegistry.GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "Application Directory", 0)
		Exit Function
		
NoValue: 
		' Unlike the other getters, this one logs the failure through modLogging before returning
		' an empty string.
		modLogging.LogActivity(0, "Error getting application directory: " & Err.Description)
		GetApplicationDirectory = ""
		
	End Function
	
	Public Function GetDataDirectory() As String
		
		On Error GoTo NoValue
		GetDataDirectory = modRegistry.GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "Data Directory", 0)
		Exit Function
		
NoValue: 
		Err.Clear()
		GetDataDirectory = "C:\Program Files\CylaTia"
		
	End Function
	
	Public Function GetWC3LogDirectory() As String
		
		Dim sDir As String
		
		On Error GoTo NoValue
		
		sDir = modRegistry.GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "W3C Logging Directory", 0)
		' An empty value is treated like a missing one: control falls through to NoValue and the
		' result is empty.
		If Len(sDir) > 0 Then
			GetWC3LogDirectory = sDir
			Exit Function
		End If
		
NoValue: 
		Err.Clear()
		
		On Error Resume Next
		
		GetWC3LogDirectory = ""
	End Function
	
	Public Function GetMailRootDirectory() As String
		
		On Error GoTo NoValue
		GetMailRootDirectory = modRegistry.GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "Mail Root", 0)
		Exit Function
		
NoValue: 
		Err.Clear()
		' Falls back to the data directory, which has its own lookup and default; e.g. with
		' neither value set, the mail root becomes C:\Program Files\CylaTia.
		GetMailRootDirectory = GetDataDirectory()
		
	End Function
	
	Public Function GetConnectorRootDirectory() As String
		
		On Error GoTo NoValue
        ' Read from the Connectors subkey, not the main application key.
        GetConnectorRootDirectory = modRegistry.GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName() & "\Connectors", "Connector Root Directory", 0)
		Exit Function
		
NoValue: 
		Err.Clear()
		GetConnectorRootDirectory = ""
		
	End Function
	
	Public Function GetSMTPDomainName() As String
		
		On Error GoTo NoValue
		GetSMTPDomainName = modRegistry.GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "SMTPLocalDomainName", 0)
		Exit Function
		
NoValue: 
		Err.Clear()
		On Error GoTo 0
		GetSMTPDomainName = "Default Value"
		
	End Function
	
	' V3 configuration point:
	Public Function GetBadMailDirectory() As String
		On Error Resume Next
        ' Registry key names are case-insensitive, so this lowercase path is the same
        ' SOFTWARE\CylaTia\CylaTia key; a failed read is skipped by Resume Next and the function
        ' returns Nothing.
        GetBadMailDirectory = modRegistry.GetRegistryString("SOFTWARE\cylatia\cylatia", "Bad Mail Directory", 0)
	End Function
	
	Public Function GetNodeName() As String
		Return System.Environment.MachineName
	End Function
	
	Public Function GetAppCompanyName() As String
		GetAppCompanyName = "CylaTia"
	End Function
	
	Public Function GetLongFilename(ByVal sShortName As String) As String
		
		Dim oFile As System.IO.FileInfo
		
		GetLongFilename = sShortName
		
		Try
			' FullName resolves a relative name against the current directory; path text the
			' constructor rejects makes it throw, and the input is returned unchanged.
			oFile = New System.IO.FileInfo(sShortName)
			GetLongFilename = oFile.FullName
		Catch ex As Exception
			GetLongFilename = sShortName
		End Try
		
	End Function
	
	Public Function GetNumCPUs() As Integer
		
		Dim CpuSystemInfo As SYSTEM_INFO
		
		GetSystemInfo(CpuSystemInfo)
		GetNumCPUs = CpuSystemInfo.dwNumberOrfProcessors
		
	End Function
	
	Public Function SetAVProcessOrder(ByRef sOrder As String)
		
		On Error Resume Next
		
		' Errors are ignored, so a failed write is not reported to the caller.
		modRegistry.SetRegistryString("SOFTWARE\cylatia\cylatia\agents\mta\filters", "Processing Order", sOrder, 1)
		
	End Function
	
	Public Function SetAntiSpamProcessOrder(ByRef sOrder As String)
		
		On Error Resume Next
		
        ' Same pattern as SetAVProcessOrder, against the SMTP reverse DNS blacklist connector key.
        modRegistry.SetRegistryString("SOFTWARE\cylatia\cylatia\Connectors\SMTP\Reverse DNS Blacklist", "Processing Order", sOrder, 1)
		
	End Function
End Module
