Imports CylaTia.Administration.Providers
Imports CylaTia.Configuration.Schemas

Namespace Administration
''' <summary>
''' Wraps the Address Map configuration provider. A map sends a source address such as
''' "[SMTP:sales@example.com]" to a destination such as "[SF:postoffice/mailbox]". The properties
''' are the search criteria and receive each record found; an empty string or -1 means "any".
''' </summary>
<CLSCompliant(True)> Public Class AddressMap
    Inherits ProviderAdapterBase

    Public Enum MapStatus
        Any = -1
    End Enum

    Public Property Host() As String
    Public Property SourceAddress() As String = ""
    Public Property DestinationAddress() As String = ""
    Public Property Scope() As String = ""
    Public Property Account() As String = ""
    Public Property Status() As Long = MapStatus.Any

    Public Overrides Sub ProviderInit()
        If ProviderObject Is Nothing Then
            ProviderObject = New Configuration.Providers.AddressMap(CType(Nothing, Configuration.AdapterBase.ColumnMatchingRules), Host)
        End If
    End Sub

    ''' <summary>
    ''' The provider takes Host in ProviderInit, so there is no current host to set.
    ''' </summary>
    Public Function SetHost() As Integer
        Return RETVAL_SUCCESS
    End Function

    ''' <summary>
    ''' With bPattern, "*" and "?" in SourceAddress match any text; the brackets of the address
    ''' stay literal.
    ''' </summary>
    Private Function GetMatchingRules(Optional ByVal bPattern As Boolean = False) As Configuration.AdapterBase.ColumnMatchingRules
        Dim Rules As New Configuration.AdapterBase.ColumnMatchingRules
        If Not String.IsNullOrEmpty(SourceAddress) Then
            If bPattern Then
                Rules.AddRule(AddressMapColumns.SourceAddress, SourceAddress.Replace("[", "[[]").Replace("#", "[#]"), False, True, True)
            Else
                Rules.AddRule(AddressMapColumns.SourceAddress, SourceAddress, False, True, False)
            End If
        End If
        If Not String.IsNullOrEmpty(DestinationAddress) Then Rules.AddRule(AddressMapColumns.DestinationAddress, DestinationAddress, False, True, False)
        If Not String.IsNullOrEmpty(Scope) Then Rules.AddRule(AddressMapColumns.Scope, Scope, False, True, False)
        If Not String.IsNullOrEmpty(Account) Then Rules.AddRule(AddressMapColumns.Account, Account, False, True, False)
        Rules.AddRule(AddressMapColumns.Status, Status, False, True)
        If Rules.Count = 0 Then Rules = Nothing
        Return Rules
    End Function

    Private Sub GetProperties()
        SourceAddress = ProviderObject.GetPropertyAsString(AddressMapColumns.SourceAddress, "")
        DestinationAddress = ProviderObject.GetPropertyAsString(AddressMapColumns.DestinationAddress, "")
        Scope = ProviderObject.GetPropertyAsString(AddressMapColumns.Scope, "")
        Account = ProviderObject.GetPropertyAsString(AddressMapColumns.Account, "")
        Status = ProviderObject.GetPropertyAsInteger(AddressMapColumns.Status, 0)
    End Sub

    Public Function FindFirstAddressMap() As Integer
        ProviderInit()
        If ProviderObject.FindFirst(GetMatchingRules()) Then
            GetProperties()
            Return RETVAL_SUCCESS
        End If
        Return RETVAL_ERROR
    End Function

    ''' <summary>Continues the enumeration FindFirstAddressMap started on this instance.</summary>
    Public Function FindNextAddressMap() As Integer
        ProviderInit()
        If ProviderObject.FindNext() Then
            GetProperties()
            Return RETVAL_SUCCESS
        End If
        Return RETVAL_ERROR
    End Function

    Public Function AddAddressMap() As Integer
        Dim Values As New Configuration.AdapterBase.ColumnValues
        ProviderInit()
        Values.AddValue(AddressMapColumns.SourceAddress, SourceAddress, False, True)
        Values.AddValue(AddressMapColumns.DestinationAddress, DestinationAddress, False, True)
        Values.AddValue(AddressMapColumns.Scope, Scope, False, True)
        Values.AddValue(AddressMapColumns.Account, Account, False, True)
        Values.AddValue(AddressMapColumns.Status, Status, False, True)
        Return If(ProviderObject.Add(Values, True), RETVAL_SUCCESS, RETVAL_ERROR)
    End Function

    ''' <summary>
    ''' Removes every map matching the current properties; with bPattern the source address is a
    ''' pattern, so "[SMTP:*@example.com]" removes all the addresses of that domain.
    ''' </summary>
    Public Function RemoveAddressMap(Optional ByVal bPattern As Boolean = False) As Integer
        ProviderInit()
        Return If(ProviderObject.Delete(GetMatchingRules(bPattern), False, True), RETVAL_SUCCESS, RETVAL_ERROR)
    End Function

    ''' <summary>
    ''' Adds a map from SourceAddress to "[Type:Postoffice/Target]" in the postoffice, e.g. type
    ''' "LS" for a list or "SF" for a mailbox or group.
    ''' </summary>
    Public Shared Function CreateMapping(ByVal MapType As String, ByVal SourceAddress As String, ByVal Postoffice As String, ByVal Target As String, Optional ByVal sHost As String = "") As Integer
        Using oMap As New AddressMap
            oMap.Host = sHost
            oMap.Account = Postoffice
            oMap.SourceAddress = SourceAddress
            oMap.DestinationAddress = "[" & MapType & ":" & Postoffice & "/" & Target & "]"
            oMap.Scope = ""
            oMap.Status = 1
            Return oMap.AddAddressMap()
        End Using
    End Function

    ''' <summary>
    ''' True when "[SMTP:EmailAddress]" is mapped, within Postoffice when one is given.
    ''' Postoffice receives the map's account and MappedAddress its destination.
    ''' </summary>
    Public Shared Function SMTPMappingExists(ByVal EmailAddress As String, ByRef Postoffice As String, ByRef MappedAddress As String, Optional ByVal sHost As String = "") As Boolean
        If String.IsNullOrEmpty(EmailAddress) Then Return False
        Using oMap As New AddressMap
            oMap.Host = sHost
            oMap.Account = Postoffice
            oMap.SourceAddress = If(EmailAddress.StartsWith("[SMTP:"), EmailAddress, "[SMTP:" & EmailAddress & "]")
            If oMap.FindFirstAddressMap() <> RETVAL_SUCCESS Then Return False
            Postoffice = oMap.Account
            MappedAddress = oMap.DestinationAddress
            oMap.FindClose()
            Return True
        End Using
    End Function

    ''' <summary>"[SF:postoffice/mailbox]" gives "mailbox"; text without "/" is returned unbracketed.</summary>
    Public Shared Function GetMailboxFromAddress(ByVal MappedAddress As String) As String
        Dim sAddress As String = If(MappedAddress, "").TrimEnd("]"c)
        If sAddress.Contains("/") Then Return sAddress.Substring(sAddress.LastIndexOf("/"c) + 1)
        If sAddress.Contains(":") Then Return sAddress.Substring(sAddress.IndexOf(":"c) + 1)
        Return sAddress
    End Function

    ''' <summary>The mailbox an SMTP address is mapped to in the postoffice, or "".</summary>
    Public Shared Function ResolveMailboxFromEmailAddress(ByVal EmailAddress As String, ByVal Postoffice As String, Optional ByVal sHost As String = "") As String
        Dim sMapped As String = ""
        If Not SMTPMappingExists(EmailAddress, Postoffice, sMapped, sHost) Then Return ""
        Return GetMailboxFromAddress(sMapped)
    End Function

End Class
End Namespace
