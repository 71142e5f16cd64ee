Imports System.Security.AccessControl
Imports System.Security.Principal

Public Module modFSPermissions

    ''' <summary>
    ''' True when an Allow entry of the folder's access list names Owner (with or without a domain
    ''' prefix) and grants Rights. With bCheckMask every bit of Rights must be granted by that
    ''' entry; without it any Allow entry for Owner counts.
    ''' </summary>
    Public Function HasAccessToDirectory(ByVal Owner As String, ByVal Path As String, ByVal Rights As FileSystemRights, ByVal bCheckMask As Boolean) As Boolean
        Return HasAccess(AccessControlList.GetAccessControl(Path), Owner, Rights, bCheckMask)
    End Function

    Public Function HasAccessToFile(ByVal Owner As String, ByVal Path As String, ByVal Rights As FileSystemRights, ByVal bCheckMask As Boolean) As Boolean
        Return HasAccess(AccessControlList.GetAccessControl(Path), Owner, Rights, bCheckMask)
    End Function

    Private Function HasAccess(ByVal Security As AccessControlList, ByVal Owner As String, ByVal Rights As FileSystemRights, ByVal bCheckMask As Boolean) As Boolean
        For Each Rule As FileSystemAccessRule In Security.GetAccessRules(True, True, GetType(NTAccount))
            Dim sName As String = Rule.IdentityReference.Value
            If Rule.AccessControlType = AccessControlType.Allow AndAlso (String.Compare(sName, Owner, True) = 0 OrElse sName.EndsWith("\" & Owner, StringComparison.OrdinalIgnoreCase)) Then
                If Not bCheckMask OrElse (Rule.FileSystemRights And Rights) = Rights Then Return True
            End If
        Next
        Return False
    End Function

End Module
