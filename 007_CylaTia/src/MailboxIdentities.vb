' Keeps a mapping from mailbox name to MailboxIdentity and serialises it to XML as a flat list of
' MailboxIdentity elements. The list holds the entries after deserialisation, and the dictionary
' is built from it on first access to Dictionary. From then on the dictionary is authoritative,
' and reading the list property takes a fresh copy of its values. The methods return 1, or the
' identity name, on success and 0 or an empty string on any failure.
Imports System.Collections.Generic
Imports System.Xml.Serialization

Public Class MailboxIdentities
    Private _Postoffice As String
    Private _MailboxIdentities As Dictionary(Of String, MailboxIdentity)
    Private _SerialisationMailboxIdentities As New List(Of MailboxIdentity)

    <XmlIgnoreAttribute()> _
    Public Property Postoffice() As String
        Get
            Postoffice = _Postoffice
        End Get
        Set(ByVal Value As String)
            _Postoffice = Value
        End Set
    End Property

    <XmlIgnoreAttribute()> _
    Public ReadOnly Property Dictionary() As Dictionary(Of String, MailboxIdentity)
        Get
            ' The dictionary is built once, on first access; a Mailbox value that appears twice in
            ' the list makes Add throw here.
            If _MailboxIdentities Is Nothing Then
                _MailboxIdentities = New Dictionary(Of String, MailboxIdentity)

                For Each m As MailboxIdentity In _SerialisationMailboxIdentities
                    _MailboxIdentities.Add(m.Mailbox, m)
                Next
            End If
            Return _MailboxIdentities
        End Get
    End Property

    <XmlElement(ElementName:="MailboxIdentity")> _
    Public ReadOnly Property SerialisationMailboxIdentities() As List(Of MailboxIdentity)
        Get
            ' Before the dictionary exists, the list is returned as it is so the serializer can
            ' fill it; afterwards it is replaced by a snapshot of the dictionary values.
            If _MailboxIdentities IsNot Nothing Then
                'Serialize the identities
                _SerialisationMailboxIdentities = New List(Of MailboxIdentity)(_MailboxIdentities.Values)
            End If
            Return _SerialisationMailboxIdentities
        End Get
    End Property

    Public Function GetIdentityName(ByVal Mailbox As String) As String
        Dim strReturn As String = ""

        Try
            ' An unknown mailbox raises KeyNotFoundException, which is caught, so the result is an
            ' empty string.
            strReturn = Dictionary.Item(Mailbox).Identity
        Catch ex As Exception

        End Try

        Return strReturn
    End Function

    Public Function AddMapping(ByVal Mailbox As String, ByVal Identity As String) As Long

        'Add a Mailbox / Identity map.
        Dim lngReturn As Long = 0

        Try
            Dim MailboxIdentity As New MailboxIdentity
            MailboxIdentity.Mailbox = Mailbox
            MailboxIdentity.Identity = Identity
            ' Add throws if the key already exists, so a duplicate mailbox returns 0 and keeps its
            ' old identity; UpdateMapping changes existing entries.
            Dictionary.Add(Mailbox, MailboxIdentity)
            lngReturn = 1
        Catch ex As Exception

        End Try

        Return lngReturn
    End Function

    Public Function UpdateMapping(ByVal Mailbox As String, ByVal Identity As String) As Long
        Dim lngReturn As Long = 0

        Try
            Dim MailboxIdentity As MailboxIdentity = Dictionary.Item(Mailbox)
            ' The object is the one held in the dictionary, so this changes the stored entry; an
            ' unknown mailbox returns 0.
            MailboxIdentity.Identity = Identity
            lngReturn = 1
        Catch ex As Exception

        End Try

        Return lngReturn
    End Function
End Class
