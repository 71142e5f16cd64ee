' Defines plain data holders in the EWS namespace that XmlSerializer reads and writes: a
' sharing-folder request, a sharing-invitation acceptance, a folder-path creation request and an
' image attribute set. Each property only stores and returns its private field, with no checks and
' no copies. The serializer attributes decide how a value appears in XML: as an element or an
' attribute, how it is encoded, and when it is left out.
Namespace EWS

'''<remarks/>
Partial Public Class SharingFolderType
    
    Private additionalMessageField As String
    
    Private smtpAddressField As String
    
    ''' <summary>
    ''' Typed as Object. The XmlElement attribute on Item gives it schema type integer and sets
    ''' IsNullable to False, so a Nothing value is left out of the XML instead of being written as a
    ''' nil element.
    ''' </summary>
    Private itemField As Object
    
    '''<remarks/>
    Public Property AdditionalMessage() As String
        Get
            Return Me.additionalMessageField
        End Get
        Set
            Me.additionalMessageField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property SmtpAddress() As String
        Get
            Return Me.smtpAddressField
        End Get
        Set
            Me.smtpAddressField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=false, DataType:="integer")>  _
    Public Property Item() As Object
        Get
            Return Me.itemField
        End Get
        Set
            Me.itemField = value
        End Set
    End Property
End Class

'''<remarks/>
Partial Public Class AcceptSharingInvitationType
    
    Private smtpAddressField As String
    
    ''' <summary>
    ''' Follows the same Object-typed Item pattern as SharingFolderType: when Nothing, the element
    ''' is omitted, not written as nil.
    ''' </summary>
    Private itemField As Object
    
    '''<remarks/>
    Public Property SmtpAddress() As String
        Get
            Return Me.smtpAddressField
        End Get
        Set
            Me.smtpAddressField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=false, DataType:="integer")>  _
    Public Property Item() As Object
        Get
            Return Me.itemField
        End Get
        Set
            Me.itemField = value
        End Set
    End Property
End Class

'''<remarks/>
Partial Public Class CreateFolderPathType
    
    Private parentFolderIdField As TargetFolderIdType
    
    ''' <summary>
    ''' Passed through exactly as assigned; this class neither splits nor checks the path text.
    ''' </summary>
    Private relativeFolderPathField As String
    
    Private folderClassField As String
    
    '''<remarks/>
    Public Property ParentFolderId() As TargetFolderIdType
        Get
            Return Me.parentFolderIdField
        End Get
        Set
            Me.parentFolderIdField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property RelativeFolderPath() As String
        Get
            Return Me.relativeFolderPathField
        End Get
        Set
            Me.relativeFolderPathField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property FolderClass() As String
        Get
            Return Me.folderClassField
        End Get
        Set
            Me.folderClassField = value
        End Set
    End Property
End Class

Partial Public Class ImageAttributeType
	Private bSizeField As Integer

	''' <summary>
	''' XmlIgnore keeps this flag out of the XML. XmlSerializer writes bSize only while the flag is
	''' True, and sets the flag to True when bSize was present on read. Assigning bSize = 48 alone
	''' therefore sends nothing until bSizeSpecified is also True.
	''' </summary>
	Private bSizeSpecifiedField As Boolean

	''' <summary>
	''' Written as an XML attribute in base64 form, and a Nothing array writes no attribute. The
	''' getter returns the stored array itself, so changes made through it reach this object.
	''' </summary>
	Private desktopDataField As Byte()

	Private mobileDataField As Byte()

	'''<remarks/>
	Public Property bSize() As Integer
		Get
			Return Me.bSizeField
		End Get
		Set
			Me.bSizeField = value
		End Set
	End Property

	'''<remarks/>
	<System.Xml.Serialization.XmlIgnoreAttribute()>  _
	Public Property bSizeSpecified() As Boolean
		Get
			Return Me.bSizeSpecifiedField
		End Get
		Set
			Me.bSizeSpecifiedField = value
		End Set
	End Property

	'''<remarks/>
	<System.Xml.Serialization.XmlAttributeAttribute(DataType:="base64Binary")>  _
	Public Property DesktopData() As Byte()
		Get
			Return Me.desktopDataField
		End Get
		Set
			Me.desktopDataField = value
		End Set
	End Property

	'''<remarks/>
	<System.Xml.Serialization.XmlAttributeAttribute(DataType:="base64Binary")>  _
	Public Property MobileData() As Byte()
		Get
			Return Me.mobileDataField
		End Get
		Set
			Me.mobileDataField = value
		End Set
	End Property
End Class

End Namespace
