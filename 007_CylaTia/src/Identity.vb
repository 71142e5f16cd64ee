''' <summary>
''' Provides two identities that stand for a mailbox's default sending address. DefaultIdentity pins
''' its display name and signature ID to "[DEFAULT]". It works out its email and reply-to addresses
''' on each call: first from a per-mailbox system option, and, if that is empty, from the first
''' address map whose destination is the mailbox's "[SF:Postoffice/Mailbox]" form.
''' DefaultAddressMapIdentity is built from one known address, and its ID, display name, reply-to
''' and signature ID all follow from that address.
''' </summary>
Public Class DefaultIdentity : Inherits Identity

    Public Overrides Function GetDisplayName() As String
        Return "[DEFAULT]"
    End Function

    Public Overrides Function SetDisplayName(ByVal DisplayName As String) As Long
        Me.DisplayName = "[DEFAULT]"
        Return 1
    End Function

    Public Overrides Function GetReplyToAddress() As String
        Dim strReply As String = ""
        ' The option is keyed by "Postoffice/Mailbox", and a non-empty value is returned without
        ' looking at address maps.
        strReply = Administration.SystemOption.GetSystemOption("2", Postoffice & "/" & Mailbox, "ReplyAddress", "", "", Nothing)
        If strReply = "" Then
            Using oMap As New Administration.AddressMap
                oMap.Account = Postoffice
                ' Looks for maps that deliver to this mailbox; FindFirstAddressMap returning 1
                ' counts as a hit, and SourceAddress is then read back as the mapped address.
                oMap.DestinationAddress = "[SF:" & Postoffice & "/" & Mailbox & "]"
                oMap.SourceAddress = ""
                oMap.Scope = ""

                oMap.Status = Administration.AddressMap.MapStatus.Any
                If oMap.FindFirstAddressMap = 1 Then
                    strReply = Mid(oMap.SourceAddress, 7, Len(oMap.SourceAddress) - 7)
                End If
            End Using
        End If
        Return strReply
    End Function

    ''' <summary>
    ''' Nothing is stored, because GetReplyToAddress always recomputes the value.
    ''' </summary>
    Public Overrides Function SetReplyToAddress(ByVal Address As String) As Long
        'nop
        Return 1
    End Function

    Public Overrides Function GetSignatureID() As String
        Return "[DEFAULT]"
    End Function

    Public Overrides Function SetSignatureID(ByVal ID As String) As Long
        SignatureID = "[DEFAULT]"
    End Function

    ''' <summary>
    ''' Writes the base fields directly instead of calling the setters, so a stored DisplayName can
    ''' differ from what GetDisplayName returns.
    ''' </summary>
    Public Overrides Function Update(ByVal DisplayName As String, ByVal EmailAddress As String, ByVal ReplyToAddress As String, ByVal SignatureID As String) As Long
        Me.DisplayName = DisplayName
        Me.EmailAddress = EmailAddress
        Me.ReplyToAddress = ReplyToAddress
        Me.SignatureID = SignatureID
        Return 1
    End Function

    Public Overrides Function GetEmail() As String
        Dim strAddress As String = ""
        ' Uses the same two-step lookup as the reply address, but under the option name
        ' "DefaultAddress".
        strAddress = Administration.SystemOption.GetSystemOption("2", Postoffice & "/" & Mailbox, "DefaultAddress", "", "", Nothing)
        If strAddress.Length = 0 Then
            Using oMap As New Administration.AddressMap
                oMap.Account = Postoffice
                oMap.DestinationAddress = "[SF:" & Postoffice & "/" & Mailbox & "]"
                oMap.SourceAddress = ""
                oMap.Scope = ""
                oMap.Status = Administration.AddressMap.MapStatus.Any
                If oMap.FindFirstAddressMap = 1 Then
                    If InStr(1, oMap.SourceAddress, "[SMTP:", CompareMethod.Binary) And Not InStr(1, oMap.SourceAddress, "*", CompareMethod.Binary) Then
                        ' Uses the same slice as the reply address: the "[SMTP:" prefix and the
                        ' closing bracket are removed.
                        strAddress = Mid(oMap.SourceAddress, 7, Len(oMap.SourceAddress) - 7)
                    End If
                End If
            End Using
        End If

        Return strAddress
    End Function

    Public Overrides Function SetEmail(ByVal Email As String) As Long
        EmailAddress = Email
    End Function

End Class

Public Class DefaultAddressMapIdentity : Inherits Identity

    Public Sub New(ByVal Postoffice As String, ByVal Mailbox As String, ByVal EmailAddress As String)
        Me.Postoffice = Postoffice
        Me.Mailbox = Mailbox
        Me.EmailAddress = EmailAddress
        SignatureID = ""
        Dim oMailbox As New Mailbox
        oMailbox.Postoffice = Postoffice
        oMailbox.MailboxName = Mailbox
        ' The display name comes from the mailbox itself, not from the address.
        DisplayName = oMailbox.GetDisplayName()
    End Sub

    ''' <summary>
    ''' The ID is derived from EmailAddress on every read, so changing the email changes the ID;
    ''' assigned values are discarded.
    ''' </summary>
    Public Overrides Property ID() As String
        Get
            Return "[DEFAULT:" & Me.EmailAddress & "]"
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Overrides Function GetDisplayName() As String
        Return "[DEFAULT:" & Me.EmailAddress & "]"
    End Function

    Public Overrides Function GetEmail() As String
        Return Me.EmailAddress
    End Function

    Public Overrides Function GetReplyToAddress() As String
        Return Me.EmailAddress
    End Function

    Public Overrides Function GetSignatureID() As String
        Return ID
    End Function

    Public Overrides Function SetDisplayName(ByVal DisplayName As String) As Long
        DisplayName = Me.GetDisplayName
    End Function

    Public Overrides Function SetEmail(ByVal Email As String) As Long
        Me.EmailAddress = Email
    End Function

    Public Overrides Function SetReplyToAddress(ByVal Address As String) As Long
        Me.ReplyToAddress = Address
    End Function

    Public Overrides Function SetSignatureID(ByVal ID As String) As Long
        ' Stores the derived ID whatever argument is passed.
        Me.SignatureID = Me.GetSignatureID
    End Function

    Public Overrides Function Update(ByVal DisplayName As String, ByVal EmailAddress As String, ByVal ReplyToAddress As String, ByVal SignatureID As String) As Long
        SetDisplayName(DisplayName)
        SetEmail(EmailAddress)
        SetReplyToAddress(ReplyToAddress)
        SetSignatureID(SignatureID)
        Return 1
    End Function

End Class
