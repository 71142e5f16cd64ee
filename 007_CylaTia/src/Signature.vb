' Defines the abstract signature record that XML serialization reads and writes as either
' DefaultSignature or ManagedSignature, the two types registered on the class. Subclasses supply
' how the display name and the plain or HTML text are read and written, with each setter returning
' a Long status. The base keeps the identifier, the two content file names, and the postoffice and
' mailbox the signature belongs to. Postoffice and Mailbox are left out of the XML, so after
' loading they stay unset until the owning collection assigns them.
Imports System.Xml.Serialization

<XmlInclude(GetType(DefaultSignature))> _
<XmlInclude(GetType(ManagedSignature))> _
Public MustInherit Class Signature

    Private _ID As String
    Private _DisplayName As String
    Private _TextFileName As String
    Private _HTMLFileName As String

    Private _Postoffice As String
    Private _Mailbox As String

    Public MustOverride Function GetDisplayName() As String
    Public MustOverride Function SetDisplayName(ByVal DisplayName As String) As Long

    Public MustOverride Function GetText(Optional ByVal IsHTML As Boolean = False) As String
    Public MustOverride Function SetText(ByVal Text As String, Optional ByVal IsHTML As Boolean = False) As Long

#Region "Properties"

    ''' <summary>
    ''' The first read of an unset ID creates a new GUID and fills any empty file names from it, as
    ''' "&lt;id&gt;.txt" and "&lt;id&gt;.html". Nothing and "" both count as unset, because VB's =
    ''' treats Nothing as equal to an empty string. Setting ID later never renames the files.
    ''' </summary>
    Public Property ID() As String
        Get
            If Me._ID = "" Then
                Me._ID = Guid.NewGuid.ToString()
                If Me._TextFileName = "" Then Me._TextFileName = Me._ID & ".txt"
                If Me._HTMLFileName = "" Then Me._HTMLFileName = Me._ID & ".html"
            End If

            Return Me._ID
        End Get
        Set(ByVal Value As String)
            Me._ID = Value
        End Set
    End Property

    Public Property DisplayName() As String
        Get
            Return Me._DisplayName
        End Get
        Set(ByVal Value As String)
            Me._DisplayName = Value
        End Set
    End Property

    Public Property TextFileName() As String
        Get
            Return Me._TextFileName
        End Get
        Set(ByVal Value As String)
            Me._TextFileName = Value
        End Set
    End Property

    Public Property HTMLFileName() As String
        Get
            Return Me._HTMLFileName
        End Get
        Set(ByVal Value As String)
            Me._HTMLFileName = Value
        End Set
    End Property

    ''' <summary>
    ''' Excluded from XML, so this value must be pushed in again after deserialization.
    ''' </summary>
    <XmlIgnore()> Public Property Postoffice() As String
        Get
            Return Me._Postoffice
        End Get
        Set(ByVal Value As String)
            Me._Postoffice = Value
        End Set
    End Property

    <XmlIgnore()> Public Property Mailbox() As String
        Get
            Return Me._Mailbox
        End Get
        Set(ByVal Value As String)
            Me._Mailbox = Value
        End Set
    End Property

#End Region

End Class
