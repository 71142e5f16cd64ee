Imports CylaTia.Platform

''' <summary>
''' The installer's start: the first argument names the installer job, the following arguments are
''' its parameters. Progress goes to MEInstall.log beside the program (modLogging).
''' </summary>
Public Module modStart

    Private Const Usage As String = "Commands:" & vbCrLf &
        "  provider <name> [user] [password] [database] [host] [driver]" & vbCrLf &
        "  patches" & vbCrLf &
        "  greylist" & vbCrLf &
        "  account <logon> <password> [group]" & vbCrLf &
        "  privileges <account> admin|service|user" & vbCrLf &
        "  service-accounts <user> <password>" & vbCrLf &
        "  file-permissions <path> <account>" & vbCrLf &
        "  registry-permissions <proxy account>" & vbCrLf &
        "  mmc" & vbCrLf &
        "  complus <package>" & vbCrLf &
        "  iis-site <alias> <password>" & vbCrLf &
        "  autodiscover <domain> <ssl host> [dns server]" & vbCrLf &
        "  remove"

    Public Function Main(ByVal CmdArgs() As String) As Integer
        ' Arguments holding spaces are quoted again, so GetArguments gives them back whole.
        GetArguments(String.Join(" ", CmdArgs.Select(Function(a) If(a.Contains(" "), """" & a & """", a))))
        Dim P As New List(Of String)
        Dim i As Integer = 0
        Do While i < NumArguments
            P.Add(GetThisArg(i))
            i += 1
        Loop
        Do While P.Count < 7
            P.Add("")
        Loop

        Select Case LCase(P(0))
            Case "provider"
                gUID = P(2) : gPWD = P(3) : gDatabase = P(4) : gServer = P(5) : gDriver = P(6)
                SetProvider(P(1))
                SetProviderCredentials(P(1))
            Case "patches"
                ApplyPatches()
                FixAVKeys()
                FixAntiSpamKeys()
                ClearBlockFiles()
            Case "greylist"
                CreateGreyListExclusions()
            Case "account"
                ForceCreateLogon(P(1), P(2))
                If P(3) <> "" Then AddLogonToGroup(P(1), P(3))
            Case "privileges"
                Select Case LCase(P(2))
                    Case "admin" : SetAdminPrivileges(P(1))
                    Case "service" : SetServicePrivileges(P(1))
                    Case Else : SetUserPrivileges(P(1))
                End Select
            Case "service-accounts"
                ChangeUsernameofServices(P(1), P(2))
            Case "file-permissions"
                Return If(GrantOwnerAccess(P(1), P(2), False), 0, 1)
            Case "registry-permissions"
                FailSafeRegistryPerms(P(1))
            Case "mmc"
                MMCClean()
            Case "complus"
                ShowDLLsInPackage(P(1))
            Case "iis-site"
                EnsureWebSiteExists(P(1), P(2), True)
            Case "autodiscover"
                Dim DNSManager As New DNSManagement
                DNSManager.Connect(P(3))
                Dim Message As String = ""
                Dim iResult As Integer = ConfigureAutodiscoveryForDomain(GetWebServerManagerFactory(), P(1), DNSManager, P(2), Message)
                If Message <> "" Then Console.WriteLine(Message)
                Return If(iResult = 1, 0, 1)
            Case "remove"
                RemoveCylaTia()
            Case Else
                Console.WriteLine(Usage)
                Return 1
        End Select
        Return 0
    End Function

End Module
