' Stand-in for the Windows NET command (NET.EXE), which manages the local Windows accounts that Linux
' does not have. Only the USER forms the installer runs:
'   NET USER name password /ADD [/EXPIRES:NEVER]   creates an account
'   NET USER name password                         sets its password
'   NET USER name /DELETE                          deletes it
' Accounts are kept in one tab-delimited file, one account a line: name<TAB>SHA-256 of its password.
' The environment variable NET_ACCOUNTS_FILE names it (default: WindowsAccounts/accounts.tab under
' the local application data folder). As NET does, it answers 0 on success and 2 with a message on
' failure.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Module Program

    Function Main(ByVal args() As String) As Integer
        Dim Switches As List(Of String) = args.Where(Function(a) a.StartsWith("/")).Select(Function(a) a.ToUpperInvariant()).ToList()
        Dim Words As List(Of String) = args.Where(Function(a) Not a.StartsWith("/")).ToList()
        If Words.Count < 2 OrElse Words(0).ToUpperInvariant() <> "USER" Then Return Fail("The syntax of this command is: NET USER name [password] [/ADD | /DELETE]")

        Dim StorePath As String = Environment.GetEnvironmentVariable("NET_ACCOUNTS_FILE")
        If String.IsNullOrEmpty(StorePath) Then StorePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "WindowsAccounts", "accounts.tab")
        Dim Accounts As New List(Of String())
        If File.Exists(StorePath) Then Accounts.AddRange(File.ReadAllLines(StorePath).Where(Function(l) l <> "").Select(Function(l) l.Split(ControlChars.Tab)))

        ' Windows account names are not case-sensitive.
        Dim Account As String() = Accounts.FirstOrDefault(Function(a) String.Compare(a(0), Words(1), StringComparison.OrdinalIgnoreCase) = 0)
        If Switches.Contains("/ADD") Then
            If Account IsNot Nothing Then Return Fail("The account already exists.")
            Accounts.Add({Words(1), Hash(If(Words.Count > 2, Words(2), ""))})
        ElseIf Account Is Nothing Then
            Return Fail("The user name could not be found.")
        ElseIf Switches.Contains("/DELETE") Then
            Accounts.Remove(Account)
        ElseIf Words.Count > 2 Then
            Account(1) = Hash(Words(2))
        End If

        Directory.CreateDirectory(Path.GetDirectoryName(StorePath))
        File.WriteAllLines(StorePath, Accounts.Select(Function(a) String.Join(vbTab, a)))
        Console.WriteLine("The command completed successfully.")
        Return 0
    End Function

    Private Function Hash(ByVal Password As String) As String
        Using Sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(Sha.ComputeHash(Encoding.UTF8.GetBytes(Password))).Replace("-", "")
        End Using
    End Function

    Private Function Fail(ByVal Message As String) As Integer
        Console.Error.WriteLine(Message)
        Return 2
    End Function

End Module
