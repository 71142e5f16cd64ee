' Defines the request classes in the EWS namespace that XmlSerializer turns into request elements
' for folder, item, search, sync, conversation and sharing operations. Most of them derive from
' the abstract BaseRequestType, whose XmlInclude list registers the derived types so the
' serializer accepts them where the base type is declared. Paging views and response shapes attach
' to requests the same way, through BasePagingType, ItemResponseShapeType and
' FolderResponseShapeType. A caller builds a request by assigning properties, and for each
' optional value-type member must also set the matching Specified flag, because the serializer
' writes the value only while that flag is True. Properties store and return their fields without
' checks or copies, so arrays and shape objects stay shared with the caller.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Diagnostics
Imports System.Xml.Serialization

Namespace EWS
Partial Public Class UpdateFolderType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' Each entry is written as a FolderChange element inside one FolderChanges wrapper, and
    ''' IsNullable False drops Nothing entries on write. A Nothing array omits the wrapper entirely,
    ''' while an empty array writes an empty FolderChanges element.
    ''' </summary>
    Private folderChangesField() As FolderChangeType
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("FolderChange", IsNullable:=False)>  _
    Public Property FolderChanges() As FolderChangeType()
        Get
            Return Me.folderChangesField
        End Get
        Set
            Me.folderChangesField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class FolderChangeType
    
    ''' <summary>
    ''' Pairs one folder with its list of updates. Item is declared as BaseFolderIdType, and the two
    ''' XmlElement attributes choose the element name from the runtime type: a
    ''' DistinguishedFolderIdType instance is written as DistinguishedFolderId and a FolderIdType as
    ''' FolderId. On read, each name maps back to its type.
    ''' </summary>
    Private itemField As BaseFolderIdType
    
    ''' <summary>
    ''' Each entry is written as AppendToFolderField, SetFolderField or DeleteFolderField according
    ''' to its runtime type, all inside one Updates wrapper. The array order is therefore the order
    ''' in which the updates appear in the XML.
    ''' </summary>
    Private updatesField() As FolderChangeDescriptionType
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("DistinguishedFolderId", GetType(DistinguishedFolderIdType)),  _
     System.Xml.Serialization.XmlElementAttribute("FolderId", GetType(FolderIdType))>  _
    Public Property Item() As BaseFolderIdType
        Get
            Return Me.itemField
        End Get
        Set
            Me.itemField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("AppendToFolderField", GetType(AppendToFolderFieldType), IsNullable:=False),  _
     System.Xml.Serialization.XmlArrayItemAttribute("SetFolderField", GetType(SetFolderFieldType), IsNullable:=False),  _
     System.Xml.Serialization.XmlArrayItemAttribute("DeleteFolderField", GetType(DeleteFolderFieldType), IsNullable:=False)>  _
    Public Property Updates() As FolderChangeDescriptionType()
        Get
            Return Me.updatesField
        End Get
        Set
            Me.updatesField = value
        End Set
    End Property
End Class

Partial Public Class MoveFolderType
    Inherits BaseMoveCopyFolderType
    
    
End Class

Partial Public Class CopyFolderType
    Inherits BaseMoveCopyFolderType
    
    
End Class

Partial Public MustInherit Class BaseMoveCopyFolderType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' MoveFolderType and CopyFolderType inherit both members unchanged. A single ToFolderId is the
    ''' destination for every folder listed in FolderIds.
    ''' </summary>
    Private toFolderIdField As TargetFolderIdType
    
    ''' <summary>
    ''' Because XmlElement is applied to an array, no wrapper is written. Each entry appears
    ''' directly as a DistinguishedFolderId or FolderId element, chosen by its runtime type, and the
    ''' entries keep the array's order.
    ''' </summary>
    Private folderIdsField() As BaseFolderIdType
    
    '''<remarks/>
    Public Property ToFolderId() As TargetFolderIdType
        Get
            Return Me.toFolderIdField
        End Get
        Set
            Me.toFolderIdField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("DistinguishedFolderId", GetType(DistinguishedFolderIdType)),  _
     System.Xml.Serialization.XmlElementAttribute("FolderId", GetType(FolderIdType))>  _
    Public Property FolderIds() As BaseFolderIdType()
        Get
            Return Me.folderIdsField
        End Get
        Set
            Me.folderIdsField = value
        End Set
    End Property
End Class

Partial Public Class UpdateItemType
    
End Class

Partial Public Class EmptyFolderType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' An optional response shape; a Nothing value leaves the Shape element out.
    ''' </summary>
    Private shapeField As FolderResponseShapeType
    
    ''' <summary>
    ''' Because False is both the default and a legal value, the Boolean by itself cannot show
    ''' whether it was set; DeleteSubFoldersSpecified records that.
    ''' </summary>
    Private deleteSubFoldersField As Boolean
    
    ''' <summary>
    ''' XmlSerializer pairs this flag with DeleteSubFolders through the public
    ''' DeleteSubFoldersSpecified property. While it is False (the default), DeleteSubFolders = True
    ''' is still not sent.
    ''' </summary>
    Private deleteSubFoldersFieldSpecified As Boolean
    
    ''' <summary>
    ''' Uses the same unwrapped DistinguishedFolderId/FolderId element list as
    ''' BaseMoveCopyFolderType.FolderIds.
    ''' </summary>
    Private folderIdsField() As BaseFolderIdType
    
    '''<remarks/>
    Public Property Shape() As FolderResponseShapeType
        Get
            Return Me.shapeField
        End Get
        Set
            Me.shapeField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property DeleteSubFolders() As Boolean
        Get
            Return Me.deleteSubFoldersField
        End Get
        Set
            Me.deleteSubFoldersField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property DeleteSubFoldersSpecified() As Boolean
        Get
            Return Me.deleteSubFoldersFieldSpecified
        End Get
        Set
            Me.deleteSubFoldersFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("DistinguishedFolderId", GetType(DistinguishedFolderIdType)),  _
     System.Xml.Serialization.XmlElementAttribute("FolderId", GetType(FolderIdType))>  _
    Public Property FolderIds() As BaseFolderIdType()
        Get
            Return Me.folderIdsField
        End Get
        Set
            Me.folderIdsField = value
        End Set
    End Property
End Class

Partial Public Class DeleteFolderType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' DeleteType has no Specified partner and is always written; if never assigned, it carries the
    ''' enum's zero value.
    ''' </summary>
    Private deleteTypeField As DisposalType
    
    ''' <summary>
    ''' An unwrapped list: each folder id becomes a sibling element named by its runtime type.
    ''' </summary>
    Private folderIdsField() As BaseFolderIdType
    
    '''<remarks/>
    Public Property DeleteType() As DisposalType
        Get
            Return Me.deleteTypeField
        End Get
        Set
            Me.deleteTypeField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("DistinguishedFolderId", GetType(DistinguishedFolderIdType)),  _
     System.Xml.Serialization.XmlElementAttribute("FolderId", GetType(FolderIdType))>  _
    Public Property FolderIds() As BaseFolderIdType()
        Get
            Return Me.folderIdsField
        End Get
        Set
            Me.folderIdsField = value
        End Set
    End Property
End Class

Partial Public Class ArchiveItemType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' Written as a SourceFolderId element when set; Nothing leaves it out.
    ''' </summary>
    Private sourceFolderIdField As FolderIdType
    
    Private itemIdsField() As ItemIdType
    
    '''<remarks/>
    Public Property SourceFolderId() As FolderIdType
        Get
            Return Me.sourceFolderIdField
        End Get
        Set
            Me.sourceFolderIdField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)>  _
    Public Property ItemIds() As BaseItemIdType()
        Get
            Return Me.itemIdsField
        End Get
        Set
            Me.itemIdsField = value
        End Set
    End Property
End Class

Partial Public Class MoveItemType
    Inherits BaseMoveCopyItemType
    
    
End Class

Partial Public Class CopyItemType
    Inherits BaseMoveCopyItemType
    
    
End Class

Partial Public MustInherit Class BaseMoveCopyItemType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' MoveItemType and CopyItemType inherit these members unchanged. ToFolderId is the one
    ''' destination for every id in ItemIds.
    ''' </summary>
    Private toFolderIdField As TargetFolderIdType
    
    ''' <summary>
    ''' Written inside an ItemIds wrapper element. IsNullable False means Nothing entries are
    ''' skipped on write rather than sent as nil elements.
    ''' </summary>
    Private itemIdsField() As BaseItemIdType
    
    ''' <summary>
    ''' Has no effect on the XML unless ReturnNewItemIdsSpecified is also True.
    ''' </summary>
    Private returnNewItemIdsField As Boolean
    
    ''' <summary>
    ''' For example, ReturnNewItemIds = True with this flag still False sends no ReturnNewItemIds
    ''' element; after the flag is set, the value True is written.
    ''' </summary>
    Private returnNewItemIdsFieldSpecified As Boolean
    
    '''<remarks/>
    Public Property ToFolderId() As TargetFolderIdType
        Get
            Return Me.toFolderIdField
        End Get
        Set
            Me.toFolderIdField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)>  _
    Public Property ItemIds() As BaseItemIdType()
        Get
            Return Me.itemIdsField
        End Get
        Set
            Me.itemIdsField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ReturnNewItemIds() As Boolean
        Get
            Return Me.returnNewItemIdsField
        End Get
        Set
            Me.returnNewItemIdsField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ReturnNewItemIdsSpecified() As Boolean
        Get
            Return Me.returnNewItemIdsFieldSpecified
        End Get
        Set
            Me.returnNewItemIdsFieldSpecified = value
        End Set
    End Property
End Class

Partial Public Class ExpandDLType
	Inherits BaseRequestType

	''' <summary>
	''' The only payload of this request; Nothing omits the Mailbox element.
	''' </summary>
	Private mailboxField As EmailAddressType

	'<remarks/>
	Public Property Mailbox() As EmailAddressType
		Get
			Return Me.mailboxField
		End Get
		Set(value As EmailAddressType)
			' Value is the setter's own parameter. Visual Basic names are case-insensitive, so
			' Value and value are the same identifier.
			Me.mailboxField = Value
		End Set
	End Property
End Class

Partial Public Class ResolveNamesType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' The text is sent exactly as assigned, with no trimming and no empty check. A Nothing value
    ''' leaves the element out.
    ''' </summary>
    Private unresolvedEntryField As String
    
    Private returnFullContactDataField As Boolean
    
    ''' <summary>
    ''' XmlSerializer writes ReturnFullContactData only while this flag is True, and on read sets
    ''' the flag True only if that element was present.
    ''' </summary>
    Private returnFullContactDataFieldSpecified As Boolean
    
    Private searchScopeField As ResolveNamesSearchScopeType
    
    ''' <summary>
    ''' SearchScope uses the same rule: with this flag False the SearchScope element is left out,
    ''' even though the field still holds the enum's zero value.
    ''' </summary>
    Private searchScopeFieldSpecified As Boolean
    
    ''' <summary>
    ''' Unlike the unwrapped FolderIds lists above, these ids go inside a ParentFolderIds wrapper.
    ''' Each child is named DistinguishedFolderId or FolderId by its runtime type.
    ''' </summary>
    Private parentFolderIdsField() As BaseFolderIdType
    
    '''<remarks/>
    Public Property UnresolvedEntry() As String
        Get
            Return Me.unresolvedEntryField
        End Get
        Set
            Me.unresolvedEntryField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ReturnFullContactData() As Boolean
        Get
            Return Me.returnFullContactDataField
        End Get
        Set
            Me.returnFullContactDataField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ReturnFullContactDataSpecified() As Boolean
        Get
            Return Me.returnFullContactDataFieldSpecified
        End Get
        Set
            Me.returnFullContactDataFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property SearchScope() As ResolveNamesSearchScopeType
        Get
            Return Me.searchScopeField
        End Get
        Set
            Me.searchScopeField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property SearchScopeSpecified() As Boolean
        Get
            Return Me.searchScopeFieldSpecified
        End Get
        Set
            Me.searchScopeFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("DistinguishedFolderId", GetType(DistinguishedFolderIdType), IsNullable:=False),  _
     System.Xml.Serialization.XmlArrayItemAttribute("FolderId", GetType(FolderIdType), IsNullable:=False)>  _
    Public Property ParentFolderIds() As BaseFolderIdType()
        Get
            Return Me.parentFolderIdsField
        End Get
        Set
            Me.parentFolderIdsField = value
        End Set
    End Property
End Class

Partial Public Class DeleteItemType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' DeleteType has no Specified partner, so it is written on every serialization.
    ''' </summary>
    Private deleteTypeField As DisposalType
    
    Private affectedTaskOccurrencesField As AffectedTaskOccurrencesType
    
    ''' <summary>
    ''' AffectedTaskOccurrences reaches the XML only while this flag is True; otherwise the element
    ''' is omitted whatever the field holds.
    ''' </summary>
    Private affectedTaskOccurrencesFieldSpecified As Boolean
    
    ''' <summary>
    ''' Written inside an ItemIds wrapper, and Nothing entries are dropped on write.
    ''' </summary>
    Private itemIdsField() As BaseItemIdType
    
    '''<remarks/>
    Public Property DeleteType() As DisposalType
        Get
            Return Me.deleteTypeField
        End Get
        Set
            Me.deleteTypeField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property AffectedTaskOccurrences() As AffectedTaskOccurrencesType
        Get
            Return Me.affectedTaskOccurrencesField
        End Get
        Set
            Me.affectedTaskOccurrencesField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property AffectedTaskOccurrencesSpecified() As Boolean
        Get
            Return Me.affectedTaskOccurrencesFieldSpecified
        End Get
        Set
            Me.affectedTaskOccurrencesFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)>  _
    Public Property ItemIds() As BaseItemIdType()
        Get
            Return Me.itemIdsField
        End Get
        Set
            Me.itemIdsField = value
        End Set
    End Property
End Class

<System.Xml.Serialization.XmlIncludeAttribute(GetType(IndexedPageViewType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(FractionalPageViewType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(SeekToConditionPageViewType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(CalendarViewType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(ContactsViewType)),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public MustInherit Class BasePagingType
    
    ''' <summary>
    ''' Abstract base of the paging views. Its XmlInclude attributes register five subclasses, so a
    ''' member declared as BasePagingType, such as FindItemType.Item, can hold any of them, and
    ''' xsi:type names the actual class in the XML. MaxEntriesReturned is written as an attribute,
    ''' not an element.
    ''' </summary>
    Private maxEntriesReturnedField As Integer
    
    ''' <summary>
    ''' The Specified rule applies to attributes too. The MaxEntriesReturned attribute is emitted
    ''' only while this flag is True, and on read the flag becomes True only if the attribute was
    ''' present.
    ''' </summary>
    Private maxEntriesReturnedFieldSpecified As Boolean
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property MaxEntriesReturned() As Integer
        Get
            Return Me.maxEntriesReturnedField
        End Get
        Set
            Me.maxEntriesReturnedField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property MaxEntriesReturnedSpecified() As Boolean
        Get
            Return Me.maxEntriesReturnedFieldSpecified
        End Get
        Set
            Me.maxEntriesReturnedFieldSpecified = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class ContactsViewType
    Inherits BasePagingType
    
    ''' <summary>
    ''' InitialName and FinalName are optional string attributes: Nothing writes no attribute. The
    ''' two values are not compared with each other here.
    ''' </summary>
    Private initialNameField As String
    
    Private finalNameField As String
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property InitialName() As String
        Get
            Return Me.initialNameField
        End Get
        Set
            Me.initialNameField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property FinalName() As String
        Get
            Return Me.finalNameField
        End Get
        Set
            Me.finalNameField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class CalendarViewType
    Inherits BasePagingType
    
    ''' <summary>
    ''' StartDate and EndDate have no Specified flags, so both attributes are always written. An
    ''' unassigned Date is sent as its default value rather than omitted. XmlSerializer writes them
    ''' in xs:dateTime form, so the DateTime Kind decides whether a zone suffix appears.
    ''' </summary>
    Private startDateField As Date
    
    ''' <summary>
    ''' Nothing in this class checks that EndDate falls after StartDate.
    ''' </summary>
    Private endDateField As Date
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property StartDate() As Date
        Get
            Return Me.startDateField
        End Get
        Set
            Me.startDateField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property EndDate() As Date
        Get
            Return Me.endDateField
        End Get
        Set
            Me.endDateField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class SeekToConditionPageViewType
    Inherits BasePagingType
    
    ''' <summary>
    ''' Condition is written as a child element, while BasePoint is written as an attribute.
    ''' </summary>
    Private conditionField As RestrictionType
    
    ''' <summary>
    ''' BasePoint has no Specified flag, so it is always written, as the enum's zero member if it
    ''' was never set.
    ''' </summary>
    Private basePointField As IndexBasePointType
    
    '''<remarks/>
    Public Property Condition() As RestrictionType
        Get
            Return Me.conditionField
        End Get
        Set
            Me.conditionField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property BasePoint() As IndexBasePointType
        Get
            Return Me.basePointField
        End Get
        Set
            Me.basePointField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class FractionalPageViewType
    Inherits BasePagingType
    
    ''' <summary>
    ''' Both values are always written as attributes, and no range check is made here. A Denominator
    ''' of 0, or a Numerator larger than the Denominator, is serialized exactly as given.
    ''' </summary>
    Private numeratorField As Integer
    
    Private denominatorField As Integer
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Numerator() As Integer
        Get
            Return Me.numeratorField
        End Get
        Set
            Me.numeratorField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Denominator() As Integer
        Get
            Return Me.denominatorField
        End Get
        Set
            Me.denominatorField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class IndexedPageViewType
    Inherits BasePagingType
    
    ''' <summary>
    ''' Offset and BasePoint are both always written as attributes. Left unassigned, they send 0 and
    ''' the enum's zero member.
    ''' </summary>
    Private offsetField As Integer
    
    Private basePointField As IndexBasePointType
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Offset() As Integer
        Get
            Return Me.offsetField
        End Get
        Set
            Me.offsetField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property BasePoint() As IndexBasePointType
        Get
            Return Me.basePointField
        End Get
        Set
            Me.basePointField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Partial Public Class UploadItemType
    
    ''' <summary>
    ''' Describes one item to upload. ParentFolderId, ItemId and Data are child elements, and
    ''' CreateAction and IsAssociated are attributes on the item's own element.
    ''' </summary>
    Private parentFolderIdField As FolderIdType
    
    Private itemIdField As ItemIdType
    
    ''' <summary>
    ''' Sent as base64 text in a Data element. The array is kept and returned by reference, and a
    ''' Nothing array leaves the element out.
    ''' </summary>
    Private dataField() As Byte
    
    ''' <summary>
    ''' CreateAction has no Specified partner and is always written as an attribute.
    ''' </summary>
    Private createActionField As CreateActionType
    
    Private isAssociatedField As Boolean
    
    ''' <summary>
    ''' The IsAssociated attribute is written only while this flag is True; assigning IsAssociated =
    ''' True alone produces no attribute.
    ''' </summary>
    Private isAssociatedFieldSpecified As Boolean
    
    '''<remarks/>
    Public Property ParentFolderId() As FolderIdType
        Get
            Return Me.parentFolderIdField
        End Get
        Set
            Me.parentFolderIdField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ItemId() As ItemIdType
        Get
            Return Me.itemIdField
        End Get
        Set
            Me.itemIdField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")>  _
    Public Property Data() As Byte()
        Get
            Return Me.dataField
        End Get
        Set
            Me.dataField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property CreateAction() As CreateActionType
        Get
            Return Me.createActionField
        End Get
        Set
            Me.createActionField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property IsAssociated() As Boolean
        Get
            Return Me.isAssociatedField
        End Get
        Set
            Me.isAssociatedField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property IsAssociatedSpecified() As Boolean
        Get
            Return Me.isAssociatedFieldSpecified
        End Get
        Set
            Me.isAssociatedFieldSpecified = value
        End Set
    End Property
End Class

Partial Public Class UploadItemsType
    
    ''' <summary>
    ''' The property and its items share the name Item, so the XML is an Item wrapper holding one
    ''' Item element per UploadItemType, in array order.
    ''' </summary>
    Private itemField() As UploadItemType
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("Item", IsNullable:=False)>  _
    Public Property Item() As UploadItemType()
        Get
            Return Me.itemField
        End Get
        Set
            Me.itemField = Value
        End Set
    End Property
End Class

Partial Public Class GetMailTipsType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' The sending identity; it is written as a SendingAs element when not Nothing.
    ''' </summary>
    Private sendingAsField As EmailAddressType
    
    ''' <summary>
    ''' Each recipient becomes a Mailbox element inside a Recipients wrapper, and Nothing entries
    ''' are skipped on write.
    ''' </summary>
    Private recipientsField() As EmailAddressType
    
    ''' <summary>
    ''' Each requested MailTipTypes value is written as a MailTipsRequested element inside a wrapper
    ''' of the same name.
    ''' </summary>
    Private mailTipsRequestedField() As MailTipTypes
    
    '''<remarks/>
    Public Property SendingAs() As EmailAddressType
        Get
            Return Me.sendingAsField
        End Get
        Set
            Me.sendingAsField = Value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("Mailbox", IsNullable:=False)>  _
    Public Property Recipients() As EmailAddressType()
        Get
            Return Me.recipientsField
        End Get
        Set
            Me.recipientsField = Value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("MailTipsRequested", IsNullable:=False)>  _
    Public Property MailTipsRequested() As MailTipTypes()
        Get
            Return Me.mailTipsRequestedField
        End Get
        Set
            Me.mailTipsRequestedField = Value
        End Set
    End Property
End Class

Partial Public Class ExportItemsType
    Inherits BaseRequestType
    ''' <summary>
    ''' The only payload: a wrapped ItemIds list whose Nothing entries are dropped when written.
    ''' </summary>
    Private itemIdsField() As BaseItemIdType
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)>  _
    Public Property ItemIds() As BaseItemIdType()
        Get
            Return Me.itemIdsField
        End Get
        Set
            Me.itemIdsField = value
        End Set
    End Property
End Class

Partial Public Class FindItemType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' The two shape members are independent. ItemShape is written as an ItemShape element without
    ''' a namespace, and Shape as a Shape element in the class's namespace. Setting one does not
    ''' clear the other, and both are written if both are set.
    ''' </summary>
    Private itemShapeField As ItemResponseShapeType
    
    Private shapeField As ItemResponseShapeType
    
    ''' <summary>
    ''' Backs the Item property, which is written as an ItemPageView element without a namespace. It
    ''' may hold any BasePagingType subclass, identified through xsi:type.
    ''' </summary>
    Private itemPageView As BasePagingType
    
    ''' <summary>
    ''' Backs Paging, which is a separate element from ItemPageView even though both have type
    ''' BasePagingType; each is written only when not Nothing.
    ''' </summary>
    Private pagingField As BasePagingType
    
    Private returnHighlightTermsField As Boolean
    
    ''' <summary>
    ''' ReturnHighlightTerms is sent only while this flag is True.
    ''' </summary>
    Private returnHighlightTermsFieldSpecified As Boolean
    
    ''' <summary>
    ''' An optional filter; Nothing leaves the Restriction element out.
    ''' </summary>
    Private restrictionField As RestrictionType
    
    Private searchScopeField As InstantSearchScopeType
    
    ''' <summary>
    ''' SearchScope is written only while this flag is True, so the enum's zero value is never sent
    ''' by accident.
    ''' </summary>
    Private searchScopeFieldSpecified As Boolean
    
    ''' <summary>
    ''' No array attribute is applied here, so the default array handling writes an ItemIds wrapper
    ''' with one child per entry.
    ''' </summary>
    Private itemIdsField() As BaseItemIdType
    
    ''' <summary>
    ''' An optional grouping; a Nothing value omits the GroupBy element.
    ''' </summary>
    Private groupByField As GroupByType
    
    ''' <summary>
    ''' Written in array order as FieldOrder elements inside a SortOrder wrapper.
    ''' </summary>
    Private sortOrderField() As FieldOrderType
    
    ''' <summary>
    ''' Optional; written as a QueryString element when not Nothing.
    ''' </summary>
    Private queryStringField As SearchQueryStringType
    
    ''' <summary>
    ''' Each entry is written as a SearchMailboxesType element inside a Mailboxes wrapper.
    ''' </summary>
    Private mailboxesField() As SearchMailboxesType
    
    Private traversalField As ItemQueryTraversalType
    
    ''' <summary>
    ''' Traversal is sent only while this flag is True. For example, Traversal set with this flag
    ''' False produces no Traversal element at all.
    ''' </summary>
    Private traversalFieldSpecified As Boolean
    
    ''' <summary>
    ''' Each entry is written as an AggregationProperty element inside an AggregateOn wrapper.
    ''' </summary>
    Private aggregateOnField() As AggregationType
    
    ''' <summary>
    ''' Each entry is written as a SeededRefiner element inside a SeededFinderRefiners wrapper.
    ''' </summary>
    Private seededFinderRefinersField() As SeededRefinersType
    
    Private matchConversationsField As Boolean
    
    ''' <summary>
    ''' MatchConversations reaches the XML only while this flag is True, and on read the flag shows
    ''' whether the element was present.
    ''' </summary>
    Private matchConversationsFieldSpecified As Boolean
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("ItemShape", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property ItemShape() As ItemResponseShapeType
        Get
            Return Me.itemShapeField
        End Get
        Set
            Me.itemShapeField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Shape() As ItemResponseShapeType
        Get
            Return Me.shapeField
        End Get
        Set
            Me.shapeField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("ItemPageView", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property Item() As BasePagingType
        Get
            Return Me.itemPageView
        End Get
        Set
            Me.itemPageView = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Paging() As BasePagingType
        Get
            Return Me.pagingField
        End Get
        Set
            Me.pagingField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ReturnHighlightTerms() As Boolean
        Get
            Return Me.returnHighlightTermsField
        End Get
        Set
            Me.returnHighlightTermsField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ReturnHighlightTermsSpecified() As Boolean
        Get
            Return Me.returnHighlightTermsFieldSpecified
        End Get
        Set
            Me.returnHighlightTermsFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Restriction() As RestrictionType
        Get
            Return Me.restrictionField
        End Get
        Set
            Me.restrictionField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property SearchScope() As InstantSearchScopeType
        Get
            Return Me.searchScopeField
        End Get
        Set
            Me.searchScopeField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property SearchScopeSpecified() As Boolean
        Get
            Return Me.searchScopeFieldSpecified
        End Get
        Set
            Me.searchScopeFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ItemIds() As BaseItemIdType()
        Get
            Return Me.itemIdsField
        End Get
        Set
            Me.itemIdsField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property GroupBy() As GroupByType
        Get
            Return Me.groupByField
        End Get
        Set
            Me.groupByField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("FieldOrder", IsNullable:=False)>  _
    Public Property SortOrder() As FieldOrderType()
        Get
            Return Me.sortOrderField
        End Get
        Set
            Me.sortOrderField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property QueryString() As SearchQueryStringType
        Get
            Return Me.queryStringField
        End Get
        Set
            Me.queryStringField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("SearchMailboxesType", IsNullable:=False)>  _
    Public Property Mailboxes() As SearchMailboxesType()
        Get
            Return Me.mailboxesField
        End Get
        Set
            Me.mailboxesField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Traversal() As ItemQueryTraversalType
        Get
            Return Me.traversalField
        End Get
        Set
            Me.traversalField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property TraversalSpecified() As Boolean
        Get
            Return Me.traversalFieldSpecified
        End Get
        Set
            Me.traversalFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("AggregationProperty", IsNullable:=False)>  _
    Public Property AggregateOn() As AggregationType()
        Get
            Return Me.aggregateOnField
        End Get
        Set
            Me.aggregateOnField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("SeededRefiner", IsNullable:=False)>  _
    Public Property SeededFinderRefiners() As SeededRefinersType()
        Get
            Return Me.seededFinderRefinersField
        End Get
        Set
            Me.seededFinderRefinersField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property MatchConversations() As Boolean
        Get
            Return Me.matchConversationsField
        End Get
        Set
            Me.matchConversationsField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property MatchConversationsSpecified() As Boolean
        Get
            Return Me.matchConversationsFieldSpecified
        End Get
        Set
            Me.matchConversationsFieldSpecified = value
        End Set
    End Property
End Class

Partial Public Class FindConversationType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' Uses the same independent shape pair as FindItemType: ItemShape is written without a
    ''' namespace and Shape in the class's namespace.
    ''' </summary>
    Private itemShapeField As ItemResponseShapeType
    
    Private shapeField As ItemResponseShapeType
    
    ''' <summary>
    ''' Backs Item, which is written as a ConversationPageView element without a namespace and may
    ''' hold any BasePagingType subclass.
    ''' </summary>
    Private conversationPageView As BasePagingType
    
    ''' <summary>
    ''' Paging is a distinct element from ConversationPageView; neither one clears the other.
    ''' </summary>
    Private pagingField As BasePagingType
    
    Private returnHighlightTermsField As Boolean
    
    ''' <summary>
    ''' ReturnHighlightTerms is written only while this flag is True.
    ''' </summary>
    Private returnHighlightTermsFieldSpecified As Boolean
    
    Private searchScopeField As InstantSearchScopeType
    
    ''' <summary>
    ''' SearchScope is written only while this flag is True.
    ''' </summary>
    Private searchScopeFieldSpecified As Boolean
    
    ''' <summary>
    ''' The folder to search; Nothing omits the element.
    ''' </summary>
    Private conversationSourceFolderIdField As TargetFolderIdType
    
    ''' <summary>
    ''' Typed as ItemIdType and written as a ConversationId element when set.
    ''' </summary>
    Private conversationIdField As ItemIdType
    
    ''' <summary>
    ''' Holds SortResultsType entries written as SortDirection elements, not the FieldOrder entries
    ''' that FindItemType uses.
    ''' </summary>
    Private sortOrderField() As SortResultsType
    
    ''' <summary>
    ''' An optional query string; Nothing leaves it out.
    ''' </summary>
    Private queryStringField As SearchQueryStringType
    
    ''' <summary>
    ''' An optional restriction; it is written independently of QueryString.
    ''' </summary>
    Private restrictionField As RestrictionType
    
    ''' <summary>
    ''' Each entry is written as a SearchMailboxesType element inside a Mailboxes wrapper.
    ''' </summary>
    Private mailboxesField() As SearchMailboxesType
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("ItemShape", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property ItemShape() As ItemResponseShapeType
        Get
            Return Me.itemShapeField
        End Get
        Set
            Me.itemShapeField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Shape() As ItemResponseShapeType
        Get
            Return Me.shapeField
        End Get
        Set
            Me.shapeField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("ConversationPageView", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property Item() As BasePagingType
        Get
            Return Me.conversationPageView
        End Get
        Set
            Me.conversationPageView = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Paging() As BasePagingType
        Get
            Return Me.pagingField
        End Get
        Set
            Me.pagingField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ReturnHighlightTerms() As Boolean
        Get
            Return Me.returnHighlightTermsField
        End Get
        Set
            Me.returnHighlightTermsField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ReturnHighlightTermsSpecified() As Boolean
        Get
            Return Me.returnHighlightTermsFieldSpecified
        End Get
        Set
            Me.returnHighlightTermsFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property SearchScope() As InstantSearchScopeType
        Get
            Return Me.searchScopeField
        End Get
        Set
            Me.searchScopeField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property SearchScopeSpecified() As Boolean
        Get
            Return Me.searchScopeFieldSpecified
        End Get
        Set
            Me.searchScopeFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ConversationSourceFolderId() As TargetFolderIdType
        Get
            Return Me.conversationSourceFolderIdField
        End Get
        Set
            Me.conversationSourceFolderIdField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ConversationId() As ItemIdType
        Get
            Return Me.conversationIdField
        End Get
        Set
            Me.conversationIdField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("SortDirection", IsNullable:=False)>  _
    Public Property SortOrder() As SortResultsType()
        Get
            Return Me.sortOrderField
        End Get
        Set
            Me.sortOrderField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property QueryString() As SearchQueryStringType
        Get
            Return Me.queryStringField
        End Get
        Set
            Me.queryStringField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Restriction() As RestrictionType
        Get
            Return Me.restrictionField
        End Get
        Set
            Me.restrictionField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("SearchMailboxesType", IsNullable:=False)>  _
    Public Property Mailboxes() As SearchMailboxesType()
        Get
            Return Me.mailboxesField
        End Get
        Set
            Me.mailboxesField = value
        End Set
    End Property
End Class

Partial Public Class GetPersonaType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' The only payload; Nothing omits the PersonaId element.
    ''' </summary>
    Private personaIdField As ItemIdType
    
    '''<remarks/>
    Public Property PersonaId() As ItemIdType
        Get
            Return Me.personaIdField
        End Get
        Set
            Me.personaIdField = value
        End Set
    End Property
End Class

Partial Public Class GetItemType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' ItemShape has an explicit element name but no Form setting, so unlike FindItemType's
    ''' ItemShape it is written in the class's namespace.
    ''' </summary>
    Private itemShapeField As ItemResponseShapeType
    
    Private shapeField As ItemResponseShapeType
    
    ''' <summary>
    ''' Default array handling: an ItemIds wrapper with one child per entry, in array order.
    ''' </summary>
    Private itemIdsField() As BaseItemIdType
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("ItemShape")>  _
    Public Property ItemShape() As ItemResponseShapeType
        Get
            Return Me.itemShapeField
        End Get
        Set
            Me.itemShapeField = Value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Shape() As ItemResponseShapeType
        Get
            Return Me.shapeField
        End Get
        Set
            Me.shapeField = Value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ItemIds() As BaseItemIdType()
        Get
            Return Me.itemIdsField
        End Get
        Set
            Me.itemIdsField = Value
        End Set
    End Property
End Class

Partial Public Class GetFolderType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' Written without a wrapper. Each id becomes a DistinguishedFolderId or FolderId element
    ''' according to its runtime type.
    ''' </summary>
    Private folderIdsField() As BaseFolderIdType
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("DistinguishedFolderId", GetType(DistinguishedFolderIdType)),  _
     System.Xml.Serialization.XmlElementAttribute("FolderId", GetType(FolderIdType))>  _
    Public Property FolderIds() As BaseFolderIdType()
        Get
            Return Me.folderIdsField
        End Get
        Set
            Me.folderIdsField = Value
        End Set
    End Property
End Class

Partial Public Class CreateItemType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' Optional; a Nothing value omits SavedItemFolderId.
    ''' </summary>
    Private savedItemFolderIdField As TargetFolderIdType
    
    ''' <summary>
    ''' A single NonEmptyArrayOfAllItemsType object rather than an array, so it is written as one
    ''' Items element.
    ''' </summary>
    Private itemsField As NonEmptyArrayOfAllItemsType
    
    Private messageDispositionField As MessageDispositionType
    
    ''' <summary>
    ''' MessageDisposition is written only while this flag is True; otherwise the element is absent
    ''' even though the field holds the enum's zero value.
    ''' </summary>
    Private messageDispositionFieldSpecified As Boolean
    
    Private sendMeetingInvitationsField As CalendarItemCreateOrDeleteOperationType
    
    ''' <summary>
    ''' SendMeetingInvitations follows the same rule and is left out unless this flag is True.
    ''' </summary>
    Private sendMeetingInvitationsFieldSpecified As Boolean
    
    '''<remarks/>
    Public Property SavedItemFolderId() As TargetFolderIdType
        Get
            Return Me.savedItemFolderIdField
        End Get
        Set
            Me.savedItemFolderIdField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Items() As NonEmptyArrayOfAllItemsType
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = Value
        End Set
    End Property
    
    '''<remarks/>
    Public Property MessageDisposition() As MessageDispositionType
        Get
            Return Me.messageDispositionField
        End Get
        Set
            Me.messageDispositionField = Value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property MessageDispositionSpecified() As Boolean
        Get
            Return Me.messageDispositionFieldSpecified
        End Get
        Set
            Me.messageDispositionFieldSpecified = Value
        End Set
    End Property
    
    '''<remarks/>
    Public Property SendMeetingInvitations() As CalendarItemCreateOrDeleteOperationType
        Get
            Return Me.sendMeetingInvitationsField
        End Get
        Set
            Me.sendMeetingInvitationsField = Value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property SendMeetingInvitationsSpecified() As Boolean
        Get
            Return Me.sendMeetingInvitationsFieldSpecified
        End Get
        Set
            Me.sendMeetingInvitationsFieldSpecified = Value
        End Set
    End Property
End Class

Partial Public Class SendItemType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' Written inside an ItemIds wrapper; Nothing entries are skipped.
    ''' </summary>
    Private itemIdsField() As BaseItemIdType
    
    ''' <summary>
    ''' Optional; a Nothing value leaves SavedItemFolderId out.
    ''' </summary>
    Private savedItemFolderIdField As TargetFolderIdType
    
    Private saveItemToFolderField As Boolean
    
    ''' <summary>
    ''' SaveItemToFolder is only sent while this flag is True. For example, SaveItemToFolder = False
    ''' with the flag True writes an explicit False, while the flag False writes nothing.
    ''' </summary>
    Private saveItemToFolderFieldSpecified As Boolean
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)>  _
    Public Property ItemIds() As BaseItemIdType()
        Get
            Return Me.itemIdsField
        End Get
        Set
            Me.itemIdsField = Value
        End Set
    End Property
    
    '''<remarks/>
    Public Property SavedItemFolderId() As TargetFolderIdType
        Get
            Return Me.savedItemFolderIdField
        End Get
        Set
            Me.savedItemFolderIdField = Value
        End Set
    End Property
    
    '''<remarks/>
    Public Property SaveItemToFolder() As Boolean
        Get
            Return Me.saveItemToFolderField
        End Get
        Set
            Me.saveItemToFolderField = Value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property SaveItemToFolderSpecified() As Boolean
        Get
            Return Me.saveItemToFolderFieldSpecified
        End Get
        Set
            Me.saveItemToFolderFieldSpecified = Value
        End Set
    End Property
End Class

Partial Public Class GetClientAccessTokenType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' Each request is written as a TokenRequest element inside a TokenRequests wrapper.
    ''' </summary>
    Private tokenRequestsField() As ClientAccessTokenRequestType
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("TokenRequest", IsNullable:=False)>  _
    Public Property TokenRequests() As ClientAccessTokenRequestType()
        Get
            Return Me.tokenRequestsField
        End Get
        Set
            Me.tokenRequestsField = Value
        End Set
    End Property
End Class

Partial Public Class SyncFolderItemsType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' ItemShape has an explicit name and the class's namespace; Shape is a separate, independent
    ''' element.
    ''' </summary>
    Private itemShapeField As ItemResponseShapeType
    
    Private shapeField As ItemResponseShapeType
    
    ''' <summary>
    ''' The folder to synchronize; Nothing omits the element.
    ''' </summary>
    Private syncFolderIdField As TargetFolderIdType
    
    ''' <summary>
    ''' Stored and sent exactly as given; a Nothing value leaves the SyncState element out.
    ''' </summary>
    Private syncStateField As String
    
    Private ignoreField() As BaseItemIdType
    
    ''' <summary>
    ''' MaxChangesReturned has no Specified partner, so it is always written; if unassigned it sends
    ''' 0.
    ''' </summary>
    Private maxChangesReturnedField As Integer
    
    Private syncScopeField As SyncFolderItemsScopeType
    
    ''' <summary>
    ''' SyncScope is sent only while this flag is True.
    ''' </summary>
    Private syncScopeFieldSpecified As Boolean
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("ItemShape")>  _
    Public Property ItemShape() As ItemResponseShapeType
        Get
            Return Me.itemShapeField
        End Get
        Set
            Me.itemShapeField = Value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Shape() As ItemResponseShapeType
        Get
            Return Me.shapeField
        End Get
        Set
            Me.shapeField = Value
        End Set
    End Property
    
    '''<remarks/>
    Public Property SyncFolderId() As TargetFolderIdType
        Get
            Return Me.syncFolderIdField
        End Get
        Set
            Me.syncFolderIdField = Value
        End Set
    End Property
    
    '''<remarks/>
    Public Property SyncState() As String
        Get
            Return Me.syncStateField
        End Get
        Set
            Me.syncStateField = Value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute(DataType:="base64Binary", IsNullable:=False)>  _
    Public Property Ignore() As BaseItemIdType()
        Get
            Return Me.ignoreField
        End Get
        Set
            Me.ignoreField = Value
        End Set
    End Property
    
    '''<remarks/>
    Public Property MaxChangesReturned() As Integer
        Get
            Return Me.maxChangesReturnedField
        End Get
        Set
            Me.maxChangesReturnedField = Value
        End Set
    End Property
    
    '''<remarks/>
    Public Property SyncScope() As SyncFolderItemsScopeType
        Get
            Return Me.syncScopeField
        End Get
        Set
            Me.syncScopeField = Value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property SyncScopeSpecified() As Boolean
        Get
            Return Me.syncScopeFieldSpecified
        End Get
        Set
            Me.syncScopeFieldSpecified = Value
        End Set
    End Property
End Class

Partial Public Class SyncFolderHierarchyType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' FolderShape and Shape are independent elements of the same type, each written only when not
    ''' Nothing.
    ''' </summary>
    Private folderShapeField As FolderResponseShapeType
    
    Private shapeField As FolderResponseShapeType
    
    ''' <summary>
    ''' The folder whose hierarchy is synchronized; Nothing leaves it out.
    ''' </summary>
    Private syncFolderIdField As TargetFolderIdType
    
    ''' <summary>
    ''' Passed through as assigned; Nothing omits the element.
    ''' </summary>
    Private syncStateField As String
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("FolderShape")>  _
    Public Property FolderShape() As FolderResponseShapeType
        Get
            Return Me.folderShapeField
        End Get
        Set
            Me.folderShapeField = Value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Shape() As FolderResponseShapeType
        Get
            Return Me.shapeField
        End Get
        Set
            Me.shapeField = Value
        End Set
    End Property
    
    '''<remarks/>
    Public Property SyncFolderId() As TargetFolderIdType
        Get
            Return Me.syncFolderIdField
        End Get
        Set
            Me.syncFolderIdField = Value
        End Set
    End Property
    
    '''<remarks/>
    Public Property SyncState() As String
        Get
            Return Me.syncStateField
        End Get
        Set
            Me.syncStateField = Value
        End Set
    End Property
End Class

Partial Public Class ConvertIdType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' Entries go inside a SourceIds wrapper. The XmlArrayItem mappings on SourceIds choose each
    ''' child's element name from the entry's runtime type.
    ''' </summary>
    Private sourceIdsField() As AlternateIdBaseType
    
    ''' <summary>
    ''' DestinationFormat has no Specified partner and is always written.
    ''' </summary>
    Private destinationFormatField As IdFormatType
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("FolderId", GetType(AlternateIdType), IsNullable:=False),  _
     System.Xml.Serialization.XmlArrayItemAttribute("Id", GetType(AlternateIdType), IsNullable:=False),  _
     System.Xml.Serialization.XmlArrayItemAttribute("EntryId", GetType(AlternatePublicFolderItemIdType), IsNullable:=False),  _
     System.Xml.Serialization.XmlArrayItemAttribute("EwsId", GetType(AlternatePublicFolderIdType), IsNullable:=False),  _
     System.Xml.Serialization.XmlArrayItemAttribute("EwsLegacyId", GetType(AlternatePublicFolderIdType), IsNullable:=False),  _
     System.Xml.Serialization.XmlArrayItemAttribute("HexEntryId", GetType(AlternatePublicFolderItemIdType), IsNullable:=False),  _
     System.Xml.Serialization.XmlArrayItemAttribute("StoreId", GetType(AlternatePublicFolderItemIdType), IsNullable:=False)>  _
    Public Property SourceIds() As AlternateIdBaseType()
        Get
            Return Me.sourceIdsField
        End Get
        Set
            Me.sourceIdsField = Value
        End Set
    End Property
    
    '''<remarks/>
    Public Property DestinationFormat() As IdFormatType
        Get
            Return Me.destinationFormatField
        End Get
        Set
            Me.destinationFormatField = Value
        End Set
    End Property
End Class

Partial Public Class ApplyConversationActionType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' Each action is written as a ConversationAction element inside a ConversationActions wrapper.
    ''' </summary>
    Private conversationActionsField() As ConversationActionType
    
    Private suppressReadReceiptsField As Boolean
    
    ''' <summary>
    ''' SuppressReadReceipts is written only while this flag is True.
    ''' </summary>
    Private suppressReadReceiptsFieldSpecified As Boolean
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("ConversationAction", IsNullable:=False)>  _
    Public Property ConversationActions() As ConversationActionType()
        Get
            Return Me.conversationActionsField
        End Get
        Set
            Me.conversationActionsField = Value
        End Set
    End Property
    
    '''<remarks/>
    Public Property SuppressReadReceipts() As Boolean
        Get
            Return Me.suppressReadReceiptsField
        End Get
        Set
            Me.suppressReadReceiptsField = Value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property SuppressReadReceiptsSpecified() As Boolean
        Get
            Return Me.suppressReadReceiptsFieldSpecified
        End Get
        Set
            Me.suppressReadReceiptsFieldSpecified = Value
        End Set
    End Property
End Class

Partial Public Class GetSharingFolderType
	Inherits BaseRequestType

	Private smtpAddressField As String

	''' <summary>
	''' Follows the same Object-typed Item element as SharingFolderType, with schema type integer,
	''' and is omitted when Nothing.
	''' </summary>
	Private itemField As Object
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=False, DataType:="integer")>  _
    Public Property Item() As Object
		Get
			Return Me.itemField
		End Get
		Set
			Me.itemField = Value
		End Set
	End Property

	''' <summary>
	''' Has no serializer attribute, so it is written as an element named after the property and is
	''' omitted when Nothing.
	''' </summary>
	Public Property SmtpAddress() As String
		Get
			Return Me.smtpAddressField
		End Get
		Set
			Me.smtpAddressField = value
		End Set
	End Property
End Class

''' <summary>
''' Describes what the server should return for items: a required BaseShape plus optional body,
''' HTML, MIME and size settings and extra property paths. Every value-type setting other than
''' BaseShape has a Specified partner. A shape with only BaseShape assigned therefore writes just
''' BaseShape, and each other setting needs its flag set True as well.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Public Class ItemResponseShapeType
    
    ''' <summary>
    ''' BaseShape has no Specified partner and is always written, as the enum's zero member if never
    ''' assigned.
    ''' </summary>
    Private baseShapeField As DefaultShapeNamesType
    
    Private includeMimeContentField As Boolean
    
    ''' <summary>
    ''' IncludeMimeContent is written only while this flag is True.
    ''' </summary>
    Private includeMimeContentFieldSpecified As Boolean
    
    Private bodyTypeField As BodyTypeResponseType
    
    ''' <summary>
    ''' BodyType is written only while this flag is True; otherwise no BodyType element appears,
    ''' whatever the field holds.
    ''' </summary>
    Private bodyTypeFieldSpecified As Boolean
    
    Private uniqueBodyTypeField As BodyTypeResponseType
    
    ''' <summary>
    ''' UniqueBodyType is written only while this flag is True.
    ''' </summary>
    Private uniqueBodyTypeFieldSpecified As Boolean
    
    Private normalizedBodyTypeField As BodyTypeResponseType
    
    ''' <summary>
    ''' NormalizedBodyType is written only while this flag is True.
    ''' </summary>
    Private normalizedBodyTypeFieldSpecified As Boolean
    
    Private filterHtmlContentField As Boolean
    
    ''' <summary>
    ''' FilterHtmlContent is written only while this flag is True.
    ''' </summary>
    Private filterHtmlContentFieldSpecified As Boolean
    
    Private convertHtmlCodePageToUTF8Field As Boolean
    
    ''' <summary>
    ''' ConvertHtmlCodePageToUTF8 is written only while this flag is True.
    ''' </summary>
    Private convertHtmlCodePageToUTF8FieldSpecified As Boolean
    
    ''' <summary>
    ''' As a reference type it needs no flag: Nothing omits the element, and any string is written
    ''' as given.
    ''' </summary>
    Private inlineImageUrlTemplateField As String
    
    Private blockExternalImagesField As Boolean
    
    ''' <summary>
    ''' BlockExternalImages is written only while this flag is True.
    ''' </summary>
    Private blockExternalImagesFieldSpecified As Boolean
    
    Private addBlankTargetToLinksField As Boolean
    
    ''' <summary>
    ''' AddBlankTargetToLinks is written only while this flag is True.
    ''' </summary>
    Private addBlankTargetToLinksFieldSpecified As Boolean
    
    Private maximumBodySizeField As Integer
    
    ''' <summary>
    ''' For example, MaximumBodySize = 1024 with this flag False sends no MaximumBodySize element;
    ''' once the flag is set True, 1024 is written.
    ''' </summary>
    Private maximumBodySizeFieldSpecified As Boolean
    
    ''' <summary>
    ''' Each path is written inside an AdditionalProperties wrapper as FieldURI, IndexedFieldURI or
    ''' ExtendedFieldURI according to its runtime type. The Path mapping without a type covers the
    ''' declared BasePathToElementType itself.
    ''' </summary>
    Private additionalPropertiesField() As BasePathToElementType
    
    '''<remarks/>
    Public Property BaseShape() As DefaultShapeNamesType
        Get
            Return Me.baseShapeField
        End Get
        Set
            Me.baseShapeField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property IncludeMimeContent() As Boolean
        Get
            Return Me.includeMimeContentField
        End Get
        Set
            Me.includeMimeContentField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property IncludeMimeContentSpecified() As Boolean
        Get
            Return Me.includeMimeContentFieldSpecified
        End Get
        Set
            Me.includeMimeContentFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property BodyType() As BodyTypeResponseType
        Get
            Return Me.bodyTypeField
        End Get
        Set
            Me.bodyTypeField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property BodyTypeSpecified() As Boolean
        Get
            Return Me.bodyTypeFieldSpecified
        End Get
        Set
            Me.bodyTypeFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property UniqueBodyType() As BodyTypeResponseType
        Get
            Return Me.uniqueBodyTypeField
        End Get
        Set
            Me.uniqueBodyTypeField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property UniqueBodyTypeSpecified() As Boolean
        Get
            Return Me.uniqueBodyTypeFieldSpecified
        End Get
        Set
            Me.uniqueBodyTypeFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property NormalizedBodyType() As BodyTypeResponseType
        Get
            Return Me.normalizedBodyTypeField
        End Get
        Set
            Me.normalizedBodyTypeField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property NormalizedBodyTypeSpecified() As Boolean
        Get
            Return Me.normalizedBodyTypeFieldSpecified
        End Get
        Set
            Me.normalizedBodyTypeFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property FilterHtmlContent() As Boolean
        Get
            Return Me.filterHtmlContentField
        End Get
        Set
            Me.filterHtmlContentField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property FilterHtmlContentSpecified() As Boolean
        Get
            Return Me.filterHtmlContentFieldSpecified
        End Get
        Set
            Me.filterHtmlContentFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ConvertHtmlCodePageToUTF8() As Boolean
        Get
            Return Me.convertHtmlCodePageToUTF8Field
        End Get
        Set
            Me.convertHtmlCodePageToUTF8Field = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ConvertHtmlCodePageToUTF8Specified() As Boolean
        Get
            Return Me.convertHtmlCodePageToUTF8FieldSpecified
        End Get
        Set
            Me.convertHtmlCodePageToUTF8FieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property InlineImageUrlTemplate() As String
        Get
            Return Me.inlineImageUrlTemplateField
        End Get
        Set
            Me.inlineImageUrlTemplateField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property BlockExternalImages() As Boolean
        Get
            Return Me.blockExternalImagesField
        End Get
        Set
            Me.blockExternalImagesField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property BlockExternalImagesSpecified() As Boolean
        Get
            Return Me.blockExternalImagesFieldSpecified
        End Get
        Set
            Me.blockExternalImagesFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property AddBlankTargetToLinks() As Boolean
        Get
            Return Me.addBlankTargetToLinksField
        End Get
        Set
            Me.addBlankTargetToLinksField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property AddBlankTargetToLinksSpecified() As Boolean
        Get
            Return Me.addBlankTargetToLinksFieldSpecified
        End Get
        Set
            Me.addBlankTargetToLinksFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property MaximumBodySize() As Integer
        Get
            Return Me.maximumBodySizeField
        End Get
        Set
            Me.maximumBodySizeField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property MaximumBodySizeSpecified() As Boolean
        Get
            Return Me.maximumBodySizeFieldSpecified
        End Get
        Set
            Me.maximumBodySizeFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("Path", IsNullable:=False),  _
     System.Xml.Serialization.XmlArrayItemAttribute("FieldURI", GetType(PathToUnindexedFieldType), IsNullable:=False),  _
     System.Xml.Serialization.XmlArrayItemAttribute("IndexedFieldURI", GetType(PathToIndexedFieldType), IsNullable:=False),  _
     System.Xml.Serialization.XmlArrayItemAttribute("ExtendedFieldURI", GetType(PathToExtendedFieldType), IsNullable:=False)>  _
    Public Property AdditionalProperties() As BasePathToElementType()
        Get
            Return Me.additionalPropertiesField
        End Get
        Set
            Me.additionalPropertiesField = value
        End Set
    End Property
End Class

''' <summary>
''' The folder counterpart of ItemResponseShapeType. It holds only BaseShape, which has no Specified
''' partner and is always written, and the same AdditionalProperties path mapping.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")>  _
Public Class FolderResponseShapeType
    
    Private baseShapeField As DefaultShapeNamesType
    
    Private additionalPropertiesField() As BasePathToElementType
    
    '''<remarks/>
    Public Property BaseShape() As DefaultShapeNamesType
        Get
            Return Me.baseShapeField
        End Get
        Set
            Me.baseShapeField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("Path", IsNullable:=False),  _
     System.Xml.Serialization.XmlArrayItemAttribute("FieldURI", GetType(PathToUnindexedFieldType), IsNullable:=False),  _
     System.Xml.Serialization.XmlArrayItemAttribute("IndexedFieldURI", GetType(PathToIndexedFieldType), IsNullable:=False),  _
     System.Xml.Serialization.XmlArrayItemAttribute("ExtendedFieldURI", GetType(PathToExtendedFieldType), IsNullable:=False)>  _
    Public Property AdditionalProperties() As BasePathToElementType()
        Get
            Return Me.additionalPropertiesField
        End Get
        Set
            Me.additionalPropertiesField = value
        End Set
    End Property
End Class

''' <summary>
''' Abstract root of the request classes; it declares no members. Its XmlInclude list registers the
''' derived request types with XmlSerializer, so any of them can be serialized where BaseRequestType
''' is the declared type, with xsi:type naming the concrete class. A new subclass serialized through
''' the base type needs an entry here, or must be passed to the serializer as an extra type. Unlike
''' the shape and paging types, it sits in the messages namespace.
''' </summary>
<System.Xml.Serialization.XmlIncludeAttribute(GetType(GetRoomsType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(UpdateInboxRulesRequestType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(CreateUserConfigurationType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetFolderType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(UploadItemsType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(ExportItemsType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(CreateFolderType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(FindFolderType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(DeleteFolderType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(EmptyFolderType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(MoveFolderType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(CopyFolderType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(BaseMoveCopyFolderType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(UpdateFolderType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(CreateFolderPathType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetItemType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(CreateItemType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(UpdateItemType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(UpdateItemInRecoverableItemsType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(DeleteItemType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(MoveItemType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(CopyItemType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(BaseMoveCopyItemType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(ArchiveItemType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(SendItemType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(FindItemType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(FindConversationType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(PerformInstantSearchRequest)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(EndInstantSearchSessionRequest)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(ApplyConversationActionType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(FindPeopleType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(FindTagsType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(AddTagType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(HideTagType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetPersonaType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(CreateAttachmentType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(DeleteAttachmentType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetAttachmentType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetClientAccessTokenType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetFocusedOtherOverridesRequestType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(CreateOrUpdateFocusedOtherOverrideRequestType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(DeleteFocusedOtherOverrideRequestType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(ResolveNamesType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetPasswordExpirationDateType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetMailTipsType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(PlayOnPhoneType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetPhoneCallInformationType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(DisconnectPhoneCallType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(ExpandDLType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetServerTimeZonesType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(CreateManagedFolderRequestType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(SubscribeType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(UnsubscribeType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetEventsType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetStreamingEventsType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(SyncFolderHierarchyType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(SyncFolderItemsType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetUserAvailabilityRequestType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetUserOofSettingsRequest)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(SetUserOofSettingsRequest)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(ConvertIdType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetDelegateType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(AddDelegateType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(RemoveDelegateType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(UpdateDelegateType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(BaseDelegateType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetSharingMetadataType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(RefreshSharingFolderType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetSharingFolderType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(AddNewTelUriContactToGroupType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetPrivateCatalogAddInsType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetUserConfigurationType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetSpecificUserConfigurationType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(UpdateUserConfigurationType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(SetTeamMailboxRequestType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(UnpinTeamMailboxRequestType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetRoomListsType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetRemindersType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(PerformReminderActionType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetServiceConfigurationType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(FindMessageTrackingReportRequestType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetMessageTrackingReportRequestType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetInboxRulesRequestType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(FindMailboxStatisticsByKeywordsType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetSearchableMailboxesType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(SearchMailboxesType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetDiscoverySearchConfigurationType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetHoldOnMailboxesType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(SetHoldOnMailboxesType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetNonIndexableItemStatisticsType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetNonIndexableItemDetailsType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(MarkAllItemsAsReadType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetConversationItemsType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetOMEConfigurationType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(SetOMEConfigurationType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetAppManifestsType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetAppMarketplaceUrlType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(MarkAsJunkType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(MarkAsPhishingType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(ReportMessageType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(InstallAppType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(UpdateExtensionUsageType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(UninstallAppType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(DisableAppType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(AddNewImContactToGroupType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(DeleteUserConfigurationType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(AddImContactToGroupType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(RemoveImContactFromGroupType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(AddImGroupType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(AddDistributionGroupToImListType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetImItemListType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetImItemsType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(RemoveContactFromImListType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(RemoveDistributionGroupFromImListType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(RemoveImGroupType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(SetImGroupType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(SetImListMigrationCompletedType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetUserRetentionPolicyTagsType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetUserPhotoType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetMeetingSpaceType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(CreateMeetingSpaceType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(UpdateMeetingSpaceType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(FindMeetingSpaceByJoinUrlType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(DeleteMeetingSpaceType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetMeetingInstanceRequestType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(CreateMeetingInstanceRequestType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(UpdateMeetingInstanceRequestType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(DeleteMeetingInstanceRequestType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(SetUserPhotoType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(RegisterConsentType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(FindAvailableMeetingTimesType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(FindMeetingTimeCandidatesType)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(StartSearchSession)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetSearchSuggestions)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(DeleteSearchSuggestion)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(ExecuteSearch)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(EndSearchSession)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(GetLastPrivateCatalogUpdateType)),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")>  _
Public MustInherit Class BaseRequestType
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")>  _
Public Class GetPrivateCatalogAddInsType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' The only payload; an enum with no Specified partner, so it is always written.
    ''' </summary>
    Private clientField As OfficeClientType
    
    '''<remarks/>
    Public Property Client() As OfficeClientType
        Get
            Return Me.clientField
        End Get
        Set
            Me.clientField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")>  _
Public Class GetLastPrivateCatalogUpdateType
    Inherits BaseRequestType
    
    ''' <summary>
    ''' The only payload; an enum that is always written, as its zero member if never assigned.
    ''' </summary>
    Private clientField As OfficeClientType
    
    '''<remarks/>
    Public Property Client() As OfficeClientType
        Get
            Return Me.clientField
        End Get
        Set
            Me.clientField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/messages")>  _
Public Class EndSearchSession
    Inherits BaseRequestType
    
    ''' <summary>
    ''' The only payload; a Nothing value omits the SearchSessionId element.
    ''' </summary>
    Private searchSessionIdField As String
    
    '''<remarks/>
    Public Property SearchSessionId() As String
        Get
            Return Me.searchSessionIdField
        End Get
        Set
            Me.searchSessionIdField = value
        End Set
    End Property
End Class

End Namespace
