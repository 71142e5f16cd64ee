' Stand-in for the Windows access control lists of files, folders and registry keys (GetAccessControl
' and SetAccessControl of DirectoryInfo, FileInfo and RegistryKey), which Mono does not implement on
' Unix. The explicit Allow/Deny rules of every object are kept in one tab-delimited file, one rule a
' line: object<TAB>account<TAB>rights<TAB>inheritance flags<TAB>propagation flags<TAB>allow (0) or
' deny (1); the object is a full path or a registry key's full name (HKEY_LOCAL_MACHINE\...). The
' environment variable ACCESS_LISTS_FILE names it (default: WindowsAccessLists/acl.tab under the
' local application data folder). Rules are not inherited from parent objects. Compiled into
' 001_CylaTiaInstallation.
Imports System.IO
Imports System.Security.AccessControl

Public Class AccessControlList

    Private ReadOnly ObjectName As String
    Private ReadOnly Rules As New List(Of AccessRule)

    Private Shared ReadOnly Property StorePath As String
        Get
            Dim p As String = Environment.GetEnvironmentVariable("ACCESS_LISTS_FILE")
            If String.IsNullOrEmpty(p) Then p = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "WindowsAccessLists", "acl.tab")
            Return p
        End Get
    End Property

    Private Shared Function Lines() As List(Of String())
        If Not File.Exists(StorePath) Then Return New List(Of String())
        Return File.ReadAllLines(StorePath).Where(Function(l) l <> "").Select(Function(l) l.Split(ControlChars.Tab)).ToList()
    End Function

    Private Sub New(ByVal Name As String)
        ObjectName = If(Name.StartsWith("HKEY_"), Name, Path.GetFullPath(Name))
    End Sub

    ''' <summary>The access list of a file or folder (its path) or of a registry key (its full name).</summary>
    Public Shared Function GetAccessControl(ByVal ObjectName As String) As AccessControlList
        Dim Acl As New AccessControlList(ObjectName)
        For Each l As String() In Lines().Where(Function(e) e(0) = Acl.ObjectName)
            Acl.Rules.Add(Acl.NewRule(l(1), CInt(l(2)), CType(CInt(l(3)), InheritanceFlags), CType(CInt(l(4)), PropagationFlags), CType(CInt(l(5)), AccessControlType)))
        Next
        Return Acl
    End Function

    Private Function NewRule(ByVal Account As String, ByVal Rights As Integer, ByVal Inheritance As InheritanceFlags, ByVal Propagation As PropagationFlags, ByVal Type As AccessControlType) As AccessRule
        If ObjectName.StartsWith("HKEY_") Then Return New RegistryAccessRule(Account, CType(Rights, RegistryRights), Inheritance, Propagation, Type)
        Return New FileSystemAccessRule(Account, CType(Rights, FileSystemRights), Inheritance, Propagation, Type)
    End Function

    Private Shared Function RightsOf(ByVal Rule As AccessRule) As Integer
        If TypeOf Rule Is RegistryAccessRule Then Return DirectCast(Rule, RegistryAccessRule).RegistryRights
        Return DirectCast(Rule, FileSystemAccessRule).FileSystemRights
    End Function

    ''' <summary>
    ''' As Windows does, a rule for an account that already has one of the same type, inheritance and
    ''' propagation widens that rule's rights; otherwise it is added.
    ''' </summary>
    Public Sub AddAccessRule(ByVal Rule As AccessRule)
        Dim i As Integer = Rules.FindIndex(Function(r) String.Compare(r.IdentityReference.Value, Rule.IdentityReference.Value, True) = 0 AndAlso r.AccessControlType = Rule.AccessControlType AndAlso r.InheritanceFlags = Rule.InheritanceFlags AndAlso r.PropagationFlags = Rule.PropagationFlags)
        If i < 0 Then
            Rules.Add(Rule)
        Else
            Rules(i) = NewRule(Rule.IdentityReference.Value, RightsOf(Rules(i)) Or RightsOf(Rule), Rule.InheritanceFlags, Rule.PropagationFlags, Rule.AccessControlType)
        End If
    End Sub

    ''' <summary>The object's rules (all explicit: none are inherited here), accounts by name.</summary>
    Public Function GetAccessRules(ByVal includeExplicit As Boolean, ByVal includeInherited As Boolean, ByVal targetType As Type) As List(Of AccessRule)
        Return If(includeExplicit, New List(Of AccessRule)(Rules), New List(Of AccessRule))
    End Function

    ''' <summary>Writes the object's rules back, in place of those it had.</summary>
    Public Sub SetAccessControl()
        Dim Others As List(Of String()) = Lines().Where(Function(e) e(0) <> ObjectName).ToList()
        Others.AddRange(Rules.Select(Function(r) New String() {ObjectName, r.IdentityReference.Value, CStr(RightsOf(r)), CStr(CInt(r.InheritanceFlags)), CStr(CInt(r.PropagationFlags)), CStr(CInt(r.AccessControlType))}))
        IO.Directory.CreateDirectory(Path.GetDirectoryName(StorePath))
        File.WriteAllLines(StorePath, Others.Select(Function(e) String.Join(vbTab, e)))
    End Sub

End Class
