Imports System.IO
Imports System.Text
Imports MimeKit

Namespace MIME

    ''' <summary>One header (name and raw value), and header helpers.</summary>
    Public Class HeaderItem
        Public Enum EncodingType
            None = 0
        End Enum

        Public HeaderName As String = ""
        Public HeaderValue As String = ""

        Public Sub New(ByVal Name As String, ByVal Value As String)
            HeaderName = Name
            HeaderValue = If(Value, "")
        End Sub

        ''' <summary>The value of attribute Name in a header value such as "text/calendar; method=REQUEST; charset=utf-8", or "".</summary>
        Public Shared Function GetHeaderAttribute(ByVal HeaderValue As String, ByVal Name As String) As String
            If String.IsNullOrEmpty(HeaderValue) Then Return ""
            For Each sPart In HeaderValue.Split(";"c)
                Dim i As Integer = sPart.IndexOf("="c)
                If i > 0 AndAlso String.Equals(sPart.Substring(0, i).Trim(), Name, StringComparison.OrdinalIgnoreCase) Then
                    Return sPart.Substring(i + 1).Trim().Trim(""""c)
                End If
            Next
            Return ""
        End Function

        ''' <summary>A header's raw value as one-byte-per-character text, unfolded.</summary>
        Friend Shared Function RawText(ByVal oHeader As Header) As String
            Dim s As String = Encoding.GetEncoding(28591).GetString(oHeader.RawValue)
            Return s.Replace(vbCrLf, "").Replace(vbLf, "").Trim()
        End Function
    End Class

    ''' <summary>The headers of a message, in order.</summary>
    Public Class HeaderItemCollection
        Implements IEnumerable(Of HeaderItem)

        Private ReadOnly Headers As HeaderList

        Friend Sub New(ByVal oHeaders As HeaderList)
            Headers = oHeaders
        End Sub

        Public Sub Insert(ByVal Index As Integer, ByVal Item As HeaderItem)
            Headers.Insert(Math.Min(Math.Max(Index, 0), Headers.Count), New Header(Item.HeaderName, Item.HeaderValue))
        End Sub

        ''' <summary>Removes every header named Name.</summary>
        Public Sub Delete(ByVal Name As String)
            Headers.RemoveAll(Name)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of HeaderItem) Implements IEnumerable(Of HeaderItem).GetEnumerator
            Return Headers.Select(Function(h) New HeaderItem(h.Field, HeaderItem.RawText(h))).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Recipient
        Public Enum RecipientAddressFormat
            AddressOnly
            AliasOnly
            DisplayNameAndAddress
            DisplayNameAndAddressEncoded
            EMailOnly
            Full
        End Enum

        Friend Mailbox As MailboxAddress

        Friend Sub New(ByVal oMailbox As MailboxAddress)
            Mailbox = oMailbox
        End Sub

        Public Sub New()
            Mailbox = New MailboxAddress("", "")
        End Sub

        Public Sub New(ByVal Address As String)
            Me.New()
            Resolve(Address)
        End Sub

        Public Sub New(ByVal Address As String, ByVal DisplayName As String)
            Me.New()
            Mailbox.Address = If(Address, "")
            Mailbox.Name = DisplayName
        End Sub

        ''' <summary>Takes name and address from text such as "Name &lt;user@host&gt;"; False when it holds no address.</summary>
        Public Function Resolve(ByVal Address As String) As Boolean
            Dim oParsed As MailboxAddress = Nothing
            If MailboxAddress.TryParse(If(Address, ""), oParsed) Then
                Mailbox.Name = oParsed.Name
                Mailbox.Address = oParsed.Address
                Return True
            End If
            Mailbox.Name = PriraTo.modStrings.GetAddressAliasPart(Address)
            Mailbox.Address = PriraTo.modStrings.GetAddressPart(Address)
            Return Mailbox.Address.Length > 0
        End Function

        Public Property DisplayName As String
            Get
                Return If(Mailbox.Name, "")
            End Get
            Set(ByVal value As String)
                Mailbox.Name = value
            End Set
        End Property

        Public Property EMailAddress As String
            Get
                Return If(Mailbox.Address, "")
            End Get
            Set(ByVal value As String)
                Mailbox.Address = If(value, "")
            End Set
        End Property

        Public Function Render(ByVal Format As RecipientAddressFormat, Optional ByVal Decode As Boolean = False, Optional ByVal CharSet As String = "") As String
            Select Case Format
                Case RecipientAddressFormat.AddressOnly, RecipientAddressFormat.EMailOnly
                    Return EMailAddress
                Case RecipientAddressFormat.AliasOnly
                    Return If(DisplayName.Length > 0, DisplayName, EMailAddress)
                Case RecipientAddressFormat.DisplayNameAndAddress
                    Return If(DisplayName.Length > 0, """" & DisplayName & """ <" & EMailAddress & ">", EMailAddress)
                Case Else
                    Return Mailbox.ToString(True)
            End Select
        End Function

        ''' <summary>A display name with its surrounding quotes and backslash escapes removed.</summary>
        Public Shared Function UnEscapeAlias(ByVal DisplayName As String) As String
            If String.IsNullOrEmpty(DisplayName) Then Return ""
            Dim s As String = DisplayName.Trim()
            If s.Length >= 2 AndAlso s.StartsWith("""") AndAlso s.EndsWith("""") Then s = s.Substring(1, s.Length - 2)
            Return s.Replace("\""", """").Replace("\\", "\")
        End Function
    End Class

    ''' <summary>A To, CC or BCC list.</summary>
    Public Class MIMERecipients
        Private ReadOnly _Items As New List(Of Recipient)

        Public Sub New()
        End Sub

        ''' <summary>The recipients of an address list such as "Ann &lt;ann@host&gt;, bob@host".</summary>
        Public Sub New(ByVal Addresses As String)
            AddRecipient(Addresses)
        End Sub

        Friend Sub New(ByVal oList As InternetAddressList)
            _Items.AddRange(oList.Mailboxes.Select(Function(m) New Recipient(New MailboxAddress(m.Name, m.Address))))
        End Sub

        Public Function Items() As List(Of Recipient)
            Return _Items
        End Function

        ''' <summary>Adds the recipients of an address list (separated by "," or ";").</summary>
        Public Sub AddRecipient(ByVal Addresses As String)
            Dim oList As InternetAddressList = Nothing
            If String.IsNullOrEmpty(Addresses) Then Return
            If InternetAddressList.TryParse(Addresses.Replace(";", ","), oList) AndAlso oList.Mailboxes.Any() Then
                _Items.AddRange(oList.Mailboxes.Select(Function(m) New Recipient(New MailboxAddress(m.Name, m.Address))))
            Else
                Dim r As New Recipient(Addresses)
                If r.EMailAddress.Length > 0 Then _Items.Add(r)
            End If
        End Sub

        Public Sub Clear()
            _Items.Clear()
        End Sub

        Friend Sub WriteTo(ByVal oList As InternetAddressList)
            oList.Clear()
            For Each r In _Items
                If r.EMailAddress.Length > 0 Then oList.Add(New MailboxAddress(r.DisplayName, r.EMailAddress))
            Next
        End Sub

        ''' <summary>The recipients joined by ", " (the first MaxRecipients when above 0).</summary>
        Public Function Render(ByVal Format As Recipient.RecipientAddressFormat, Optional ByVal MaxRecipients As Integer = -1, Optional ByVal Decode As Boolean = False, Optional ByVal CharSet As String = "") As String
            Dim l As IEnumerable(Of Recipient) = _Items
            If MaxRecipients > 0 Then l = l.Take(MaxRecipients)
            Return String.Join(", ", l.Select(Function(r) r.Render(Format, Decode, CharSet)))
        End Function

        ''' <summary>The addresses of a list, each as its own text (the first MaxRecipients when above 0).</summary>
        Public Shared Function ParseAddressList(ByVal Addresses As String, ByVal MaxRecipients As Integer) As List(Of String)
            Dim l As New List(Of String)
            Dim oList As InternetAddressList = Nothing
            If Not String.IsNullOrEmpty(Addresses) AndAlso InternetAddressList.TryParse(Addresses.Replace(";", ","), oList) Then
                For Each m In oList.Mailboxes
                    l.Add(m.ToString(False))
                Next
            End If
            If MaxRecipients > 0 AndAlso l.Count > MaxRecipients Then l = l.Take(MaxRecipients).ToList()
            Return l
        End Function

        ''' <summary>An address list (separated by "," or ";") rewritten one address after the other, separated by ", ".</summary>
        Public Shared Function SplitAddresses(ByVal Addresses As String) As String
            Return String.Join(", ", ParseAddressList(Addresses, -1))
        End Function
    End Class

    ''' <summary>One part (boundary) of a MIME message.</summary>
    Public Class MIMEBoundary
        Private _Entity As MimeEntity

        Public Sub New()
        End Sub

        Friend Sub New(ByVal oEntity As MimeEntity)
            _Entity = oEntity
        End Sub

        ''' <summary>The MIME entity of this part (the message's body for a message).</summary>
        Friend Overridable Property Entity As MimeEntity
            Get
                Return _Entity
            End Get
            Set(ByVal value As MimeEntity)
                _Entity = value
            End Set
        End Property

        Public Property ContentId As String
            Get
                If Entity Is Nothing Then Return _ContentId
                Return If(Entity.ContentId, "")
            End Get
            Set(ByVal value As String)
                _ContentId = value
                If Entity IsNot Nothing Then Entity.ContentId = value
            End Set
        End Property
        Private _ContentId As String = ""

        ''' <summary>The media type ("text/plain"); setting it keeps the other Content-Type parameters.</summary>
        Public Overridable Property ContentType As String
            Get
                If Entity Is Nothing Then Return "text/plain"
                Return Entity.ContentType.MimeType
            End Get
            Set(ByVal value As String)
                Dim oType As MimeKit.ContentType = Nothing
                If Entity Is Nothing OrElse Not MimeKit.ContentType.TryParse(If(value, ""), oType) Then Return
                Entity.ContentType.MediaType = oType.MediaType
                Entity.ContentType.MediaSubtype = oType.MediaSubtype
            End Set
        End Property

        Public Overridable Property CharSet As String
            Get
                If Entity Is Nothing Then Return ""
                Return If(Entity.ContentType.Charset, "")
            End Get
            Set(ByVal value As String)
                If Entity IsNot Nothing Then Entity.ContentType.Charset = value
            End Set
        End Property

        ''' <summary>The name parameter of the Content-Type, or "".</summary>
        Public ReadOnly Property ContentTypeName As String
            Get
                If Entity Is Nothing Then Return ""
                Return If(Entity.ContentType.Name, "")
            End Get
        End Property

        ''' <summary>The disposition ("attachment", "inline") or "".</summary>
        Public Property ContentDisposition As String
            Get
                If Entity Is Nothing OrElse Entity.ContentDisposition Is Nothing Then Return ""
                Return Entity.ContentDisposition.Disposition
            End Get
            Set(ByVal value As String)
                If Entity Is Nothing Then Return
                If Entity.ContentDisposition Is Nothing Then
                    Entity.ContentDisposition = New MimeKit.ContentDisposition(value)
                Else
                    Entity.ContentDisposition.Disposition = value
                End If
            End Set
        End Property

        ''' <summary>The filename parameter of the Content-Disposition, or "".</summary>
        Public ReadOnly Property ContentDispositionName As String
            Get
                If Entity Is Nothing OrElse Entity.ContentDisposition Is Nothing Then Return ""
                Return If(Entity.ContentDisposition.FileName, "")
            End Get
        End Property

        ''' <summary>Makes this boundary a part of type ContentType holding Data, sent with TransferEncoding (base64, quoted-printable, 7bit).</summary>
        Public Function SetDetails(ByVal ContentType As String, ByVal Data() As Byte, ByVal TransferEncoding As String, ByVal CharSet As String, ByVal FileName As String, ByVal Description As String) As Boolean
            Dim oPart As New MimePart(MimeKit.ContentType.Parse(If(String.IsNullOrEmpty(ContentType), "application/octet-stream", ContentType)))
            oPart.Content = New MimeContent(New MemoryStream(If(Data, New Byte() {})))
            Select Case LCase(TransferEncoding)
                Case "quoted-printable" : oPart.ContentTransferEncoding = ContentEncoding.QuotedPrintable
                Case "7bit" : oPart.ContentTransferEncoding = ContentEncoding.SevenBit
                Case Else : oPart.ContentTransferEncoding = ContentEncoding.Base64
            End Select
            If Not String.IsNullOrEmpty(CharSet) Then oPart.ContentType.Charset = CharSet
            If Not String.IsNullOrEmpty(FileName) Then oPart.FileName = FileName
            If Not String.IsNullOrEmpty(Description) Then oPart.ContentDescription = Description
            If Not String.IsNullOrEmpty(_ContentId) Then
                oPart.ContentId = _ContentId
                oPart.ContentDisposition = New MimeKit.ContentDisposition(MimeKit.ContentDisposition.Inline)
            End If
            Entity = oPart
            Return True
        End Function

        Public Overridable Function GetHeaderValue(ByVal Name As String, Optional ByVal Encoding As HeaderItem.EncodingType = HeaderItem.EncodingType.None, Optional ByVal Decode As Boolean = False) As String
            If Entity Is Nothing Then Return ""
            Dim i As Integer = Entity.Headers.IndexOf(Name)
            If i < 0 Then Return ""
            Dim s As String = HeaderItem.RawText(Entity.Headers(i))
            Return If(Decode, PriraTo.TransferEncoding.DecodeMIMEHeader(s), s)
        End Function

        ''' <summary>
        ''' True for a part marked as an attachment; with TreatComplexTypesAsAttachments also for any part
        ''' that is not text or multipart; with IncludeInlineContent also for inline parts with a Content-ID.
        ''' </summary>
        Public Function IsAttachment(Optional ByVal TreatComplexTypesAsAttachments As Boolean = True, Optional ByVal IncludeInlineContent As Boolean = False) As Boolean
            If Entity Is Nothing OrElse TypeOf Entity Is Multipart Then Return False
            If Entity.IsAttachment Then Return True
            If Not String.IsNullOrEmpty(Entity.ContentId) Then Return IncludeInlineContent
            If TreatComplexTypesAsAttachments AndAlso Not Entity.ContentType.IsMimeType("text", "*") Then Return True
            Return False
        End Function

        ''' <summary>The decoded content of a leaf part.</summary>
        Public Function DecodeContent() As Byte()
            Dim oPart = TryCast(Entity, MimePart)
            If oPart Is Nothing OrElse oPart.Content Is Nothing Then Return New Byte() {}
            Using ms As New MemoryStream
                oPart.Content.DecodeTo(ms)
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>The decoded content as text, in the part's charset.</summary>
        Public Function DecodeContentAsString() As String
            Dim oText = TryCast(Entity, TextPart)
            If oText IsNot Nothing Then Return oText.Text
            Return System.Text.Encoding.UTF8.GetString(DecodeContent())
        End Function

        Public Function GetContentLength() As Long
            Return DecodeContent().LongLength
        End Function

        ''' <summary>The part's content as text; setting it replaces the content (a text part of the same type).</summary>
        Public Property BoundaryContent As String
            Get
                Return DecodeContentAsString()
            End Get
            Set(ByVal value As String)
                Dim oText = TryCast(Entity, TextPart)
                If oText Is Nothing Then
                    oText = New TextPart("plain")
                    If Entity IsNot Nothing AndAlso Not TypeOf Entity Is Multipart Then
                        oText.ContentType.MediaType = Entity.ContentType.MediaType
                        oText.ContentType.MediaSubtype = Entity.ContentType.MediaSubtype
                    End If
                    If Entity IsNot Nothing AndAlso Entity.ContentDisposition IsNot Nothing Then oText.ContentDisposition = Entity.ContentDisposition
                    Entity = oText
                End If
                oText.SetText(If(String.IsNullOrEmpty(oText.ContentType.Charset), "utf-8", oText.ContentType.Charset), If(value, ""))
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A MIME message read from and written to a message file; MimeKit does the parsing and writing. The
    ''' message is itself a boundary (its body); BoundaryList holds the parts of a multipart body.
    ''' </summary>
    Public Class MIMEMessage
        Inherits MIMEBoundary
        Implements IDisposable

        Private _Message As MimeKit.MimeMessage
        Private _Loaded As Boolean
        Private _BoundaryList As New List(Of MIMEBoundary)
        Private _FilePath As String
        Private _To As New MIMERecipients
        Private _Cc As New MIMERecipients
        Private _Bcc As New MIMERecipients
        Private _From As Recipient

        Public AttachmentExtension As String = ".eml"
        Public EndOfLineDelimiter As String = vbCrLf

        Public Sub New()
            _Message = New MimeKit.MimeMessage()
        End Sub

        Friend Overrides Property Entity As MimeEntity
            Get
                Return _Message.Body
            End Get
            Set(ByVal value As MimeEntity)
                _Message.Body = value
                ReadParts()
            End Set
        End Property

        Public Function IsLoaded() As Boolean
            Return _Loaded
        End Function

        Public Function Load(ByVal MIMEContent As String) As Boolean
            If MIMEContent Is Nothing Then Return False
            Using ms As New MemoryStream(If(MIMEContent.Any(Function(c) AscW(c) > 255), Encoding.UTF8.GetBytes(MIMEContent), PriraTo.modStrings.ConvertStringToByteArrayEx(MIMEContent)))
                Return Load(ms)
            End Using
        End Function

        ''' <summary>Loads the message file named by InputFile (a file path in a DirectoryInfo).</summary>
        Public Function Load(ByVal InputFile As DirectoryInfo, ByVal bNormalise As Boolean, Optional ByVal bHeadersOnly As Boolean = False, Optional ByVal ReadBufferSize As Integer = 0) As Boolean
            _Loaded = False
            If InputFile Is Nothing Then Return False
            Dim sFile As String = LocalFile(InputFile)
            If Not File.Exists(sFile) Then Return False
            Try
                Using fs As New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    If Not Load(fs) Then Return False
                End Using
                _FilePath = sFile
                Return True
            Catch ex As IOException
                Return False
            End Try
        End Function

        Private Function Load(ByVal Source As Stream) As Boolean
            Try
                _Message = MimeKit.MimeMessage.Load(Source)
            Catch ex As FormatException
                _Loaded = False
                Return False
            End Try
            ReadParts()
            _To = New MIMERecipients(_Message.To)
            _Cc = New MIMERecipients(_Message.Cc)
            _Bcc = New MIMERecipients(_Message.Bcc)
            Dim m = _Message.From.Mailboxes.FirstOrDefault()
            _From = If(m Is Nothing, Nothing, New Recipient(New MailboxAddress(m.Name, m.Address)))
            _Loaded = True
            Return True
        End Function

        ''' <summary>Loads the message from MIME text (SetContent(SerialiseMessage()) re-reads a built message).</summary>
        Public Function SetContent(ByVal MIMEContent As String) As Boolean
            Return Load(MIMEContent)
        End Function

        ''' <summary>Forgets the message.</summary>
        Public Sub Clear()
            _Message = New MimeKit.MimeMessage()
            _BoundaryList = New List(Of MIMEBoundary)
            _To = New MIMERecipients
            _Cc = New MIMERecipients
            _Bcc = New MIMERecipients
            _From = Nothing
            _Loaded = False
            _FilePath = Nothing
        End Sub

        Private Sub ReadParts()
            If TypeOf _Message.Body Is Multipart Then
                _BoundaryList = _Message.BodyParts.Select(Function(e) New MIMEBoundary(e)).ToList()
            Else
                _BoundaryList = New List(Of MIMEBoundary)
            End If
        End Sub

        ''' <summary>Writes the message to the file path in OutputFile; with bHeadersOnly, the file's body is kept and only its headers replaced.</summary>
        Public Function Save(ByVal OutputFile As DirectoryInfo, Optional ByVal bHeadersOnly As Boolean = False, Optional ByVal MIMEFormat As Long = 0) As Boolean
            Dim sFile As String = LocalFile(OutputFile)
            Try
                PrepareBody()
                If bHeadersOnly AndAlso File.Exists(sFile) Then
                    Dim bytes() As Byte = File.ReadAllBytes(sFile)
                    Dim iBody As Integer = FindBodyStart(bytes)
                    Using ms As New MemoryStream
                        _Message.WriteTo(FormatOptions.Default, ms)
                        Dim newBytes() As Byte = ms.ToArray()
                        Using fs As New FileStream(sFile, FileMode.Create, FileAccess.Write)
                            fs.Write(newBytes, 0, FindBodyStart(newBytes))
                            If iBody < bytes.Length Then fs.Write(bytes, iBody, bytes.Length - iBody)
                        End Using
                    End Using
                Else
                    Using fs As New FileStream(sFile, FileMode.Create, FileAccess.Write)
                        _Message.WriteTo(FormatOptions.Default, fs)
                    End Using
                End If
                _FilePath = sFile
                _Loaded = True
                Return True
            Catch ex As IOException
                Return False
            End Try
        End Function

        ''' <summary>The full path of the file a DirectoryInfo names.</summary>
        Private Shared Function LocalFile(ByVal oFile As DirectoryInfo) As String
            Return Path.GetFullPath(oFile.ToString())
        End Function

        ''' <summary>Where the body starts: after the first empty line.</summary>
        Private Shared Function FindBodyStart(ByVal bytes() As Byte) As Integer
            For i As Integer = 0 To bytes.Length - 2
                If bytes(i) = 10 AndAlso bytes(i + 1) = 10 Then Return i + 2
                If bytes(i) = 10 AndAlso bytes(i + 1) = 13 AndAlso i + 2 < bytes.Length AndAlso bytes(i + 2) = 10 Then Return i + 3
            Next
            Return bytes.Length
        End Function

        ''' <summary>The message as MIME text (one byte per character).</summary>
        Public Function Serialise() As String
            PrepareBody()
            Using ms As New MemoryStream
                _Message.WriteTo(FormatOptions.Default, ms)
                Return Encoding.GetEncoding(28591).GetString(ms.ToArray())
            End Using
        End Function

        Public Function SerialiseMessage(Optional ByVal HeadersOnly As Boolean = False, Optional ByVal MIMEFormat As Long = 0) As String
            Dim s As String = Serialise()
            If HeadersOnly Then Return HeadersContent
            Return s
        End Function

        ''' <summary>The message source: the file it was read from, else the message as written.</summary>
        Public Function GetSourceMIME() As String
            If _FilePath IsNot Nothing AndAlso File.Exists(_FilePath) Then Return Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(_FilePath))
            Return Serialise()
        End Function

        Public Function GetLastWriteTimeUtc() As Date
            If _FilePath Is Nothing OrElse Not File.Exists(_FilePath) Then Return Date.UtcNow
            Return File.GetLastWriteTimeUtc(_FilePath)
        End Function

        ''' <summary>The whole message as a boundary.</summary>
        Public Function GetInstance() As MIMEBoundary
            Return New MIMEBoundary(_Message.Body)
        End Function

        ''' <summary>The parts of a multipart body (empty for a single part); an added part with a Content-ID is written as inline content.</summary>
        Public ReadOnly Property BoundaryList As List(Of MIMEBoundary)
            Get
                Return _BoundaryList
            End Get
        End Property

        Public ReadOnly Property HeadersContent As String
            Get
                Dim s As String = Serialise()
                Dim i As Integer = s.IndexOf(vbCrLf & vbCrLf, StringComparison.Ordinal)
                Return If(i < 0, s, s.Substring(0, i + 2))
            End Get
        End Property

        Public ReadOnly Property HeaderValues As HeaderItemCollection
            Get
                Return New HeaderItemCollection(_Message.Headers)
            End Get
        End Property

        Public Overrides Function GetHeaderValue(ByVal Name As String, Optional ByVal Encoding As HeaderItem.EncodingType = HeaderItem.EncodingType.None, Optional ByVal Decode As Boolean = False) As String
            Dim i As Integer = _Message.Headers.IndexOf(Name)
            If i < 0 Then Return MyBase.GetHeaderValue(Name, Encoding, Decode)
            Dim s As String = HeaderItem.RawText(_Message.Headers(i))
            Return If(Decode, PriraTo.TransferEncoding.DecodeMIMEHeader(s), s)
        End Function

        Public Function SetHeaderValue(ByVal Name As String, ByVal Value As String, Optional ByVal Replace As Boolean = True, Optional ByVal Encoding As HeaderItem.EncodingType = HeaderItem.EncodingType.None, Optional ByVal CharSet As String = "utf-8") As Boolean
            Dim oEncoding As System.Text.Encoding = GetEncoding(CharSet)
            If Replace Then
                _Message.Headers.Replace(Name, oEncoding, If(Value, ""))
            Else
                _Message.Headers.Add(Name, oEncoding, If(Value, ""))
            End If
            Return True
        End Function

        Public Sub SetSubject(ByVal Subject As String, Optional ByVal CharSet As String = "utf-8")
            _Message.Headers.Replace(HeaderId.Subject, GetEncoding(CharSet), If(Subject, ""))
        End Sub

        Public Property Subject As String
            Get
                Return If(_Message.Subject, "")
            End Get
            Set(ByVal value As String)
                SetSubject(value)
            End Set
        End Property

        ''' <summary>The message's unique id; setting it writes the Message-ID header.</summary>
        Public Property UID As Guid
            Get
                Dim g As Guid
                Guid.TryParse(If(_Message.MessageId, "").Split("@"c)(0), g)
                Return g
            End Get
            Set(ByVal value As Guid)
                _Message.MessageId = value.ToString("N").ToUpperInvariant() & "@" & CylaTia.Common.GetLocalDomainName("")
            End Set
        End Property

        Public Sub SetDate(ByVal Value As Date)
            _Message.Date = New DateTimeOffset(Value)
        End Sub

        Private Shared Function GetEncoding(ByVal CharSet As String) As System.Text.Encoding
            Try
                Return System.Text.Encoding.GetEncoding(If(String.IsNullOrEmpty(CharSet), "utf-8", CharSet))
            Catch ex As ArgumentException
                Return System.Text.Encoding.UTF8
            End Try
        End Function

        ''' <summary>The charset of the message's (first) text part.</summary>
        Public Overrides Property CharSet As String
            Get
                Dim oPart As TextPart = If(TryCast(_Message.Body, TextPart), _Message.BodyParts.OfType(Of TextPart).FirstOrDefault())
                If oPart Is Nothing Then Return ""
                Return If(oPart.ContentType.Charset, "")
            End Get
            Set(ByVal value As String)
                For Each oPart In _Message.BodyParts.OfType(Of TextPart)()
                    If String.IsNullOrEmpty(oPart.ContentType.Charset) Then oPart.ContentType.Charset = value
                Next
            End Set
        End Property

        Public Overrides Property ContentType As String
            Get
                If _Message.Body Is Nothing Then Return "text/plain"
                Return _Message.Body.ContentType.MimeType
            End Get
            Set(ByVal value As String)
                If _Message.Body Is Nothing Then _Message.Body = New TextPart("plain")
                MyBase.ContentType = value
            End Set
        End Property

        Public Property ToRecipients As MIMERecipients
            Get
                Return _To
            End Get
            Set(ByVal value As MIMERecipients)
                _To = If(value, New MIMERecipients)
            End Set
        End Property

        Public Property CCRecipients As MIMERecipients
            Get
                Return _Cc
            End Get
            Set(ByVal value As MIMERecipients)
                _Cc = If(value, New MIMERecipients)
            End Set
        End Property

        Public Property BCCRecipients As MIMERecipients
            Get
                Return _Bcc
            End Get
            Set(ByVal value As MIMERecipients)
                _Bcc = If(value, New MIMERecipients)
            End Set
        End Property

        Public Property FromRecipient As Recipient
            Get
                Return _From
            End Get
            Set(ByVal value As Recipient)
                _From = value
            End Set
        End Property

        Public Sub ClearRecipients()
            _To.Clear()
            _Cc.Clear()
            _Bcc.Clear()
        End Sub

        Public Sub SetRecipients(ByVal ToList As String, ByVal CCList As String, ByVal BCCList As String)
            _To.AddRecipient(ToList)
            _Cc.AddRecipient(CCList)
            _Bcc.AddRecipient(BCCList)
        End Sub

        ''' <summary>Writes From, To, CC and BCC into the message headers.</summary>
        Public Sub UpdateRecipients()
            _To.WriteTo(_Message.To)
            _Cc.WriteTo(_Message.Cc)
            _Bcc.WriteTo(_Message.Bcc)
            _Message.From.Clear()
            If _From IsNot Nothing AndAlso _From.EMailAddress.Length > 0 Then _Message.From.Add(New MailboxAddress(_From.DisplayName, _From.EMailAddress))
        End Sub

        Private _HTMLBody As String
        Private _TextBody As String
        Private _BodyCharSet As String

        Public Sub SetBodyHTML(ByVal Body As String, Optional ByVal Replace As Boolean = True, Optional ByVal CharSet As String = "utf-8")
            _HTMLBody = If(Body, "")
            _TextBody = Nothing
            _BodyCharSet = CharSet
            PrepareBody()
        End Sub

        Public Sub SetBodyText(ByVal Body As String, Optional ByVal Replace As Boolean = True, Optional ByVal CharSet As String = "utf-8")
            _TextBody = If(Body, "")
            _HTMLBody = Nothing
            _BodyCharSet = CharSet
            PrepareBody()
        End Sub

        Public Function AddAttachment(ByVal Data() As Byte, ByVal FileName As String, Optional ByVal DisplayName As String = Nothing, Optional ByVal ContentType As String = "application/octet-stream") As Boolean
            Dim b As New MIMEBoundary()
            b.SetDetails(ContentType, Data, "base64", Nothing, If(String.IsNullOrEmpty(DisplayName), Path.GetFileName(If(FileName, "")), DisplayName), "")
            DirectCast(b.Entity, MimePart).ContentDisposition = New MimeKit.ContentDisposition(MimeKit.ContentDisposition.Attachment) With {.FileName = DirectCast(b.Entity, MimePart).FileName}
            If _BoundaryList.Count = 0 AndAlso _Message.Body IsNot Nothing Then _BoundaryList.Add(New MIMEBoundary(_Message.Body))
            _BoundaryList.Add(b)
            PrepareBody()
            Return True
        End Function

        ''' <summary>
        ''' Writes the recipients into the headers, and rebuilds the body when a body text was set or parts
        ''' were added to BoundaryList: the text or HTML body, inline parts (with a Content-ID) beside it,
        ''' attachments after it.
        ''' </summary>
        Private Sub PrepareBody()
            UpdateRecipients()
            Dim oParts = _Message.BodyParts.ToList()
            Dim bAdded As Boolean = _BoundaryList.Any(Function(b) b.Entity IsNot Nothing AndAlso Not oParts.Contains(b.Entity))
            If _HTMLBody Is Nothing AndAlso _TextBody Is Nothing AndAlso Not bAdded Then Return
            Dim oBody As MimeEntity
            If _HTMLBody IsNot Nothing OrElse _TextBody IsNot Nothing Then
                Dim oText As New TextPart(If(_HTMLBody IsNot Nothing, "html", "plain"))
                oText.SetText(GetEncoding(_BodyCharSet), If(_HTMLBody, _TextBody))
                oBody = oText
                _HTMLBody = Nothing
                _TextBody = Nothing
            Else
                oBody = If(TryCast(_Message.Body, Multipart) Is Nothing, _Message.Body, _Message.BodyParts.FirstOrDefault(Function(e) TypeOf e Is TextPart AndAlso Not e.IsAttachment AndAlso String.IsNullOrEmpty(e.ContentId)))
            End If
            Dim oInline = _BoundaryList.Where(Function(b) b.Entity IsNot Nothing AndAlso b.Entity IsNot oBody AndAlso Not b.Entity.IsAttachment AndAlso Not String.IsNullOrEmpty(b.Entity.ContentId)).Select(Function(b) b.Entity).ToList()
            Dim oAttached = _BoundaryList.Where(Function(b) b.Entity IsNot Nothing AndAlso b.Entity IsNot oBody AndAlso b.Entity.IsAttachment).Select(Function(b) b.Entity).ToList()
            If oInline.Count > 0 Then
                Dim oRelated As New Multipart("related")
                If oBody IsNot Nothing Then oRelated.Add(oBody)
                oInline.ForEach(Sub(e) oRelated.Add(e))
                oBody = oRelated
            End If
            If oAttached.Count > 0 Then
                Dim oMixed As New Multipart("mixed")
                If oBody IsNot Nothing Then oMixed.Add(oBody)
                oAttached.ForEach(Sub(e) oMixed.Add(e))
                oBody = oMixed
            End If
            _Message.Body = oBody
            ReadParts()
        End Sub

        ''' <summary>The HTML body ("" when there is none).</summary>
        Public Function GetHTMLBody(Optional ByVal Decode As Boolean = True, Optional ByVal IncludeInline As Boolean = True) As String
            Return If(_Message.HtmlBody, "")
        End Function

        ''' <summary>The text body; with FromHTML, the HTML body's text when there is no text body.</summary>
        Public Function GetTextBody(Optional ByVal FromHTML As Boolean = False) As String
            Dim s As String = _Message.TextBody
            If s Is Nothing AndAlso FromHTML AndAlso _Message.HtmlBody IsNot Nothing Then s = PriraTo.modStrings.StripTags(_Message.HtmlBody, True)
            Return If(s, "")
        End Function

        ''' <summary>The first MaxLength characters of the body text; with WriteBreaks, line ends become &lt;br&gt;, else spaces.</summary>
        Public Function GetPreviewText(ByVal WriteBreaks As Boolean, ByVal MaxLength As Integer) As String
            Dim s As String = GetTextBody(True).Trim()
            If MaxLength > 0 AndAlso s.Length > MaxLength Then s = s.Substring(0, MaxLength)
            s = s.Replace(vbCrLf, vbLf)
            Return If(WriteBreaks, s.Replace(vbLf, "<br>"), s.Replace(vbLf, " "))
        End Function

        Public ReadOnly Property HasAttachments As Boolean
            Get
                Return _Message.Attachments.Any()
            End Get
        End Property

        ''' <summary>
        ''' One row per part other than the text and HTML bodies (for a single-part message, the message
        ''' itself when it is not text): ContentCount is its 1-based place in BoundaryList. Contents holds
        ''' the decoded bytes.
        ''' </summary>
        Public Function ListAttachments(Optional ByVal IncludeComplexContent As Boolean = True, Optional ByVal IncludeInlineContent As Boolean = False) As DataTable
            Dim dt As New DataTable("Attachments")
            dt.Columns.Add("ContentCount", GetType(Integer))
            dt.Columns.Add("ContentType", GetType(String))
            dt.Columns.Add("ContentTypeName", GetType(String))
            dt.Columns.Add("ContentDepositionFileName", GetType(String))
            dt.Columns.Add("ContentID", GetType(String))
            dt.Columns.Add("ContentSize", GetType(Long))
            dt.Columns.Add("Contents", GetType(Byte()))
            Dim oParts As List(Of MIMEBoundary) = If(_BoundaryList.Count > 0, _BoundaryList, New List(Of MIMEBoundary) From {GetInstance()})
            For i As Integer = 0 To oParts.Count - 1
                Dim e As MimeEntity = oParts(i).Entity
                If e Is Nothing OrElse TypeOf e Is Multipart Then Continue For
                Dim bBody As Boolean = TypeOf e Is TextPart AndAlso Not e.IsAttachment AndAlso String.IsNullOrEmpty(e.ContentId) AndAlso
                    (DirectCast(e, TextPart).IsPlain OrElse DirectCast(e, TextPart).IsHtml)
                If bBody Then Continue For
                Dim r As DataRow = dt.NewRow()
                r("ContentCount") = i + 1
                r("ContentType") = e.ContentType.MimeType
                r("ContentTypeName") = If(e.ContentType.Name, If(TryCast(e, MimePart)?.FileName, ""))
                r("ContentDepositionFileName") = If(e.ContentDisposition?.FileName, If(e.ContentType.Name, ""))
                r("ContentID") = If(e.ContentId, "")
                Dim bytes() As Byte = oParts(i).DecodeContent()
                r("ContentSize") = bytes.Length
                r("Contents") = bytes
                dt.Rows.Add(r)
            Next
            Return dt
        End Function

        ''' <summary>The text of the first text/calendar part, or "".</summary>
        Public Function GetFirstVCalendar() As String
            Dim oPart = _Message.BodyParts.OfType(Of TextPart).FirstOrDefault(Function(p) p.ContentType.IsMimeType("text", "calendar"))
            Return If(oPart Is Nothing, "", oPart.Text)
        End Function

        ''' <summary>
        ''' The quote header put above a reply or forward. MsgFormat is "HTML" or text; the other values
        ''' fill the From, Sent, To, CC and Subject lines.
        ''' </summary>
        Public Shared Function GetReplyPrefix(ByVal MsgFormat As String, ByVal FromRecipient As String, ByVal FromEmail As String, ByVal ToRecipients As String, ByVal CCRecipients As String, ByVal Received As String, ByVal Subject As String) As String
            Dim bHTML As Boolean = String.Equals(MsgFormat, "HTML", StringComparison.OrdinalIgnoreCase)
            Dim sFrom As String = If(String.IsNullOrEmpty(FromEmail) OrElse String.Equals(FromRecipient, FromEmail, StringComparison.OrdinalIgnoreCase), FromRecipient, FromRecipient & " <" & FromEmail & ">")
            Dim lines As New List(Of String) From {"-----Original Message-----", "From: " & sFrom, "Sent: " & Received, "To: " & ToRecipients}
            If Not String.IsNullOrEmpty(CCRecipients) Then lines.Add("Cc: " & CCRecipients)
            lines.Add("Subject: " & Subject)
            If bHTML Then Return "<br><br>" & String.Join("<br>", lines.Select(Function(l) System.Web.HttpUtility.HtmlEncode(l))) & "<br><br>"
            Return vbCrLf & vbCrLf & String.Join(vbCrLf, lines) & vbCrLf & vbCrLf
        End Function

        ''' <summary>A new unique message file name/ID: a GUID with the .MAI extension of message files.</summary>
        Public Shared Function GetUniqueMessageID() As String
            Return StoreLibrary.getGUID() & ".MAI"
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _BoundaryList.Clear()
        End Sub
    End Class

    Public Module MIMEEncoding

        ''' <summary>Takes the first line (up to CR, with a following LF) off Buffer into Line.</summary>
        Public Sub FastSplitter(ByRef Buffer As String, ByRef Line As String)
            Dim i As Integer = Buffer.IndexOf(vbCr, StringComparison.Ordinal)
            If i < 0 Then
                Line = Buffer
                Buffer = ""
                Return
            End If
            Line = Buffer.Substring(0, i)
            i += 1
            If i < Buffer.Length AndAlso Buffer(i) = vbLf Then i += 1
            Buffer = Buffer.Substring(i)
        End Sub

        ''' <summary>Decodes one uuencoded line (without its length character) to ByteCount bytes, one per character.</summary>
        Public Function UUDecodeString(ByVal Line As String, ByVal ByteCount As Integer) As String
            Dim sb As New StringBuilder(ByteCount)
            Dim i As Integer = 0
            While sb.Length < ByteCount AndAlso i < Line.Length
                Dim c(3) As Integer
                For j As Integer = 0 To 3
                    c(j) = If(i + j < Line.Length, (AscW(Line(i + j)) - 32) And 63, 0)
                Next
                Dim b() As Integer = {(c(0) << 2) Or (c(1) >> 4), ((c(1) And 15) << 4) Or (c(2) >> 2), ((c(2) And 3) << 6) Or c(3)}
                For j As Integer = 0 To 2
                    If sb.Length < ByteCount Then sb.Append(ChrW(b(j) And 255))
                Next
                i += 4
            End While
            Return sb.ToString()
        End Function

    End Module

End Namespace
