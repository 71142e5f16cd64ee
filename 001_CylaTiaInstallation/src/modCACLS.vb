' Adds or removes an allow or deny access rule for one account on a file or directory path.
' AddDirectorySecurity and AddFileSecurity each check whether the path is really of the other kind
' and hand it over, so either can be called for any existing path. A path that exists as neither
' is handled as the kind the called method expects. Rules are added to an ACL object read from the
' path and take effect only when it is written back at the end.
Imports System
Imports System.Security.AccessControl
Imports System.IO

Module modCACLS
	
	Public Sub AddDirectorySecurity(ByVal FileName As String, ByVal Account As String, ByVal Rights As FileSystemRights, ByVal ControlType As AccessControlType, Optional ByVal Recursive As Boolean = False)
		
           ' A file path goes to AddFileSecurity without Recursive, so grants on files made
           ' through this method never carry inheritance flags.
           If System.IO.File.Exists(FileName) Then
               AddFileSecurity(FileName, Account, Rights, ControlType)
           Else
               Dim dInfo As New DirectoryInfo(FileName)
               Dim dSecurity As AccessControlList = AccessControlList.GetAccessControl(dInfo.FullName)
        Dim inheritFlags As InheritanceFlags
        Dim propagationFlags As PropagationFlags

            inheritFlags = InheritanceFlags.None
               propagationFlags = PropagationFlags.None
               ' This first rule has no inheritance, so it covers the directory itself only.
               dSecurity.AddAccessRule(New FileSystemAccessRule(Account, Rights, inheritFlags, propagationFlags, ControlType))

               If Recursive Then

                   inheritFlags = InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit
                   ' InheritOnly with container and object inheritance makes the second rule apply
                   ' to subfolders and files but not to the directory, complementing the first
                   ' rule.
                   propagationFlags = PropagationFlags.InheritOnly

                   dSecurity.AddAccessRule(New FileSystemAccessRule(Account, Rights, inheritFlags, propagationFlags, ControlType))
               End If

               dSecurity.SetAccessControl()
           End If
	End Sub
	
	Public Sub AddFileSecurity(ByVal FileName As String, ByVal Account As String, ByVal Rights As FileSystemRights, ByVal ControlType As AccessControlType, Optional ByVal Recursive As Boolean = False)

           ' A directory path is forwarded with Recursive, so a recursive request made through
           ' this method still gets the two-rule directory handling.
           If System.IO.Directory.Exists(FileName) Then
               AddDirectorySecurity(FileName, Account, Rights, ControlType, Recursive)
           Else
               Dim Info As New FileInfo(FileName)
               Dim security As AccessControlList = AccessControlList.GetAccessControl(info.FullName)
               Dim inheritFlags As InheritanceFlags
               Dim propagationFlags As PropagationFlags

               inheritFlags = InheritanceFlags.None
               propagationFlags = PropagationFlags.None

               If Recursive Then

                   inheritFlags = InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit
                   propagationFlags = PropagationFlags.InheritOnly
               End If

               security.AddAccessRule(New FileSystemAccessRule(Account, Rights, inheritFlags, propagationFlags, ControlType))
               security.SetAccessControl()
           End If
	End Sub
	
	Public Sub RemoveDirectorySecurity(ByVal FileName As String, ByVal Account As String, ByVal Rights As FileSystemRights, ByVal ControlType As AccessControlType)
		
		Dim dInfo As New DirectoryInfo(FileName)
		Dim dSecurity As DirectorySecurity = dInfo.GetAccessControl()
		
		' The rule is built without inheritance flags, and the result of RemoveAccessRule is not
		' checked, so a rule that matches nothing leaves the ACL unchanged without an error.
		dSecurity.RemoveAccessRule(New FileSystemAccessRule(Account, Rights, ControlType))
		dInfo.SetAccessControl(dSecurity)
		
	End Sub
	
End Module
