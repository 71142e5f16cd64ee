' Stand-in for MESetPriv.exe, the product's helper (missing from the repository) that grants a Windows
' account a user right or privilege of the local security policy, which Linux does not have.
' Usage: MESetPriv <account> <right>   (for example: MESetPriv IME_ADMIN SeServiceLogonRight)
' Grants are kept in one tab-delimited file, one grant a line: account<TAB>right. The environment
' variable MESETPRIV_RIGHTS_FILE names it (default: WindowsAccounts/rights.tab under the local
' application data folder). It answers 0 when the account holds the right; 2 on wrong usage.
Imports System.IO

Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine("usage: MESetPriv <account> <right>")
            Return 2
        End If

        Dim StorePath As String = Environment.GetEnvironmentVariable("MESETPRIV_RIGHTS_FILE")
        If String.IsNullOrEmpty(StorePath) Then StorePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "WindowsAccounts", "rights.tab")
        Dim Grants As New List(Of String)
        If File.Exists(StorePath) Then Grants.AddRange(File.ReadAllLines(StorePath))

        ' Account names are not case-sensitive on Windows; a right already held is granted once.
        Dim Grant As String = args(0) & vbTab & args(1)
        If Not Grants.Contains(Grant, StringComparer.OrdinalIgnoreCase) Then
            Grants.Add(Grant)
            Directory.CreateDirectory(Path.GetDirectoryName(StorePath))
            File.WriteAllLines(StorePath, Grants)
        End If
        Return 0
    End Function

End Module
