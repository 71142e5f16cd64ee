' Encodes and decodes an EWS item identifier as base64 text over a small binary layout: one
' compression byte, one storage-type byte, then a body that depends on the storage type. Only the
' mailbox-GUID-based storage type has a body class, MailboxItemMailboxGuidBase, which holds an
' owner moniker, a processing instruction and a store id string carrying the item path. Parse and
' Serialise handle the header and hand the body to that class's Read and Write. IdStorageType must
' be set to the GUID-based value before SetItemIdPath or Serialise do anything with the body.
Imports System.IO

Public Class WebServiceItemId
    ''' <summary>
    ''' Stored as the first header byte of an encoded id.
    ''' </summary>
    Enum CompressonType As Byte
        None = Byte.MinValue
        RLE = Byte.MinValue + 1
    End Enum
    ''' <summary>
    ''' Stored as the second header byte; only MailboxItemMailboxGuidBased has a body that is read
    ''' or written here.
    ''' </summary>
    Enum StorageType As Byte
        MailboxItemSmtpAddressBased = Byte.MinValue
        PublicFolder = Byte.MinValue + 1
        PublicFolderItem = Byte.MinValue + 2
        MailboxItemMailboxGuidBased = Byte.MinValue + 3
        ConversationIdMailboxGuidBased = Byte.MinValue + 4
        ActiveDirectoryObject = Byte.MinValue + 5
        CylaTiaNative = 100
    End Enum
    Enum ProcessingInstruction As Byte
        Normal = Byte.MinValue
        Recurrence = Byte.MinValue + 1
        Series = Byte.MinValue + 2
    End Enum

    ''' <summary>
    ''' Body contract: Read must consume exactly the byte sequence Write produces, and both report
    ''' failure by returning False.
    ''' </summary>
    MustInherit Class StorageClass
        Public MustOverride Function Write(Writer As BinaryWriter) As Boolean
        Public MustOverride Function Read(Reader As BinaryReader) As Boolean
        Public MustOverride Sub SetItemIdPath(sItemIdPath As String)
        Public MustOverride Function GetItemIdPath() As String
    End Class
    Class PublicFolder
        Public StoreIdBytesLength As Int16
        Public StoreIdBytes As String
    End Class
    Class PublicFolderItem
        Public IdProcessingInstruction As ProcessingInstruction
        Public StoreIdBytesLength As Int16
        Public StoreIdBytes As String
        Public FolderIdBytesLength As Int16
        Public FolderIdBytes As String
    End Class
    ''' <summary>
    ''' Body layout: Int16 moniker length, moniker chars, one processing-instruction byte, Int16
    ''' store-id length, store-id chars. Lengths count characters, and the chars pass through the
    ''' reader or writer encoding, so Read matches Write only when both use the same encoding.
    ''' </summary>
    Class MailboxItemMailboxGuidBase
        Inherits StorageClass
        Public MonikerLength As Int16
        Public MonikerBytes As String
        Public IdProcessingInstruction As ProcessingInstruction
        Public StoreIdBytesLength As Int16
        Public StoreIdBytes As String
        Public Overrides Sub SetItemIdPath(sItemIdPath As String)
            StoreIdBytes = sItemIdPath
            ' The length is an Int16, so a path longer than 32767 characters makes this conversion
            ' throw OverflowException, which is not caught here.
            StoreIdBytesLength = StoreIdBytes.Length
        End Sub
        Public Overrides Function Write(Writer As BinaryWriter) As Boolean
            Try
                Write = True
                ' Both lengths are recomputed from the strings just before writing, so each prefix
                ' matches the chars that follow. An overflow or a Nothing string is caught and
                ' reported as False.
                MonikerLength = MonikerBytes.Length
                StoreIdBytesLength = StoreIdBytes.Length
                Writer.Write(MonikerLength)
                Writer.Write(MonikerBytes.ToArray)
                Writer.Write(CType(IdProcessingInstruction, Byte))
                Writer.Write(StoreIdBytesLength)
                Writer.Write(StoreIdBytes.ToArray)
            Catch Ex As Exception
                Write = False
            End Try
        End Function

        Public Overrides Function Read(Reader As BinaryReader) As Boolean
            Try
                Read = True
                MonikerLength = Reader.ReadInt16()
                ' A negative length or a stream that ends before a header byte raises an
                ' exception, which is reported as False.
                MonikerBytes = New String(Reader.ReadChars(MonikerLength))
                IdProcessingInstruction = Reader.ReadByte
                StoreIdBytesLength = Reader.ReadInt16()
                StoreIdBytes = New String(Reader.ReadChars(StoreIdBytesLength))
            Catch Ex As Exception
                Read = False
            End Try
        End Function

        Public Overrides Function GetItemIdPath() As String
            Dim sItemPath As String = StoreIdBytes
            GetItemIdPath = sItemPath
        End Function
    End Class
    Public CompressionType As CompressonType
    Public IdStorageType As StorageType
    Public StorageObject As StorageClass

    Public Sub New()
    End Sub
    Public Sub New(sId As String)
        Parse(sId)
    End Sub

    ''' <summary>
    ''' Returns the store id only for GUID-based ids that have a body; any other storage type, or a
    ''' missing body, gives an empty string.
    ''' </summary>
    Public Function GetItemIdPath() As String
        Dim sIdPath As String = String.Empty
        Dim Base As MailboxItemMailboxGuidBase

        If Not StorageObject Is Nothing Then
            Select Case IdStorageType
                Case StorageType.MailboxItemMailboxGuidBased
                    Base = StorageObject
                    sIdPath = Base.StoreIdBytes
            End Select
        End If

        GetItemIdPath = sIdPath
    End Function

    ''' <summary>
    ''' Does nothing unless IdStorageType is already MailboxItemMailboxGuidBased. The first call
    ''' creates the body with a Normal instruction and OwnerGuid as the moniker, falling back to a
    ''' fixed built-in moniker when OwnerGuid is empty. Later calls keep the existing moniker and
    ''' ignore OwnerGuid.
    ''' </summary>
    Public Sub SetItemIdPath(sItemIdPath As String, Optional OwnerGuid As String = "")
        Dim Base As MailboxItemMailboxGuidBase

        Select Case IdStorageType
            Case StorageType.MailboxItemMailboxGuidBased
                Base = Nothing
                If Me.StorageObject Is Nothing Then
                    Base = New MailboxItemMailboxGuidBase
                    Me.StorageObject = Base
                    Base.IdProcessingInstruction = ProcessingInstruction.Normal
                    If String.IsNullOrEmpty(OwnerGuid) Then
                        OwnerGuid = "dd609436-93e1-45f3-9216-8630cf05e0e"
                    End If
                    Base.MonikerBytes = OwnerGuid
                    Base.MonikerLength = Base.MonikerBytes.Length
                Else
                    Base = Me.StorageObject
                End If
                Base.SetItemIdPath(sItemIdPath)
        End Select
    End Sub

    ''' <summary>
    ''' Returns False when the text is not valid base64 or the two header bytes are missing. For a
    ''' GUID-based id the decoded bytes begin 0 (None) then 3, and the body follows. For other
    ''' storage types only the header is read, and StorageObject keeps its previous value.
    ''' </summary>
    Public Function Parse(sEncodedData As String) As Boolean
        Dim Data As Byte()
        Dim Stream As MemoryStream
        Dim Ex As Exception

        Parse = True

        Try
            Data = Convert.FromBase64String(sEncodedData)
            Stream = New MemoryStream(Data)
            Using BinaryData As BinaryReader = New BinaryReader(Stream)
                CompressionType = BinaryData.ReadByte
                IdStorageType = BinaryData.ReadByte

                Select Case IdStorageType
                    Case StorageType.MailboxItemMailboxGuidBased
                        StorageObject = New MailboxItemMailboxGuidBase
                        StorageObject.Read(BinaryData)
                End Select
            End Using
        Catch Ex
            Parse = False
        End Try
    End Function

    ''' <summary>
    ''' Writes the two header bytes, then the body for GUID-based ids, and returns the body's Write
    ''' result; other storage types give a two-byte id and True. The base64 text is taken inside the
    ''' Using block, before disposing the writer closes the stream.
    ''' </summary>
    Public Function Serialise(ByRef sB64Output As String) As Boolean
        Dim BaseStorage As MailboxItemMailboxGuidBase
        Dim Stream As MemoryStream

        Serialise = True
        Stream = New MemoryStream

        Using BinaryData As BinaryWriter = New BinaryWriter(Stream)
            BinaryData.Write(CType(CompressionType, Byte))
            BinaryData.Write(CType(IdStorageType, Byte))

            Select Case IdStorageType
                Case StorageType.MailboxItemMailboxGuidBased
                    BaseStorage = StorageObject
                    Serialise = BaseStorage.Write(BinaryData)
            End Select

            sB64Output = Convert.ToBase64String(Stream.ToArray())

        End Using

    End Function
End Class
