' Defines XML-serializable data classes for Exchange Web Services SOAP messages: persona phone
' numbers and attributions, attributed values, search refiners, search suggestions, search
' diagnostics and meeting-time candidates. Each class is a set of private fields behind get/set
' properties with no logic, and XmlSerializer reads and writes them by reflecting over the public
' properties. Classes in the types namespace describe nested data. The response-message classes
' use the messages namespace and extend ResponseMessageType. Optional value-type elements come
' with a paired Specified flag marked XmlIgnore, which callers must set before sending and check
' after receiving. The base refiner and suggestion classes list their subclasses through
' XmlInclude so that derived instances round-trip with xsi:type.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace EWS

    ''' <summary>
    ''' Holds the number-and-type pair carried inside PhoneNumberAttributedValueType.Value.
    ''' DebuggerStepThrough makes the debugger step over these accessors, so breakpoints belong in
    ''' the calling code. Both members are strings, so no number format or type vocabulary is
    ''' checked here, and a member left as Nothing is omitted from the XML.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class PersonaPhoneNumberType

        Private numberField As String

        Private typeField As String

        Public Property Number() As String
            Get
                Return Me.numberField
            End Get
            Set(ByVal value As String)
                Me.numberField = value
            End Set
        End Property

        ''' <summary>
        ''' Type is a free-form string, not an enum, so any value the server sends is kept unchanged
        ''' and any value set here is sent unchanged.
        ''' </summary>
        Public Property Type() As String
            Get
                Return Me.typeField
            End Get
            Set(ByVal value As String)
                Me.typeField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Describes one attribution entry: an Id string, source item and folder identifiers, a display
    ''' name and three optional Boolean flags. Reference-typed members are omitted from the XML when
    ''' Nothing. The Boolean flags are written only through their Specified companions.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class PersonaAttributionType

        Private idField As String

        Private sourceIdField As ItemIdType

        Private displayNameField As String

        Private isWritableField As Boolean

        ''' <summary>
        ''' This companion flag controls IsWritable. XmlSerializer writes IsWritable only while this
        ''' is True, and it sets this to True when the element is present on read. So False here
        ''' means the element was absent, not that the value is False.
        ''' </summary>
        Private isWritableFieldSpecified As Boolean

        Private isQuickContactField As Boolean

        Private isQuickContactFieldSpecified As Boolean

        Private isHiddenField As Boolean

        Private isHiddenFieldSpecified As Boolean

        Private folderIdField As FolderIdType

        Public Property Id() As String
            Get
                Return Me.idField
            End Get
            Set(ByVal value As String)
                Me.idField = value
            End Set
        End Property

        ''' <summary>
        ''' SourceId and FolderId are object references, and each one is dropped from the XML when
        ''' Nothing.
        ''' </summary>
        Public Property SourceId() As ItemIdType
            Get
                Return Me.sourceIdField
            End Get
            Set(ByVal value As ItemIdType)
                Me.sourceIdField = value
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

        ''' <summary>
        ''' Setting IsWritable alone does not send it; IsWritableSpecified must also be True. For
        ''' example, IsWritable = True with IsWritableSpecified = False produces no IsWritable
        ''' element at all.
        ''' </summary>
        Public Property IsWritable() As Boolean
            Get
                Return Me.isWritableField
            End Get
            Set(ByVal value As Boolean)
                Me.isWritableField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlIgnore keeps the flag itself from becoming an element. The serializer still consults
        ''' it through the property-name-plus-Specified naming pattern.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property IsWritableSpecified() As Boolean
            Get
                Return Me.isWritableFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.isWritableFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' This uses the same pairing as IsWritable. An absent element deserializes to False, so
        ''' only IsQuickContactSpecified tells an explicit False apart from a missing value.
        ''' </summary>
        Public Property IsQuickContact() As Boolean
            Get
                Return Me.isQuickContactField
            End Get
            Set(ByVal value As Boolean)
                Me.isQuickContactField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property IsQuickContactSpecified() As Boolean
            Get
                Return Me.isQuickContactFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.isQuickContactFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' This follows the same Specified pairing. After a read, IsHidden = False together with
        ''' IsHiddenSpecified = False means the server sent no IsHidden element.
        ''' </summary>
        Public Property IsHidden() As Boolean
            Get
                Return Me.isHiddenField
            End Get
            Set(ByVal value As Boolean)
                Me.isHiddenField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property IsHiddenSpecified() As Boolean
            Get
                Return Me.isHiddenFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.isHiddenFieldSpecified = value
            End Set
        End Property

        Public Property FolderId() As FolderIdType
            Get
                Return Me.folderIdField
            End Get
            Set(ByVal value As FolderIdType)
                Me.folderIdField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Pairs a single string value with an array of attribution strings. The same
    ''' Value/Attributions shape repeats in the attributed-value classes below, which differ only in
    ''' the type of Value.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class StringAttributedValueType

        Private valueField As String

        Private attributionsField() As String

        Public Property Value() As String
            Get
                Return Me.valueField
            End Get
            Set(ByVal value As String)
                Me.valueField = value
            End Set
        End Property

        ''' <summary>
        ''' Serialized as an Attributions wrapper element whose children are each named Attribution.
        ''' IsNullable:=False means entries that are Nothing are not written as xsi:nil elements. A
        ''' Nothing array omits the wrapper, while an empty array writes an empty wrapper.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("Attribution", IsNullable:=False)> _
        Public Property Attributions() As String()
            Get
                Return Me.attributionsField
            End Get
            Set(ByVal value() As String)
                Me.attributionsField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Attributed form of a PersonaPhoneNumberType. Value is a reference, so the inner object must
    ''' be created and assigned before Number or Type can be set through it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class PhoneNumberAttributedValueType

        Private valueField As PersonaPhoneNumberType

        Private attributionsField() As String

        Public Property Value() As PersonaPhoneNumberType
            Get
                Return Me.valueField
            End Get
            Set(ByVal value As PersonaPhoneNumberType)
                Me.valueField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlArrayItemAttribute("Attribution", IsNullable:=False)> _
        Public Property Attributions() As String()
            Get
                Return Me.attributionsField
            End Get
            Set(ByVal value() As String)
                Me.attributionsField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Attributed form of an EmailAddressType. When Value is Nothing, only the Attributions wrapper
    ''' is written, and only if that array is set.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class EmailAddressAttributedValueType

        Private valueField As EmailAddressType

        Private attributionsField() As String

        Public Property Value() As EmailAddressType
            Get
                Return Me.valueField
            End Get
            Set(ByVal value As EmailAddressType)
                Me.valueField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlArrayItemAttribute("Attribution", IsNullable:=False)> _
        Public Property Attributions() As String()
            Get
                Return Me.attributionsField
            End Get
            Set(ByVal value() As String)
                Me.attributionsField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Attributed form of a PersonaPostalAddressType, following the same wrapper and Nothing rules
    ''' as the other attributed-value classes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class PostalAddressAttributedValueType

        Private valueField As PersonaPostalAddressType

        Private attributionsField() As String

        Public Property Value() As PersonaPostalAddressType
            Get
                Return Me.valueField
            End Get
            Set(ByVal value As PersonaPostalAddressType)
                Me.valueField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlArrayItemAttribute("Attribution", IsNullable:=False)> _
        Public Property Attributions() As String()
            Get
                Return Me.attributionsField
            End Get
            Set(ByVal value() As String)
                Me.attributionsField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Unlike StringAttributedValueType, this holds several strings, and each of its two arrays is
    ''' serialized inside its own wrapper element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class StringArrayAttributedValueType

        Private valuesField() As String

        Private attributionsField() As String

        ''' <summary>
        ''' Items are written as Value children inside a Values wrapper. For example, the array
        ''' {"a", "b"} becomes one Values element containing two Value elements.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("Value", IsNullable:=False)> _
        Public Property Values() As String()
            Get
                Return Me.valuesField
            End Get
            Set(ByVal value() As String)
                Me.valuesField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlArrayItemAttribute("Attribution", IsNullable:=False)> _
        Public Property Attributions() As String()
            Get
                Return Me.attributionsField
            End Get
            Set(ByVal value() As String)
                Me.attributionsField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Attributed form of an ExtendedPropertyType, with the same Attributions handling as the other
    ''' attributed-value classes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class ExtendedPropertyAttributedValueType

        Private valueField As ExtendedPropertyType

        Private attributionsField() As String

        Public Property Value() As ExtendedPropertyType
            Get
                Return Me.valueField
            End Get
            Set(ByVal value As ExtendedPropertyType)
                Me.valueField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlArrayItemAttribute("Attribution", IsNullable:=False)> _
        Public Property Attributions() As String()
            Get
                Return Me.attributionsField
            End Get
            Set(ByVal value() As String)
                Me.attributionsField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds the refiner data shared by the five subclasses named in XmlInclude. That list lets
    ''' XmlSerializer accept those subclasses where a SearchRefinerType is declared, writing
    ''' xsi:type on the element. Serializing, through a base-typed reference, a subclass that is not
    ''' in the list raises an InvalidOperationException.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types"), _
     System.Xml.Serialization.XmlInclude(GetType(AttachmentRefinerType)), _
     System.Xml.Serialization.XmlInclude(GetType(FolderRefinerType)), _
     System.Xml.Serialization.XmlInclude(GetType(HashtagRefinerType)), _
     System.Xml.Serialization.XmlInclude(GetType(MailboxRefinerType)), _
     System.Xml.Serialization.XmlInclude(GetType(PeopleRefinerType))> _
    Public Class SearchRefinerType

        ''' <summary>
        ''' RefinerType is an enum, a value type with no Specified companion. It is always written
        ''' and holds the enum's zero value when never assigned.
        ''' </summary>
        Private refinerTypeField As RefinerTypeType

        Private refinerField As DynamicRefinerQueryType

        Private resultCountField As Long

        Private resultCountFieldSpecified As Boolean

        Public Property RefinerType() As RefinerTypeType
            Get
                Return Me.refinerTypeField
            End Get
            Set(ByVal value As RefinerTypeType)
                Me.refinerTypeField = value
            End Set
        End Property

        ''' <summary>
        ''' Refiner is a reference to a DynamicRefinerQueryType and is left out of the XML when
        ''' Nothing.
        ''' </summary>
        Public Property Refiner() As DynamicRefinerQueryType
            Get
                Return Me.refinerField
            End Get
            Set(ByVal value As DynamicRefinerQueryType)
                Me.refinerField = value
            End Set
        End Property

        ''' <summary>
        ''' ResultCount is written only when ResultCountSpecified is True. A received 0 with the
        ''' flag False means the count was absent, not that it was zero.
        ''' </summary>
        Public Property ResultCount() As Long
            Get
                Return Me.resultCountField
            End Get
            Set(ByVal value As Long)
                Me.resultCountField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property ResultCountSpecified() As Boolean
            Get
                Return Me.resultCountFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.resultCountFieldSpecified = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds refiner query text plus an Integer identifier. Neither setter validates its value.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class DynamicRefinerQueryType

        Private refinerQueryField As String

        Private tDRefinerIdField As Integer

        Public Property RefinerQuery() As String
            Get
                Return Me.refinerQueryField
            End Get
            Set(ByVal value As String)
                Me.refinerQueryField = value
            End Set
        End Property

        ''' <summary>
        ''' TDRefinerId is an Integer with no Specified flag. So 0 is sent when it is never
        ''' assigned, and an absent element also reads back as 0; the two cases cannot be told
        ''' apart.
        ''' </summary>
        Public Property TDRefinerId() As Integer
            Get
                Return Me.tDRefinerIdField
            End Get
            Set(ByVal value As Integer)
                Me.tDRefinerIdField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Subclass that adds only a display name. XmlSerializer writes the inherited SearchRefinerType
    ''' members ahead of DisplayName.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class HashtagRefinerType
        Inherits SearchRefinerType

        Private displayNameField As String

        Public Property DisplayName() As String
            Get
                Return Me.displayNameField
            End Get
            Set(ByVal value As String)
                Me.displayNameField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Subclass that adds one optional Boolean, controlled by its Specified flag.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class AttachmentRefinerType
        Inherits SearchRefinerType

        Private hasAttachmentField As Boolean

        Private hasAttachmentFieldSpecified As Boolean

        ''' <summary>
        ''' To send an explicit False, set HasAttachment = False and HasAttachmentSpecified = True.
        ''' With the flag False, the element is dropped whatever the value.
        ''' </summary>
        Public Property HasAttachment() As Boolean
            Get
                Return Me.hasAttachmentField
            End Get
            Set(ByVal value As Boolean)
                Me.hasAttachmentField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property HasAttachmentSpecified() As Boolean
            Get
                Return Me.hasAttachmentFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.hasAttachmentFieldSpecified = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Subclass that adds only a mailbox display name string, omitted from the XML when Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class MailboxRefinerType
        Inherits SearchRefinerType

        Private mailboxDisplayNameField As String

        Public Property MailboxDisplayName() As String
            Get
                Return Me.mailboxDisplayNameField
            End Get
            Set(ByVal value As String)
                Me.mailboxDisplayNameField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Subclass that adds a display name string and an SmtpAddressType object; each is omitted from
    ''' the XML when Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class PeopleRefinerType
        Inherits SearchRefinerType

        Private displayNameField As String

        Private smtpAddressField As SmtpAddressType

        Public Property DisplayName() As String
            Get
                Return Me.displayNameField
            End Get
            Set(ByVal value As String)
                Me.displayNameField = value
            End Set
        End Property

        Public Property SmtpAddress() As SmtpAddressType
            Get
                Return Me.smtpAddressField
            End Get
            Set(ByVal value As SmtpAddressType)
                Me.smtpAddressField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Subclass that adds a FolderIdType reference, written only when it is not Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class FolderRefinerType
        Inherits SearchRefinerType

        Private folderIdField As FolderIdType

        Public Property FolderId() As FolderIdType
            Get
                Return Me.folderIdField
            End Get
            Set(ByVal value As FolderIdType)
                Me.folderIdField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Acts as an opaque container. XmlAnyElement collects child elements into Any as raw
    ''' XmlElement nodes, so diagnostics of any shape survive a read without a matching class. On
    ''' write, the same nodes are emitted as they are.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class SearchDiagnosticsType

        Private anyField() As System.Xml.XmlElement

        ''' <summary>
        ''' No element name is given, so the attribute matches any child element rather than one
        ''' particular name.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyElementAttribute()> _
        Public Property Any() As System.Xml.XmlElement()
            Get
                Return Me.anyField
            End Get
            Set(ByVal value() As System.Xml.XmlElement)
                Me.anyField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Wraps a single query identifier that travels as an XML attribute rather than as element
    ''' content.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class ExecuteSearchQueryIdType

        Private idField As String

        ''' <summary>
        ''' XmlAttribute makes Id an attribute of the enclosing element (Id="...") instead of a
        ''' child element. A Nothing value omits the attribute.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property Id() As String
            Get
                Return Me.idField
            End Get
            Set(ByVal value As String)
                Me.idField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Describes a mailbox by a GUID held as a plain string, an SmtpAddressType object and a
    ''' display name. The GUID string is neither parsed nor checked here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class MailboxInformationType

        Private mailboxGuidField As String

        Private mailboxAddressField As SmtpAddressType

        Private mailboxDisplayNameField As String

        Public Property MailboxGuid() As String
            Get
                Return Me.mailboxGuidField
            End Get
            Set(ByVal value As String)
                Me.mailboxGuidField = value
            End Set
        End Property

        Public Property MailboxAddress() As SmtpAddressType
            Get
                Return Me.mailboxAddressField
            End Get
            Set(ByVal value As SmtpAddressType)
                Me.mailboxAddressField = value
            End Set
        End Property

        Public Property MailboxDisplayName() As String
            Get
                Return Me.mailboxDisplayNameField
            End Get
            Set(ByVal value As String)
                Me.mailboxDisplayNameField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Response-message class in the messages namespace. The search-specific result sits in
    ''' Response, next to the members inherited from ResponseMessageType.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class DeleteSearchSuggestionResponseMessageType
        Inherits ResponseMessageType

        Private responseField As DeleteSearchSuggestionResponseType

        Public Property Response() As DeleteSearchSuggestionResponseType
            Get
                Return Me.responseField
            End Get
            Set(ByVal value As DeleteSearchSuggestionResponseType)
                Me.responseField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Result body in the types namespace, reached through
    ''' DeleteSearchSuggestionResponseMessageType.Response.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class DeleteSearchSuggestionResponseType

        Private successField As Boolean

        Private statusMessageField As String

        Private diagnosticsDataField As SearchDiagnosticsType

        ''' <summary>
        ''' Success is a Boolean with no Specified flag, so it is always written. An absent element
        ''' reads as False, the same as an explicit failure.
        ''' </summary>
        Public Property Success() As Boolean
            Get
                Return Me.successField
            End Get
            Set(ByVal value As Boolean)
                Me.successField = value
            End Set
        End Property

        Public Property StatusMessage() As String
            Get
                Return Me.statusMessageField
            End Get
            Set(ByVal value As String)
                Me.statusMessageField = value
            End Set
        End Property

        ''' <summary>
        ''' DiagnosticsData holds a SearchDiagnosticsType whose content is kept as raw XML nodes. It
        ''' is omitted when Nothing.
        ''' </summary>
        Public Property DiagnosticsData() As SearchDiagnosticsType
            Get
                Return Me.diagnosticsDataField
            End Get
            Set(ByVal value As SearchDiagnosticsType)
                Me.diagnosticsDataField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Response message whose only payload of its own is a single SearchSuggestionsType.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class GetSearchSuggestionsResponseMessage
        Inherits ResponseMessageType

        Private searchSuggestionsField As SearchSuggestionsType

        Public Property SearchSuggestions() As SearchSuggestionsType
            Get
                Return Me.searchSuggestionsField
            End Get
            Set(ByVal value As SearchSuggestionsType)
                Me.searchSuggestionsField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds a batch of suggestions together with a batch number, an instance identifier string and
    ''' optional diagnostics.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class SearchSuggestionsType

        Private tDSuggestionsBatchIdField As Long

        Private tDSuggestionsInstanceIdField As String

        Private suggestionsField() As SuggestionType

        Private diagnosticsDataField As SearchDiagnosticsType

        ''' <summary>
        ''' TDSuggestionsBatchId is a Long with no Specified companion. It is always written and is
        ''' 0 when unset.
        ''' </summary>
        Public Property TDSuggestionsBatchId() As Long
            Get
                Return Me.tDSuggestionsBatchIdField
            End Get
            Set(ByVal value As Long)
                Me.tDSuggestionsBatchIdField = value
            End Set
        End Property

        Public Property TDSuggestionsInstanceId() As String
            Get
                Return Me.tDSuggestionsInstanceIdField
            End Get
            Set(ByVal value As String)
                Me.tDSuggestionsInstanceIdField = value
            End Set
        End Property

        ''' <summary>
        ''' Items are named Suggestion inside a Suggestions wrapper. Because SuggestionType lists
        ''' its subclasses in XmlInclude, an entry may be a FileSuggestionType or a
        ''' PeopleSuggestionType, marked with xsi:type in the XML.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("Suggestion", IsNullable:=False)> _
        Public Property Suggestions() As SuggestionType()
            Get
                Return Me.suggestionsField
            End Get
            Set(ByVal value() As SuggestionType)
                Me.suggestionsField = value
            End Set
        End Property

        Public Property DiagnosticsData() As SearchDiagnosticsType
            Get
                Return Me.diagnosticsDataField
            End Get
            Set(ByVal value As SearchDiagnosticsType)
                Me.diagnosticsDataField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Base suggestion shared by FileSuggestionType and PeopleSuggestionType. After
    ''' deserialization, callers tell the kinds apart by runtime type, for example with TypeOf ...
    ''' Is.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types"), _
     System.Xml.Serialization.XmlInclude(GetType(FileSuggestionType)), _
     System.Xml.Serialization.XmlInclude(GetType(PeopleSuggestionType))> _
    Public Class SuggestionType

        Private suggestedQueryField As String

        Private displayTextField As String

        Private suggestionType1Field As SuggestionKindType

        Private triggerField As String

        Private tDSuggestionIdField As Integer

        Private isDeletableField As Boolean

        Public Property SuggestedQuery() As String
            Get
                Return Me.suggestedQueryField
            End Get
            Set(ByVal value As String)
                Me.suggestedQueryField = value
            End Set
        End Property

        Public Property DisplayText() As String
            Get
                Return Me.displayTextField
            End Get
            Set(ByVal value As String)
                Me.displayTextField = value
            End Set
        End Property

        ''' <summary>
        ''' The property name differs from the class name SuggestionType, and XmlElement maps it
        ''' back so the XML element is still called SuggestionType. Renaming the property leaves the
        ''' XML unchanged, while editing this string changes the element name on the wire.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("SuggestionType")> _
        Public Property SuggestionType1() As SuggestionKindType
            Get
                Return Me.suggestionType1Field
            End Get
            Set(ByVal value As SuggestionKindType)
                Me.suggestionType1Field = value
            End Set
        End Property

        Public Property Trigger() As String
            Get
                Return Me.triggerField
            End Get
            Set(ByVal value As String)
                Me.triggerField = value
            End Set
        End Property

        ''' <summary>
        ''' TDSuggestionId is an Integer with no Specified flag. It is always written, and an absent
        ''' element reads as 0.
        ''' </summary>
        Public Property TDSuggestionId() As Integer
            Get
                Return Me.tDSuggestionIdField
            End Get
            Set(ByVal value As Integer)
                Me.tDSuggestionIdField = value
            End Set
        End Property

        ''' <summary>
        ''' IsDeletable is always written, and an absent element reads as False.
        ''' </summary>
        Public Property IsDeletable() As Boolean
            Get
                Return Me.isDeletableField
            End Get
            Set(ByVal value As Boolean)
                Me.isDeletableField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Adds six string members describing a file and its container. All of them are plain strings,
    ''' including ContainerUrl, which is neither parsed nor validated.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class FileSuggestionType
        Inherits SuggestionType

        Private fileNameField As String

        Private fileExtensionField As String

        Private fileReferenceIdField As String

        Private fileTitleField As String

        Private containerTitleField As String

        Private containerUrlField As String

        Public Property FileName() As String
            Get
                Return Me.fileNameField
            End Get
            Set(ByVal value As String)
                Me.fileNameField = value
            End Set
        End Property

        Public Property FileExtension() As String
            Get
                Return Me.fileExtensionField
            End Get
            Set(ByVal value As String)
                Me.fileExtensionField = value
            End Set
        End Property

        Public Property FileReferenceId() As String
            Get
                Return Me.fileReferenceIdField
            End Get
            Set(ByVal value As String)
                Me.fileReferenceIdField = value
            End Set
        End Property

        Public Property FileTitle() As String
            Get
                Return Me.fileTitleField
            End Get
            Set(ByVal value As String)
                Me.fileTitleField = value
            End Set
        End Property

        Public Property ContainerTitle() As String
            Get
                Return Me.containerTitleField
            End Get
            Set(ByVal value As String)
                Me.containerTitleField = value
            End Set
        End Property

        Public Property ContainerUrl() As String
            Get
                Return Me.containerUrlField
            End Get
            Set(ByVal value As String)
                Me.containerUrlField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Adds the primary SMTP address as a plain string, unlike the SmtpAddressType object used by
    ''' PeopleRefinerType, plus a person-type string.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class PeopleSuggestionType
        Inherits SuggestionType

        Private primarySmtpAddressField As String

        Private personTypeField As String

        Public Property PrimarySmtpAddress() As String
            Get
                Return Me.primarySmtpAddressField
            End Get
            Set(ByVal value As String)
                Me.primarySmtpAddressField = value
            End Set
        End Property

        Public Property PersonType() As String
            Get
                Return Me.personTypeField
            End Get
            Set(ByVal value As String)
                Me.personTypeField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Declares no members of its own, so all of its content comes from ResponseMessageType. What
    ''' it adds is a separate XML type name in the messages namespace.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class StartSearchSessionResponseMessage
        Inherits ResponseMessageType

    End Class

    ''' <summary>
    ''' Response message carrying an array of meeting-time candidates.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class FindMeetingTimeCandidatesResponseMessageType
        Inherits ResponseMessageType

        Private meetingTimeCandidatesField() As MeetingTimeCandidate

        ''' <summary>
        ''' The class is in the messages namespace, but each array item is qualified with the types
        ''' namespace. Because no item name is given, each item is named MeetingTimeCandidate after
        ''' its type.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types", IsNullable:=False)> _
        Public Property MeetingTimeCandidates() As MeetingTimeCandidate()
            Get
                Return Me.meetingTimeCandidatesField
            End Get
            Set(ByVal value() As MeetingTimeCandidate)
                Me.meetingTimeCandidatesField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Describes one proposed meeting slot, with scoring values, the organizer's availability,
    ''' per-attendee availability and candidate locations.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class MeetingTimeCandidate

        Private meetingTimeslotField As TimeSlot

        Private confidenceField As Double

        Private scoreField As Integer

        Private organizerAvailabilityField As AvailabilityStatusType

        Private attendeeAvailabilitiesField() As AttendeeAvailability

        Private locationsField() As MeetingLocation

        Private suggestionHintField As String

        Public Property MeetingTimeslot() As TimeSlot
            Get
                Return Me.meetingTimeslotField
            End Get
            Set(ByVal value As TimeSlot)
                Me.meetingTimeslotField = value
            End Set
        End Property

        ''' <summary>
        ''' Confidence is a Double with no range check in the setter. Any value, including a
        ''' negative number or NaN, is stored and sent as given.
        ''' </summary>
        Public Property Confidence() As Double
            Get
                Return Me.confidenceField
            End Get
            Set(ByVal value As Double)
                Me.confidenceField = value
            End Set
        End Property

        ''' <summary>
        ''' Score is an Integer with no Specified flag. It is always written and is 0 when unset.
        ''' </summary>
        Public Property Score() As Integer
            Get
                Return Me.scoreField
            End Get
            Set(ByVal value As Integer)
                Me.scoreField = value
            End Set
        End Property

        ''' <summary>
        ''' OrganizerAvailability is an enum with no Specified flag. It is always written and takes
        ''' the enum's zero value when unset.
        ''' </summary>
        Public Property OrganizerAvailability() As AvailabilityStatusType
            Get
                Return Me.organizerAvailabilityField
            End Get
            Set(ByVal value As AvailabilityStatusType)
                Me.organizerAvailabilityField = value
            End Set
        End Property

        ''' <summary>
        ''' With no name given, each item is named AttendeeAvailability after the item type. A
        ''' Nothing array omits the whole wrapper.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> _
        Public Property AttendeeAvailabilities() As AttendeeAvailability()
            Get
                Return Me.attendeeAvailabilitiesField
            End Get
            Set(ByVal value() As AttendeeAvailability)
                Me.attendeeAvailabilitiesField = value
            End Set
        End Property

        ''' <summary>
        ''' Each item is named MeetingLocation after its type, inside a Locations wrapper.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> _
        Public Property Locations() As MeetingLocation()
            Get
                Return Me.locationsField
            End Get
            Set(ByVal value() As MeetingLocation)
                Me.locationsField = value
            End Set
        End Property

        Public Property SuggestionHint() As String
            Get
                Return Me.suggestionHintField
            End Get
            Set(ByVal value As String)
                Me.suggestionHintField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds the start and length of a slot, both value types that are always serialized.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class TimeSlot

        Private startTimeField As Date

        Private durationInMinutesField As Double

        ''' <summary>
        ''' Date is a value type, so StartTime is always written, and an unset value is serialized
        ''' as Date.MinValue. The Date's Kind determines whether XmlSerializer adds a UTC or local
        ''' offset to the text.
        ''' </summary>
        Public Property StartTime() As Date
            Get
                Return Me.startTimeField
            End Get
            Set(ByVal value As Date)
                Me.startTimeField = value
            End Set
        End Property

        ''' <summary>
        ''' DurationInMinutes is a Double count of minutes. For example, 30 means half an hour and
        ''' 1.5 means ninety seconds. No rounding or range check is applied.
        ''' </summary>
        Public Property DurationInMinutes() As Double
            Get
                Return Me.durationInMinutesField
            End Get
            Set(ByVal value As Double)
                Me.durationInMinutesField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Pairs an attendee's email address, kept as a plain string, with an availability enum that is
    ''' always written.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class AttendeeAvailability

        Private emailAddressField As String

        Private availabilityField As AvailabilityStatusType

        Public Property EmailAddress() As String
            Get
                Return Me.emailAddressField
            End Get
            Set(ByVal value As String)
                Me.emailAddressField = value
            End Set
        End Property

        Public Property Availability() As AvailabilityStatusType
            Get
                Return Me.availabilityField
            End Get
            Set(ByVal value As AvailabilityStatusType)
                Me.availabilityField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Describes a location by an email address string and a display name. Each is omitted from the
    ''' XML when Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class MeetingLocation

        Private emailAddressField As String

        Private displayNameField As String

        Public Property EmailAddress() As String
            Get
                Return Me.emailAddressField
            End Get
            Set(ByVal value As String)
                Me.emailAddressField = value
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
    End Class

    ''' <summary>
    ''' Response message holding meeting-time candidates and an optional enum hint.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class FindAvailableMeetingTimesResponseMessageType
        Inherits ResponseMessageType

        Private meetingTimeCandidatesField() As MeetingTimeCandidate

        Private emptySuggestionsHintField As EmptySuggestionReason

        Private emptySuggestionsHintFieldSpecified As Boolean

        <System.Xml.Serialization.XmlArrayItemAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types", IsNullable:=False)> _
        Public Property MeetingTimeCandidates() As MeetingTimeCandidate()
            Get
                Return Me.meetingTimeCandidatesField
            End Get
            Set(ByVal value() As MeetingTimeCandidate)
                Me.meetingTimeCandidatesField = value
            End Set
        End Property

        ''' <summary>
        ''' EmptySuggestionsHint is written only when EmptySuggestionsHintSpecified is True. On
        ''' read, a False flag means no hint was sent, and the enum then holds its zero value.
        ''' </summary>
        Public Property EmptySuggestionsHint() As EmptySuggestionReason
            Get
                Return Me.emptySuggestionsHintField
            End Get
            Set(ByVal value As EmptySuggestionReason)
                Me.emptySuggestionsHintField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property EmptySuggestionsHintSpecified() As Boolean
            Get
                Return Me.emptySuggestionsHintFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.emptySuggestionsHintFieldSpecified = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Declares no members, so all of its content comes from ResponseMessageType. It provides only
    ''' a separate XML type in the messages namespace.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class RegisterConsentResponseMessageType
        Inherits ResponseMessageType

    End Class

    ''' <summary>
    ''' Declares no members, so all of its content comes from ResponseMessageType, exposed under its
    ''' own type in the messages namespace.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class DeleteMeetingInstanceResponseMessageType
        Inherits ResponseMessageType

    End Class

End Namespace
