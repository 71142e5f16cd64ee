' Stores each mailbox's identities and signatures as XML files in a folder under a configuration
' directory read from the registry. IdentitiesManager builds that folder path from its postoffice
' and mailbox names, reads or writes Identities.xml and Signatures.xml with XmlSerializer, and
' copies its own names onto each collection it loads. IdentityCollection keeps two views of the
' same identities: a list that the serializer fills and writes, and an ID-keyed dictionary built
' from that list the first time it is read. Once the dictionary exists, each read of the list
' rebuilds it from the dictionary. ID lookups treat "[DEFAULT]" and "[DEFAULT:address]" as
' requests to build identities on the spot rather than to search the dictionary.
Imports CylaTia.Administration
Imports System.Collections.Generic
Imports System.Xml.Serialization
Imports System.Text.RegularExpressions

''' <summary>
''' Every instance method builds its file path from the two fields below, so changing Postoffice or
''' Mailbox sends later loads and saves to a different folder.
''' </summary>
Public Class IdentitiesManager

    Private _Mailbox As String
    Private _Postoffice As String

    Public Sub New(ByVal Postoffice As String, ByVal Mailbox As String)
        _Postoffice = Postoffice
        _Mailbox = Mailbox
    End Sub

    Public Property Postoffice() As String
        Get
            Postoffice = _Postoffice
        End Get
        Set(ByVal Value As String)
            _Postoffice = Value
        End Set
    End Property

    Public Property Mailbox() As String
        Get
            Mailbox = _Mailbox
        End Get
        Set(ByVal Value As String)
            _Mailbox = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns empty when either name is empty. Otherwise it returns the registry "Configuration
    ''' Directory" value plus the mailbox's subfolder, ending in a backslash so callers can append a
    ''' file name. For example, directory "C:\Cfg", postoffice "PO1" and mailbox "MB" give
    ''' "C:\Cfg\Postoffices\PO1\Mailboxes\MB\Identities\".
    ''' </summary>
    Public Shared Function GetMailboxIdentitiesConfigPath(ByVal Postoffice As String, ByVal Mailbox As String) As String
        Dim ConfigPath As String = ""

        If Postoffice = "" Or Mailbox = "" Then Return ""

        ConfigPath = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Configuration Directory", "", "")
        ConfigPath = ConfigPath & "\Postoffices\" & Postoffice & "\Mailboxes\" & Mailbox & "\Identities\"
        Return ConfigPath

    End Function

    ''' <summary>
    ''' Follows the same pattern as the mailbox path but stops at the postoffice level, with no
    ''' Mailboxes segment.
    ''' </summary>
    Public Shared Function GetPostofficeIdentitiesConfigPath(ByVal Postoffice As String) As String
        Dim ConfigPath As String = ""

        If Postoffice = "" Then Return ""

        ConfigPath = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Configuration Directory", "", "")
        ConfigPath = ConfigPath & "\Postoffices\" & Postoffice & "\Identities\"
        Return ConfigPath

    End Function

    ''' <summary>
    ''' Returns 1 when serialization completes and 0 when it throws. The argument is only read,
    ''' never reassigned.
    ''' </summary>
    Public Function SerializeIdentitiesData(ByRef oIC As IdentityCollection) As Long
        Dim ConfigFile As String = ""
        Dim oSerializer As XmlSerializer
        Dim oStreamWriter As IO.StreamWriter
        Dim oFileStream As IO.FileStream
        Dim oDirectoryInfo As IO.DirectoryInfo

        SerializeIdentitiesData = 0
        ConfigFile = GetMailboxIdentitiesConfigPath(_Postoffice, _Mailbox) & "Identities.xml"

        ' GetDirectoryName strips "Identities.xml" and leaves the Identities folder. That folder
        ' must exist before FileMode.Create can open the file, so it is created, with any missing
        ' parents, beforehand.
        oDirectoryInfo = New IO.DirectoryInfo(IO.Path.GetDirectoryName(ConfigFile))
        If Not oDirectoryInfo.Exists Then oDirectoryInfo.Create()

        oSerializer = New XmlSerializer(GetType(IdentityCollection))
        ' FileMode.Create replaces any existing file as soon as it opens, before any XML is
        ' written.
        oFileStream = New IO.FileStream(ConfigFile, IO.FileMode.Create)
        oStreamWriter = New IO.StreamWriter(oFileStream)

        Try
            oSerializer.Serialize(oStreamWriter, oIC)
            oStreamWriter.Close()
            oFileStream.Close()
            SerializeIdentitiesData = 1
        Catch ex As Exception
            ' Both the writer and the stream are closed on failure as well, so the file is not
            ' left open. The return value stays 0.
            oStreamWriter.Close()
            oFileStream.Close()
        End Try

    End Function

    ''' <summary>
    ''' A missing file still counts as success: the caller gets a new empty collection carrying this
    ''' manager's names. Errors while opening the file are outside the Try and reach the caller.
    ''' </summary>
    Public Function DeSerializeIdentitiesData(ByRef oIC As IdentityCollection) As Long
        Dim ConfigFile As String = ""
        Dim oSerializer As XmlSerializer
        Dim oStreamReader As IO.StreamReader
        Dim oFileStream As IO.FileStream

        DeSerializeIdentitiesData = 0
        ConfigFile = GetMailboxIdentitiesConfigPath(_Postoffice, _Mailbox) & "Identities.xml"

        If Not IO.File.Exists(ConfigFile) Then
            oIC = New IdentityCollection
            oIC.Postoffice = _Postoffice
            oIC.Mailbox = _Mailbox
            Return 1
        End If

        oFileStream = New IO.FileStream(ConfigFile, IO.FileMode.Open)
        oStreamReader = New IO.StreamReader(oFileStream)
        oSerializer = New XmlSerializer(GetType(IdentityCollection))

        Try
            oIC = CType(oSerializer.Deserialize(oStreamReader), IdentityCollection)
        Catch ex As Exception
            ' If the XML cannot be parsed, the caller gets an empty collection instead. Because
            ' that object is not Nothing, the method still returns 1.
            oIC = New IdentityCollection()
        End Try

        ' Postoffice and Mailbox are XmlIgnore, so they must be restored after loading. Setting
        ' them on the collection also builds its dictionary and passes the names on to every
        ' loaded identity.
        If Not oIC Is Nothing Then
            oIC.Postoffice = _Postoffice
            oIC.Mailbox = _Mailbox
            DeSerializeIdentitiesData = 1
        End If

        oStreamReader.Close()
        oFileStream.Close()

    End Function

    ''' <summary>
    ''' Mirrors SerializeIdentitiesData for signatures. Directory.CreateDirectory does nothing when
    ''' the folder already exists, so it needs no existence check.
    ''' </summary>
    Public Function SerializeSignaturesData(ByRef oSC As SignatureCollection) As Long
        Dim ConfigFile As String = ""
        Dim oSerializer As XmlSerializer
        Dim oStreamWriter As IO.StreamWriter
        Dim oFileStream As IO.FileStream

        SerializeSignaturesData = 0
        ConfigFile = GetMailboxIdentitiesConfigPath(_Postoffice, _Mailbox) & "Signatures.xml"

        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(ConfigFile))

        oSerializer = New XmlSerializer(GetType(SignatureCollection))
        oFileStream = New IO.FileStream(ConfigFile, IO.FileMode.Create)
        oStreamWriter = New IO.StreamWriter(oFileStream)

        Try
            oSerializer.Serialize(oStreamWriter, oSC)
            oStreamWriter.Close()
            oFileStream.Close()
            SerializeSignaturesData = 1
        Catch ex As Exception
            oStreamWriter.Close()
            oFileStream.Close()
        End Try

    End Function

    ''' <summary>
    ''' Mirrors DeSerializeIdentitiesData. A missing file gives an empty stamped collection and
    ''' returns 1, and parse errors also give an empty collection.
    ''' </summary>
    Public Function DeSerializeSignaturesData(ByRef oSC As SignatureCollection) As Long
        Dim ConfigFile As String = ""
        Dim oSerializer As XmlSerializer
        Dim oStreamReader As IO.StreamReader
        Dim oFileStream As IO.FileStream

        DeSerializeSignaturesData = 0
        ConfigFile = GetMailboxIdentitiesConfigPath(_Postoffice, _Mailbox) & "Signatures.xml"

        If Not IO.File.Exists(ConfigFile) Then
            oSC = New SignatureCollection
            oSC.Postoffice = _Postoffice
            oSC.Mailbox = _Mailbox
            Return 1
        End If

        oFileStream = New IO.FileStream(ConfigFile, IO.FileMode.Open)
        oStreamReader = New IO.StreamReader(oFileStream)
        oSerializer = New XmlSerializer(GetType(SignatureCollection))

        Try
            oSC = CType(oSerializer.Deserialize(oStreamReader), SignatureCollection)
        Catch ex As Exception
            oSC = New SignatureCollection()
        End Try

        If Not oSC Is Nothing Then
            oSC.Postoffice = _Postoffice
            oSC.Mailbox = _Mailbox
            DeSerializeSignaturesData = 1
        End If

        oStreamReader.Close()
        oFileStream.Close()

    End Function

End Class

''' <summary>
''' The XmlInclude attributes list these subclasses so XmlSerializer can write and read them through
''' the abstract Identity type.
''' </summary>
<XmlInclude(GetType(ManagedIdentity))> _
<XmlInclude(GetType(DefaultIdentity))> _
Public MustInherit Class Identity

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' The first read of an empty or unset ID stores a new GUID string, and that value stays fixed
    ''' from then on. Because ID is serialized, the GUID survives a save and reload, and
    ''' IdentityCollection uses it as the dictionary key.
    ''' </summary>
    Public Overridable Property ID() As String
        Get
            If _ID = "" Then
                Dim g As Guid = Guid.NewGuid()
                _ID = g.ToString
            End If
            Return _ID
        End Get
        Set(ByVal Value As String)
            _ID = Value
        End Set
    End Property

    Public Property DisplayName() As String
        Get
            Return _DisplayName
        End Get
        Set(ByVal Value As String)
            _DisplayName = Value
        End Set
    End Property

    Public Property ReplyToAddress() As String
        Get
            Return _ReplyToAddress
        End Get
        Set(ByVal Value As String)
            _ReplyToAddress = Value
        End Set
    End Property

    Public Property SignatureID() As String
        Get
            Return _SignatureID
        End Get
        Set(ByVal Value As String)
            _SignatureID = Value
        End Set
    End Property

    Public Property EmailAddress() As String
        Get
            Return _EmailAddress
        End Get
        Set(ByVal Value As String)
            _EmailAddress = Value
        End Set
    End Property


    Public MustOverride Function GetDisplayName() As String

    Public MustOverride Function SetDisplayName(ByVal DisplayName As String) As Long

    Public MustOverride Function GetEmail() As String

    Public MustOverride Function SetEmail(ByVal Email As String) As Long

    Public MustOverride Function GetReplyToAddress() As String

    Public MustOverride Function SetReplyToAddress(ByVal Address As String) As Long

    Public MustOverride Function GetSignatureID() As String

    Public MustOverride Function SetSignatureID(ByVal ID As String) As Long

    Public MustOverride Function Update(ByVal DisplayName As String, ByVal EmailAddress As String, ByVal ReplyToAddress As String, ByVal SignatureID As String) As Long

    ''' <summary>
    ''' These two properties are left out of the XML. After a load they are refilled through the
    ''' IdentityCollection setters.
    ''' </summary>
    <XmlIgnore()> Public Property Postoffice() As String
        Get
            Return _Postoffice
        End Get
        Set(ByVal value As String)
            _Postoffice = value
        End Set
    End Property

    <XmlIgnore()> Public Property Mailbox() As String
        Get
            Return _Mailbox
        End Get
        Set(ByVal value As String)
            _Mailbox = value
        End Set
    End Property


    Private _ID As String
    Private _DisplayName As String
    Private _ReplyToAddress As String
    Private _SignatureID As String
    Private _EmailAddress As String
    Private _Postoffice As String
    Private _Mailbox As String

End Class

''' <summary>
''' The dictionary is the working set that adds, removes and lookups use. The list exists for
''' XmlSerializer.
''' </summary>
Public Class IdentityCollection

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Built once from the serialized list. After that, later changes to the list are not picked up
    ''' here. If two entries in the file share an ID, Add throws here, and that exception reaches
    ''' whoever first reads Identities.
    ''' </summary>
    <XmlIgnore()> Public ReadOnly Property Identities() As Dictionary(Of String, Identity)
        Get
            If _Identities Is Nothing Then
                _Identities = New Dictionary(Of String, Identity)

                For Each Identity As Identity In _SerialisationIdentities
                    _Identities.Add(Identity.ID, Identity)
                Next

            End If
            Return _Identities
        End Get
    End Property

    ''' <summary>
    ''' Read-only, so XmlSerializer fills it by adding items to the list the getter returns. Once
    ''' the dictionary exists, each read replaces the list with a snapshot of the dictionary's
    ''' values, so a save reflects every add and delete made through Identities.
    ''' </summary>
    <XmlElement(ElementName:="Identity")> Public ReadOnly Property SerialisationIdentities() As List(Of Identity)
        Get
            If Not _Identities Is Nothing Then
                _SerialisationIdentities = New List(Of Identity)(_Identities.Values)
            End If
            Return Me._SerialisationIdentities
        End Get
    End Property

    ''' <summary>
    ''' Reading Identities here forces the dictionary to be built, so the identities from a load
    ''' receive the value too.
    ''' </summary>
    <XmlIgnore()> Public Property Postoffice() As String
        Get
            Return _Postoffice
        End Get
        Set(ByVal value As String)
            _Postoffice = value
            For Each postofficeIdentity As Identity In Identities.Values
                postofficeIdentity.Postoffice = value
            Next
        End Set
    End Property

    <XmlIgnore()> Public Property Mailbox() As String
        Get
            Return _Mailbox
        End Get
        Set(ByVal value As String)
            _Mailbox = value
            For Each mailboxIdentity As Identity In Identities.Values
                mailboxIdentity.Mailbox = value
            Next
        End Set
    End Property

    ''' <summary>
    ''' Finds a match on DisplayName with the = operator and stops at the first one. Any exception
    ''' during the scan is swallowed, and the result is then False.
    ''' </summary>
    Public Function IdentityExists(ByVal DisplayName As String) As Boolean
        Dim idFinder As Boolean = False

        Try
            For Each poIdentity As Identity In Identities.Values
                If poIdentity.DisplayName = DisplayName Then
                    idFinder = True
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try

        IdentityExists = idFinder

    End Function

    ''' <summary>
    ''' Returns the ID of the first identity with that display name, or an empty string when none
    ''' matches.
    ''' </summary>
    Public Function GetIdentityID(ByVal DisplayName As String) As String
        Dim foundID As String = ""

        Try
            For Each poIdentity As Identity In Identities.Values
                If poIdentity.DisplayName = DisplayName Then
                    foundID = poIdentity.ID
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try

        Return foundID

    End Function

    ''' <summary>
    ''' Returns Nothing for an empty name or when no identity matches. A "[DEFAULT]" identity is
    ''' built only in the Catch block, which runs when enumerating the dictionary throws.
    ''' </summary>
    Public Function GetIdentityByName(ByVal DisplayName As String) As Identity
        Dim foundIdentity As Identity = Nothing

        If DisplayName = "" Then
            Return Nothing
        End If

        Try
            For Each namedIdentity As Identity In Identities.Values
                If namedIdentity.DisplayName = DisplayName Then
                    foundIdentity = namedIdentity
                    Exit For
                End If
            Next
        Catch ex As Exception
            If DisplayName.ToUpper() = "[DEFAULT]" Then
                foundIdentity = New DefaultIdentity()
                foundIdentity.Postoffice = _Postoffice
                foundIdentity.Mailbox = _Mailbox
                foundIdentity.SignatureID = "[DEFAULT]"
            End If
        End Try

        Return foundIdentity
    End Function


    ''' <summary>
    ''' Handles three forms of ID. For "[default:a@b]", the regex matches regardless of case and
    ''' captures "a@b" for a DefaultAddressMapIdentity. "[DEFAULT]" in any case has no colon, so the
    ''' regex fails and the second branch builds a DefaultIdentity. Any other value is looked up in
    ''' the dictionary, and a missing key throws, which is caught and yields Nothing.
    ''' </summary>
    Public Function GetIdentityByID(ByVal ID As String) As Identity
        Dim foundIdentity As Identity = Nothing

        If String.IsNullOrEmpty(ID) Then
            Return Nothing
        End If

        Dim addressMapIdentityMatcher As Match = System.Text.RegularExpressions.Regex.Match(ID, "^\[DEFAULT:([^]]*)]$", RegexOptions.IgnoreCase)
        If addressMapIdentityMatcher.Success Then
            foundIdentity = New DefaultAddressMapIdentity(Postoffice, Mailbox, addressMapIdentityMatcher.Groups(1).Value)
        ElseIf ID.ToUpper() = "[DEFAULT]" Then
            foundIdentity = New DefaultIdentity()
            foundIdentity.Postoffice = _Postoffice
            foundIdentity.Mailbox = _Mailbox
            foundIdentity.SignatureID = "[DEFAULT]"
            ' Load some data to keep this consistent
            foundIdentity.EmailAddress = foundIdentity.GetEmail()
            foundIdentity.ReplyToAddress = foundIdentity.GetReplyToAddress()
            ' The display name comes from a system option keyed by "postoffice/mailbox" and
            ' "DisplayName". It is not held in this collection.
            foundIdentity.DisplayName = SystemOption.GetSystemOption(2, _Postoffice & "/" & _Mailbox, "DisplayName", "", "", Nothing)
        Else
            Try
                foundIdentity = Identities.Item(ID)
            Catch ex As Exception
                foundIdentity = Nothing
            End Try
        End If

        Return foundIdentity
    End Function

    ''' <summary>
    ''' Goes through the address maps that deliver to this mailbox's "[SF:postoffice/mailbox]"
    ''' destination. Each SMTP source address that matches neither the mailbox's default address nor
    ''' any stored identity's EmailAddress becomes a new DefaultAddressMapIdentity in the returned
    ''' list.
    ''' </summary>
    Public Function GetMissingAddressMapIdentities() As List(Of Identity)
        Dim missingIdentities As New List(Of Identity)
        Using oAddressMap As New AddressMap()
            oAddressMap.Account = Postoffice
            oAddressMap.DestinationAddress = String.Format("[SF:{0}/{1}]", Postoffice, Me.Mailbox)
            oAddressMap.SourceAddress = ""
            oAddressMap.Scope = ""

            ' Built only to learn the mailbox's default address, so that mapping does not get
            ' reported as missing.
            Dim mailboxDefaultIdentity As New DefaultIdentity()
            mailboxDefaultIdentity.Postoffice = _Postoffice
            mailboxDefaultIdentity.Mailbox = _Mailbox
            mailboxDefaultIdentity.SignatureID = "[DEFAULT]"
            Dim defaultIdentityAddress As String = mailboxDefaultIdentity.GetEmail()

            If (oAddressMap.FindFirstAddressMap() = 1) Then
                Do
                    If InStr(1, oAddressMap.SourceAddress, "[SMTP:") > 0 And InStr(1, oAddressMap.SourceAddress, "*") = 0 Then
                        Dim mappedAddress As String = Mid(oAddressMap.SourceAddress, 7, Len(oAddressMap.SourceAddress) - 7)
                        Dim existingIdentity As Identity = Nothing
                        ' Addresses are compared without regard to case, both here and against
                        ' stored identities.
                        If String.Compare(defaultIdentityAddress, mappedAddress, True) = 0 Then
                            existingIdentity = mailboxDefaultIdentity
                        Else
                            For Each mappedIdentity As Identity In Identities.Values
                                If String.Compare(mappedIdentity.EmailAddress, mappedAddress, True) = 0 Then
                                    existingIdentity = mappedIdentity
                                    Exit For
                                End If
                            Next
                        End If
                        If existingIdentity Is Nothing Then
                            Dim missingIdentity As New DefaultAddressMapIdentity(Postoffice, Mailbox, mappedAddress)
                            missingIdentities.Add(missingIdentity)
                        End If
                    End If

                    ' Each find loads the record it found into these same properties, so the
                    ' search criteria are set again before every FindNextAddressMap call.
                    oAddressMap.Account = Postoffice
                    oAddressMap.DestinationAddress = String.Format("[SF:{0}/{1}]", Postoffice, Me.Mailbox)
                    oAddressMap.SourceAddress = ""
                    oAddressMap.Scope = ""
                Loop Until (oAddressMap.FindNextAddressMap() <> 1)
            End If
        End Using
        Return missingIdentities
    End Function

    ''' <summary>
    ''' Returns 1 when added, 2 when an identity with the same display name already exists, and 0
    ''' when Add throws, for example on a duplicate ID. Reading Identity.ID may assign a new GUID at
    ''' this point.
    ''' </summary>
    Public Function AddIdentity(ByVal Identity As Identity) As Long

        AddIdentity = 0

        If Not IdentityExists(Identity.DisplayName) Then
            Try
                Identities.Add(Identity.ID, Identity)
                AddIdentity = 1
            Catch ex As Exception
            End Try
        Else
            Return 2
        End If

    End Function

    ''' <summary>
    ''' Dictionary.Remove does not throw for an unknown key, so this returns 1 even when nothing was
    ''' removed.
    ''' </summary>
    Public Function DeleteIdentity(ByVal IdentityID As String, Optional ByVal PurgeContentFiles As Boolean = True) As Long

        DeleteIdentity = 0

        Try
            Identities.Remove(IdentityID)
            Return 1
        Catch ex As Exception

        End Try

    End Function

    Private _Mailbox As String
    Private _Postoffice As String
    Private _Identities As Dictionary(Of String, Identity)
    ''' <summary>
    ''' Starts as an empty list so that XmlSerializer can add into it and so that the Identities
    ''' getter finds an empty list in a new collection.
    ''' </summary>
    Private _SerialisationIdentities As List(Of Identity) = New List(Of Identity)
End Class

''' <summary>
''' Items is a shared three-level dictionary. Initialize passes the namespace to
''' LanguageTokens.LoadApplicationLanguages and then sets UseLibrary to True.
''' </summary>
<CLSCompliant(True)> Public Class LanguageNamespaces
    Public Shared Items As New Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String)))
    Public Shared UseLibrary As Boolean = True

    Public Shared Sub Initialize(ByVal sNamespace As String)
        Call LanguageTokens.LoadApplicationLanguages(sNamespace)
        UseLibrary = True
    End Sub

End Class
