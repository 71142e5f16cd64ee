' Object model that XmlSerializer reads and writes for the Outlook autodiscover XML file that
' AutodiscoverCustomConfiguration.Load and Save use. The chain runs Autodiscover → Response → User
' plus Account, and Account holds a flat array of protocol entries. The root element is placed in
' the outer response namespace, while every nested type is an anonymous type in the Outlook
' response namespace. The user's display name and SMTP address are kept as plain strings, but XML
' goes through CDATA wrapper properties, so those two values are written as CDATA sections.
Imports System.Xml.Serialization

Namespace AutodiscoverCustomisation
''' <summary>
''' The root element's namespace differs from the type namespace given here. Save registers the root
''' namespace with an empty prefix so the file declares it as the default namespace.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://schemas.microsoft.com/exchange/autodiscover/outlook/responseschema/2006a"),  _
 System.Xml.Serialization.XmlRootAttribute(Namespace:="http://schemas.microsoft.com/exchange/autodiscover/responseschema/2006", IsNullable:=false)>  _
Public Class Autodiscover
    
    ''' <summary>
    ''' Load reads Response.Account.Protocol without null checks, so a file without a Response
    ''' element fails inside Load's Try and no Outlook protocols are loaded.
    ''' </summary>
    Private responseField As AutodiscoverResponse
    
    Public Property Response() As AutodiscoverResponse
        Get
            Return Me.responseField
        End Get
        Set
            Me.responseField = value
        End Set
    End Property
    
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://schemas.microsoft.com/exchange/autodiscover/outlook/responseschema/2006a")>  _
Public Class AutodiscoverResponse
    
    Private userField As AutodiscoverResponseUser
    
    Private accountField As AutodiscoverResponseAccount
    
    Public Property User() As AutodiscoverResponseUser
        Get
            Return Me.userField
        End Get
        Set
            Me.userField = value
        End Set
    End Property
    
    Public Property Account() As AutodiscoverResponseAccount
        Get
            Return Me.accountField
        End Get
        Set
            Me.accountField = value
        End Set
    End Property
    
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://schemas.microsoft.com/exchange/autodiscover/outlook/responseschema/2006a")>  _
Public Class AutodiscoverResponseUser
    
    Private displayNameField As String
    
    Private legacyDNField As String
    
    Private autoDiscoverSMTPAddressField As String
    
    Private deploymentIdField As String
    
    Private defaultABViewField As String
    
    ''' <summary>
    ''' XmlIgnore hides the plain string from the serializer. The element named DisplayName is
    ''' produced only by CDataDisplayName below, so callers work with this string and the wrapper
    ''' handles the XML form.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property DisplayName() As String
        Get
            Return Me.displayNameField
        End Get
        Set
            Me.displayNameField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute("DisplayName")>
    Public Property CDataDisplayName() As System.Xml.XmlCDataSection
        Get
            ' Each read builds a throwaway XmlDocument only to create a CDATA node holding the
            ' current DisplayName. Serializing therefore writes the text inside a CDATA section
            ' instead of escaping it.
            Return New Xml.XmlDocument().CreateCDataSection(DisplayName)
        End Get
        Set(value As System.Xml.XmlCDataSection)
            ' On deserialization the CDATA node's text is copied back into the plain DisplayName
            ' string, which keeps both properties in step.
            DisplayName = value.Value
        End Set
    End Property

    Public Property LegacyDN() As String
        Get
            Return Me.legacyDNField
        End Get
        Set
            Me.legacyDNField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Hidden from the serializer for the same reason as DisplayName. The AutoDiscoverSMTPAddress
    ''' element comes from CDataAutoDiscoverSMTPAddress.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property AutoDiscoverSMTPAddress() As String
        Get
            Return Me.autoDiscoverSMTPAddressField
        End Get
        Set
            Me.autoDiscoverSMTPAddressField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute("AutoDiscoverSMTPAddress")>
    Public Property CDataAutoDiscoverSMTPAddress() As System.Xml.XmlCDataSection
        Get
            ' Wraps the stored address in a new CDATA node on every read. Save puts a literal
            ' placeholder here rather than a real address.
            Return New Xml.XmlDocument().CreateCDataSection(AutoDiscoverSMTPAddress)
        End Get
        Set(value As System.Xml.XmlCDataSection)
            AutoDiscoverSMTPAddress = value.Value
        End Set
    End Property

    Public Property DeploymentId() As String
        Get
            Return Me.deploymentIdField
        End Get
        Set
            Me.deploymentIdField = value
        End Set
    End Property
    
    Public Property DefaultABView() As String
        Get
            Return Me.defaultABViewField
        End Get
        Set
            Me.defaultABViewField = value
        End Set
    End Property
    
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://schemas.microsoft.com/exchange/autodiscover/outlook/responseschema/2006a")>  _
Public Class AutodiscoverResponseAccount
    
    Private accountTypeField As String
    
    Private actionField As String
    
    Private protocolField() As AutodiscoverResponseAccountProtocol
    
    Private alternativeMailboxField As AutodiscoverResponseAccountAlternativeMailbox
    
    Private publicFolderInformationField As AutodiscoverResponseAccountPublicFolderInformation
    
    ''' <summary>
    ''' Save always writes "email" here.
    ''' </summary>
    Public Property AccountType() As String
        Get
            Return Me.accountTypeField
        End Get
        Set
            Me.accountTypeField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Save always writes "settings" here.
    ''' </summary>
    Public Property Action() As String
        Get
            Return Me.actionField
        End Get
        Set
            Me.actionField = value
        End Set
    End Property
    
    ''' <summary>
    ''' XmlElement on an array makes each item a repeated Protocol element directly under Account,
    ''' with no wrapping list element. Load iterates these in document order.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("Protocol")> _
    Public Property Protocol() As AutodiscoverResponseAccountProtocol()
        Get
            Return Me.protocolField
        End Get
        Set
            Me.protocolField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Save never sets this or PublicFolderInformation. Null reference properties are left out of
    ''' the XML by XmlSerializer, so these elements are absent from saved files.
    ''' </summary>
    Public Property AlternativeMailbox() As AutodiscoverResponseAccountAlternativeMailbox
        Get
            Return Me.alternativeMailboxField
        End Get
        Set
            Me.alternativeMailboxField = value
        End Set
    End Property
    
    Public Property PublicFolderInformation() As AutodiscoverResponseAccountPublicFolderInformation
        Get
            Return Me.publicFolderInformationField
        End Get
        Set
            Me.publicFolderInformationField = value
        End Set
    End Property
    
End Class
End Namespace
