' Holds XML-serializable data classes bound to the types namespace named in each XmlType
' attribute, so that XmlSerializer can read and write request and response elements. Each class
' keeps one private backing field per public property, and its accessors only read or assign that
' field without checking anything. XmlSerializer reads public read/write properties, so the
' property names become the element names. For several value-type properties, a companion Boolean
' "Specified" property marked XmlIgnore decides whether the element is written at all.
' FileItemType, DocumentFileItemType, DelveItemType, OneDriveItemType and BulkActionItemType
' extend ItemType, so ItemType's serialized members come before their own.
Imports System.Xml
Imports System.Web.Services
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Web.Services.Protocols

Namespace EWS
''' <summary>
''' Serializable lets runtime serialization copy the private fields, and DebuggerStepThrough makes
''' the debugger step over the accessor bodies. XmlType places the type in the namespace URI given
''' there; the element names must match that schema, so renaming a property changes the XML the
''' other side sees.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Public Class RightsManagementLicenseDataType
    Inherits Object
    
    ''' <summary>
    ''' Integer status code whose meaning is not defined here; it defaults to 0 and is only written
    ''' when the companion flag below is True.
    ''' </summary>
    Private rightsManagedMessageDecryptionStatusField As Integer
    
    ''' <summary>
    ''' Backs RightsManagedMessageDecryptionStatusSpecified. XmlSerializer uses a "Specified" member
    ''' to decide whether an optional value-type element is present, because an Integer cannot be
    ''' Nothing.
    ''' </summary>
    Private rightsManagedMessageDecryptionStatusFieldSpecified As Boolean
    
    ''' <summary>
    ''' String members need no companion flag. When the value is Nothing, XmlSerializer omits the
    ''' element, and when it deserializes, an absent element leaves the field Nothing.
    ''' </summary>
    Private rmsTemplateIdField As String
    
    Private templateNameField As String
    
    Private templateDescriptionField As String
    
    Private editAllowedField As Boolean
    
    Private editAllowedFieldSpecified As Boolean
    
    Private replyAllowedField As Boolean
    
    Private replyAllowedFieldSpecified As Boolean
    
    Private replyAllAllowedField As Boolean
    
    Private replyAllAllowedFieldSpecified As Boolean
    
    Private forwardAllowedField As Boolean
    
    Private forwardAllowedFieldSpecified As Boolean
    
    Private modifyRecipientsAllowedField As Boolean
    
    Private modifyRecipientsAllowedFieldSpecified As Boolean
    
    Private extractAllowedField As Boolean
    
    Private extractAllowedFieldSpecified As Boolean
    
    Private printAllowedField As Boolean
    
    Private printAllowedFieldSpecified As Boolean
    
    Private exportAllowedField As Boolean
    
    Private exportAllowedFieldSpecified As Boolean
    
    Private programmaticAccessAllowedField As Boolean
    
    Private programmaticAccessAllowedFieldSpecified As Boolean
    
    Private isOwnerField As Boolean
    
    Private isOwnerFieldSpecified As Boolean
    
    Private contentOwnerField As String
    
    ''' <summary>
    ''' Kept as a raw String, so no date parsing or format check happens in either direction.
    ''' Callers must parse it, and must supply text the receiver accepts.
    ''' </summary>
    Private contentExpiryDateField As String
    
    ''' <summary>
    ''' Assigning this alone does not cause the element to be written. Also set
    ''' RightsManagedMessageDecryptionStatusSpecified to True; otherwise the value stays local even
    ''' when it is nonzero.
    ''' </summary>
    Public Property RightsManagedMessageDecryptionStatus() As Integer
        Get
            Return Me.rightsManagedMessageDecryptionStatusField
        End Get
        Set
            Me.rightsManagedMessageDecryptionStatusField = value
        End Set
    End Property
    
    ''' <summary>
    ''' XmlIgnore keeps this flag out of the XML. XmlSerializer sets it to True while deserializing
    ''' when the element is present. When it is False, a read value of 0 means the element was
    ''' absent, not a real 0.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property RightsManagedMessageDecryptionStatusSpecified() As Boolean
        Get
            Return Me.rightsManagedMessageDecryptionStatusFieldSpecified
        End Get
        Set
            Me.rightsManagedMessageDecryptionStatusFieldSpecified = value
        End Set
    End Property
    
    Public Property RmsTemplateId() As String
        Get
            Return Me.rmsTemplateIdField
        End Get
        Set
            Me.rmsTemplateIdField = value
        End Set
    End Property
    
    Public Property TemplateName() As String
        Get
            Return Me.templateNameField
        End Get
        Set
            Me.templateNameField = value
        End Set
    End Property
    
    Public Property TemplateDescription() As String
        Get
            Return Me.templateDescriptionField
        End Get
        Set
            Me.templateDescriptionField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Each permission Boolean from here through IsOwner follows the same pairing. A False that is
    ''' only default cannot be told apart from an explicit False unless the matching Specified flag
    ''' is checked. For example, sending EditAllowed = False with EditAllowedSpecified = False
    ''' writes nothing.
    ''' </summary>
    Public Property EditAllowed() As Boolean
        Get
            Return Me.editAllowedField
        End Get
        Set
            Me.editAllowedField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Like every Specified flag in this class, this one starts as False, so a new instance
    ''' serializes with none of the permission elements until the caller sets each flag.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property EditAllowedSpecified() As Boolean
        Get
            Return Me.editAllowedFieldSpecified
        End Get
        Set
            Me.editAllowedFieldSpecified = value
        End Set
    End Property
    
    Public Property ReplyAllowed() As Boolean
        Get
            Return Me.replyAllowedField
        End Get
        Set
            Me.replyAllowedField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ReplyAllowedSpecified() As Boolean
        Get
            Return Me.replyAllowedFieldSpecified
        End Get
        Set
            Me.replyAllowedFieldSpecified = value
        End Set
    End Property
    
    Public Property ReplyAllAllowed() As Boolean
        Get
            Return Me.replyAllAllowedField
        End Get
        Set
            Me.replyAllAllowedField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ReplyAllAllowedSpecified() As Boolean
        Get
            Return Me.replyAllAllowedFieldSpecified
        End Get
        Set
            Me.replyAllAllowedFieldSpecified = value
        End Set
    End Property
    
    Public Property ForwardAllowed() As Boolean
        Get
            Return Me.forwardAllowedField
        End Get
        Set
            Me.forwardAllowedField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ForwardAllowedSpecified() As Boolean
        Get
            Return Me.forwardAllowedFieldSpecified
        End Get
        Set
            Me.forwardAllowedFieldSpecified = value
        End Set
    End Property
    
    Public Property ModifyRecipientsAllowed() As Boolean
        Get
            Return Me.modifyRecipientsAllowedField
        End Get
        Set
            Me.modifyRecipientsAllowedField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ModifyRecipientsAllowedSpecified() As Boolean
        Get
            Return Me.modifyRecipientsAllowedFieldSpecified
        End Get
        Set
            Me.modifyRecipientsAllowedFieldSpecified = value
        End Set
    End Property
    
    Public Property ExtractAllowed() As Boolean
        Get
            Return Me.extractAllowedField
        End Get
        Set
            Me.extractAllowedField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ExtractAllowedSpecified() As Boolean
        Get
            Return Me.extractAllowedFieldSpecified
        End Get
        Set
            Me.extractAllowedFieldSpecified = value
        End Set
    End Property
    
    Public Property PrintAllowed() As Boolean
        Get
            Return Me.printAllowedField
        End Get
        Set
            Me.printAllowedField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property PrintAllowedSpecified() As Boolean
        Get
            Return Me.printAllowedFieldSpecified
        End Get
        Set
            Me.printAllowedFieldSpecified = value
        End Set
    End Property
    
    Public Property ExportAllowed() As Boolean
        Get
            Return Me.exportAllowedField
        End Get
        Set
            Me.exportAllowedField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ExportAllowedSpecified() As Boolean
        Get
            Return Me.exportAllowedFieldSpecified
        End Get
        Set
            Me.exportAllowedFieldSpecified = value
        End Set
    End Property
    
    Public Property ProgrammaticAccessAllowed() As Boolean
        Get
            Return Me.programmaticAccessAllowedField
        End Get
        Set
            Me.programmaticAccessAllowedField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ProgrammaticAccessAllowedSpecified() As Boolean
        Get
            Return Me.programmaticAccessAllowedFieldSpecified
        End Get
        Set
            Me.programmaticAccessAllowedFieldSpecified = value
        End Set
    End Property
    
    ''' <summary>
    ''' IsOwner is the last paired Boolean. The two String members after it carry no flag and
    ''' disappear from the output when they are Nothing.
    ''' </summary>
    Public Property IsOwner() As Boolean
        Get
            Return Me.isOwnerField
        End Get
        Set
            Me.isOwnerField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property IsOwnerSpecified() As Boolean
        Get
            Return Me.isOwnerFieldSpecified
        End Get
        Set
            Me.isOwnerFieldSpecified = value
        End Set
    End Property
    
    ''' <summary>
    ''' Free text with no format enforced here.
    ''' </summary>
    Public Property ContentOwner() As String
        Get
            Return Me.contentOwnerField
        End Get
        Set
            Me.contentOwnerField = value
        End Set
    End Property
    
    Public Property ContentExpiryDate() As String
        Get
            Return Me.contentExpiryDateField
        End Get
        Set
            Me.contentExpiryDateField = value
        End Set
    End Property
End Class

''' <summary>
''' Holds a single Boolean with no Specified companion, so XmlSerializer always writes IsMentioned,
''' and an unset instance sends False.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Public Class MentionsPreviewType
    Inherits Object
    
    ''' <summary>
    ''' Defaults to False. Because no companion flag exists, deserialization cannot show whether the
    ''' element was missing or explicitly false.
    ''' </summary>
    Private isMentionedField As Boolean
    
    Public Property IsMentioned() As Boolean
        Get
            Return Me.isMentionedField
        End Get
        Set
            Me.isMentionedField = value
        End Set
    End Property
End Class

''' <summary>
''' Id, CreatedBy, CreatedDateTime, ServerCreatedDateTime, DeepLink and Application appear here and
''' again in AppliedHashtagType and LikeType. No shared base class holds them, so code that handles
''' all three must reach each type's properties separately.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Public Class MentionActionType
    Inherits Object
    
    Private idField As String
    
    ''' <summary>
    ''' Nested complex value, serialized as a child element with EmailAddressExtendedType's own
    ''' members. When it is Nothing, the element is omitted.
    ''' </summary>
    Private createdByField As EmailAddressExtendedType
    
    ''' <summary>
    ''' Both timestamps are plain strings, so nothing here compares or orders them; any ordering by
    ''' time needs the caller to parse them first.
    ''' </summary>
    Private createdDateTimeField As String
    
    Private serverCreatedDateTimeField As String
    
    Private deepLinkField As String
    
    Private applicationField As String
    
    ''' <summary>
    ''' Same type as CreatedBy but a separate reference. Assigning one object to both makes both
    ''' properties share it in memory, while serialization writes two copies.
    ''' </summary>
    Private mentionedField As EmailAddressExtendedType
    
    Private mentionTextField As String
    
    Private clientReferenceField As String
    
    Public Property Id() As String
        Get
            Return Me.idField
        End Get
        Set
            Me.idField = value
        End Set
    End Property
    
    Public Property CreatedBy() As EmailAddressExtendedType
        Get
            Return Me.createdByField
        End Get
        Set
            Me.createdByField = value
        End Set
    End Property
    
    Public Property CreatedDateTime() As String
        Get
            Return Me.createdDateTimeField
        End Get
        Set
            Me.createdDateTimeField = value
        End Set
    End Property
    
    Public Property ServerCreatedDateTime() As String
        Get
            Return Me.serverCreatedDateTimeField
        End Get
        Set
            Me.serverCreatedDateTimeField = value
        End Set
    End Property
    
    Public Property DeepLink() As String
        Get
            Return Me.deepLinkField
        End Get
        Set
            Me.deepLinkField = value
        End Set
    End Property
    
    Public Property Application() As String
        Get
            Return Me.applicationField
        End Get
        Set
            Me.applicationField = value
        End Set
    End Property
    
    Public Property Mentioned() As EmailAddressExtendedType
        Get
            Return Me.mentionedField
        End Get
        Set
            Me.mentionedField = value
        End Set
    End Property
    
    Public Property MentionText() As String
        Get
            Return Me.mentionTextField
        End Get
        Set
            Me.mentionTextField = value
        End Set
    End Property
    
    Public Property ClientReference() As String
        Get
            Return Me.clientReferenceField
        End Get
        Set
            Me.clientReferenceField = value
        End Set
    End Property
End Class

''' <summary>
''' Has the same six leading members as MentionActionType, plus the tag text and two flags. Both
''' flags lack Specified companions, so they are always written.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Public Class AppliedHashtagType
    Inherits Object
    
    Private idField As String
    
    Private createdByField As EmailAddressExtendedType
    
    Private createdDateTimeField As String
    
    Private serverCreatedDateTimeField As String
    
    Private deepLinkField As String
    
    Private applicationField As String
    
    Private tagField As String
    
    ''' <summary>
    ''' Always serialized; an instance built without setting these reports False for both.
    ''' </summary>
    Private isAutoTaggedField As Boolean
    
    Private isInlinedField As Boolean
    
    Public Property Id() As String
        Get
            Return Me.idField
        End Get
        Set
            Me.idField = value
        End Set
    End Property
    
    Public Property CreatedBy() As EmailAddressExtendedType
        Get
            Return Me.createdByField
        End Get
        Set
            Me.createdByField = value
        End Set
    End Property
    
    Public Property CreatedDateTime() As String
        Get
            Return Me.createdDateTimeField
        End Get
        Set
            Me.createdDateTimeField = value
        End Set
    End Property
    
    Public Property ServerCreatedDateTime() As String
        Get
            Return Me.serverCreatedDateTimeField
        End Get
        Set
            Me.serverCreatedDateTimeField = value
        End Set
    End Property
    
    Public Property DeepLink() As String
        Get
            Return Me.deepLinkField
        End Get
        Set
            Me.deepLinkField = value
        End Set
    End Property
    
    Public Property Application() As String
        Get
            Return Me.applicationField
        End Get
        Set
            Me.applicationField = value
        End Set
    End Property
    
    Public Property Tag() As String
        Get
            Return Me.tagField
        End Get
        Set
            Me.tagField = value
        End Set
    End Property
    
    Public Property IsAutoTagged() As Boolean
        Get
            Return Me.isAutoTaggedField
        End Get
        Set
            Me.isAutoTaggedField = value
        End Set
    End Property
    
    Public Property IsInlined() As Boolean
        Get
            Return Me.isInlinedField
        End Get
        Set
            Me.isInlinedField = value
        End Set
    End Property
End Class

''' <summary>
''' Wraps only a list of tag strings. The array carries no ids or authors, unlike the per-tag
''' AppliedHashtagType records.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Public Class AppliedHashtagsPreviewType
    Inherits Object
    
    Private hashtagsField() As String
    
    ''' <summary>
    ''' XmlArrayItem writes a Hashtags wrapper element with one "String" child per entry.
    ''' IsNullable:=false means entries that are Nothing are not written as nil elements. When the
    ''' whole array is Nothing, the wrapper is omitted; when it is empty, the wrapper is written
    ''' with no children.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("String", IsNullable:=false)>  _
    Public Property Hashtags() As String()
        Get
            Return Me.hashtagsField
        End Get
        Set
            Me.hashtagsField = value
        End Set
    End Property
End Class

''' <summary>
''' Holds only the six members shared with MentionActionType and AppliedHashtagType, with no
''' like-specific data.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Public Class LikeType
    Inherits Object
    
    Private idField As String
    
    Private createdByField As EmailAddressExtendedType
    
    Private createdDateTimeField As String
    
    Private serverCreatedDateTimeField As String
    
    Private deepLinkField As String
    
    Private applicationField As String
    
    Public Property Id() As String
        Get
            Return Me.idField
        End Get
        Set
            Me.idField = value
        End Set
    End Property
    
    Public Property CreatedBy() As EmailAddressExtendedType
        Get
            Return Me.createdByField
        End Get
        Set
            Me.createdByField = value
        End Set
    End Property
    
    Public Property CreatedDateTime() As String
        Get
            Return Me.createdDateTimeField
        End Get
        Set
            Me.createdDateTimeField = value
        End Set
    End Property
    
    Public Property ServerCreatedDateTime() As String
        Get
            Return Me.serverCreatedDateTimeField
        End Get
        Set
            Me.serverCreatedDateTimeField = value
        End Set
    End Property
    
    Public Property DeepLink() As String
        Get
            Return Me.deepLinkField
        End Get
        Set
            Me.deepLinkField = value
        End Set
    End Property
    
    Public Property Application() As String
        Get
            Return Me.applicationField
        End Get
        Set
            Me.applicationField = value
        End Set
    End Property
End Class

''' <summary>
''' A lone Integer count with no Specified flag, so 0 is always written when the count is unset.
''' Nothing here ties this count to how many LikeType records exist.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Public Class LikesPreviewType
    Inherits Object
    
    ''' <summary>
    ''' Not validated; a negative value would be serialized as given.
    ''' </summary>
    Private likeCountField As Integer
    
    Public Property LikeCount() As Integer
        Get
            Return Me.likeCountField
        End Get
        Set
            Me.likeCountField = value
        End Set
    End Property
End Class

''' <summary>
''' Adds one string identifier to everything inherited from ItemType. When it is Nothing, only the
''' inherited elements are written.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Public Class DelveItemType
    Inherits ItemType
    
    Private graphNodeLogicalIdField As String
    
    Public Property GraphNodeLogicalId() As String
        Get
            Return Me.graphNodeLogicalIdField
        End Get
        Set
            Me.graphNodeLogicalIdField = value
        End Set
    End Property
End Class

''' <summary>
''' XmlInclude registers DocumentFileItemType with the serializer. A derived instance placed where a
''' FileItemType is expected can then be written with an xsi:type marker and read back as the
''' derived class. Without it, serializing such an instance raises InvalidOperationException.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(DocumentFileItemType))>  _
Public Class FileItemType
    Inherits ItemType
    
    Private fileNameField As String
    
    Private fileExtensionField As String
    
    ''' <summary>
    ''' Long size value; FileSizeSpecified governs whether it is emitted, so a real size of 0 also
    ''' needs the flag set.
    ''' </summary>
    Private fileSizeField As Long
    
    Private fileSizeFieldSpecified As Boolean
    
    Private fileCreatedTimeField As String
    
    Private fileModifiedTimeField As String
    
    Private storageProviderContextField As String
    
    Private fileIDField As String
    
    Private itemReferenceIdField As String
    
    Private referenceIdField As String
    
    Private senderField As String
    
    Private itemReceivedTimeField As String
    
    Private itemPathField As String
    
    Private itemSentTimeField As String
    
    ''' <summary>
    ''' Backs FileContexts, which is serialized as a wrapper of "String" child elements in the same
    ''' way as Hashtags.
    ''' </summary>
    Private fileContextsField() As String
    
    Private visualizationContainerUrlField As String
    
    Private visualizationContainerTitleField As String
    
    Private visualizationAccessUrlField As String
    
    Private referenceAttachmentProviderEndpointField As String
    
    Private referenceAttachmentProviderTypeField As String
    
    Private itemConversationIdField As String
    
    Private sharepointItemListIdField As String
    
    Private sharepointItemListItemIdField As String
    
    Private sharepointItemSiteIdField As String
    
    Private sharepointItemSitePathField As String
    
    Private sharepointItemWebIdField As String
    
    Private attachmentIdField As String
    
    ''' <summary>
    ''' Like the other String members of this class, FileName is emitted only when it is not
    ''' Nothing. The times here are raw strings too, so no member of this class parses or checks a
    ''' value.
    ''' </summary>
    Public Property FileName() As String
        Get
            Return Me.fileNameField
        End Get
        Set
            Me.fileNameField = value
        End Set
    End Property
    
    Public Property FileExtension() As String
        Get
            Return Me.fileExtensionField
        End Get
        Set
            Me.fileExtensionField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Setting FileSize does not set FileSizeSpecified. For example, FileSize = 2048 with the flag
    ''' left False produces no FileSize element.
    ''' </summary>
    Public Property FileSize() As Long
        Get
            Return Me.fileSizeField
        End Get
        Set
            Me.fileSizeField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Set to True by XmlSerializer when a FileSize element was read. Test it before trusting a
    ''' FileSize of 0.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property FileSizeSpecified() As Boolean
        Get
            Return Me.fileSizeFieldSpecified
        End Get
        Set
            Me.fileSizeFieldSpecified = value
        End Set
    End Property
    
    Public Property FileCreatedTime() As String
        Get
            Return Me.fileCreatedTimeField
        End Get
        Set
            Me.fileCreatedTimeField = value
        End Set
    End Property
    
    Public Property FileModifiedTime() As String
        Get
            Return Me.fileModifiedTimeField
        End Get
        Set
            Me.fileModifiedTimeField = value
        End Set
    End Property
    
    Public Property StorageProviderContext() As String
        Get
            Return Me.storageProviderContextField
        End Get
        Set
            Me.storageProviderContextField = value
        End Set
    End Property
    
    Public Property FileID() As String
        Get
            Return Me.fileIDField
        End Get
        Set
            Me.fileIDField = value
        End Set
    End Property
    
    Public Property ItemReferenceId() As String
        Get
            Return Me.itemReferenceIdField
        End Get
        Set
            Me.itemReferenceIdField = value
        End Set
    End Property
    
    Public Property ReferenceId() As String
        Get
            Return Me.referenceIdField
        End Get
        Set
            Me.referenceIdField = value
        End Set
    End Property
    
    Public Property Sender() As String
        Get
            Return Me.senderField
        End Get
        Set
            Me.senderField = value
        End Set
    End Property
    
    Public Property ItemReceivedTime() As String
        Get
            Return Me.itemReceivedTimeField
        End Get
        Set
            Me.itemReceivedTimeField = value
        End Set
    End Property
    
    Public Property ItemPath() As String
        Get
            Return Me.itemPathField
        End Get
        Set
            Me.itemPathField = value
        End Set
    End Property
    
    Public Property ItemSentTime() As String
        Get
            Return Me.itemSentTimeField
        End Get
        Set
            Me.itemSentTimeField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Entries that are Nothing are not written as nil "String" elements, because IsNullable is
    ''' false.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("String", IsNullable:=false)>  _
    Public Property FileContexts() As String()
        Get
            Return Me.fileContextsField
        End Get
        Set
            Me.fileContextsField = value
        End Set
    End Property
    
    Public Property VisualizationContainerUrl() As String
        Get
            Return Me.visualizationContainerUrlField
        End Get
        Set
            Me.visualizationContainerUrlField = value
        End Set
    End Property
    
    Public Property VisualizationContainerTitle() As String
        Get
            Return Me.visualizationContainerTitleField
        End Get
        Set
            Me.visualizationContainerTitleField = value
        End Set
    End Property
    
    Public Property VisualizationAccessUrl() As String
        Get
            Return Me.visualizationAccessUrlField
        End Get
        Set
            Me.visualizationAccessUrlField = value
        End Set
    End Property
    
    Public Property ReferenceAttachmentProviderEndpoint() As String
        Get
            Return Me.referenceAttachmentProviderEndpointField
        End Get
        Set
            Me.referenceAttachmentProviderEndpointField = value
        End Set
    End Property
    
    Public Property ReferenceAttachmentProviderType() As String
        Get
            Return Me.referenceAttachmentProviderTypeField
        End Get
        Set
            Me.referenceAttachmentProviderTypeField = value
        End Set
    End Property
    
    Public Property ItemConversationId() As String
        Get
            Return Me.itemConversationIdField
        End Get
        Set
            Me.itemConversationIdField = value
        End Set
    End Property
    
    Public Property SharepointItemListId() As String
        Get
            Return Me.sharepointItemListIdField
        End Get
        Set
            Me.sharepointItemListIdField = value
        End Set
    End Property
    
    Public Property SharepointItemListItemId() As String
        Get
            Return Me.sharepointItemListItemIdField
        End Get
        Set
            Me.sharepointItemListItemIdField = value
        End Set
    End Property
    
    Public Property SharepointItemSiteId() As String
        Get
            Return Me.sharepointItemSiteIdField
        End Get
        Set
            Me.sharepointItemSiteIdField = value
        End Set
    End Property
    
    Public Property SharepointItemSitePath() As String
        Get
            Return Me.sharepointItemSitePathField
        End Get
        Set
            Me.sharepointItemSitePathField = value
        End Set
    End Property
    
    Public Property SharepointItemWebId() As String
        Get
            Return Me.sharepointItemWebIdField
        End Get
        Set
            Me.sharepointItemWebIdField = value
        End Set
    End Property
    
    Public Property AttachmentId() As String
        Get
            Return Me.attachmentIdField
        End Get
        Set
            Me.attachmentIdField = value
        End Set
    End Property
End Class

''' <summary>
''' Extends FileItemType, so its three members come after all FileItemType and ItemType members.
''' This is the type that the XmlInclude on FileItemType lets the serializer recognize.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Public Class DocumentFileItemType
    Inherits FileItemType
    
    Private authorField() As String
    
    Private titleField As String
    
    Private lastModifiedByField As String
    
    ''' <summary>
    ''' Author is a string array, not a single name, and follows the same wrapper-of-"String" layout
    ''' and Nothing rules as FileContexts.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("String", IsNullable:=false)>  _
    Public Property Author() As String()
        Get
            Return Me.authorField
        End Get
        Set
            Me.authorField = value
        End Set
    End Property
    
    Public Property Title() As String
        Get
            Return Me.titleField
        End Get
        Set
            Me.titleField = value
        End Set
    End Property
    
    Public Property LastModifiedBy() As String
        Get
            Return Me.lastModifiedByField
        End Get
        Set
            Me.lastModifiedByField = value
        End Set
    End Property
End Class

''' <summary>
''' Adds one string identifier to the ItemType members; this element is omitted when the value is
''' Nothing.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Public Class OneDriveItemType
    Inherits ItemType
    
    Private resourceIdField As String
    
    Public Property ResourceId() As String
        Get
            Return Me.resourceIdField
        End Get
        Set
            Me.resourceIdField = value
        End Set
    End Property
End Class

''' <summary>
''' None of the value-type members here has a Specified companion, so all of them are always
''' serialized, including their defaults.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Public Class BulkActionItemType
    Inherits ItemType
    
    Private bulkActionTargetFolderIdField As FolderIdType
    
    ''' <summary>
    ''' Integer state code whose values are not defined here; an unset instance sends 0.
    ''' </summary>
    Private bulkActionStateField As Integer
    
    ''' <summary>
    ''' Typed as Date, unlike the string timestamps elsewhere in this file, so XmlSerializer writes
    ''' it in xs:dateTime form. An unset field is Date.MinValue and is still written, because it has
    ''' no Specified flag.
    ''' </summary>
    Private bulkActionSendTimeField As Date
    
    Private bulkActionStartTimeField As Date
    
    ''' <summary>
    ''' Counts are held as Double, not Integer, so a fractional value would serialize as given. A
    ''' progress ratio computed from ProcessedCount over TotalCount must handle a TotalCount of 0
    ''' itself.
    ''' </summary>
    Private bulkActionProcessedCountField As Double
    
    Private bulkActionTotalCountField As Double
    
    Private bulkActionClassField As String
    
    ''' <summary>
    ''' Nested FolderIdType element. It is omitted when Nothing, and it is the only reference-type
    ''' member here besides BulkActionClass.
    ''' </summary>
    Public Property BulkActionTargetFolderId() As FolderIdType
        Get
            Return Me.bulkActionTargetFolderIdField
        End Get
        Set
            Me.bulkActionTargetFolderIdField = value
        End Set
    End Property
    
    Public Property BulkActionState() As Integer
        Get
            Return Me.bulkActionStateField
        End Get
        Set
            Me.bulkActionStateField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Both Date properties have the same rule: a caller must assign them before serializing, or
    ''' the receiver gets Date.MinValue.
    ''' </summary>
    Public Property BulkActionSendTime() As Date
        Get
            Return Me.bulkActionSendTimeField
        End Get
        Set
            Me.bulkActionSendTimeField = value
        End Set
    End Property
    
    Public Property BulkActionStartTime() As Date
        Get
            Return Me.bulkActionStartTimeField
        End Get
        Set
            Me.bulkActionStartTimeField = value
        End Set
    End Property
    
    Public Property BulkActionProcessedCount() As Double
        Get
            Return Me.bulkActionProcessedCountField
        End Get
        Set
            Me.bulkActionProcessedCountField = value
        End Set
    End Property
    
    Public Property BulkActionTotalCount() As Double
        Get
            Return Me.bulkActionTotalCountField
        End Get
        Set
            Me.bulkActionTotalCountField = value
        End Set
    End Property
    
    Public Property BulkActionClass() As String
        Get
            Return Me.bulkActionClassField
        End Get
        Set
            Me.bulkActionClassField = value
        End Set
    End Property
End Class
End Namespace
