' Grants a Windows account read or full access to a path through modCACLS and logs each outcome
' through modLogging. GrantSingleDirectoryOwnerReadAccess checks existing access first. It grants
' only when access is missing or a reset is forced, using FailSafeCaclsGrant, which maps a
' one-letter permission code to file-system rights and catches any failure. GetWindowsDir reads
' the Windows directory through the kernel32 API.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.CompilerServices
Imports System
Imports System.Security.AccessControl
Imports System.IO

Module modFilePermissionsLibrary

	Private Const MAX_PATH As Short = 255
	
	Private Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
	
	Private Function FileExists(ByRef sFileName As String) As Boolean
		
		' True for an existing directory or file, so a path of either kind passes.
		Return ((System.IO.Directory.Exists(sFileName)) Or (System.IO.File.Exists(sFileName)))
		
	End Function
	
	Public Function GrantSingleDirectoryOwnerReadAccess(ByRef Path As String, ByRef Owner As String, ByRef bForcePermissionReset As Boolean) As Boolean
		
		' False is returned when the path does not exist or the error handler runs; True only
		' after the grant or the already-has-access branch.
		GrantSingleDirectoryOwnerReadAccess = False
		
        On Error GoTo ErrorHandler
		
		If Not (FileExists(Path)) Then Exit Function
		
		
		modLogging.LogActivity(0, "Grant Single Directory Owner Read Access: Granting " & Owner & " access to " & Path)
		
		' Or does not short-circuit, so the access check runs even when a reset is forced; either
		' condition leads to a read grant.
		If (Not modFSPermissions.HasAccessToDirectory(Owner, Path, FileSystemRights.Read, True) Or bForcePermissionReset) Then
			FailSafeCaclsGrant((Path), (Owner), "R")
		Else
			modLogging.LogActivity(0, "Grant Single Directory Owner Read Access: " & Owner & " already has access to " & Path)
		End If
		
		Return True
		
' Reached only through an error, because the success path returns before this label.
ErrorHandler: 
		modLogging.LogActivity(0, "Error in GrantSingleDirectoryOwnerReadAccess:" & Err.Number & " " & Err.Description)
		Exit Function
		
	End Function
	
	Private Function GetWindowsDir() As String
		
		Dim sWinDir As String
		Dim sHomeDir As String
		Dim lLen As Integer
		
		' The API writes into this NUL-filled buffer and returns the length written, which Left
		' uses to drop the unused tail.
		sWinDir = New String(Chr(0), MAX_PATH)
		lLen = GetWindowsDirectory(sWinDir, MAX_PATH)
		GetWindowsDir = Left(sWinDir, lLen)
		sHomeDir = Environ("HOMEPATH")
		' If the API result contains the user's HOMEPATH, the WinDir environment variable is used
		' instead.
		If InStr(1, GetWindowsDir, sHomeDir, CompareMethod.Binary) Then
			GetWindowsDir = Environ("WinDir")
		End If
	End Function
	
	Public Function FailSafeCaclsGrant(ByVal sPath As String, ByVal sOwner As String, ByVal sPerm As String, Optional ByVal bRecursive As Boolean = False) As Integer
		
        Dim oPermissions As System.Security.AccessControl.FileSystemRights
		Dim bResult As Boolean
		
		' The check is case-insensitive, and any other code means full control.
		If UCase(sPerm) = "R" Then
			oPermissions = FileSystemRights.ReadAndExecute
		Else
			oPermissions = FileSystemRights.FullControl
        End If

        If InStr(1, sPath, "Plesk", CompareMethod.Text) > 0 Then
            bResult = True
        End If

        Try
            ' Exceptions from the ACL update are caught and only logged, so callers are not told
            ' of a failed grant.
            modCACLS.AddDirectorySecurity(sPath, sOwner, oPermissions, AccessControlType.Allow, bRecursive)
            modLogging.LogActivity(0, "Permissions Set: Owner=" & sOwner & "; Path=" & sPath & "; Access=" & sPerm & "; Recursive=" + IIf(bRecursive, "True", "False"))
        Catch ex As Exception
            modLogging.LogActivity(0, "Grant Access Failed: Owner=" & sOwner & "; Path=" & sPath & "; Access=" & sPerm & "; Recursive=" + IIf(bRecursive, "True", "False") & "; Message=" & ex.Message)
        End Try

    End Function

End Module
