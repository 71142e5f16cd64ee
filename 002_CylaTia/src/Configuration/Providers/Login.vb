Namespace Configuration.Providers
    ''' <summary>
    ''' Provider for the Auth table: one row per login with its password, account and rights.
    ''' </summary>
    Public Class Login
        Inherits ProviderBase

        ''' <summary>
        ''' The Auth table's columns under the names the administration wrapper uses.
        ''' </summary>
        Public Enum LoginColumns
            LoginName = Schemas.AuthColumns.UserName
            Status = Schemas.AuthColumns.Status
            LoginPassword = Schemas.AuthColumns.Password
            Account = Schemas.AuthColumns.Account
            AccessRights = Schemas.AuthColumns.Rights
            Description = Schemas.AuthColumns.Description
        End Enum

        Public Sub New(ByVal Scope As AdapterBase.ColumnMatchingRules, Optional ByVal sHost As String = Nothing)
            MyBase.New(Schemas.Tables.Auth, Scope, AdapterBase.AdapterAccess.ReadWrite, sHost)
        End Sub

        ''' <summary>
        ''' Logins are stored as "mailbox@postoffice". A name without "@" takes the default
        ''' postoffice when one is enabled; the domain part is converted to its IDN form.
        ''' </summary>
        Public Shared Function GetQualifiedUserName(ByVal sUserName As String) As String
            If Not String.IsNullOrEmpty(sUserName) AndAlso Not sUserName.Contains("@") Then
                Dim sPostoffice As String = Administration.Postoffice.GetDefaultPostoffice()
                If Not String.IsNullOrEmpty(sPostoffice) Then sUserName = sUserName & "@" & sPostoffice
            End If

            Return Administration.Login.ConvertUserNameToIDN(sUserName)
        End Function

        ''' <summary>
        ''' Sets the key the logins are encrypted with (Providers\Authentication "Encryption Key").
        ''' </summary>
        Public Function SetCypher(ByVal sKey As String) As Boolean
            Return Administration.Login.SetEncryptionKey(sKey)
        End Function

        Public Overloads Function Add(ByVal sUserName As String, ByVal sPassword As String, ByVal sAccount As String, ByVal sRights As String, ByVal lStatus As Long) As Boolean
            Dim Values As New AdapterBase.ColumnValues

            Values.AddValue(LoginColumns.LoginName, GetQualifiedUserName(sUserName), False, True)
            Values.AddValue(LoginColumns.LoginPassword, sPassword, False, True)
            Values.AddValue(LoginColumns.Account, sAccount, False, True)
            Values.AddValue(LoginColumns.AccessRights, sRights, False, True)
            Values.AddValue(LoginColumns.Status, lStatus, False, True)

            Return MyBase.Add(Values, True)
        End Function

        ''' <summary>
        ''' The postoffice (Account) and mailbox an e-mail address is delivered to.
        ''' </summary>
        Public Class UserDetails
            Public UserName As String = ""
            Public Account As String = ""
            Public Mailbox As String = ""

            ''' <summary>
            ''' Looks the address ("user@domain" or "[SMTP:user@domain]") up in the address map and
            ''' reads the postoffice and mailbox from its "[SF:postoffice/mailbox]" destination.
            ''' </summary>
            Public Function ResolveUserFromAddress(ByVal sAddress As String, Optional ByVal sHost As String = Nothing) As Boolean
                If String.IsNullOrEmpty(sAddress) Then Return False
                If Not sAddress.StartsWith("[") Then sAddress = "[SMTP:" & sAddress & "]"

                Dim Rules As New AdapterBase.ColumnMatchingRules
                Rules.AddRule(Schemas.AddressMapColumns.SourceAddress, sAddress, False, True, False)

                Using oAddressMap As New AddressMap(Rules, sHost)
                    If oAddressMap.GetFirst(Rules) Then
                        Dim sDestination As String = oAddressMap.GetPropertyAsString(Schemas.AddressMapColumns.DestinationAddress, "").TrimEnd("]"c)
                        Dim iColon As Integer = sDestination.IndexOf(":"c)
                        Dim iSlash As Integer = sDestination.IndexOf("/"c)

                        If iColon >= 0 AndAlso iSlash > iColon Then
                            Account = sDestination.Substring(iColon + 1, iSlash - iColon - 1)
                            Mailbox = sDestination.Substring(iSlash + 1)
                            UserName = Mailbox & "@" & Account
                            Return True
                        End If
                    End If
                End Using

                Return False
            End Function
        End Class
    End Class
End Namespace
