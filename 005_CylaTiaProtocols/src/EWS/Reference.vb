' Defines XML-serializable data classes for several web-service responses: user configuration,
' sharing folder and sharing metadata, delegate management, ID conversion and folder-item
' synchronization. Each class keeps private fields behind plain get/set properties, and
' System.Xml.Serialization attributes decide how each property maps to elements, attributes,
' arrays, derived types and namespaces. Response classes inherit ResponseMessageType and live in
' the messages namespace, while the payload types they carry live in the types namespace.
' Value-type members paired with an XmlIgnore'd ...Specified flag are written only when that flag
' is True, so code filling these objects must set both, and code reading them should check the
' flag before trusting the value.
Option Strict Off
Option Explicit On

Imports System
Imports System.CodeDom.Compiler
Imports System.Collections
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace EWS
    ''' <summary>
    ''' Holds one named user configuration object: its name, its item id, and up to three payload
    ''' forms (a typed dictionary, XML data and binary data). Each payload stays Nothing when its
    ''' element is absent from the XML. XmlType puts the class in the types namespace. Serializable
    ''' also permits runtime serialization, and DebuggerStepThrough makes the debugger step over
    ''' these trivial accessors, as it does on every class here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class UserConfigurationType

        Private userConfigurationNameField As UserConfigurationNameType

        Private itemIdField As ItemIdType

        ''' <summary>
        ''' Written as a Dictionary wrapper element that holds one DictionaryEntry element per array
        ''' item; when the array is Nothing, no wrapper is written at all, while an empty array
        ''' yields an empty wrapper.
        ''' </summary>
        Private dictionaryField() As UserConfigurationDictionaryEntryType

        ''' <summary>
        ''' The two byte arrays below hold raw payloads. This class never parses them, so any
        ''' structure inside XmlData must be decoded by the caller.
        ''' </summary>
        Private xmlDataField() As Byte

        Private binaryDataField() As Byte

        Public Property UserConfigurationName() As UserConfigurationNameType
            Get
                Return Me.userConfigurationNameField
            End Get
            Set(ByVal value As UserConfigurationNameType)
                Me.userConfigurationNameField = value
            End Set
        End Property

        Public Property ItemId() As ItemIdType
            Get
                Return Me.itemIdField
            End Get
            Set(ByVal value As ItemIdType)
                Me.itemIdField = value
            End Set
        End Property

        ''' <summary>
        ''' IsNullable:=False means a Nothing slot in the array is skipped rather than written as an
        ''' xsi:nil element. An array of three entries whose middle one is Nothing therefore
        ''' produces only two DictionaryEntry elements, and reading them back gives a two-element
        ''' array.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("DictionaryEntry", IsNullable:=False)> _
        Public Property Dictionary() As UserConfigurationDictionaryEntryType()
            Get
                Return Me.dictionaryField
            End Get
            Set(ByVal value As UserConfigurationDictionaryEntryType())
                Me.dictionaryField = value
            End Set
        End Property

        ''' <summary>
        ''' DataType base64Binary makes the serializer write the bytes as base64 text inside an
        ''' XmlData element and decode that text back into bytes on read; for example, bytes 1, 2, 3
        ''' are written as AQID.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> _
        Public Property XmlData() As Byte()
            Get
                Return Me.xmlDataField
            End Get
            Set(ByVal value As Byte())
                Me.xmlDataField = value
            End Set
        End Property

        ''' <summary>
        ''' Uses the same base64 encoding as XmlData. An empty array produces an empty element and
        ''' Nothing omits the element, so those two cases stay distinguishable after a round trip.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> _
        Public Property BinaryData() As Byte()
            Get
                Return Me.binaryDataField
            End Get
            Set(ByVal value As Byte())
                Me.binaryDataField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One key/value pair of the configuration dictionary. Key and value share the same
    ''' tagged-value type, so a key is not limited to a single string and is interpreted through its
    ''' own Type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class UserConfigurationDictionaryEntryType

        Private dictionaryKeyField As UserConfigurationDictionaryObjectType

        Private dictionaryValueField As UserConfigurationDictionaryObjectType

        Public Property DictionaryKey() As UserConfigurationDictionaryObjectType
            Get
                Return Me.dictionaryKeyField
            End Get
            Set(ByVal value As UserConfigurationDictionaryObjectType)
                Me.dictionaryKeyField = value
            End Set
        End Property

        ''' <summary>
        ''' IsNullable:=True writes a Nothing value as a DictionaryValue element marked
        ''' xsi:nil="true" instead of dropping it, so an entry whose value is null still round-trips
        ''' as present. DictionaryKey has no such setting and is simply omitted when Nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
        Public Property DictionaryValue() As UserConfigurationDictionaryObjectType
            Get
                Return Me.dictionaryValueField
            End Get
            Set(ByVal value As UserConfigurationDictionaryObjectType)
                Me.dictionaryValueField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A dictionary value tagged with its kind: Type says how the strings in Value should be read,
    ''' and Value stores them only as text. Readers must therefore convert according to Type rather
    ''' than assume a single plain string.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class UserConfigurationDictionaryObjectType

        ''' <summary>
        ''' An enum with no Specified companion, so it is always written; if never set, it goes out
        ''' as the enum's zero value.
        ''' </summary>
        Private typeField As UserConfigurationDictionaryObjectTypesType

        Private valueField() As String

        Public Property Type() As UserConfigurationDictionaryObjectTypesType
            Get
                Return Me.typeField
            End Get
            Set(ByVal value As UserConfigurationDictionaryObjectTypesType)
                Me.typeField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlElement, rather than XmlArray, makes each string a repeated Value element directly
        ''' under the object with no wrapper. An array holding "a" and "b" becomes two sibling Value
        ''' elements, and reading collects all sibling Value elements back into the array.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("Value")> _
        Public Property Value() As String()
            Get
                Return Me.valueField
            End Get
            Set(ByVal value As String())
                Me.valueField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Adds a single UserConfiguration element to the members inherited from ResponseMessageType;
    ''' it is Nothing when the response carries no such element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class GetUserConfigurationResponseMessageType
        Inherits ResponseMessageType

        Private userConfigurationField As UserConfigurationType

        Public Property UserConfiguration() As UserConfigurationType
            Get
                Return Me.userConfigurationField
            End Get
            Set(ByVal value As UserConfigurationType)
                Me.userConfigurationField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Adds only the sharing folder's FolderIdType to the inherited response members.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class GetSharingFolderResponseMessageType
        Inherits ResponseMessageType

        Private sharingFolderIdField As FolderIdType

        Public Property SharingFolderId() As FolderIdType
            Get
                Return Me.sharingFolderIdField
            End Get
            Set(ByVal value As FolderIdType)
                Me.sharingFolderIdField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Declares no members of its own. A distinct class lets the serializer map this response
    ''' element to its own type, while all content comes from ResponseMessageType.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class RefreshSharingFolderResponseMessageType
        Inherits ResponseMessageType
    End Class

    ''' <summary>
    ''' Carries two independent lists, encrypted shared-folder data and invalid recipients. Either
    ''' list may be Nothing when its wrapper element is absent, so check each one separately.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class GetSharingMetadataResponseMessageType
        Inherits ResponseMessageType

        ''' <summary>
        ''' Items in this array are qualified with the types namespace even though the enclosing
        ''' response lives in the messages namespace; see the attribute on the property.
        ''' </summary>
        Private encryptedSharedFolderDataCollectionField() As EncryptedSharedFolderDataType

        Private invalidRecipientsField() As InvalidRecipientType

        ''' <summary>
        ''' The wrapper element takes the class's messages namespace, but each
        ''' EncryptedSharedFolderData item is qualified with the types namespace. Changing the
        ''' Namespace argument would stop incoming items from matching, and they would be silently
        ''' left out of the array.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("EncryptedSharedFolderData", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types", IsNullable:=False)> _
        Public Property EncryptedSharedFolderDataCollection() As EncryptedSharedFolderDataType()
            Get
                Return Me.encryptedSharedFolderDataCollectionField
            End Get
            Set(ByVal value As EncryptedSharedFolderDataType())
                Me.encryptedSharedFolderDataCollectionField = value
            End Set
        End Property

        ''' <summary>
        ''' Same namespace split as the collection above, with each InvalidRecipient item in the
        ''' types namespace, and Nothing entries are skipped on write.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("InvalidRecipient", [Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types", IsNullable:=False)> _
        Public Property InvalidRecipients() As InvalidRecipientType()
            Get
                Return Me.invalidRecipientsField
            End Get
            Set(ByVal value As InvalidRecipientType())
                Me.invalidRecipientsField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Keeps Token and Data as raw XmlElement nodes, so the serializer copies whatever XML sits
    ''' under those elements without mapping it to typed members. Callers must walk the node
    ''' contents themselves.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class EncryptedSharedFolderDataType

        ''' <summary>
        ''' Holds whatever XML the Token element contains, unchanged. Nothing in this class decrypts
        ''' or checks it.
        ''' </summary>
        Private tokenField As System.Xml.XmlElement

        Private dataField As System.Xml.XmlElement

        Public Property Token() As System.Xml.XmlElement
            Get
                Return Me.tokenField
            End Get
            Set(ByVal value As System.Xml.XmlElement)
                Me.tokenField = value
            End Set
        End Property

        Public Property Data() As System.Xml.XmlElement
            Get
                Return Me.dataField
            End Get
            Set(ByVal value As System.Xml.XmlElement)
                Me.dataField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Describes one rejected recipient: its SMTP address as a string, an enum response code and a
    ''' free-text message.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class InvalidRecipientType

        Private smtpAddressField As String

        ''' <summary>
        ''' Has no Specified companion, so it is always written, and it reads back as the enum's
        ''' zero value if the element is missing.
        ''' </summary>
        Private responseCodeField As InvalidRecipientResponseCodeType

        Private messageTextField As String

        Public Property SmtpAddress() As String
            Get
                Return Me.smtpAddressField
            End Get
            Set(ByVal value As String)
                Me.smtpAddressField = value
            End Set
        End Property

        Public Property ResponseCode() As InvalidRecipientResponseCodeType
            Get
                Return Me.responseCodeField
            End Get
            Set(ByVal value As InvalidRecipientResponseCodeType)
                Me.responseCodeField = value
            End Set
        End Property

        Public Property MessageText() As String
            Get
                Return Me.messageTextField
            End Get
            Set(ByVal value As String)
                Me.messageTextField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Common base for the four delegate responses; MustInherit means only the subclasses are ever
    ''' instantiated. Each XmlInclude registers one concrete subclass, so the serializer can handle
    ''' any of them through a reference typed as this base and marks the actual type with xsi:type.
    ''' Only GetDelegateResponseMessageType adds members; the other three are empty.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages"), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GetDelegateResponseMessageType)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(UpdateDelegateResponseMessageType)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(AddDelegateResponseMessageType)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(RemoveDelegateResponseMessageType))> _
    Public MustInherit Class BaseDelegateResponseMessageType
        Inherits ResponseMessageType

        ''' <summary>
        ''' One entry per delegate the operation touched. Each entry is a full ResponseMessageType
        ''' of its own, so every delegate carries its own base response fields.
        ''' </summary>
        Private responseMessagesField() As DelegateUserResponseMessageType

        ''' <summary>
        ''' No element name is given, so each item is written under the type name
        ''' DelegateUserResponseMessageType inside a ResponseMessages wrapper. IsNullable:=False
        ''' skips Nothing entries instead of emitting xsi:nil.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> _
        Public Property ResponseMessages() As DelegateUserResponseMessageType()
            Get
                Return Me.responseMessagesField
            End Get
            Set(ByVal value As DelegateUserResponseMessageType())
                Me.responseMessagesField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A per-delegate result that inherits ResponseMessageType, so it carries the base response
    ''' fields plus the delegate's details, which are Nothing when the DelegateUser element is
    ''' absent.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class DelegateUserResponseMessageType
        Inherits ResponseMessageType

        Private delegateUserField As DelegateUserType

        Public Property DelegateUser() As DelegateUserType
            Get
                Return Me.delegateUserField
            End Get
            Set(ByVal value As DelegateUserType)
                Me.delegateUserField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Describes one delegate: its identity, its per-folder permissions and two optional Boolean
    ''' flags. Because a Boolean cannot be Nothing, each flag is paired with an XmlIgnore'd
    ''' ...Specified property that decides whether the flag is written and records whether it was
    ''' present on read.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class DelegateUserType

        Private userIdField As UserIdType

        Private delegatePermissionsField As DelegatePermissionsType

        ''' <summary>
        ''' False is both the default and a meaningful value, which is why the Specified field below
        ''' is needed to tell "not sent" from "sent as False".
        ''' </summary>
        Private receiveCopiesOfMeetingMessagesField As Boolean

        Private receiveCopiesOfMeetingMessagesFieldSpecified As Boolean

        Private viewPrivateItemsField As Boolean

        Private viewPrivateItemsFieldSpecified As Boolean

        Public Property UserId() As UserIdType
            Get
                Return Me.userIdField
            End Get
            Set(ByVal value As UserIdType)
                Me.userIdField = value
            End Set
        End Property

        Public Property DelegatePermissions() As DelegatePermissionsType
            Get
                Return Me.delegatePermissionsField
            End Get
            Set(ByVal value As DelegatePermissionsType)
                Me.delegatePermissionsField = value
            End Set
        End Property

        Public Property ReceiveCopiesOfMeetingMessages() As Boolean
            Get
                Return Me.receiveCopiesOfMeetingMessagesField
            End Get
            Set(ByVal value As Boolean)
                Me.receiveCopiesOfMeetingMessagesField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlIgnore keeps this flag itself out of the XML. The serializer recognizes the
        ''' NameSpecified convention: it writes ReceiveCopiesOfMeetingMessages only when this is
        ''' True, and sets this to True on read when the element is present. For example, setting
        ''' ReceiveCopiesOfMeetingMessages to True while leaving this False sends nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property ReceiveCopiesOfMeetingMessagesSpecified() As Boolean
            Get
                Return Me.receiveCopiesOfMeetingMessagesFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.receiveCopiesOfMeetingMessagesFieldSpecified = value
            End Set
        End Property

        Public Property ViewPrivateItems() As Boolean
            Get
                Return Me.viewPrivateItemsField
            End Get
            Set(ByVal value As Boolean)
                Me.viewPrivateItemsField = value
            End Set
        End Property

        ''' <summary>
        ''' Gates ViewPrivateItems in the same way. Both properties must be set together for a value
        ''' to reach the XML.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property ViewPrivateItemsSpecified() As Boolean
            Get
                Return Me.viewPrivateItemsFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.viewPrivateItemsFieldSpecified = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Identifies a user through several independent forms: SID, primary SMTP address, display
    ''' name, a distinguished-user enum or an external identity. The class does not require any
    ''' particular one to be filled, and each string member is simply omitted while it is Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class UserIdType

        Private sIDField As String

        Private primarySmtpAddressField As String

        Private displayNameField As String

        ''' <summary>
        ''' DistinguishedUser is the only value-type member here, so it alone needs a Specified
        ''' flag; the string members are omitted just by leaving them Nothing.
        ''' </summary>
        Private distinguishedUserField As DistinguishedUserType

        Private distinguishedUserFieldSpecified As Boolean

        Private externalUserIdentityField As String

        Public Property SID() As String
            Get
                Return Me.sIDField
            End Get
            Set(ByVal value As String)
                Me.sIDField = value
            End Set
        End Property

        Public Property PrimarySmtpAddress() As String
            Get
                Return Me.primarySmtpAddressField
            End Get
            Set(ByVal value As String)
                Me.primarySmtpAddressField = value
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

        Public Property DistinguishedUser() As DistinguishedUserType
            Get
                Return Me.distinguishedUserField
            End Get
            Set(ByVal value As DistinguishedUserType)
                Me.distinguishedUserField = value
            End Set
        End Property

        ''' <summary>
        ''' Must be True for DistinguishedUser to be written. While it is False, the enum value is
        ''' ignored even if it was set, and on read it stays False when the element is missing.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property DistinguishedUserSpecified() As Boolean
            Get
                Return Me.distinguishedUserFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.distinguishedUserFieldSpecified = value
            End Set
        End Property

        Public Property ExternalUserIdentity() As String
            Get
                Return Me.externalUserIdentityField
            End Get
            Set(ByVal value As String)
                Me.externalUserIdentityField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds a permission level for each delegated folder: calendar, tasks, inbox, contacts, notes
    ''' and journal. Every level is an enum paired with its own Specified flag, so an object can
    ''' carry levels for only some folders and leave the rest out of the XML entirely.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class DelegatePermissionsType

        ''' <summary>
        ''' Defaults to the enum's zero value. That value is sent only after
        ''' CalendarFolderPermissionLevelSpecified is set to True; otherwise the calendar level is
        ''' left out.
        ''' </summary>
        Private calendarFolderPermissionLevelField As DelegateFolderPermissionLevelType

        Private calendarFolderPermissionLevelFieldSpecified As Boolean

        Private tasksFolderPermissionLevelField As DelegateFolderPermissionLevelType

        Private tasksFolderPermissionLevelFieldSpecified As Boolean

        Private inboxFolderPermissionLevelField As DelegateFolderPermissionLevelType

        Private inboxFolderPermissionLevelFieldSpecified As Boolean

        Private contactsFolderPermissionLevelField As DelegateFolderPermissionLevelType

        Private contactsFolderPermissionLevelFieldSpecified As Boolean

        Private notesFolderPermissionLevelField As DelegateFolderPermissionLevelType

        Private notesFolderPermissionLevelFieldSpecified As Boolean

        Private journalFolderPermissionLevelField As DelegateFolderPermissionLevelType

        Private journalFolderPermissionLevelFieldSpecified As Boolean

        Public Property CalendarFolderPermissionLevel() As DelegateFolderPermissionLevelType
            Get
                Return Me.calendarFolderPermissionLevelField
            End Get
            Set(ByVal value As DelegateFolderPermissionLevelType)
                Me.calendarFolderPermissionLevelField = value
            End Set
        End Property

        ''' <summary>
        ''' Gates CalendarFolderPermissionLevel. Setting the level alone changes nothing on the
        ''' wire, and on read a False here means the calendar level was not supplied.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property CalendarFolderPermissionLevelSpecified() As Boolean
            Get
                Return Me.calendarFolderPermissionLevelFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.calendarFolderPermissionLevelFieldSpecified = value
            End Set
        End Property

        Public Property TasksFolderPermissionLevel() As DelegateFolderPermissionLevelType
            Get
                Return Me.tasksFolderPermissionLevelField
            End Get
            Set(ByVal value As DelegateFolderPermissionLevelType)
                Me.tasksFolderPermissionLevelField = value
            End Set
        End Property

        ''' <summary>
        ''' Gates TasksFolderPermissionLevel in the same way as the calendar flag.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property TasksFolderPermissionLevelSpecified() As Boolean
            Get
                Return Me.tasksFolderPermissionLevelFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.tasksFolderPermissionLevelFieldSpecified = value
            End Set
        End Property

        Public Property InboxFolderPermissionLevel() As DelegateFolderPermissionLevelType
            Get
                Return Me.inboxFolderPermissionLevelField
            End Get
            Set(ByVal value As DelegateFolderPermissionLevelType)
                Me.inboxFolderPermissionLevelField = value
            End Set
        End Property

        ''' <summary>
        ''' Gates InboxFolderPermissionLevel. A missing inbox element leaves both this flag and the
        ''' level at their defaults.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property InboxFolderPermissionLevelSpecified() As Boolean
            Get
                Return Me.inboxFolderPermissionLevelFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.inboxFolderPermissionLevelFieldSpecified = value
            End Set
        End Property

        Public Property ContactsFolderPermissionLevel() As DelegateFolderPermissionLevelType
            Get
                Return Me.contactsFolderPermissionLevelField
            End Get
            Set(ByVal value As DelegateFolderPermissionLevelType)
                Me.contactsFolderPermissionLevelField = value
            End Set
        End Property

        ''' <summary>
        ''' Gates ContactsFolderPermissionLevel in the same way.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property ContactsFolderPermissionLevelSpecified() As Boolean
            Get
                Return Me.contactsFolderPermissionLevelFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.contactsFolderPermissionLevelFieldSpecified = value
            End Set
        End Property

        Public Property NotesFolderPermissionLevel() As DelegateFolderPermissionLevelType
            Get
                Return Me.notesFolderPermissionLevelField
            End Get
            Set(ByVal value As DelegateFolderPermissionLevelType)
                Me.notesFolderPermissionLevelField = value
            End Set
        End Property

        ''' <summary>
        ''' Gates NotesFolderPermissionLevel in the same way.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property NotesFolderPermissionLevelSpecified() As Boolean
            Get
                Return Me.notesFolderPermissionLevelFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.notesFolderPermissionLevelFieldSpecified = value
            End Set
        End Property

        Public Property JournalFolderPermissionLevel() As DelegateFolderPermissionLevelType
            Get
                Return Me.journalFolderPermissionLevelField
            End Get
            Set(ByVal value As DelegateFolderPermissionLevelType)
                Me.journalFolderPermissionLevelField = value
            End Set
        End Property

        ''' <summary>
        ''' Gates JournalFolderPermissionLevel in the same way.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property JournalFolderPermissionLevelSpecified() As Boolean
            Get
                Return Me.journalFolderPermissionLevelFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.journalFolderPermissionLevelFieldSpecified = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Adds nothing to the base. A separate class lets the serializer map the update-delegate
    ''' response element to its own type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class UpdateDelegateResponseMessageType
        Inherits BaseDelegateResponseMessageType
    End Class

    ''' <summary>
    ''' Adds nothing to the base. A separate class lets the serializer map the remove-delegate
    ''' response element to its own type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class RemoveDelegateResponseMessageType
        Inherits BaseDelegateResponseMessageType
    End Class

    ''' <summary>
    ''' Adds nothing to the base. A separate class lets the serializer map the add-delegate response
    ''' element to its own type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class AddDelegateResponseMessageType
        Inherits BaseDelegateResponseMessageType
    End Class

    ''' <summary>
    ''' The only delegate response that adds a member of its own: how meeting requests are
    ''' delivered, as an enum that is written only when DeliverMeetingRequestsSpecified is True.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class GetDelegateResponseMessageType
        Inherits BaseDelegateResponseMessageType

        Private deliverMeetingRequestsField As DeliverMeetingRequestsType

        Private deliverMeetingRequestsFieldSpecified As Boolean

        Public Property DeliverMeetingRequests() As DeliverMeetingRequestsType
            Get
                Return Me.deliverMeetingRequestsField
            End Get
            Set(ByVal value As DeliverMeetingRequestsType)
                Me.deliverMeetingRequestsField = value
            End Set
        End Property

        ''' <summary>
        ''' On read, stays False when the response has no DeliverMeetingRequests element, and in
        ''' that case DeliverMeetingRequests holds only the enum's zero value, not a value from the
        ''' response.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property DeliverMeetingRequestsSpecified() As Boolean
            Get
                Return Me.deliverMeetingRequestsFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.deliverMeetingRequestsFieldSpecified = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Carries one converted identifier. The property is typed as the abstract AlternateIdBaseType,
    ''' so the object it holds is one of the subclasses registered on that base, told apart in the
    ''' XML by xsi:type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class ConvertIdResponseMessageType
        Inherits ResponseMessageType

        ''' <summary>
        ''' Cast or type-check this to AlternateIdType, AlternatePublicFolderIdType or
        ''' AlternatePublicFolderItemIdType before reading subclass members.
        ''' </summary>
        Private alternateIdField As AlternateIdBaseType

        Public Property AlternateId() As AlternateIdBaseType
            Get
                Return Me.alternateIdField
            End Get
            Set(ByVal value As AlternateIdBaseType)
                Me.alternateIdField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Abstract base for converted identifiers. Format is written as an XML attribute, and the
    ''' three XmlInclude entries register the subclasses so that a reference typed as this base can
    ''' hold any of them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types"), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(AlternateIdType)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(AlternatePublicFolderIdType)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(AlternatePublicFolderItemIdType))> _
    Public MustInherit Class AlternateIdBaseType

        Private formatField As IdFormatType

        ''' <summary>
        ''' As an attribute with no Specified flag, Format is always written; if never set, it goes
        ''' out as the enum's zero value.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property Format() As IdFormatType
            Get
                Return Me.formatField
            End Get
            Set(ByVal value As IdFormatType)
                Me.formatField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A public-folder identifier held in a FolderId attribute. It also serves as the base of
    ''' AlternatePublicFolderItemIdType, so it repeats that XmlInclude here, and an item id
    ''' therefore carries Format, FolderId and ItemId, all as attributes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types"), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(AlternatePublicFolderItemIdType))> _
    Public Class AlternatePublicFolderIdType
        Inherits AlternateIdBaseType

        Private folderIdField As String

        ''' <summary>
        ''' A string attribute; when it is Nothing, the attribute is omitted rather than written
        ''' empty.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property FolderId() As String
            Get
                Return Me.folderIdField
            End Get
            Set(ByVal value As String)
                Me.folderIdField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Adds an ItemId attribute on top of FolderId and Format, so one element names both the folder
    ''' and the item within it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class AlternatePublicFolderItemIdType
        Inherits AlternatePublicFolderIdType

        Private itemIdField As String

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property ItemId() As String
            Get
                Return Me.itemIdField
            End Get
            Set(ByVal value As String)
                Me.itemIdField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' An identifier scoped to a mailbox. Id and Mailbox are string attributes that are omitted
    ''' when Nothing, and IsArchive is an optional attribute gated by IsArchiveSpecified.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class AlternateIdType
        Inherits AlternateIdBaseType

        Private idField As String

        Private mailboxField As String

        Private isArchiveField As Boolean

        Private isArchiveFieldSpecified As Boolean

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property Id() As String
            Get
                Return Me.idField
            End Get
            Set(ByVal value As String)
                Me.idField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property Mailbox() As String
            Get
                Return Me.mailboxField
            End Get
            Set(ByVal value As String)
                Me.mailboxField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property IsArchive() As Boolean
            Get
                Return Me.isArchiveField
            End Get
            Set(ByVal value As Boolean)
                Me.isArchiveField = value
            End Set
        End Property

        ''' <summary>
        ''' The Specified convention applies to attributes too: while this is False, no IsArchive
        ''' attribute appears even when IsArchive is True.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property IsArchiveSpecified() As Boolean
            Get
                Return Me.isArchiveFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.isArchiveFieldSpecified = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds the result of one synchronization pass: a SyncState string, whether this batch
    ''' includes the last item in the range, and the changes themselves. The class only stores
    ''' SyncState and never interprets it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class SyncFolderItemsResponseMessageType
        Inherits ResponseMessageType

        Private syncStateField As String

        Private includesLastItemInRangeField As Boolean

        Private includesLastItemInRangeFieldSpecified As Boolean

        Private changesField As SyncFolderItemsChangesType

        Public Property SyncState() As String
            Get
                Return Me.syncStateField
            End Get
            Set(ByVal value As String)
                Me.syncStateField = value
            End Set
        End Property

        Public Property IncludesLastItemInRange() As Boolean
            Get
                Return Me.includesLastItemInRangeField
            End Get
            Set(ByVal value As Boolean)
                Me.includesLastItemInRangeField = value
            End Set
        End Property

        ''' <summary>
        ''' Check this before reading IncludesLastItemInRange. When the element is absent, that
        ''' property stays False, and without this flag an absent element cannot be told apart from
        ''' an explicit False.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property IncludesLastItemInRangeSpecified() As Boolean
            Get
                Return Me.includesLastItemInRangeFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.includesLastItemInRangeFieldSpecified = value
            End Set
        End Property

        Public Property Changes() As SyncFolderItemsChangesType
            Get
                Return Me.changesField
            End Get
            Set(ByVal value As SyncFolderItemsChangesType)
                Me.changesField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' An ordered list of mixed change records. Items and ItemsElementName are parallel arrays: the
    ''' entry at index i of ItemsElementName names the XML element used for Items(i). This is
    ''' required because Create and Update share SyncFolderItemsCreateOrUpdateType, so the object's
    ''' type alone cannot choose the element name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class SyncFolderItemsChangesType

        ''' <summary>
        ''' Holds SyncFolderItemsCreateOrUpdateType, SyncFolderItemsDeleteType or
        ''' SyncFolderItemsReadFlagType objects, in document order.
        ''' </summary>
        Private itemsField() As Object

        Private itemsElementNameField() As ItemsChoiceType2

        ''' <summary>
        ''' On write, the serializer takes each item's element name from ItemsElementName at the
        ''' same index; on read, it fills both arrays together. For example, Items holding a create
        ''' record and then a delete record needs ItemsElementName holding the Create and Delete
        ''' choices in that same order, so the two arrays must stay the same length and aligned.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("ReadFlagChange", GetType(SyncFolderItemsReadFlagType)), _
         System.Xml.Serialization.XmlElementAttribute("Update", GetType(SyncFolderItemsCreateOrUpdateType)), _
         System.Xml.Serialization.XmlElementAttribute("Create", GetType(SyncFolderItemsCreateOrUpdateType)), _
         System.Xml.Serialization.XmlElementAttribute("Delete", GetType(SyncFolderItemsDeleteType)), _
         System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")> _
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(ByVal value As Object())
                Me.itemsField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlIgnore keeps the choice array itself out of the XML; its contents appear only as the
        ''' element names given to Items.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute(), _
         System.Xml.Serialization.XmlElementAttribute("ItemsElementName")> _
        Public Property ItemsElementName() As ItemsChoiceType2()
            Get
                Return Me.itemsElementNameField
            End Get
            Set(ByVal value As ItemsChoiceType2())
                Me.itemsElementNameField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Wraps a single created or updated item. On read, the element name decides which ItemType
    ''' subclass is built; on write, the object's runtime type decides the element name. The Create
    ''' or Update element around it is chosen by the enclosing choice array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class SyncFolderItemsCreateOrUpdateType

        Private itemField As ItemType

        ''' <summary>
        ''' The serializer matches the object's exact runtime type against this list: a plain
        ''' ItemType goes out as Item, and a ContactItemType as Contact. A runtime type that is not
        ''' listed here cannot be written through this property.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("MeetingResponse", GetType(MeetingResponseMessageType)), _
         System.Xml.Serialization.XmlElementAttribute("Task", GetType(TaskType)), _
         System.Xml.Serialization.XmlElementAttribute("MeetingMessage", GetType(MeetingMessageType)), _
         System.Xml.Serialization.XmlElementAttribute("MeetingCancellation", GetType(MeetingCancellationMessageType)), _
         System.Xml.Serialization.XmlElementAttribute("Item", GetType(ItemType)), _
         System.Xml.Serialization.XmlElementAttribute("DistributionList", GetType(DistributionListType)), _
         System.Xml.Serialization.XmlElementAttribute("Contact", GetType(ContactItemType)), _
         System.Xml.Serialization.XmlElementAttribute("CalendarItem", GetType(CalendarItemType)), _
         System.Xml.Serialization.XmlElementAttribute("PostItem", GetType(PostItemType)), _
         System.Xml.Serialization.XmlElementAttribute("MeetingRequest", GetType(MeetingRequestMessageType)), _
         System.Xml.Serialization.XmlElementAttribute("SharingMessage", GetType(SharingMessageType)), _
         System.Xml.Serialization.XmlElementAttribute("RoleMember", GetType(RoleMemberItemType)), _
         System.Xml.Serialization.XmlElementAttribute("Network", GetType(NetworkItemType)), _
         System.Xml.Serialization.XmlElementAttribute("Person", GetType(AbchPersonItemType)), _
         System.Xml.Serialization.XmlElementAttribute("Message", GetType(MessageType))> _
        Public Property Item() As ItemType
            Get
                Return Me.itemField
            End Get
            Set(ByVal value As ItemType)
                Me.itemField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A deletion record that carries only the removed item's id, with no item content.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class SyncFolderItemsDeleteType

        Private itemIdField As ItemIdType

        Public Property ItemId() As ItemIdType
            Get
                Return Me.itemIdField
            End Get
            Set(ByVal value As ItemIdType)
                Me.itemIdField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A read-state change: the item's id plus the new IsRead value.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class SyncFolderItemsReadFlagType

        Private itemIdField As ItemIdType

        ''' <summary>
        ''' Has no Specified companion, so it is always written, and it reads back as False when the
        ''' IsRead element is missing.
        ''' </summary>
        Private isReadField As Boolean

        Public Property ItemId() As ItemIdType
            Get
                Return Me.itemIdField
            End Get
            Set(ByVal value As ItemIdType)
                Me.itemIdField = value
            End Set
        End Property

        Public Property IsRead() As Boolean
            Get
                Return Me.isReadField
            End Get
            Set(ByVal value As Boolean)
                Me.isReadField = value
            End Set
        End Property
    End Class

End Namespace
