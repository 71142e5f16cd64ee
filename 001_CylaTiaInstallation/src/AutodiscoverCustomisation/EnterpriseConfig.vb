' Defines XML-serializable classes for the protocol entries of an autodiscover response, plain
' model classes for editable protocol settings, a shared table of per-protocol defaults, and a
' small wrapper around EncryptString and DecryptString. XmlSerializer reads and writes the
' response classes through their public properties. Element names follow the property names unless
' an XmlElement attribute renames them. The Internal and External properties nest further classes
' for URLs and sub-protocols. ProtocolDefaults.DefaultProtocols builds its dictionary on first
' read, using the registry and AutodiscoverCustomConfiguration, and returns that same dictionary
' on every later read.
Imports CylaTia
Imports CylaTia.ADOHelper
Imports CylaTia.Administration
Imports CylaTia.Platform
Imports CylaTia.Platform.Components

Namespace AutodiscoverCustomisation
''' <summary>
''' Maps one Protocol element of the response. AnonymousType:=True keeps it out of the schema as a
''' named type, while the Namespace argument puts its elements in the response namespace.
''' XmlSerializer leaves out String members that are Nothing. Port is an Integer and has no matching
''' Specified member, so it is always written, as 0 if never set.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/exchange/autodiscover/outlook/responseschema/2006a")> _
Public Class AutodiscoverResponseAccountProtocol

    Private typeField As String

    ''' <summary>
    ''' Internal and External hold different classes with the same shape, so internal and external
    ''' settings are filled in separately.
    ''' </summary>
    Private internalField As AutodiscoverResponseAccountProtocolInternal

    Private externalField As AutodiscoverResponseAccountProtocolExternal

    Private serverField As String

    Private portField As Integer

    Private spaField As String

    Private sSLField As String

    Private authPackageField As String

    Private serverDNField As String

    Private serverVersionField As String

    Private mdbDNField As String

    Private publicFolderServerField As String

    Private adField As String

    Private aSUrlField As String

    Private ewsUrlField As String

    Private sharingUrlField As String

    Private ecpUrlField As String

    Private ecpUrlumField As String

    Private ecpUrlaggrField As String

    Private ecpUrlmtField As String

    Private ecpUrlretField As String

    Private ecpUrlsmsField As String

    Private ecpUrlpublishField As String

    Private ecpUrltmField As String

    Private ecpUrltmCreatingField As String

    Private ecpUrltmEditingField As String

    Private ecpUrltmHidingField As String

    Private ecpUrlextinstallField As String

    Private ecpUrlphotoField As String

    Private oOFUrlField As String

    Private uMUrlField As String

    Private oABUrlField As String

    Private serverExclusiveConnectField As String

    Private siteMailboxCreationURLField As String

    Private loginNameField As String

    Public Property Type() As String
        Get
            Return Me.typeField
        End Get
        Set(ByVal value As String)
            Me.typeField = value
        End Set
    End Property

    Public Property Internal() As AutodiscoverResponseAccountProtocolInternal
        Get
            Return Me.internalField
        End Get
        Set(ByVal value As AutodiscoverResponseAccountProtocolInternal)
            Me.internalField = value
        End Set
    End Property

    Public Property External() As AutodiscoverResponseAccountProtocolExternal
        Get
            Return Me.externalField
        End Get
        Set(ByVal value As AutodiscoverResponseAccountProtocolExternal)
            Me.externalField = value
        End Set
    End Property

    Public Property Server() As String
        Get
            Return Me.serverField
        End Get
        Set(ByVal value As String)
            Me.serverField = value
        End Set
    End Property

    ''' <summary>
    ''' Because Integer is a value type, an unset Port still serializes as a Port element with value
    ''' 0.
    ''' </summary>
    Public Property Port() As Integer
        Get
            Return Me.portField
        End Get
        Set(ByVal value As Integer)
            Me.portField = value
        End Set
    End Property

    Public Property SPA() As String
        Get
            Return Me.spaField
        End Get
        Set(ByVal value As String)
            Me.spaField = value
        End Set
    End Property

    Public Property SSL() As String
        Get
            Return Me.sSLField
        End Get
        Set(ByVal value As String)
            Me.sSLField = value
        End Set
    End Property

    ''' <summary>
    ''' Kept out of serialization so that CDataLoginName alone writes the LoginName element; both
    ''' properties share loginNameField.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property LoginName() As String
        Get
            Return Me.loginNameField
        End Get
        Set(ByVal value As String)
            Me.loginNameField = value
        End Set
    End Property

    ''' <summary>
    ''' Serialized under the element name LoginName. The getter creates a new XmlDocument on each
    ''' call only to wrap LoginName in a CDATA section, so a value containing &amp; or &lt; is
    ''' written inside CDATA rather than as escaped text. The setter copies the section's Value back
    ''' into LoginName, so reading and writing go through the same field.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("LoginName")> _
    Public Property CDataLoginName() As System.Xml.XmlCDataSection
        Get
            Return New System.Xml.XmlDocument().CreateCDataSection(LoginName)
        End Get
        Set(ByVal value As System.Xml.XmlCDataSection)
            LoginName = value.Value
        End Set
    End Property

    Public Property AuthPackage() As String
        Get
            Return Me.authPackageField
        End Get
        Set(ByVal value As String)
            Me.authPackageField = value
        End Set
    End Property

    Public Property ServerDN() As String
        Get
            Return Me.serverDNField
        End Get
        Set(ByVal value As String)
            Me.serverDNField = value
        End Set
    End Property

    Public Property ServerVersion() As String
        Get
            Return Me.serverVersionField
        End Get
        Set(ByVal value As String)
            Me.serverVersionField = value
        End Set
    End Property

    Public Property MdbDN() As String
        Get
            Return Me.mdbDNField
        End Get
        Set(ByVal value As String)
            Me.mdbDNField = value
        End Set
    End Property

    Public Property PublicFolderServer() As String
        Get
            Return Me.publicFolderServerField
        End Get
        Set(ByVal value As String)
            Me.publicFolderServerField = value
        End Set
    End Property

    Public Property AD() As String
        Get
            Return Me.adField
        End Get
        Set(ByVal value As String)
            Me.adField = value
        End Set
    End Property

    Public Property ASUrl() As String
        Get
            Return Me.aSUrlField
        End Get
        Set(ByVal value As String)
            Me.aSUrlField = value
        End Set
    End Property

    Public Property EwsUrl() As String
        Get
            Return Me.ewsUrlField
        End Get
        Set(ByVal value As String)
            Me.ewsUrlField = value
        End Set
    End Property

    Public Property SharingUrl() As String
        Get
            Return Me.sharingUrlField
        End Get
        Set(ByVal value As String)
            Me.sharingUrlField = value
        End Set
    End Property

    Public Property EcpUrl() As String
        Get
            Return Me.ecpUrlField
        End Get
        Set(ByVal value As String)
            Me.ecpUrlField = value
        End Set
    End Property

    ''' <summary>
    ''' The XML element names contain hyphens, which VB identifiers cannot, so each property drops
    ''' the hyphen and the attribute carries the real name. Renaming the property leaves the XML
    ''' unchanged, but editing the attribute string changes the element name that is read and
    ''' written.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("EcpUrl-um")> _
    Public Property EcpUrlum() As String
        Get
            Return Me.ecpUrlumField
        End Get
        Set(ByVal value As String)
            Me.ecpUrlumField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute("EcpUrl-aggr")> _
    Public Property EcpUrlaggr() As String
        Get
            Return Me.ecpUrlaggrField
        End Get
        Set(ByVal value As String)
            Me.ecpUrlaggrField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute("EcpUrl-mt")> _
    Public Property EcpUrlmt() As String
        Get
            Return Me.ecpUrlmtField
        End Get
        Set(ByVal value As String)
            Me.ecpUrlmtField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute("EcpUrl-ret")> _
    Public Property EcpUrlret() As String
        Get
            Return Me.ecpUrlretField
        End Get
        Set(ByVal value As String)
            Me.ecpUrlretField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute("EcpUrl-sms")> _
    Public Property EcpUrlsms() As String
        Get
            Return Me.ecpUrlsmsField
        End Get
        Set(ByVal value As String)
            Me.ecpUrlsmsField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute("EcpUrl-publish")> _
    Public Property EcpUrlpublish() As String
        Get
            Return Me.ecpUrlpublishField
        End Get
        Set(ByVal value As String)
            Me.ecpUrlpublishField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute("EcpUrl-tm")> _
    Public Property EcpUrltm() As String
        Get
            Return Me.ecpUrltmField
        End Get
        Set(ByVal value As String)
            Me.ecpUrltmField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute("EcpUrl-tmCreating")> _
    Public Property EcpUrltmCreating() As String
        Get
            Return Me.ecpUrltmCreatingField
        End Get
        Set(ByVal value As String)
            Me.ecpUrltmCreatingField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute("EcpUrl-tmEditing")> _
    Public Property EcpUrltmEditing() As String
        Get
            Return Me.ecpUrltmEditingField
        End Get
        Set(ByVal value As String)
            Me.ecpUrltmEditingField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute("EcpUrl-tmHiding")> _
    Public Property EcpUrltmHiding() As String
        Get
            Return Me.ecpUrltmHidingField
        End Get
        Set(ByVal value As String)
            Me.ecpUrltmHidingField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute("EcpUrl-extinstall")> _
    Public Property EcpUrlextinstall() As String
        Get
            Return Me.ecpUrlextinstallField
        End Get
        Set(ByVal value As String)
            Me.ecpUrlextinstallField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute("EcpUrl-photo")> _
    Public Property EcpUrlphoto() As String
        Get
            Return Me.ecpUrlphotoField
        End Get
        Set(ByVal value As String)
            Me.ecpUrlphotoField = value
        End Set
    End Property

    Public Property OOFUrl() As String
        Get
            Return Me.oOFUrlField
        End Get
        Set(ByVal value As String)
            Me.oOFUrlField = value
        End Set
    End Property

    Public Property UMUrl() As String
        Get
            Return Me.uMUrlField
        End Get
        Set(ByVal value As String)
            Me.uMUrlField = value
        End Set
    End Property

    Public Property OABUrl() As String
        Get
            Return Me.oABUrlField
        End Get
        Set(ByVal value As String)
            Me.oABUrlField = value
        End Set
    End Property

    Public Property ServerExclusiveConnect() As String
        Get
            Return Me.serverExclusiveConnectField
        End Get
        Set(ByVal value As String)
            Me.serverExclusiveConnectField = value
        End Set
    End Property

    Public Property SiteMailboxCreationURL() As String
        Get
            Return Me.siteMailboxCreationURLField
        End Get
        Set(ByVal value As String)
            Me.siteMailboxCreationURLField = value
        End Set
    End Property
End Class


''' <summary>
''' Groups the internal OWAUrl and the nested Protocol element; either is left out of the XML when
''' it is Nothing.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/exchange/autodiscover/outlook/responseschema/2006a")> _
Public Class AutodiscoverResponseAccountProtocolInternal

    Private oWAUrlField As AutodiscoverResponseAccountProtocolInternalOWAUrl

    Private protocolField As AutodiscoverResponseAccountProtocolInternalProtocol

    Public Property OWAUrl() As AutodiscoverResponseAccountProtocolInternalOWAUrl
        Get
            Return Me.oWAUrlField
        End Get
        Set(ByVal value As AutodiscoverResponseAccountProtocolInternalOWAUrl)
            Me.oWAUrlField = value
        End Set
    End Property

    Public Property Protocol() As AutodiscoverResponseAccountProtocolInternalProtocol
        Get
            Return Me.protocolField
        End Get
        Set(ByVal value As AutodiscoverResponseAccountProtocolInternalProtocol)
            Me.protocolField = value
        End Set
    End Property
End Class

''' <summary>
''' AuthenticationMethod is written as an XML attribute and Value as the element's text. A
''' serialized instance therefore looks like an OWAUrl element with an AuthenticationMethod
''' attribute and the URL as its content.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/exchange/autodiscover/outlook/responseschema/2006a")> _
Public Class AutodiscoverResponseAccountProtocolInternalOWAUrl

    Private authenticationMethodField As String

    Private valueField As String

    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property AuthenticationMethod() As String
        Get
            Return Me.authenticationMethodField
        End Get
        Set(ByVal value As String)
            Me.authenticationMethodField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlTextAttribute()> _
    Public Property Value() As String
        Get
            Return Me.valueField
        End Get
        Set(ByVal value As String)
            Me.valueField = value
        End Set
    End Property
End Class

''' <summary>
''' A nested Protocol element inside Internal, carrying only a Type and an ASUrl child element.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/exchange/autodiscover/outlook/responseschema/2006a")> _
Public Class AutodiscoverResponseAccountProtocolInternalProtocol

    Private typeField As String

    Private aSUrlField As String

    Public Property Type() As String
        Get
            Return Me.typeField
        End Get
        Set(ByVal value As String)
            Me.typeField = value
        End Set
    End Property

    Public Property ASUrl() As String
        Get
            Return Me.aSUrlField
        End Get
        Set(ByVal value As String)
            Me.aSUrlField = value
        End Set
    End Property
End Class


''' <summary>
''' Mirrors the internal grouping with its own OWAUrl and Protocol classes, so the two sides can be
''' populated independently.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/exchange/autodiscover/outlook/responseschema/2006a")> _
Public Class AutodiscoverResponseAccountProtocolExternal

    Private oWAUrlField As AutodiscoverResponseAccountProtocolExternalOWAUrl

    Private protocolField As AutodiscoverResponseAccountProtocolExternalProtocol

    Public Property OWAUrl() As AutodiscoverResponseAccountProtocolExternalOWAUrl
        Get
            Return Me.oWAUrlField
        End Get
        Set(ByVal value As AutodiscoverResponseAccountProtocolExternalOWAUrl)
            Me.oWAUrlField = value
        End Set
    End Property

    Public Property Protocol() As AutodiscoverResponseAccountProtocolExternalProtocol
        Get
            Return Me.protocolField
        End Get
        Set(ByVal value As AutodiscoverResponseAccountProtocolExternalProtocol)
            Me.protocolField = value
        End Set
    End Property
End Class

''' <summary>
''' Same layout as the internal OWAUrl: the authentication method is an attribute and the URL is the
''' element text.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/exchange/autodiscover/outlook/responseschema/2006a")> _
Public Class AutodiscoverResponseAccountProtocolExternalOWAUrl

    Private authenticationMethodField As String

    Private valueField As String

    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property AuthenticationMethod() As String
        Get
            Return Me.authenticationMethodField
        End Get
        Set(ByVal value As String)
            Me.authenticationMethodField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlTextAttribute()> _
    Public Property Value() As String
        Get
            Return Me.valueField
        End Get
        Set(ByVal value As String)
            Me.valueField = value
        End Set
    End Property
End Class


<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/exchange/autodiscover/outlook/responseschema/2006a")> _
Public Class AutodiscoverResponseAccountProtocolExternalProtocol

    Private typeField As String

    Private aSUrlField As String

    Public Property Type() As String
        Get
            Return Me.typeField
        End Get
        Set(ByVal value As String)
            Me.typeField = value
        End Set
    End Property

    Public Property ASUrl() As String
        Get
            Return Me.aSUrlField
        End Get
        Set(ByVal value As String)
            Me.aSUrlField = value
        End Set
    End Property
End Class

''' <summary>
''' Maps an alternative mailbox entry as four optional string elements.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/exchange/autodiscover/outlook/responseschema/2006a")> _
Public Class AutodiscoverResponseAccountAlternativeMailbox

    Private typeField As String

    Private displayNameField As String

    Private legacyDNField As String

    Private serverField As String

    Public Property Type() As String
        Get
            Return Me.typeField
        End Get
        Set(ByVal value As String)
            Me.typeField = value
        End Set
    End Property

    Public Property DisplayName() As String
        Get
            Return Me.displayNameField
        End Get
        Set(ByVal value As String)
            Me.displayNameField = value
        End Set
    End Property

    Public Property LegacyDN() As String
        Get
            Return Me.legacyDNField
        End Get
        Set(ByVal value As String)
            Me.legacyDNField = value
        End Set
    End Property

    Public Property Server() As String
        Get
            Return Me.serverField
        End Get
        Set(ByVal value As String)
            Me.serverField = value
        End Set
    End Property
End Class

''' <summary>
''' Maps the public folder information element, which holds only an SMTP address.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/exchange/autodiscover/outlook/responseschema/2006a")> _
Public Class AutodiscoverResponseAccountPublicFolderInformation

    Private smtpAddressField As String

    Public Property SmtpAddress() As String
        Get
            Return Me.smtpAddressField
        End Get
        Set(ByVal value As String)
            Me.smtpAddressField = value
        End Set
    End Property
End Class


''' <summary>
''' Common base for the editable protocol settings; a subclass sets ProtocolType, and Description is
''' optional.
''' </summary>
Public Class ProtocolBase

    Private _ProtocolType As String
    Public Property ProtocolType() As String
        Get
            Return _ProtocolType
        End Get
        Set(ByVal value As String)
            _ProtocolType = value
        End Set
    End Property

    Private _Host As String
    Public Property Host() As String
        Get
            Return _Host
        End Get
        Set(ByVal value As String)
            _Host = Value
        End Set
    End Property

    ''' <summary>
    ''' Prefers the description and falls back to the protocol type. For example, Description ""
    ''' with ProtocolType "IMAP" gives "IMAP", while Description "Mail" gives "Mail". A Nothing
    ''' description also falls back.
    ''' </summary>
    Public ReadOnly Property DisplayLabel() As String
        Get
            If Not String.IsNullOrEmpty(_Description) Then
                Return _Description
            Else
                Return _ProtocolType
            End If
        End Get
    End Property

    Private _Description As String
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = Value
        End Set
    End Property

End Class


''' <summary>
''' Holds service URLs as public fields instead of port and SSL/SPA settings, so it carries no
''' connection flags.
''' </summary>
Public Class EWSProtocol
    Inherits ProtocolBase


    Public EwsUrl As String
    Public ASUrl As String
    Public OOFUrl As String


    ''' <summary>
    ''' Sets only ProtocolType; the URL fields stay Nothing until assigned.
    ''' </summary>
    Public Sub New(ByVal ProtocolType As String)

        Me.ProtocolType = ProtocolType

    End Sub

End Class

''' <summary>
''' A connection-based protocol entry. Port starts at 0 and both flags start as False until set, so
''' a caller must assign the port explicitly rather than rely on ProtocolDefaults.
''' </summary>
Public Class Protocol
    Inherits ProtocolBase


    Private _Port As Integer
    Public Property Port() As Integer
        Get
            Return _Port
        End Get
        Set(ByVal value As Integer)
            _Port = value
        End Set
    End Property


    Private _UseSSL As Boolean = False
    Public Property UseSSL() As Boolean
        Get
            Return _UseSSL
        End Get
        Set(ByVal value As Boolean)
            _UseSSL = value
        End Set
    End Property


    Private _UseSPA As Boolean = False
    Public Property UseSPA() As Boolean
        Get
            Return _UseSPA
        End Get
        Set(ByVal value As Boolean)
            _UseSPA = value
        End Set
    End Property


    Public Sub New(ByVal ProtocolType As String)

        Me.ProtocolType = ProtocolType

    End Sub

End Class

''' <summary>
''' Base for the entries of the defaults table. The backing fields are Public so that subclass
''' constructors can assign them; consumers read them through the read-only properties.
''' </summary>
Public Class ProtocolDefaultsBase

    Public _ProtocolType As String
    Public ReadOnly Property ProtocolType() As String
        Get
            Return _ProtocolType
        End Get
    End Property

    Public _Description As String
    Public ReadOnly Property Description() As String
        Get
            Return _Description
        End Get
    End Property

End Class

''' <summary>
''' Defaults entry for the EWS-style protocol. It has no port or SSL values, so code reading the
''' table sees a ProtocolDefaultsBase that may or may not be a ProtocolDefaults.
''' </summary>
Public Class EWSProtocolDefaults
    Inherits ProtocolDefaultsBase

    ''' <summary>
    ''' Assigns the inherited public fields directly, because the base properties are read-only.
    ''' </summary>
    Public Sub New(ByVal ProtocolType As String, ByVal Description As String)

        _ProtocolType = ProtocolType
        _Description = Description

    End Sub

End Class


''' <summary>
''' Port and SSL defaults for a connection-based protocol. The constructor is Private, so instances
''' are created only by DefineDefaults while the shared table is being built.
''' </summary>
Public Class ProtocolDefaults
    Inherits ProtocolDefaultsBase

    Private _DefaultPort As Integer
    Public ReadOnly Property DefaultPort() As Integer
        Get
            Return _DefaultPort
        End Get
    End Property

    Private _DefaultSslPort As Integer
    Public ReadOnly Property DefaultSslPort() As Integer
        Get
            Return _DefaultSslPort
        End Get
    End Property

    Private _DefaultUseSSL As Boolean
    Public ReadOnly Property DefaultUseSSL() As Boolean
        Get
            Return _DefaultUseSSL
        End Get
    End Property

    ''' <summary>
    ''' Shared table keyed by protocol type, such as "IMAP". It stays Nothing until DefaultProtocols
    ''' is first read, and the Define methods depend on it already existing.
    ''' </summary>
    Private Shared _DefaultProtocols As Dictionary(Of String, ProtocolDefaultsBase)

    ''' <summary>
    ''' UseSSL is optional and defaults to False. Only the ActiveSync entry passes a value for it.
    ''' </summary>
    Private Sub New(ByVal ProtocolType As String, ByVal Description As String, ByVal DefaultPort As Integer, ByVal DefaultSslPort As Integer, Optional ByVal UseSSL As Boolean = False)

        Me._ProtocolType = ProtocolType
        Me._DefaultPort = DefaultPort
        Me._DefaultSslPort = DefaultSslPort
        Me._DefaultUseSSL = UseSSL
        Me._Description = Description

    End Sub


    ''' <summary>
    ''' Dictionary.Add throws an ArgumentException on a duplicate key, so each protocol type can be
    ''' defined only once. The call also needs _DefaultProtocols to be created first.
    ''' </summary>
    Private Shared Sub DefineEWSDefaults(ByVal ProtocolType As String, ByVal Description As String)


        _DefaultProtocols.Add( _
            ProtocolType, _
            New EWSProtocolDefaults(ProtocolType, Description) _
        )

    End Sub

    ''' <summary>
    ''' Same rules as DefineEWSDefaults: a unique key, and the table must already exist.
    ''' </summary>
    Private Shared Sub DefineDefaults(ByVal ProtocolType As String, ByVal Description As String, ByVal DefaultPort As Integer, ByVal DefaultSslPort As Integer, Optional ByVal UseSSL As Boolean = False)

        _DefaultProtocols.Add( _
            ProtocolType, _
            New ProtocolDefaults(ProtocolType, Description, DefaultPort, DefaultSslPort, UseSSL) _
        )

    End Sub

    ''' <summary>
    ''' True only when the registry value "Beta" reads exactly 1; a missing value falls back to 0
    ''' and so gives False. The registry is read on every call, but DefaultProtocols calls this only
    ''' once, while it builds the table.
    ''' </summary>
    Public Shared Function EWSIsAdvertised() As Boolean

        EWSIsAdvertised = ( _
            modRegistry.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "Beta", 0) = 1 _
        )

    End Function


    ''' <summary>
    ''' Builds the table once, on first access, and hands every caller the same Dictionary instance.
    ''' Any Add or Remove made by a caller is therefore seen by all later readers.
    ''' </summary>
    Public Shared ReadOnly Property DefaultProtocols() As Dictionary(Of String, ProtocolDefaultsBase)
        Get

            If _DefaultProtocols Is Nothing Then

                _DefaultProtocols = New Dictionary(Of String, ProtocolDefaultsBase)

                ' The third argument is the plain port and the fourth the SSL port. For example,
                ' IMAP gets 143 and 993, and SMTP gets 25 and 587. DefaultUseSSL stays False for
                ' every entry except ActiveSync.
                DefineDefaults("IMAP", "IMAP", 143, 993)
                DefineDefaults("SMTP", "SMTP", 25, 587)
                DefineDefaults("POP3", "POP3", 110, 995)
                DefineDefaults("CalDAV", "CalDAV", 80, 443)
                DefineDefaults("CardDAV", "CardDAV", 80, 443)
                ' The ActiveSync SSL flag is taken from GetAutoDiscoverReportSSL only when the
                ' table is built. Later changes to that setting do not reach the cached entry.
                DefineDefaults("ActiveSync", "ActiveSync", 80, 443, AutodiscoverCustomConfiguration.GetAutoDiscoverReportSSL())
                ' The "EXPR" entry depends on the registry flag read at first access. Changing the
                ' flag afterwards neither adds nor removes the entry in the already built table.
                If EWSIsAdvertised() Then
                    DefineEWSDefaults("EXPR", "Exchange Web Services")
                End If

            End If

            Return _DefaultProtocols

        End Get
    End Property

End Class

End Namespace

''' <summary>
''' Set SourceString, then call Encrypt or Decrypt; the result is left in TargetString. Both methods
''' share the Key constant and the same way of trimming the output.
''' </summary>
Friend Class Crypto
    ''' <summary>
    ''' Key text handed to the encryption routines, with a null character appended in Encrypt.
    ''' </summary>
    Private Const Key As String = "http://www"
    Public SourceString As String
    Public TargetString As String

    ''' <summary>
    ''' Returns the value from EncryptString. The method fills a fixed 2048-character buffer and
    ''' keeps the text up to the first null character.
    ''' </summary>
    Public Function Encrypt() As Integer
        On Error GoTo ErrorHandler

        Dim Length As Long
        Dim tmpBuff As String

        Dim SourceBuff As String
        Dim TargetBuff As String
        Dim KeyBuff As String

        ' Pre-filled with null characters so that the end of whatever EncryptString writes can be
        ' found by searching for the first Chr(0).
        tmpBuff = New String(Chr(0), 2048)

        ' Appends a null terminator to both the source and the key before passing them in.
        SourceBuff = SourceString & Chr(0)
        KeyBuff = Key & Chr(0)
        Encrypt = EncryptString(KeyBuff, SourceBuff, tmpBuff)

        ' InStr is 1-based, so a null at position 9 means 8 characters of output, and
        ' Left(tmpBuff, 8) is taken. If the routine overwrote all 2048 characters with no null
        ' left, InStr returns 0 and TargetString becomes empty.
        Length = InStr(tmpBuff, Chr(0))
        If Length > 0 Then
            TargetString = Left(tmpBuff, Length - 1)
            Exit Function
        Else
            TargetString = ""
            Exit Function
        End If

        Exit Function

' Any runtime error clears TargetString. The return value is then 0 if the error happened before
' EncryptString returned, and otherwise whatever that call had already produced.
ErrorHandler:
        TargetString = ""
        Exit Function
    End Function

    ''' <summary>
    ''' Uses the same 2048-character null-filled buffer and the same first-null trimming as Encrypt,
    ''' but has no error handler, so exceptions reach the caller.
    ''' </summary>
    Public Function Decrypt() As Integer
        Dim Length As Integer
        Dim tmpBuff As String

        Dim SourceBuff As String
        Dim KeyBuff As String
        Dim Result As Integer

        tmpBuff = New String(Chr(0), 2048)

        SourceBuff = SourceString & Chr(0)
        KeyBuff = Key & Chr(0)

        Result = DecryptString(Key, SourceBuff, tmpBuff)

        ' As in Encrypt, Length is the 1-based position of the first null, and the text before it
        ' becomes TargetString.
        Length = InStr(tmpBuff, Chr(0))

        If Length > 0 Then
            TargetString = Left(tmpBuff, Length - 1)
        Else
            TargetString = ""
        End If

    End Function

End Class
