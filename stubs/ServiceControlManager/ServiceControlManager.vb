' Stand-in for the Windows service control manager (advapi32's OpenSCManager, OpenService,
' ChangeServiceConfig, CloseServiceHandle), which Linux does not have: same names and arguments, over
' one tab-delimited file, one service a line: name<TAB>display name<TAB>logon account<TAB>SHA-256 of
' its password. The environment variable SCM_SERVICES_FILE names it (default:
' WindowsServices/services.tab under the local application data folder). Only the logon account,
' password and display name can be changed. Compiled into 001_CylaTiaInstallation.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Module ServiceControlManager

    ' Open handles: the manager's handle stands for "", a service's for its name.
    Private ReadOnly OpenHandles As New Dictionary(Of Integer, String)
    Private NextHandle As Integer = 1

    Private ReadOnly Property StorePath As String
        Get
            Dim p As String = Environment.GetEnvironmentVariable("SCM_SERVICES_FILE")
            If String.IsNullOrEmpty(p) Then p = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "WindowsServices", "services.tab")
            Return p
        End Get
    End Property

    Private Function Load() As List(Of String())
        If Not File.Exists(StorePath) Then Return New List(Of String())
        Return File.ReadAllLines(StorePath).Where(Function(l) l <> "").Select(Function(l) l.Split(ControlChars.Tab)).ToList()
    End Function

    Private Function NewHandle(ByVal Name As String) As Integer
        NextHandle += 1
        OpenHandles(NextHandle) = Name
        Return NextHandle
    End Function

    ' Strings reach advapi32 as C strings: the text ends at the first NUL.
    Private Function Text(ByVal s As String) As String
        Return If(s Is Nothing, Nothing, s.Split(vbNullChar)(0))
    End Function

    Public Function OpenSCManager(ByVal lpMachineName As String, ByVal lpDatabaseName As String, ByVal dwDesiredAccess As Integer) As Integer
        Return NewHandle("")
    End Function

    ''' <summary>A handle on an installed service (names are not case-sensitive); 0 for another name.</summary>
    Public Function OpenService(ByVal hSCManager As Integer, ByVal lpServiceName As String, ByVal dwDesiredAccess As Integer) As Integer
        Dim Service As String() = Load().FirstOrDefault(Function(s) String.Compare(s(0), Text(lpServiceName), True) = 0)
        If Not OpenHandles.ContainsKey(hSCManager) OrElse Service Is Nothing Then Return 0
        Return NewHandle(Service(0))
    End Function

    ''' <summary>Sets the service's logon account, password and display name where they are given; 0 when the handle is no service's.</summary>
    Public Function ChangeServiceConfig(ByVal hService As Integer, ByVal dwServiceType As Integer, ByVal dwStartType As Integer, ByVal dwErrorControl As Integer, ByVal EXEPath As String, ByVal LoadOrderGroup As String, ByVal TagID As Integer, ByVal Dependencies As String, ByVal ServiceStartName As String, ByVal Password As String, ByVal DisplayName As String) As Integer
        Dim Services As List(Of String()) = Load()
        Dim Service As String() = Services.FirstOrDefault(Function(s) OpenHandles.ContainsKey(hService) AndAlso s(0) = OpenHandles(hService))
        If Service Is Nothing Then Return 0
        ReDim Preserve Service(3)
        If DisplayName IsNot Nothing Then Service(1) = Text(DisplayName)
        If ServiceStartName IsNot Nothing Then Service(2) = Text(ServiceStartName)
        If Password IsNot Nothing Then
            Using Sha As SHA256 = SHA256.Create()
                Service(3) = BitConverter.ToString(Sha.ComputeHash(Encoding.UTF8.GetBytes(Text(Password)))).Replace("-", "")
            End Using
        End If
        Services(Services.FindIndex(Function(s) s(0) = Service(0))) = Service
        File.WriteAllLines(StorePath, Services.Select(Function(s) String.Join(vbTab, s)))
        Return 1
    End Function

    Public Function CloseServiceHandle(ByVal hSCObject As Integer) As Integer
        Return If(OpenHandles.Remove(hSCObject), 1, 0)
    End Function

End Module
