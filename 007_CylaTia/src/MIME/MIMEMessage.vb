Imports System.IO
Imports System.Text
Imports MimeKit

Namespace MIME

    ''' <summary>Header helpers.</summary>
    Public Class HeaderItem
        Public Enum EncodingType
            None = 0
            QuotedPrintable = 1
            Base64 = 2
        End Enum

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

        Public Sub New(ByVal Address As String)
            Mailbox = New MailboxAddress("", "")
            Resolve(Address)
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

        Public ReadOnly Property EMailAddress As String
            Get
                Return If(Mailbox.Address, "")
            End Get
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
    End Class

    ''' <summary>A To, CC or BCC list of the message.</summary>
    Public Class MIMERecipients
        Friend List As InternetAddressList

        Friend Sub New(ByVal oList As InternetAddressList)
            List = oList
        End Sub

        Public Function Items() As List(Of Recipient)
            Return List.Mailboxes.Select(Function(m) New Recipient(m)).ToList()
        End Function

        ''' <summary>The recipients joined by ", " (the first MaxRecipients when above 0).</summary>
        Public Function Render(ByVal Format As Recipient.RecipientAddressFormat, Optional ByVal MaxRecipients As Integer = -1, Optional ByVal Decode As Boolean = False, Optional ByVal CharSet As String = "") As String
            Dim l = Items()
            If MaxRecipients > 0 AndAlso l.Count > MaxRecipients Then l = l.Take(MaxRecipients).ToList()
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
        Friend Entity As MimeEntity

        Public Sub New()
        End Sub

        Friend Sub New(ByVal oEntity As MimeEntity)
            Entity = oEntity
        End Sub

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
                oPart.ContentDisposition = New ContentDisposition(ContentDisposition.Inline)
            End If
            Entity = oPart
            Return True
        End Function

        Public Function GetHeaderValue(ByVal Name As String, Optional ByVal Encoding As HeaderItem.EncodingType = HeaderItem.EncodingType.None, Optional ByVal Decode As Boolean = False) As String
            If Entity Is Nothing Then Return ""
            Dim i As Integer = Entity.Headers.IndexOf(Name)
            If i < 0 Then Return ""
            Dim s As String = HeaderItem.RawText(Entity.Headers(i))
            Return If(Decode, PriraTo.TransferEncoding.DecodeMIMEHeader(s), s)
        End Function

        ''' <summary>The decoded content of a leaf part.</summary>
        Friend Function GetContent() As Byte()
            Dim oPart = TryCast(Entity, MimePart)
            If oPart Is Nothing OrElse oPart.Content Is Nothing Then Return New Byte() {}
            Using ms As New MemoryStream
                oPart.Content.DecodeTo(ms)
                Return ms.ToArray()
            End Using
        End Function
    End Class

    ''' <summary>
    ''' A MIME message read from and written to a message file; MimeKit does the parsing and writing.
    ''' </summary>
    Public Class MIMEMessage
        Implements IDisposable

        Private _Message As MimeKit.MimeMessage
        Private _Loaded As Boolean
        Private _BoundaryList As New List(Of MIMEBoundary)

        Public AttachmentExtension As String = ".eml"

        Public Sub New()
            _Message = New MimeKit.MimeMessage()
        End Sub

        Public Function IsLoaded() As Boolean
            Return _Loaded
        End Function

        Public Function Load(ByVal MIMEContent As String) As Boolean
            Using ms As New MemoryStream(If(MIMEContent.Any(Function(c) AscW(c) > 255), Encoding.UTF8.GetBytes(MIMEContent), PriraTo.modStrings.ConvertStringToByteArrayEx(MIMEContent)))
                Return Load(ms)
            End Using
        End Function

        ''' <summary>Loads the message file named by InputFile (a file path in a DirectoryInfo).</summary>
        Public Function Load(ByVal InputFile As DirectoryInfo, ByVal bNormalise As Boolean, ByVal bHeadersOnly As Boolean, Optional ByVal ReadBufferSize As Integer = 0) As Boolean
            _Loaded = False
            If InputFile Is Nothing Then Return False
            Dim sFile As String = LocalFile(InputFile)
            If Not File.Exists(sFile) Then Return False
            Try
                Using fs As New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Return Load(fs)
                End Using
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
            _BoundaryList = _Message.BodyParts.Select(Function(e) New MIMEBoundary(e)).ToList()
            _Loaded = True
            Return True
        End Function

        ''' <summary>Writes the message to the file path in OutputFile; with bHeadersOnly, the file's body is kept and only its headers replaced.</summary>
        Public Function Save(ByVal OutputFile As DirectoryInfo, Optional ByVal bHeadersOnly As Boolean = False, Optional ByVal MIMEFormat As Long = 0) As Boolean
            Dim sFile As String = LocalFile(OutputFile)
            Try
                PrepareBody()
                If bHeadersOnly AndAlso File.Exists(sFile) Then
                    Dim bytes() As Byte = File.ReadAllBytes(sFile)
                    Dim iBody As Integer = FindBodyStart(bytes)
                    Using fs As New FileStream(sFile, FileMode.Create, FileAccess.Write)
                        _Message.Headers.WriteTo(fs)
                        fs.Write(New Byte() {13, 10}, 0, 2)
                        If iBody < bytes.Length Then fs.Write(bytes, iBody, bytes.Length - iBody)
                    End Using
                Else
                    Using fs As New FileStream(sFile, FileMode.Create, FileAccess.Write)
                        _Message.WriteTo(FormatOptions.Default, fs)
                    End Using
                End If
                _Loaded = True
                Return True
            Catch ex As IOException
                Return False
            End Try
        End Function

        ''' <summary>The file a DirectoryInfo names, with the store's "\" separators made local.</summary>
        Private Shared Function LocalFile(ByVal oFile As DirectoryInfo) As String
            Return Path.GetFullPath(CylaTia.Common.LocalPath(oFile.ToString()))
        End Function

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

        ''' <summary>The whole message as a boundary.</summary>
        Public Function GetInstance() As MIMEBoundary
            Return New MIMEBoundary(_Message.Body)
        End Function

        ''' <summary>The message's leaf parts; an added part with a Content-ID is written as inline content.</summary>
        Public ReadOnly Property BoundaryList As List(Of MIMEBoundary)
            Get
                Return _BoundaryList
            End Get
        End Property

        Public ReadOnly Property HeadersContent As String
            Get
                Using ms As New MemoryStream
                    _Message.Headers.WriteTo(ms)
                    Return Encoding.GetEncoding(28591).GetString(ms.ToArray())
                End Using
            End Get
        End Property

        Public Function GetHeaderValue(ByVal Name As String, Optional ByVal Encoding As HeaderItem.EncodingType = HeaderItem.EncodingType.None, Optional ByVal Decode As Boolean = False) As String
            Dim i As Integer = _Message.Headers.IndexOf(Name)
            If i < 0 Then Return ""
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

        Private Shared Function GetEncoding(ByVal CharSet As String) As System.Text.Encoding
            Try
                Return System.Text.Encoding.GetEncoding(If(String.IsNullOrEmpty(CharSet), "utf-8", CharSet))
            Catch ex As ArgumentException
                Return System.Text.Encoding.UTF8
            End Try
        End Function

        Public Property CharSet As String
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

        Public ReadOnly Property ContentType As String
            Get
                If _Message.Body Is Nothing Then Return "text/plain"
                Return _Message.Body.ContentType.MimeType
            End Get
        End Property

        Public ReadOnly Property ToRecipients As MIMERecipients
            Get
                Return New MIMERecipients(_Message.To)
            End Get
        End Property

        Public ReadOnly Property CCRecipients As MIMERecipients
            Get
                Return New MIMERecipients(_Message.Cc)
            End Get
        End Property

        Public ReadOnly Property BCCRecipients As MIMERecipients
            Get
                Return New MIMERecipients(_Message.Bcc)
            End Get
        End Property

        Public Property FromRecipient As Recipient
            Get
                Dim m = _Message.From.Mailboxes.FirstOrDefault()
                Return If(m Is Nothing, Nothing, New Recipient(m))
            End Get
            Set(ByVal value As Recipient)
                _Message.From.Clear()
                If value IsNot Nothing Then _Message.From.Add(value.Mailbox)
            End Set
        End Property

        Public Sub ClearRecipients()
            _Message.To.Clear()
            _Message.Cc.Clear()
            _Message.Bcc.Clear()
        End Sub

        Public Sub SetRecipients(ByVal ToList As String, ByVal CCList As String, ByVal BCCList As String)
            AddAddresses(_Message.To, ToList)
            AddAddresses(_Message.Cc, CCList)
            AddAddresses(_Message.Bcc, BCCList)
        End Sub

        Private Shared Sub AddAddresses(ByVal oList As InternetAddressList, ByVal Addresses As String)
            Dim oParsed As InternetAddressList = Nothing
            If Not String.IsNullOrEmpty(Addresses) AndAlso InternetAddressList.TryParse(Addresses.Replace(";", ","), oParsed) Then oList.AddRange(oParsed)
        End Sub

        Private _HTMLBody As String
        Private _TextBody As String
        Private _BodyCharSet As String

        Public Sub SetBodyHTML(ByVal Body As String, ByVal Replace As Boolean, Optional ByVal CharSet As String = "utf-8")
            _HTMLBody = If(Body, "")
            _TextBody = Nothing
            _BodyCharSet = CharSet
            PrepareBody()
        End Sub

        Public Sub SetBodyText(ByVal Body As String, ByVal Replace As Boolean, Optional ByVal CharSet As String = "utf-8")
            _TextBody = If(Body, "")
            _HTMLBody = Nothing
            _BodyCharSet = CharSet
            PrepareBody()
        End Sub

        Public Function AddAttachment(ByVal Data() As Byte, ByVal FileName As String, Optional ByVal DisplayName As String = Nothing, Optional ByVal ContentType As String = "application/octet-stream") As Boolean
            Dim b As New MIMEBoundary()
            b.SetDetails(ContentType, Data, "base64", Nothing, If(String.IsNullOrEmpty(DisplayName), Path.GetFileName(If(FileName, "")), DisplayName), "")
            DirectCast(b.Entity, MimePart).ContentDisposition = New ContentDisposition(ContentDisposition.Attachment) With {.FileName = DirectCast(b.Entity, MimePart).FileName}
            _BoundaryList.Add(b)
            PrepareBody()
            Return True
        End Function

        ''' <summary>
        ''' Rebuilds the body when a body text was set or parts were added to BoundaryList: the text or
        ''' HTML body, inline parts (with a Content-ID) beside it, attachments after it.
        ''' </summary>
        Private Sub PrepareBody()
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
                oBody = If(TryCast(_Message.Body, Multipart) Is Nothing, _Message.Body, _Message.BodyParts.FirstOrDefault(Function(e) TypeOf e Is TextPart AndAlso Not e.IsAttachment))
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
            _BoundaryList = _Message.BodyParts.Select(Function(e) New MIMEBoundary(e)).ToList()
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

        Public ReadOnly Property HasAttachments As Boolean
            Get
                Return _Message.Attachments.Any()
            End Get
        End Property

        ''' <summary>
        ''' One row per part other than the text and HTML bodies: ContentCount is its 1-based place in
        ''' BoundaryList. Contents holds the bytes of attachments, and of inline parts too when
        ''' IncludeInlineContent.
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
            Dim oHtml = _Message.HtmlBody
            For i As Integer = 0 To _BoundaryList.Count - 1
                Dim e As MimeEntity = _BoundaryList(i).Entity
                If e Is Nothing Then Continue For
                Dim bBody As Boolean = TypeOf e Is TextPart AndAlso Not e.IsAttachment AndAlso String.IsNullOrEmpty(e.ContentId) AndAlso
                    (DirectCast(e, TextPart).IsPlain OrElse DirectCast(e, TextPart).IsHtml)
                If bBody Then Continue For
                Dim r As DataRow = dt.NewRow()
                r("ContentCount") = i + 1
                r("ContentType") = e.ContentType.MimeType
                r("ContentTypeName") = If(e.ContentType.Name, If(TryCast(e, MimePart)?.FileName, ""))
                r("ContentDepositionFileName") = If(e.ContentDisposition?.FileName, If(e.ContentType.Name, ""))
                r("ContentID") = If(e.ContentId, "")
                Dim bytes() As Byte = _BoundaryList(i).GetContent()
                r("ContentSize") = bytes.Length
                If e.IsAttachment OrElse IncludeInlineContent OrElse IncludeComplexContent Then r("Contents") = bytes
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

        ''' <summary>A new unique message file name/ID.</summary>
        Public Shared Function GetUniqueMessageID() As String
            Return Guid.NewGuid().ToString("N").ToUpperInvariant()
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
