' Keeps rows of the address map table and, when directory provisioning is switched on for the
' host, mirrors each added or deleted row into the owning user's directory. Add and Delete first
' run the base table operation. Only if it succeeds do they look up the adapter's host and read
' the provisioning setting there. They then call AddToDirectory or RemoveFromDirectory, which
' resolve the user from the row's source address. Both build the same bracketed mailbox locator,
' so an entry added by one can be found and removed by the other.
Namespace Configuration.Providers

    Public Class AddressMap

        Inherits ProviderBase

#Region "Constructor Methods"

        Public Sub New()
            MyBase.New(Schemas.Tables.AddressMap, Nothing, AdapterBase.AdapterAccess.ReadWrite)
        End Sub

        ''' <summary>
        ''' Uses the caller's matching rules as the scope, and a remote host when sHost is given.
        ''' </summary>
        Public Sub New(ByVal Scope As AdapterBase.ColumnMatchingRules, Optional ByVal sHost As String = Nothing)
            MyBase.New(Schemas.Tables.AddressMap, Scope, AdapterBase.AdapterAccess.ReadWrite, sHost)
        End Sub

        ''' <summary>
        ''' Scopes the provider to rows whose Account equals Postoffice, and seeds Account with the
        ''' same value so that the new record is bound to that account.
        ''' </summary>
        Public Sub New(ByVal Postoffice As String, Optional ByVal sHost As String = Nothing)
            Dim Criteria As New AdapterBase.ColumnMatchingRules
            Criteria.AddRule(Schemas.AddressMapColumns.Account, Postoffice, False, True, False)

            MyBase.SetProperty(Schemas.AddressMapColumns.Account, Postoffice)
            Me.SetAdapter(Schemas.Tables.AddressMap, Criteria, AdapterBase.AdapterAccess.ReadWrite, sHost)
        End Sub

#End Region

        Public Function GetEmailAddressFromAddressMap(ByVal sSystemAddress As String) As String
            Dim sEmailAddress As String = sSystemAddress.Replace("[SMTP:", "").Replace("]", "")
            Return sEmailAddress
        End Function

        ''' <summary>
        ''' Returns False without touching the directory when the source address does not resolve to
        ''' a user; otherwise it returns the directory's own Add result.
        ''' </summary>
        Public Function AddToDirectory(ByVal oAddressMap As AdapterBase.ColumnValues, Optional ByVal sHost As String = "") As Boolean
            Dim oUserDetails As New Login.UserDetails
            If oUserDetails.ResolveUserFromAddress(oAddressMap.GetPropertyAsString(Schemas.AddressMapColumns.SourceAddress)) Then
                Dim oDirectoryValues As New AdapterBase.ColumnValues

                oDirectoryValues.AddValue(Schemas.DirectoryColumns.Account, oUserDetails.Account, False, True)
                ' The locator is the mailbox in square brackets, for example "[sales]".
                ' RemoveFromDirectory matches on exactly this format, so change both together.
                oDirectoryValues.AddValue(Schemas.DirectoryColumns.DirectoryLocatorID, "[" & oUserDetails.Mailbox & "]", False, True)
                oDirectoryValues.AddValue(Schemas.DirectoryColumns.DisplayName, oUserDetails.Mailbox, False, True)
                oDirectoryValues.AddValue(Schemas.DirectoryColumns.MailAddress, GetEmailAddressFromAddressMap(oAddressMap.GetPropertyAsString(Schemas.AddressMapColumns.SourceAddress)), False, True)
                Using oDirectory As New Directory(oUserDetails.Account, sHost)
                    Return oDirectory.Add(oDirectoryValues, True)
                End Using
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Takes the source address from the rule on the SourceAddress column of the same criteria
        ''' used for the table delete. It returns False when no user resolves.
        ''' </summary>
        Public Function RemoveFromDirectory(ByVal AddresMapCriteria As AdapterBase.ColumnMatchingRules, Optional ByVal sHost As String = "") As Boolean
            Dim bResult As Boolean = False
            Dim oUserDetails As New Login.UserDetails
            If oUserDetails.ResolveUserFromAddress(AddresMapCriteria.GetRuleValueById(Schemas.AddressMapColumns.SourceAddress)) Then
                Using oDirectory As New Directory(oUserDetails.Account, sHost)
                    Dim oCriteria As New AdapterBase.ColumnMatchingRules
                    oCriteria.AddRule(Schemas.DirectoryColumns.Account, oUserDetails.Account, False, True, False)
                    oCriteria.AddRule(Schemas.DirectoryColumns.DirectoryLocatorID, "[" & oUserDetails.Mailbox & "]", False, True, False)

                    bResult = oDirectory.Delete(oCriteria, False, True)
                End Using
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' A missing registry value falls back to Disabled, so provisioning is on only when the
        ''' value is explicitly Enabled on the given host.
        ''' </summary>
        Public Function DirectoryProvisioningEnabled(Optional ByVal sHost As String = "") As Boolean
            Return Settings.GetRegistryValue("SOFTWARE\CylaTia\CylaTia\Providers\Address Map", "Directory Provisioning Status", Schemas.SettingsScopes.Computer, Schemas.DirectoryProvisioning.Disabled, sHost) = Schemas.DirectoryProvisioning.Enabled
        End Function

#Region "Property Selectors"
        Public Function GetProperty(ByVal ColumnId As Schemas.AddressMapColumns) As String
            Return MyBase.GetPropertyAsString(ColumnId, "")
        End Function
        Public Sub AddFilter(ByVal ColumnId As Schemas.AddressMapColumns, ByVal ColumnValue As String)
            MyBase.AddFilter(ColumnId, ColumnValue)
        End Sub
        ''' <summary>
        ''' Creates the values collection on first use so that properties can be set before any
        ''' record is loaded.
        ''' </summary>
        Public Function SetProperty(ByVal ColumnId As Schemas.AddressMapColumns, ByVal sValue As String) As Boolean
            If Properties Is Nothing Then Properties = New AdapterBase.ColumnValues
            Return Properties.AddValue(ColumnId, sValue, False, True)
        End Function
#End Region

        ''' <summary>
        ''' Returns an empty string for any adapter that is not exactly a RemoteAdapter. Because the
        ''' check compares exact types, a subclass of RemoteAdapter also yields "".
        ''' </summary>
        Public Function GetHostAddress() As String
            Dim sHostAddress As String = ""
            If CurrentAdapter.GetType Is GetType(Configuration.RemoteAdapter) Then
                Dim oRemoteAdapter As Configuration.RemoteAdapter = TryCast(CurrentAdapter, Configuration.RemoteAdapter)
                If oRemoteAdapter IsNot Nothing Then
                    sHostAddress = oRemoteAdapter.HostAddress
                End If
            End If
            Return sHostAddress
        End Function

        ''' <summary>
        ''' The directory step runs only after a successful table add, and its result is ignored.
        ''' The return value therefore reflects only the address map row.
        ''' </summary>
        Overloads Function Add(ByVal Values As AdapterBase.ColumnValues, Optional ByVal bCommit As Boolean = True) As Boolean
            Dim bResult As Boolean = MyBase.Add(Values, bCommit)
            Dim sHost As String = GetHostAddress()

            'To cater for directory provisioning:
            If bResult AndAlso DirectoryProvisioningEnabled(sHost) Then
                AddToDirectory(Values, sHost)
            End If

            Return bResult
        End Function

        ''' <summary>
        ''' The same criteria passed to the table delete are handed to RemoveFromDirectory to find
        ''' the user.
        ''' </summary>
        Overloads Function Delete(Optional ByVal Criteria As AdapterBase.ColumnMatchingRules = Nothing, Optional ByVal bDeleteFirstOnly As Boolean = False, Optional ByVal bCommit As Boolean = True) As Boolean
            Dim bResult As Boolean = MyBase.Delete(Criteria, bDeleteFirstOnly, bCommit)
            Dim sHost As String = GetHostAddress()

            'To cater for directory provisioning:
            If bResult AndAlso DirectoryProvisioningEnabled(sHost) Then
                RemoveFromDirectory(Criteria, sHost)
            End If

            Return bResult
        End Function

    End Class

End Namespace
