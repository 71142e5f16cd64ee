' Converts between mail items stored on disk, together with their per-item index properties, and
' EWS message objects. On the read side, the StoreItem overload of SetMessageItemProperties takes
' class, modified time, categories, flags and extended properties from the index, and the main
' overload loads the MIME file (or builds placeholder content when it is missing) to fill headers,
' recipients, attachments, body, preview and MIME content. On the write side, CreateCylaTiaItem,
' SaveMessage and CreateMessage turn a MessageType into MIME text through SerializeMessage;
' CreateMessage also queues a copy with a command file and adds the saved copy to the folder
' index. Flag changes go through GetItemFlags and MergeItemFlags, which translate EWS flag, read
' state and extended tags into the space-separated flag string kept as PR_ME_FLAGSTATUS.
' PR_ME_ATTRIBUTES holds semicolon-separated tag=value entries that SetFlagProperties,
' AddAttribute and the 0xe9f handling read and write.
Imports System.IO
Imports System.Text
Imports PriraTo.TransferEncoding
Imports CylaTia.Administration
Imports CylaTia.Settings
Imports CylaTia.MIME

Imports CylaTia.Protocols.EWS

Public Class EWSItemMessage

    ''' <summary>
    ''' Loads the message at the parent path, appends the attachment bytes, gives the caller's
    ''' fileAttachment its ids (it is ByRef, so the caller sees them) and saves the message back.
    ''' The result is the MIME layer's AddAttachment result when loading succeeds; it is False when
    ''' the load fails or any exception is raised, and in that case nothing is saved.
    ''' </summary>
    Public Shared Function AddAttachment(ByVal parentPath As ItemPathDetailsType, ByRef fileAttachment As FileAttachmentType) As Boolean
        Dim sMessageFileName As String = parentPath.GetMessageFilePath()
        AddAttachment = True
        Try

            Dim NewMessage As New MIME.MIMEMessage()
            ' The message path is passed to Load and Save wrapped in a DirectoryInfo, and the same
            ' object is reused for the save so the write goes back to the location that was read.
            Dim din As New DirectoryInfo(sMessageFileName)
            If NewMessage.Load(din, True, False) Then
                ' The caller's own ContentType is passed together with a fixed octet-stream type
                ' string as the last argument.
                Dim bRes As Boolean = NewMessage.AddAttachment(fileAttachment.Content, fileAttachment.Name, fileAttachment.ContentType, "application/octet-stream")
                AddAttachment = bRes

                Dim nAttachmentExpectedIndex As Integer = 0
                Dim bondaryList As New List(Of MIME.MIMEBoundary)
                ' Boundaries are counted after the new part has been added, and that count becomes
                ' the index in the new Id; for example, if three boundaries are listed, the Id is
                ' the parent path encoded with the attachment delimiter followed by "3".
                CylaTiaUtility.ListBoundaries(NewMessage, bondaryList, True, False)
                nAttachmentExpectedIndex = bondaryList.Count

                ' An AttachmentId is created when the caller sent none, so the RootItemId and Id
                ' writes below cannot hit a null reference.
                If fileAttachment.AttachmentId Is Nothing Then
                    fileAttachment.AttachmentId = New AttachmentIdType
                End If
                ' A RootItemId already supplied by the caller is kept; only an empty one is
                ' replaced by the parent path encoded with no suffix.
                If String.IsNullOrEmpty(fileAttachment.AttachmentId.RootItemId) Then
                    fileAttachment.AttachmentId.RootItemId = parentPath.GetEncodedPath(True, "")
                End If
                fileAttachment.AttachmentId.Id = parentPath.GetEncodedPath(True, EWSConfig.AttachmentDelimiter() & nAttachmentExpectedIndex)

                ' The save runs whenever the load succeeded, whatever the MIME-level AddAttachment
                ' returned.
                NewMessage.Save(din, False, 0L)
            Else
                AddAttachment = False
            End If
        Catch ex As Exception
            AddAttachment = False
        End Try
    End Function

    ''' <summary>
    ''' Builds a minimal MIME document: one Content-Type header, a blank line (two CRLFs) and then
    ''' the body. Null or empty content is replaced by the placeholder marker, so the body is never
    ''' empty; for example, ("BEGIN:VCALENDAR", "text/calendar") yields "Content-Type:
    ''' text/calendar", CRLF, CRLF, "BEGIN:VCALENDAR".
    ''' </summary>
    Public Shared Function WrapContentAsMIME(ByVal sContent As String, Optional ByVal sContentType As String = "text/plain") As String
        If String.IsNullOrEmpty(sContent) Then
            sContent = "<-- Placeholder Generated Content -->"
        End If
        Return sContent.Insert(0, "Content-Type: " & sContentType & vbCrLf & vbCrLf)
    End Function

    ''' <summary>
    ''' Produces body text from the index entry alone, for items whose file is absent. Tasks are
    ''' regenerated in full as a calendar object by EWSItemTask. Every other extension gets a block
    ''' between the opening and end placeholder markers with a reason line, plus subject and sender
    ''' lines only when the index holds those values. A null store item yields only the opening
    ''' marker.
    ''' </summary>
    Public Shared Function SerializeObjectFromIndex(ByVal pathDetails As ItemPathDetailsType, ByVal oStoreItem As StoreItem) As String
        Dim sContent As String = ""
        If oStoreItem IsNot Nothing Then
            ' The extension is lowercased first, so "TSK" and "tsk" take the same branch.
            Select Case pathDetails.GetExtension().ToLowerInvariant()
                Case "tsk"
                    sContent = EWSItemTask.SerialiseVCALENDAR(oStoreItem, pathDetails)

                Case Else
                    sContent = "<-- Placeholder Generated Content -->"
                    sContent &= "Reason: Placeholder generated from index as object was moved" & vbCrLf
                    ' Index properties are looked up by the item's file name within the store
                    ' item; empty results add no line.
                    Dim psubject As String = oStoreItem.GetProperty(pathDetails.FileName, "PR_SUBJECT")
                    Dim psender As String = oStoreItem.GetProperty(pathDetails.FileName, "PR_ME_FROM")
                    If Not String.IsNullOrEmpty(psubject) Then
                        sContent &= "Subject: " & psubject & vbCrLf
                    End If
                    If Not String.IsNullOrEmpty(psender) Then
                        sContent &= "Sender: " & psender & vbCrLf
                    End If
                    sContent &= "<-- End Placeholder Generated Content -->"
            End Select
        Else
            sContent = "<-- Placeholder Generated Content -->"
        End If

        Return sContent
    End Function

    ''' <summary>
    ''' Main loader: fills item from its MIME file, or from generated content when the file is
    ''' absent, according to the response shape and load context. extendedProperties is ByRef and is
    ''' created when Nothing, so the new list flows back to the caller. It returns False when item
    ''' is Nothing or when an exception is caught; in the exception case the properties set before
    ''' the failure stay on item.
    ''' </summary>
    Public Shared Function SetMessageItemProperties(ByRef item As MessageType, ByRef extendedProperties As List(Of ExtendedPropertyType), ByVal pathDetails As ItemPathDetailsType, ByVal itemShape As ItemResponseShapeType, Optional ByVal oStoreItem As StoreItem = Nothing, Optional ByVal LoadContext As EWSUtility.MessageLoadContext = EWSUtility.MessageLoadContext.Default) As Boolean
        SetMessageItemProperties = True

        If item IsNot Nothing Then
            If extendedProperties Is Nothing Then
                extendedProperties = New List(Of ExtendedPropertyType)
            End If
            SetMessageItemProperties = True

            ' itemShape is passed ByVal, but it is an object, so the Message-context changes below
            ' alter the caller's shape whenever one was supplied. A locally created shape starts
            ' empty.
            If itemShape Is Nothing Then
                itemShape = New ItemResponseShapeType
            End If
            Dim sMessageFileName As String
            ' Message context forces both the body and the MIME content into the response by
            ' switching these two shape flags on.
            If LoadContext = EWSUtility.MessageLoadContext.Message Then
                itemShape.IncludeMimeContent = True
                itemShape.BodyTypeSpecified = True
            End If
            Try
                sMessageFileName = pathDetails.GetMessageFilePath()
                ' The mailbox is used below only to supply the object guid that becomes part of
                ' the attachment ids.
                Dim oMailbox As EWSMailbox = EWSOrganizationCollection.GetMailbox(EWSData.Organizations, pathDetails.Postoffice, pathDetails.Mailbox, True)
                Dim mmessage As New MIME.MIMEMessage

                Dim bContentExists As Boolean = False
                ' The file's extension decides how an existing file is read. When no file exists,
                ' content is generated from the index and the message is always treated as having
                ' content.
                If File.Exists(sMessageFileName) Then
                    ' Load Content
                    Select Case pathDetails.GetExtension.ToLowerInvariant()
                        Case "tsk", "cal"
                            ' Task and calendar files are parsed as MIME. With exactly two
                            ' boundaries, the second part is marked as an attachment so that it is
                            ' listed as an attachment and not merged into the inline text.
                            bContentExists = mmessage.Load(New DirectoryInfo(sMessageFileName), True, False)
                            ' This is the body of the message
                            ' we need to flag this as a attachment not a body, it skews the end of the message inline text
                            If mmessage.BoundaryList.Count = 2 Then
                                mmessage.BoundaryList.Item(1).ContentDisposition = "attachment"
                            End If


                        Case "mai"
                            ' The third Load argument is True when LoadContext compares at or
                            ' below Message in the enum's order; the task and calendar branch
                            ' always passes False.
                            bContentExists = mmessage.Load(New DirectoryInfo(sMessageFileName), True, (LoadContext <= EWSUtility.MessageLoadContext.Message))
                            ' An empty header block means the file did not parse as mail. A
                            ' substitute message is then built with fixed local sender and
                            ' recipient, and a subject and body naming the path; for "/Inbox" and
                            ' "A1.MAI" the subject is "Invalid Message: /Inbox/A1.MAI". It is
                            ' serialised back into the content so later header and body reads see
                            ' it.
                            If String.IsNullOrEmpty(mmessage.HeadersContent) Then
                                mmessage.ToRecipients = New MIMERecipients
                                mmessage.ToRecipients.AddRecipient("<user@localhost> ""Mail User""")
                                mmessage.FromRecipient = New Recipient("<system@localhost> ""Delivery Subsystem""")
                                mmessage.SetSubject("Invalid Message: " & pathDetails.RelativePath & "/" & pathDetails.FileName, "utf-8")
                                mmessage.SetBodyText("Message contents could not be loaded for: " & pathDetails.RelativePath & "/" & pathDetails.FileName, False, "utf-8")
                                mmessage.SetContent(mmessage.SerialiseMessage(False, 0L))
                            End If

                        Case Else
                            ' Any other extension is read as text and wrapped as a single
                            ' text/vcard attachment named "body." plus the lowercased extension;
                            ' for example, "x.VCF" becomes "body.vcf".
                            Dim sMIMEHeader As String = "text/vcard"
                            Dim sMIMEContent As String = System.IO.File.ReadAllText(sMessageFileName)
                            mmessage.AddAttachment(Encoding.UTF8.GetBytes(sMIMEContent), "body." & pathDetails.GetExtension.ToLowerInvariant(), "", sMIMEHeader)
                            bContentExists = True
                    End Select
                Else
                    ' The content type for the generated body follows the extension: tsk and cal
                    ' map to text/calendar, vcf to text/vcard, and anything else to text/plain.
                    Dim sContentType As String = "text/plain"
                    Select Case pathDetails.GetExtension.ToLowerInvariant()
                        Case "tsk" : sContentType = "text/calendar"
                        Case "cal" : sContentType = "text/calendar"
                        Case "vcf" : sContentType = "text/vcard"
                        Case Else : sContentType = "text/plain"
                    End Select

                    Dim sContent As String = SerializeObjectFromIndex(pathDetails, oStoreItem)
                    mmessage.AddAttachment(Encoding.UTF8.GetBytes(sContent), "body." & pathDetails.GetExtension.ToLowerInvariant(), "", sContentType)


                    ' Only tsk and mai placeholders are written back to disk, wrapped with a
                    ' single Content-Type header, so the next read of those items takes the
                    ' file-exists branch. Generated cal, vcf and other content stays in memory
                    ' only.
                    Select Case pathDetails.GetExtension.ToLowerInvariant()
                        Case "tsk"
                            File.WriteAllText(sMessageFileName, WrapContentAsMIME(sContent, sContentType))
                        Case "mai"
                            File.WriteAllText(sMessageFileName, WrapContentAsMIME(sContent, sContentType))
                    End Select

                    bContentExists = True
                End If
                ' bContentExists is False only when a MIME Load returned False. The mapping below
                ' is then skipped, but the load-context section further down still runs on the
                ' empty message.
                If bContentExists Then
                    ' add properties

                    item.InternetMessageId = mmessage.GetHeaderValue("Message-ID")

                    ' Sender and From end up sharing one EmailAddressType. The display name is
                    ' unescaped first and then MIME-decoded, and ReceivedRepresenting and
                    ' ReceivedBy are cleared whenever a sender is found.
                    If mmessage.FromRecipient IsNot Nothing Then
                        item.Sender = New SingleRecipientType()
                        item.Sender.Item = GetRecipientObject(mmessage.FromRecipient.EMailAddress, PriraTo.TransferEncoding.DecodeMIMEHeader(Recipient.UnEscapeAlias(mmessage.FromRecipient.DisplayName), "", False, False))

                        item.From = New SingleRecipientType
                        item.From.Item = item.Sender.Item
                        item.ReceivedRepresenting = Nothing
                        item.ReceivedBy = Nothing
                    End If

                    item.HasAttachmentsSpecified = True
                    item.HasAttachments = mmessage.HasAttachments()

                    Dim arrAttachmentItems As AttachmentType() = Nothing
                    ' item.ItemId is the parent whose Id prefixes each attachment id, and content
                    ' is not fetched here (bGetContent is False). An empty result is stored as
                    ' Nothing, not as an empty array.
                    EWSItemMessage.SetAttachments(mmessage, arrAttachmentItems, Nothing, item.ItemId, False, oMailbox.GetObjectGuid())
                    If arrAttachmentItems IsNot Nothing AndAlso arrAttachmentItems.Count > 0 Then
                        item.Attachments = arrAttachmentItems
                    Else
                        item.Attachments = Nothing
                    End If

                    ' A sent time already on the item is kept. Otherwise the Date header is
                    ' parsed, and the Specified flag records whether that parse succeeded.
                    If Not item.DateTimeSentSpecified Then
                        Dim dateSent As String = mmessage.GetHeaderValue("Date")
                        item.DateTimeSentSpecified = modTime.ParseMimeDate(dateSent, item.DateTimeSent)
                    End If

                    ' References mirrors In-Reply-To whenever that header is present.
                    item.InReplyTo = mmessage.GetHeaderValue("In-Reply-To")
                    If Not String.IsNullOrEmpty(item.InReplyTo) Then
                        item.References = item.InReplyTo
                    End If

                    ' in the message the Received Header must be the first header
                    If Not item.DateTimeReceivedSpecified Then
                        ' The received time is the text from the last semicolon of the Received
                        ' header onward, trimmed and then passed to ParseMimeDate. nPos > 0
                        ' requires a semicolon that is not the first character.
                        Dim sDateTime As String = mmessage.GetHeaderValue("Received")
                        Dim nPos As Integer = sDateTime.LastIndexOf(";")
                        If nPos > 0 Then
                            sDateTime = Trim(sDateTime.Substring(nPos))
                            item.DateTimeReceivedSpecified = modTime.ParseMimeDate(sDateTime, item.DateTimeReceived)
                            If item.DateTimeReceivedSpecified Then
                                ' A successfully parsed received time is marked as UTC.
                                item.DateTimeReceived = DateTime.SpecifyKind(item.DateTimeReceived, DateTimeKind.Utc)
                            End If
                        End If
                    End If

                    'If we require this property then we need to set it, unless we miss the delimiters
                    If EWSUtility.ExtendedPropertyExists(itemShape.AdditionalProperties, "0x7d", False, False) Then
                        ' CRLF is used when the parser recorded no line delimiter, so the
                        ' terminator check and the append below never work with an empty
                        ' delimiter.
                        If String.IsNullOrEmpty(mmessage.EndOfLineDelimiter) Then
                            mmessage.EndOfLineDelimiter = vbCrLf
                        End If

                        ' The header block stored under 0x7d always ends with exactly one line
                        ' delimiter: it is appended only when the block does not already end with
                        ' it.
                        EWSUtility.AddExtendedPropertyTag(extendedProperties, "0x7d", MapiPropertyTypeType.String, IIf(mmessage.HeadersContent.EndsWith(mmessage.EndOfLineDelimiter), mmessage.HeadersContent, mmessage.HeadersContent & mmessage.EndOfLineDelimiter), False, DistinguishedPropertySetType.Meeting)
                    End If

                    ' From is rebuilt as a new object that shares Sender's address, so whenever a
                    ' Sender exists, From matches it.
                    If item.Sender IsNot Nothing Then
                        item.From = New SingleRecipientType()
                        item.From.Item = item.Sender.Item
                    End If

                    ' Fallback order for the received time is the Received header, then the sent
                    ' time, then the current UTC time; after these steps DateTimeReceivedSpecified
                    ' is always True.
                    If Not item.DateTimeReceivedSpecified AndAlso item.DateTimeSentSpecified Then
                        item.DateTimeReceivedSpecified = True
                        item.DateTimeReceived = DateTime.SpecifyKind(item.DateTimeSent, DateTimeKind.Utc)
                    End If

                    If Not item.DateTimeReceivedSpecified Then
                        item.DateTimeReceivedSpecified = True
                        item.DateTimeReceived = DateTime.SpecifyKind(DateTime.UtcNow(), DateTimeKind.Utc)
                    End If

                    If Not item.DateTimeReceivedSpecified Then
                        item.DateTimeReceivedSpecified = True
                        item.DateTimeReceived = DateTime.SpecifyKind(DateTime.UtcNow(), DateTimeKind.Utc)

                    End If

                    'end Fetch
                    Dim bBodyRequested As Boolean = False
                    ' The body is returned when the shape specifies a body type, when the base
                    ' shape is Default, or when item:Body is explicitly requested. Or does not
                    ' short-circuit, so all three tests are evaluated.
                    bBodyRequested = EWSUtility.UnindexedPropertyExists(itemShape.AdditionalProperties, UnindexedFieldURIType.itemBody)

                    Dim sTextBody As String = Nothing
                    If itemShape.BodyTypeSpecified Or itemShape.BaseShape = DefaultShapeNamesType.Default Or bBodyRequested Then
                        Dim oBody As New BodyType
                        ' Text requests use the plain text body and keep it for the preview below.
                        ' HTML and any other value return the HTML body, and then sTextBody stays
                        ' Nothing.
                        Select Case itemShape.BodyType
                            Case BodyTypeResponseType.Text
                                sTextBody = mmessage.GetTextBody(True)
                                oBody.Value = sTextBody
                                oBody.BodyType1 = BodyTypeType.Text

                            Case BodyTypeResponseType.HTML
                                oBody.Value = mmessage.GetHTMLBody(True, True)
                                oBody.BodyType1 = BodyTypeType.HTML

                            Case Else
                                oBody.Value = mmessage.GetHTMLBody(True, True)
                                oBody.BodyType1 = BodyTypeType.HTML
                        End Select

                        ' The full body is always returned, so IsTruncated is always False when a
                        ' body is set.
                        oBody.IsTruncated = False
                        oBody.IsTruncatedSpecified = True
                        item.Body = oBody
                    End If

                    ' The preview reuses the first 200 characters of the text body when one was
                    ' extracted. Otherwise GetPreviewText supplies up to 200 characters, with line
                    ' breaks only when PreviewMode is 1, and the subject is used when that comes
                    ' back empty.
                    If EWSUtility.UnindexedPropertyExists(itemShape.AdditionalProperties, UnindexedFieldURIType.itemPreview) Then
                        ' If we don't have content, we still need to try an obtain the preview - creash bug fix 20150303
                        If sTextBody Is Nothing Then
                            Dim bWriteBreaks As Boolean = EWSConfig.PreviewMode.Value() = 1
                            item.Preview = mmessage.GetPreviewText(bWriteBreaks, 200)
                            If String.IsNullOrEmpty(item.Preview) Then
                                item.Preview = Left(mmessage.Subject, 200)
                            End If
                        Else
                            item.Preview = Left(sTextBody, 200)
                        End If
                    Else
                        SetMessageItemProperties = False
                    End If
                End If


                ' Recipients, headers, BCC and MIME content are filled only when LoadContext is at
                ' or above Message, and this runs whether or not content was found.
                If LoadContext >= EWSUtility.MessageLoadContext.Message Then
                    SetRecipients(item, mmessage)

                    ' we need to suppress this, when the message is loaded in the item, the extension is still loaded from the cache
                    ' so the header value is denormalised
                    If EWSUtility.UnindexedPropertyExists(itemShape.AdditionalProperties, UnindexedFieldURIType.itemInternetMessageHeaders) OrElse EWSUtility.ExtendedPropertyExists(itemShape.AdditionalProperties, "0x7d", False, False) Then

                        ' Headers are copied in stored order, with each value MIME-decoded; they
                        ' are returned when InternetMessageHeaders or tag 0x7d is requested.
                        Dim arrInternetHeaders As New List(Of InternetHeaderType)
                        If mmessage.HeaderValues IsNot Nothing Then
                            For Each oHeader As HeaderItem In mmessage.HeaderValues
                                arrInternetHeaders.Add(New InternetHeaderType() With {.HeaderName = oHeader.HeaderName, .Value = PriraTo.TransferEncoding.DecodeMIMEHeader(oHeader.HeaderValue, "", False, False)})
                            Next
                        End If
                        item.InternetMessageHeaders = arrInternetHeaders.ToArray
                    End If

                    ' BCC is handled here because SetRecipients copies only To and CC.
                    If mmessage.BCCRecipients IsNot Nothing Then
                        Dim bccRecs As New List(Of EmailAddressType)
                        For Each bccRec As Recipient In mmessage.BCCRecipients.Items
                            bccRecs.Add(GetRecipientObject(bccRec.EMailAddress, PriraTo.TransferEncoding.DecodeMIMEHeader(bccRec.DisplayName, "", False, False)))
                        Next

                        item.BccRecipients = bccRecs.ToArray
                    End If

                    Dim bGetContent As Boolean = True
                    ' MIME content is included for Message context, when the shape's
                    ' IncludeMimeContent is set (it was forced on earlier for that context), or
                    ' when item:MimeContent is requested. The whole source message is
                    ' base64-encoded and labelled UTF-8.
                    bGetContent = (LoadContext = EWSUtility.MessageLoadContext.Message Or itemShape.IncludeMimeContent Or EWSUtility.UnindexedPropertyExists(itemShape.AdditionalProperties, UnindexedFieldURIType.itemMimeContent))

                    If bGetContent Then
                        Dim MimeContent As New MimeContentType
                        MimeContent.CharacterSet = "UTF-8"
                        MimeContent.Value = EWSUtility.EncodeTo64(mmessage.GetSourceMIME())
                        item.MimeContent = MimeContent
                    End If

                End If
                mmessage.Clear()
                mmessage = Nothing
            Catch ex As Exception
                ' DoAssert receives the exception message; item keeps everything set before the
                ' exception and the call returns False.
                SOAPRequestProcessor.DoAssert("SetMessageitemProperties:" & ex.Message)
                SetMessageItemProperties = False
                ' just move on and do the best we can -  need to indicate partial failure as per standard
            End Try
        Else
            SetMessageItemProperties = False
        End If
    End Function

    ' Sets the To and CC recipients
    Public Shared Sub SetRecipients(ByRef item As MessageType, ByVal oMessage As MIME.MIMEMessage)
        ' Each EWS list is replaced only when the MIME side has that collection, so a Nothing
        ' collection leaves the item's existing array unchanged. Display names are MIME-decoded,
        ' and addresses are checked through GetRecipientObject.
        If oMessage IsNot Nothing Then
            If oMessage.ToRecipients IsNot Nothing Then
                Dim lstRecipients As New List(Of EmailAddressType)
                For Each rec As Recipient In oMessage.ToRecipients.Items
                    lstRecipients.Add(GetRecipientObject(rec.EMailAddress, PriraTo.TransferEncoding.DecodeMIMEHeader(rec.DisplayName, "", False, False)))
                Next
                item.ToRecipients = lstRecipients.ToArray
            End If

            If oMessage.CCRecipients IsNot Nothing Then
                Dim lstRecipients As New List(Of EmailAddressType)
                For Each rec As Recipient In oMessage.CCRecipients.Items
                    lstRecipients.Add(GetRecipientObject(rec.EMailAddress, PriraTo.TransferEncoding.DecodeMIMEHeader(rec.DisplayName, "", False, False)))
                Next
                item.CcRecipients = lstRecipients.ToArray
            End If
        End If
    End Sub

    ''' <summary>
    ''' Index-driven entry point. ItemClass comes from PR_CLASS and defaults to "IPM.Note". The main
    ''' overload then fills a new list; its Boolean result is ignored, so this overload returns True
    ''' whenever it does not throw. Index values are then applied on top. LastModifiedTimeSpecified
    ''' must be set before SetFlagProperties runs, because SetFlagProperties uses that time as the
    ''' fallback reply date.
    ''' </summary>
    Public Shared Function SetMessageItemProperties(ByRef item As MessageType, ByVal oStoreItem As StoreItem, ByVal pathDetails As ItemPathDetailsType, ByVal itemShape As ItemResponseShapeType, Optional ByVal LoadContext As EWSUtility.MessageLoadContext = EWSUtility.MessageLoadContext.Message) As Boolean
        SetMessageItemProperties = True

        If String.IsNullOrEmpty(item.ItemClass) Then
            item.ItemClass = oStoreItem.GetProperty(pathDetails.FileName, "PR_CLASS")
        End If

        ' the properties retrieve an actual message for the item
        If String.IsNullOrEmpty(item.ItemClass) Then
            item.ItemClass = "IPM.Note"
        End If

        Dim extendedProperties As New List(Of ExtendedPropertyType)
        SetMessageItemProperties(item, extendedProperties, pathDetails, itemShape, oStoreItem, LoadContext)


        ' The modified date comes from the index, with UtcNow as the default when none is stored,
        ' and it is always marked UTC.
        item.LastModifiedTime = DateTime.SpecifyKind(StoreIndexUtility.GetStoreItemModifiedDate(oStoreItem, pathDetails.FileName, DateTime.UtcNow), DateTimeKind.Utc)
        item.LastModifiedTimeSpecified = True

        ' This clears the References value that the main overload copied from In-Reply-To, so this
        ' path never returns References.
        item.References = Nothing
        Dim sCategories As String = oStoreItem.GetProperty(pathDetails.FileName, "PR_CATEGORIES")
        If Not String.IsNullOrEmpty(sCategories) Then
            ' Categories are split on commas without trimming, so "Red, Blue" gives "Red" and "
            ' Blue". No categories gives an empty array, not Nothing.
            item.Categories = sCategories.Split(","c)
        Else
            item.Categories = New String() {}
        End If

        Dim sAttributes As String = oStoreItem.GetProperty(pathDetails.FileName, "PR_ME_ATTRIBUTES")
        ' The flag set is parsed from the space-separated PR_ME_FLAGSTATUS string and feeds
        ' IsRead, the flag status and the verb properties.
        Dim itemFlags As CylaTiaUtility.Flags = New CylaTiaUtility.Flags(oStoreItem.GetProperty(pathDetails.FileName, "PR_ME_FLAGSTATUS"), " "c)
        SetFlagProperties(item, itemFlags, extendedProperties, itemShape, sAttributes)

        ' we need to process the meeting inclusions
        If itemShape IsNot Nothing Then
            ' if we need to include the refered items
            If EWSUtility.ExtendedPropertyExists(itemShape.AdditionalProperties, "0xe9f", False, False) Then
                ' Attribute entries are separated by semicolons, and the 0xe9f value has the form
                ' "first|path". For example, "0xe9f=ABC|/Calendar/X.CAL" gives "ABC" plus the
                ' encoded id for the parent relative path of "/Calendar/X.CAL" and the file
                ' "X.CAL". A path with no slash is placed under "/Inbox". The tag is searched
                ' case-insensitively, and only the first matching entry is used.
                If Not String.IsNullOrEmpty(sAttributes) Then
                    Dim lstComponents As List(Of String) = sAttributes.Split(";"c).ToList
                    For Each sAttributeComponent In lstComponents
                        Dim nPos As Integer = sAttributeComponent.IndexOf("0xe9f=", StringComparison.InvariantCultureIgnoreCase)
                        If nPos >= 0 Then
                            ' Adding 6 skips the length of "0xe9f=". With no "|" only the first
                            ' value is returned, and entries after the second part are ignored.
                            Dim subComponents() As String = sAttributeComponent.Substring(nPos + 6).Split("|"c)
                            Dim AttributeValues As New List(Of String)
                            AttributeValues.Add(subComponents(0))
                            If subComponents.Count > 1 Then
                                Dim sAttachFileId As String = ""
                                Dim ipd As New ItemPathDetailsType()

                                ipd.Postoffice = pathDetails.Postoffice
                                ipd.Mailbox = pathDetails.Mailbox
                                Dim nPos2 As Integer = subComponents(1).LastIndexOf("/")
                                If nPos2 >= 0 Then
                                    ipd.RelativePath = ItemPathDetailsType.GetParentRelativePath(subComponents(1))
                                    ipd.FileName = subComponents(1).Substring(nPos2 + 1)

                                Else
                                    ipd.RelativePath = "/Inbox"
                                    ipd.FileName = subComponents(1)
                                End If


                                sAttachFileId = ipd.GetEncodedPath(True, "")
                                AttributeValues.Add(sAttachFileId)
                            End If
                            EWSUtility.AddExtendedPropertyTag(extendedProperties, "0xe9f", MapiPropertyTypeType.StringArray, AttributeValues.ToArray, False, DistinguishedPropertySetType.Meeting)
                            Exit For
                        End If
                    Next
                End If
            End If
        End If

        ' The array is assigned last so that it holds everything added by both the main overload
        ' and SetFlagProperties.
        item.ExtendedProperty = extendedProperties.ToArray

        Return True
    End Function

    ''' <summary>
    ''' Maps stored flags onto EWS properties. \SEEN sets IsRead, and \FLAGGED sets Flagged status
    ''' with three follow-up properties. For the verb, $Forwarded wins over \ANSWERED, which wins
    ''' over \DRAFT. The icon property is added only for forwarded or answered items. The result is
    ''' always True.
    ''' </summary>
    Public Shared Function SetFlagProperties(ByRef item As MessageType, ByVal Flags As CylaTiaUtility.Flags, ByRef extendedProperties As List(Of ExtendedPropertyType), Optional ByVal itemShape As ItemResponseShapeType = Nothing, Optional ByVal sAttributes As String = Nothing) As Boolean
        SetFlagProperties = True

        item.IsReadSpecified = True
        item.IsRead = Flags.FlagExists("\SEEN")

        Dim eIconIndex As IconIndex = IconIndex.Unspecified

        If item.IsRead Then eIconIndex = IconIndex.Unspecified Else eIconIndex = IconIndex.Unspecified


        ' A new Flag object is always assigned, with NotFlagged status when \FLAGGED is absent.
        item.Flag = New FlagType
        If Flags.FlagExists("\FLAGGED") Then
            item.Flag.FlagStatus = FlagStatusType.Flagged

            ' FlagStatus.followupFlagged is 2, the value that GetExtendedItemFlags maps back to
            ' \FLAGGED for 0x1090, so a client echoing this value keeps the flag.
            EWSUtility.AddExtendedPropertyTag(extendedProperties, "0x1090", MapiPropertyTypeType.Integer, FlagStatus.followupFlagged, False, DistinguishedPropertySetType.Meeting)
            EWSUtility.AddExtendedPropertyTag(extendedProperties, "0x1095", MapiPropertyTypeType.Integer, 5, False, DistinguishedPropertySetType.Meeting)

            ' This entry is added by numeric id in the Common property set, unlike the tag-based
            ' entries around it.
            EWSUtility.AddExtendedPropertyId(extendedProperties, "34096", MapiPropertyTypeType.String, "Follow Up", True, DistinguishedPropertySetType.Common, "")
        Else
            item.Flag.FlagStatus = FlagStatusType.NotFlagged
        End If

        Dim flagDate As DateTime
        ' The fallback date is the item's last-modified time when that is set (the StoreItem
        ' overload sets it before calling), and the current UTC time otherwise.
        If item.LastModifiedTimeSpecified Then
            flagDate = DateTime.SpecifyKind(item.LastModifiedTime, DateTimeKind.Utc)
        Else
            flagDate = DateTime.SpecifyKind(DateTime.UtcNow, DateTimeKind.Utc)
        End If


        ' see if we have the reply date in there 4228
        Dim sReplyDate As String = String.Empty
        ' The first attribute starting exactly with "0x1082=" is used; this match is
        ' case-sensitive, unlike the 0xe9f search. Substring(7) removes that seven-character
        ' prefix, leaving the date text.
        If Not String.IsNullOrEmpty(sAttributes) Then
            Dim AttributeComponents() As String = sAttributes.Split(";"c)
            For Each sAttribute In AttributeComponents
                If sAttribute.StartsWith("0x1082=") Then
                    sReplyDate = sAttribute.Substring(7)
                    Exit For
                End If

            Next
        End If
        Dim ReplyDate As DateTime

        ' A stored reply date that fails to parse falls back to flagDate, so the verb properties
        ' below always carry a date.
        If Not String.IsNullOrEmpty(sReplyDate) Then
            Try
                ReplyDate = DateTime.SpecifyKind(EWSUtility.ParseDate(sReplyDate), DateTimeKind.Utc)
            Catch ex As Exception
                ReplyDate = flagDate
            End Try
        Else
            ReplyDate = flagDate
        End If

        ' Forwarded writes 0x1081=104 and icon Forwardedmail (262); answered writes 102 and
        ' Repliedmail (261). Both write the reply date to 0x1082. GetExtendedItemFlags reads 104
        ' and 102 back as the same flags. Draft writes only 0x0E07=12 and no icon.
        If Flags.FlagExists("$Forwarded") Then
            EWSUtility.AddExtendedPropertyTag(extendedProperties, "0x1081", MapiPropertyTypeType.Integer, 104, False, DistinguishedPropertySetType.Meeting)
            eIconIndex = IconIndex.Forwardedmail

            EWSUtility.AddExtendedPropertyTag(extendedProperties, "0x1082", MapiPropertyTypeType.SystemTime, ReplyDate, False, DistinguishedPropertySetType.Meeting)

        ElseIf Flags.FlagExists("\ANSWERED") Then
            EWSUtility.AddExtendedPropertyTag(extendedProperties, "0x1081", MapiPropertyTypeType.Integer, 102, False, DistinguishedPropertySetType.Meeting)
            EWSUtility.AddExtendedPropertyTag(extendedProperties, "0x1082", MapiPropertyTypeType.SystemTime, ReplyDate, False, DistinguishedPropertySetType.Meeting)
            eIconIndex = IconIndex.Repliedmail
        ElseIf Flags.FlagExists("\DRAFT") Then
            EWSUtility.AddExtendedPropertyTag(extendedProperties, "0x0E07", MapiPropertyTypeType.Integer, 12, False, DistinguishedPropertySetType.Meeting)
        End If


        ' IconIndex.Unspecified is 0, so items that are neither forwarded nor answered get no icon
        ' property.
        If eIconIndex <> IconIndex.Unspecified Then
            EWSUtility.AddExtendedPropertyTag(extendedProperties, "0x1080", MapiPropertyTypeType.Integer, eIconIndex, False, DistinguishedPropertySetType.Meeting)
        End If

    End Function

    ''' <summary>
    ''' Builds an SMTP address entry. Name is the display name, or the address when there is none.
    ''' Addresses that fail validation are replaced by "invalid@localhost" with OneOff type. Valid
    ''' addresses are Mailbox when local, and OneOff when not local or when the local check throws.
    ''' </summary>
    Public Shared Function GetRecipientObject(ByVal sEmailAddress As String, ByVal sDisplayName As String) As EmailAddressType
        Dim EmailAddress As New EmailAddressType
        EmailAddress.RoutingType = "SMTP"
        If Not String.IsNullOrEmpty(sDisplayName) Then
            EmailAddress.Name = sDisplayName
        Else
            EmailAddress.Name = sEmailAddress
        End If

        If EWSUtility.IsValidEmailAddress(sEmailAddress) Then
            ' Exchange may return a circular reference in the form of zzzzz.microsoftonline@domain.com

            EmailAddress.EmailAddress = sEmailAddress
            Try
                If EWSUtility.IsLocalEmailAddress(sEmailAddress, True) Then
                    EmailAddress.MailboxType = MailboxTypeType.Mailbox
                Else
                    EmailAddress.MailboxType = MailboxTypeType.OneOff
                End If
            Catch ex As Exception
                EmailAddress.MailboxType = MailboxTypeType.OneOff
            End Try
        Else
            EmailAddress.EmailAddress = "invalid@localhost"
            EmailAddress.MailboxType = MailboxTypeType.OneOff
        End If

        Return EmailAddress
    End Function

    ' this sets the attachment ID
    Public Shared Function SetAttachments(ByVal oMessage As MIMEMessage, ByRef arrAttachments As AttachmentType(), ByVal attachmentShape As AttachmentResponseShapeType, Optional ByVal parentItemId As ItemIdType = Nothing, Optional bGetContent As Boolean = True, Optional sParentGuid As String = "") As Boolean
        ' Creates one FileAttachmentType for each boundary listed with both flags True, numbered
        ' from 0 in list order, and replaces arrAttachments entirely. The result is always True.
        ' parentItemId is dereferenced for every attachment, so callers pass one whenever the
        ' message has attachments.
        SetAttachments = True

        Dim lstAttachments As New List(Of AttachmentType)

        Dim lstAttachmentBoundaries As New List(Of MIMEBoundary)
        CylaTiaUtility.ListBoundaries(oMessage, lstAttachmentBoundaries, True, True)

        Dim Index As Integer = 0
        For Each oBoundary In lstAttachmentBoundaries
            Dim fileAttachment As New FileAttachmentType
            fileAttachment.AttachmentId = New AttachmentIdType
            fileAttachment.AttachmentId.RootItemId = ""

            fileAttachment.AttachmentId.RootItemId = parentItemId.Id

            ' A Content-ID marks the attachment as inline; a part without one keeps the default
            ' inline setting.
            If Not String.IsNullOrEmpty(oBoundary.ContentId) Then
                fileAttachment.ContentId = oBoundary.ContentId
                fileAttachment.IsInline = True
            End If
            ' With ItemIdFormat 1, the parent id is parsed as a WebServiceItemId, its path is
            ' extended with the delimiter and index, it is tied to sParentGuid and it is
            ' serialised into the Id; if parsing fails, the path is just the delimiter and index.
            ' Otherwise the Id is a plain concatenation: at index 2, the parent Id, the delimiter
            ' and "2".
            If EWSConfig.ItemIdFormat.Value() = 1 Then
                ' New format
                Dim webService As New WebServiceItemId
                Dim parentItem As String = String.Empty
                ' Save ID in webservice ID
                If EWSConfig.ItemIdFormat.Value() = 1 Then
                    If webService.Parse(parentItemId.Id) Then
                        parentItem = webService.GetItemIdPath()
                    End If
                End If
                webService.SetItemIdPath(parentItem & EWSConfig.AttachmentDelimiter() & Index, sParentGuid)
                webService.Serialise(fileAttachment.AttachmentId.Id)

            Else
                fileAttachment.AttachmentId.Id = parentItemId.Id & EWSConfig.AttachmentDelimiter() & Index
            End If

            ' Content and metadata are copied from the boundary according to the shape;
            ' bGetContent decides whether the bytes are included.
            EWSUtility.GetAttachmentFromBoundary(oBoundary, fileAttachment, attachmentShape, bGetContent)

            If Not String.IsNullOrEmpty(fileAttachment.ContentId) Then

                ' Angle brackets are stripped, so "<img1@x>" becomes "img1@x". The leading "<" is
                ' removed only once, while TrimEnd removes every trailing ">".
                If fileAttachment.ContentId.StartsWith("<") Then
                    fileAttachment.ContentId = fileAttachment.ContentId.Substring(1).TrimEnd(">"c)
                End If


                ' Inline parts take the disposition name, falling back to an ordinal name built
                ' from the Content-ID. Other parts try the disposition name, then the Content-Type
                ' name, and finally an empty string, so Name is never Nothing.
                fileAttachment.Name = oBoundary.ContentDispositionName
                If String.IsNullOrEmpty(fileAttachment.Name) Then
                    fileAttachment.Name = GetOrdinalAttachmentNameFromContentId(fileAttachment.ContentId, Index)
                End If
            Else
                fileAttachment.Name = oBoundary.ContentDispositionName
                If String.IsNullOrEmpty(fileAttachment.Name) Then
                    fileAttachment.Name = oBoundary.ContentTypeName
                End If

                If String.IsNullOrEmpty(fileAttachment.Name) Then
                    fileAttachment.Name = ""
                End If
            End If

            fileAttachment.IsContactPhotoSpecified = True
            fileAttachment.IsContactPhoto = False

            fileAttachment.LastModifiedTimeSpecified = True
            ' Every attachment reports the message file's last write time as UTC.
            fileAttachment.LastModifiedTime = DateTime.SpecifyKind(oMessage.GetLastWriteTimeUtc, DateTimeKind.Utc)

            lstAttachments.Add(fileAttachment)
            Index += 1
        Next
        arrAttachments = lstAttachments.ToArray

        Return SetAttachments
    End Function

    ''' <summary>
    ''' Returns "ATT" plus the one-based index padded to five digits, plus an extension taken from
    ''' the Content-ID only when it contains "@" and the part before it contains a dot.
    ''' ("photo.png@x", 0) gives "ATT00001.png", ("abc@x", 4) gives "ATT00005", and an empty id
    ''' gives "". The original name is never reused.
    ''' </summary>
    Public Shared Function GetOrdinalAttachmentNameFromContentId(ByVal sContentId As String, ByVal Index As Integer) As String
        If Not String.IsNullOrEmpty(sContentId) Then
            Dim sContentComponents() As String
            Dim sFileName As String = String.Empty, sExt As String = String.Empty
            sFileName = String.Empty : sExt = String.Empty

            sContentComponents = sContentId.Split("@"c)
            Try
                If sContentComponents.Count > 1 Then
                    ' verify if the file is stored as name or simply  a placeholder
                    If sContentComponents(0).Contains(".") Then
                        sFileName = sContentComponents(0)
                    Else
                        ' As this is the only way that a standard image attachment can be inserted
                        ' into an HTML window, we need to isolate the file image type
                        ' we need to preserve the file type
                    End If
                    sExt = IO.Path.GetExtension(sFileName)
                End If
            Catch ex As Exception

            End Try
            Return "ATT" & (Index + 1).ToString("D5") & sExt ' File name now changes even if one exist
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Converts one extended property value into flags, matching the tag text exactly, so both the
    ''' decimal "4225" and the hex "0x1081" are accepted. 102 and 103 add \ANSWERED and 104 adds
    ''' $Forwarded, each reporting SuccessWithVerbUpdated. For 0x1090, only 2 adds \FLAGGED, and
    ''' nothing here removes a flag. 0x1095 and unknown tags change nothing and return Success.
    ''' </summary>
    Public Shared Function GetExtendedItemFlags(ByRef ItemFlags As CylaTiaUtility.Flags, ByVal prop As PathToExtendedFieldType, ByVal item As Object) As FlagChangeResult
        GetExtendedItemFlags = FlagChangeResult.Success

        Select Case prop.PropertyTag
            Case "4225", "0x1081"
                Select Case item
                    Case 102
                        ItemFlags.AddFlag("\ANSWERED")
                        GetExtendedItemFlags = FlagChangeResult.SuccessWithVerbUpdated

                    Case 103
                        ItemFlags.AddFlag("\ANSWERED")
                        GetExtendedItemFlags = FlagChangeResult.SuccessWithVerbUpdated

                    Case 104
                        ItemFlags.AddFlag("$Forwarded")
                        GetExtendedItemFlags = FlagChangeResult.SuccessWithVerbUpdated

                End Select


            Case "0x1090"
                Select Case item
                    Case 2 ' flagged
                        ItemFlags.AddFlag("\FLAGGED")

                    Case Else
                        ' treat all else as not flagged
                End Select
            Case "0x1095"


        End Select
    End Function


    ''' <summary>
    ''' Applies an EWS item's state to a flag set. Complete is treated like Flagged, and a null Flag
    ''' leaves \FLAGGED as it was. IsRead is always applied, so \SEEN is always added or removed.
    ''' Any extended property that updates a verb makes the result SuccessWithVerbUpdated.
    ''' </summary>
    Public Shared Function GetItemFlags(ByRef ItemFlags As CylaTiaUtility.Flags, ByRef item As MessageType) As FlagChangeResult
        GetItemFlags = FlagChangeResult.Success

        If item.Flag IsNot Nothing Then
            Select Case item.Flag.FlagStatus
                Case FlagStatusType.NotFlagged
                    ItemFlags.RemoveFlag("\FLAGGED")

                Case FlagStatusType.Flagged
                    ItemFlags.AddFlag("\FLAGGED")

                Case FlagStatusType.Complete
                    ItemFlags.AddFlag("\FLAGGED")
            End Select
        End If

        If item.IsRead Then
            ItemFlags.AddFlag("\SEEN")
        Else
            ItemFlags.RemoveFlag("\SEEN")
        End If

        If item.ExtendedProperty IsNot Nothing Then
            For Each prop In item.ExtendedProperty
                If GetExtendedItemFlags(ItemFlags, prop.ExtendedFieldURI, prop.Item) = FlagChangeResult.SuccessWithVerbUpdated Then
                    GetItemFlags = FlagChangeResult.SuccessWithVerbUpdated
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Creates a new item file named with a fresh GUID plus ".MAI"; pathDetails is ByRef and
    ''' receives that file name. The body comes from SerializeMessage with no Received header and
    ''' BCC removed. The flags derived from the item are then sent with an ITEM-ADD index update.
    ''' The result is False when no content was produced or when any step throws.
    ''' </summary>
    Public Shared Function CreateCylaTiaItem(ByRef item As ItemType, ByVal oStoreItem As StoreItem, ByRef pathDetails As ItemPathDetailsType) As Boolean
        If item.ItemClass IsNot Nothing Then
            item.ItemClass = "IPM.Message"
        End If
        CreateCylaTiaItem = True

        Dim sFileName As String = StoreLibrary.getGUID() & ".MAI"
        pathDetails.FileName = sFileName

        ' we first need to create the new MAI file
        Dim sContent As String = SerializeMessage(item, False, True)
        If Not String.IsNullOrEmpty(sContent) Then
            Try
                File.WriteAllText(pathDetails.GetMessageFilePath(), sContent)

                Dim ItemFlags As New CylaTiaUtility.Flags("", " "c)
                Dim flagResult As EWSItemMessage.FlagChangeResult = EWSItemMessage.GetItemFlags(ItemFlags, item)
                ' The index receives the flags as a space-separated string produced by Serialize;
                ' the FlagChangeResult is not used here.
                modStore.UpdateIndexCache(pathDetails.Postoffice, pathDetails.Mailbox, "", pathDetails.RelativePath, "ITEM-ADD", pathDetails.FileName, ItemFlags.Serialize(), "WEBMAIL")

            Catch ex As Exception
                CreateCylaTiaItem = False
                SOAPRequestProcessor.DoAssert("CreateItem Failed")
            End Try
        Else
            CreateCylaTiaItem = False
            SOAPRequestProcessor.DoAssert("CreateItem Failed (no content)")
        End If
    End Function

    ''' <summary>
    ''' Merges a change list into an in-memory flag set that the caller persists. Only SetItemField
    ''' changes are applied: flag status, read state and single extended properties. Indexed fields,
    ''' deletes and appends are only reported through DoAssert. A 0x1082 or 4226 change also writes
    ''' the reply date straight into the store's PR_ME_ATTRIBUTES.
    ''' </summary>
    Public Shared Function MergeItemFlags(ByRef ItemFlags As CylaTiaUtility.Flags, ByVal ItemChanges As ChangeDescriptionType(), ByVal oStoreItem As StoreItem, ByVal pathDetails As ItemPathDetailsType) As FlagChangeResult
        MergeItemFlags = FlagChangeResult.Success

        For Each change As ItemChangeDescriptionType In ItemChanges
            Select Case change.GetType()
                Case GetType(SetItemFieldType)
                    Dim sif As SetItemFieldType = TryCast(change, SetItemFieldType)

                    ' Which field are we setting
                    Select Case change.Item.GetType()
                        Case GetType(PathToUnindexedFieldType)
                            Dim prop As PathToUnindexedFieldType = TryCast(change.Item, PathToUnindexedFieldType)
                            ' NotFlagged removes \FLAGGED, while Flagged and Complete both add it,
                            ' mirroring GetItemFlags.
                            If prop.FieldURI = UnindexedFieldURIType.itemFlag Then
                                If sif.Item1.Flag IsNot Nothing Then
                                    ' only do something if not null, it could be a force overwrite using a meeting afterwards
                                    Select Case sif.Item1.Flag.FlagStatus
                                        Case FlagStatusType.NotFlagged
                                            ItemFlags.RemoveFlag("\FLAGGED")
                                        Case FlagStatusType.Flagged
                                            ItemFlags.AddFlag("\FLAGGED")
                                        Case FlagStatusType.Complete
                                            ItemFlags.AddFlag("\FLAGGED")
                                    End Select
                                End If

                            End If
                            ' Read state is taken only from a MessageType payload; any other item
                            ' type is reported and leaves \SEEN unchanged.
                            If prop.FieldURI = UnindexedFieldURIType.messageIsRead Then
                                Dim item As MessageType = TryCast(sif.Item1, MessageType)
                                If item IsNot Nothing Then
                                    If item.IsRead Then
                                        ItemFlags.AddFlag("\SEEN")
                                    Else
                                        ItemFlags.RemoveFlag("\SEEN")
                                    End If
                                Else
                                    SOAPRequestProcessor.DoAssert("Something wrong whereby we have a non-message in a folder or something")
                                End If
                            End If


                        Case GetType(PathToIndexedFieldType)
                            SOAPRequestProcessor.DoAssert("PathToIndexFieldType missing implementation")

                        Case GetType(PathToExtendedFieldType)
                            Dim prop As PathToExtendedFieldType = TryCast(change.Item, PathToExtendedFieldType)

                            If sif.Item1 IsNot Nothing Then
                                Dim item As ItemType = TryCast(sif.Item1, ItemType)

                                If item.ExtendedProperty IsNot Nothing Then
                                    ' Only a payload carrying exactly one extended property is
                                    ' applied, and that property is taken to match the path in the
                                    ' change.
                                    If item.ExtendedProperty.Count = 1 Then
                                        Select Case prop.PropertyTag
                                            Case "0x1082", "4226"
                                                Dim dateVal As DateTime
                                                ' A value that is not a date falls back to the
                                                ' current UTC time; CDate parses using the current
                                                ' culture.
                                                If IsDate(item.ExtendedProperty(0).Item) Then
                                                    dateVal = CDate(item.ExtendedProperty(0).Item)
                                                Else
                                                    dateVal = DateTime.SpecifyKind(DateTime.UtcNow(), DateTimeKind.Utc)
                                                End If

                                                Dim sAttributes As String = oStoreItem.GetProperty(pathDetails.FileName, "PR_ME_ATTRIBUTES")

                                                ' AddAttribute replaces or appends "0x1082=<date>",
                                                ' and the store is written only when that succeeded.
                                                ' This is the entry SetFlagProperties later reads as
                                                ' the reply date.
                                                If AddAttribute(sAttributes, "0x1082", EWSUtility.WriteDate(dateVal, False)) Then
                                                    oStoreItem.SetProperty(pathDetails.FileName, "PR_ME_ATTRIBUTES", sAttributes, -1)
                                                End If

                                        End Select


                                        ' The same value is then checked for verb flags. A 0x1082
                                        ' change matches no case in GetExtendedItemFlags, so it
                                        ' alters the date but not the flags.
                                        If GetExtendedItemFlags(ItemFlags, prop, item.ExtendedProperty(0).Item) = FlagChangeResult.SuccessWithVerbUpdated Then
                                            MergeItemFlags = FlagChangeResult.SuccessWithVerbUpdated
                                        End If
                                    Else
                                        SOAPRequestProcessor.DoAssert("Missing Extended Property")
                                    End If
                                Else
                                    SOAPRequestProcessor.DoAssert("Missing Extended Properties")
                                End If
                            Else
                                SOAPRequestProcessor.DoAssert("Unsual Behaviour")
                            End If
                        Case Else
                            SOAPRequestProcessor.DoAssert("Interface Error")
                    End Select
                Case GetType(DeleteItemFieldType)
                    SOAPRequestProcessor.DoAssert("DeleteItemField Interface Error")
                Case GetType(AppendToItemFieldType)
                    SOAPRequestProcessor.DoAssert("AppendToItemField Interface Error")
            End Select
        Next
    End Function

    ''' <summary>
    ''' Sets a tag in a semicolon-separated tag=value list. Every entry starting with "tag=" is
    ''' replaced, including duplicates, and the tag is appended when none matches. For example,
    ''' "a=1;0x1082=old" becomes "a=1;0x1082=new", and an empty input becomes "0x1082=new".
    ''' Attributes is assigned only at the end, so on an exception it is left unchanged and the
    ''' result is False.
    ''' </summary>
    Public Shared Function AddAttribute(ByRef Attributes As String, ByVal sTag As String, ByVal sValue As String) As Boolean
        AddAttribute = True
        Try
            Dim sNewValue As String = sTag & "=" & sValue
            Dim AttributeComponents As List(Of String)
            If Not String.IsNullOrEmpty(Attributes) Then
                AttributeComponents = Attributes.Split(";"c).ToList
            Else
                AttributeComponents = New List(Of String)
            End If

            Dim bFound As Boolean = False
            For i As Integer = 0 To AttributeComponents.Count - 1
                If AttributeComponents(i).StartsWith(sTag & "=") Then
                    AttributeComponents(i) = sNewValue
                    bFound = True
                End If
            Next

            If Not bFound Then
                AttributeComponents.Add(sNewValue)
            End If
            Attributes = String.Join(";", AttributeComponents.ToArray)
        Catch ex As Exception
            AddAttribute = False
        End Try

    End Function

    ''' <summary>
    ''' Handles only item:Categories, which it writes as a comma-joined Keywords header into the
    ''' message file. The result is True for categories even when the file is absent and nothing is
    ''' written. It is False for every other field, and also when Join throws on a null Categories
    ''' array.
    ''' </summary>
    Public Shared Function SetItemUnindexedProperty(ByVal pathDetails As ItemPathDetailsType, ByVal PropertyItem As PathToUnindexedFieldType, ByVal item As ItemType) As Boolean
        SetItemUnindexedProperty = False

        ' it is always easiest to deal with a unindexed property first
        ' as it is human readable and easy to manipulate
        Try
            Select Case PropertyItem.FieldURI
                Case UnindexedFieldURIType.itemCategories
                    Dim sKeywords As String = String.Join(",", item.Categories)
                    If String.IsNullOrEmpty(sKeywords) Then sKeywords = String.Empty

                    Dim sMessageFileName As String = pathDetails.GetMessageFilePath()
                    Dim NewMessage As New MIME.MIMEMessage()
                    If IO.File.Exists(sMessageFileName) Then
                        Dim din As DirectoryInfo = New DirectoryInfo(sMessageFileName)
                        If din IsNot Nothing Then
                            Dim bRes As Boolean = NewMessage.Load(New DirectoryInfo(sMessageFileName), True, False)
                            NewMessage.SetHeaderValue("Keywords", sKeywords, True)
                            NewMessage.Save(din, False, 0L)
                        End If
                    End If
                    SetItemUnindexedProperty = True
            End Select

        Catch ex As Exception
            SetItemUnindexedProperty = False
        End Try

    End Function

    Public Sub xx()

    End Sub

    ''' <summary>
    ''' Loads the stored flags into ItemFlags (ByRef; it is created when Nothing, so the caller can
    ''' read the merged set), merges the changes and saves the flags before each field change is
    ''' applied by type. Unindexed fields go to EWSItemBase and extended fields to EWSItemNote,
    ''' while indexed fields, deletes and appends are skipped. The result is always True.
    ''' </summary>
    Public Shared Function UpdateCylaTiaItemProperties(ByVal ItemChanges As ChangeDescriptionType(), ByVal oStoreItem As StoreItem, ByVal pathDetails As ItemPathDetailsType, Optional ByRef ItemFlags As CylaTiaUtility.Flags = Nothing) As Boolean
        UpdateCylaTiaItemProperties = True
        Dim sFileName As String = pathDetails.FileName

        If ItemFlags Is Nothing Then
            ItemFlags = New CylaTiaUtility.Flags()
        End If

        ItemFlags.Load(oStoreItem.GetProperty(pathDetails.FileName, "PR_ME_FLAGSTATUS"), " "c)
        Dim flagResult As EWSItemMessage.FlagChangeResult = EWSItemMessage.MergeItemFlags(ItemFlags, ItemChanges, oStoreItem, pathDetails)

        ' Flags are saved before the per-field loop; MergeItemFlags may already have written
        ' PR_ME_ATTRIBUTES by this point.
        oStoreItem.SetProperty(sFileName, "PR_ME_FLAGSTATUS", ItemFlags.Serialize(), -1)

        For Each change As ItemChangeDescriptionType In ItemChanges
            Select Case change.GetType()
                Case GetType(SetItemFieldType)
                    Dim sif As SetItemFieldType = TryCast(change, SetItemFieldType)

                    ' Which field are we setting
                    Select Case change.Item.GetType()
                        Case GetType(PathToUnindexedFieldType)
                            Dim prop As PathToUnindexedFieldType = TryCast(change.Item, PathToUnindexedFieldType)
                            EWSItemBase.SetItemUnindexedProperty(oStoreItem, sFileName, prop, sif.Item1)


                        Case GetType(PathToIndexedFieldType)
                            ' need to work out if this is possibe, may use the MailFolder details for this, as the field index may be stored
                            Continue For

                        Case GetType(PathToExtendedFieldType)
                            EWSItemNote.SetExtendedProperty(oStoreItem, sFileName, change.Item, sif.Item1)

                    End Select

                Case GetType(DeleteItemFieldType)
                    Continue For

                Case GetType(AppendToItemFieldType)
            End Select
        Next
    End Function


    ''' <summary>
    ''' Copies an EWS single recipient into a MIME Recipient, creating it when Nothing. The display
    ''' name falls back to the address. When EWSRecipient is Nothing, it returns False and leaves
    ''' MIMERecipient as it was.
    ''' </summary>
    Public Shared Function SetMIMERecipient(ByRef MIMERecipient As Recipient, ByVal EWSRecipient As SingleRecipientType) As Boolean
        'FromRecipients
        SetMIMERecipient = True
        If EWSRecipient IsNot Nothing Then

            If MIMERecipient Is Nothing Then
                MIMERecipient = New Recipient
            End If

            MIMERecipient.DisplayName = EWSRecipient.Item.Name
            MIMERecipient.EMailAddress = EWSRecipient.Item.EmailAddress


            If String.IsNullOrEmpty(MIMERecipient.DisplayName) Then
                MIMERecipient.DisplayName = MIMERecipient.EMailAddress
            End If
        Else
            SetMIMERecipient = False
        End If
    End Function

    ''' <summary>
    ''' Appends each EWS address to the MIME collection, creating the collection when Nothing.
    ''' Existing entries are kept, so calling this twice duplicates them. The result is True in both
    ''' branches.
    ''' </summary>
    Public Shared Function SetMIMERecipients(ByRef MIMERecipients As MIMERecipients, ByVal EWSRecipients As EmailAddressType()) As Boolean
        'To, CC, BCC recipients
        SetMIMERecipients = True
        If EWSRecipients IsNot Nothing Then

            If MIMERecipients Is Nothing Then
                MIMERecipients = New MIMERecipients
            End If

            Dim Recipient As Recipient
            For Each eRec In EWSRecipients
                Recipient = New Recipient(eRec.EmailAddress, eRec.Name)
                MIMERecipients.Items.Add(Recipient)
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' Copies From, To, Cc and Bcc, then calls UpdateRecipients once all four collections are
    ''' filled, before EWSItemNote sets the remaining item properties. The result is always True.
    ''' </summary>
    Public Shared Function SetMessageProperties(ByRef oMessage As MIME.MIMEMessage, ByRef item As MessageType) As Boolean
        SetMessageProperties = True

        SetMIMERecipient(oMessage.FromRecipient, item.From)

        SetMIMERecipients(oMessage.ToRecipients, item.ToRecipients)
        SetMIMERecipients(oMessage.CCRecipients, item.CcRecipients)
        SetMIMERecipients(oMessage.BCCRecipients, item.BccRecipients)
        oMessage.UpdateRecipients()


        EWSItemNote.SetItemProperties(oMessage, item)
    End Function

    ''' <summary>
    ''' When the item carries MIME content, that content is decoded from base64 as UTF-8 and parsed
    ''' as the whole message, and the item's other properties are ignored. Otherwise the message is
    ''' built from the properties. The Received and BCC edits apply only when loading succeeded, but
    ''' serialisation runs in every case.
    ''' </summary>
    Public Shared Function SerializeMessage(ByRef item As MessageType, Optional ByVal bAddReceived As Boolean = False, Optional bRemoveBCC As Boolean = True) As String

        Dim oMessage As New MIME.MIMEMessage
        Dim res As Boolean = True

        If item.MimeContent IsNot Nothing AndAlso Not String.IsNullOrEmpty(item.MimeContent.Value) Then
            Dim sContent As String = EWSUtility.DecodeFrom64(item.MimeContent.Value, "UTF-8")
            res = oMessage.Load(sContent)
        Else
            res = True
            SetMessageProperties(oMessage, item)
        End If
        If res Then
            ' This will give us the statndard header's, but not the BCC header
            ' Add the Received Header - < from[host domain] by[ mail server's fqdn] with[encryption method] < unique ID>[for user email address]


            If bAddReceived Then
                ' The Received header is inserted at position 0 and ends with "; " and the local
                ' time, which is the first-header and after-last-semicolon layout that
                ' SetMessageItemProperties reads back.
                oMessage.HeaderValues.Insert(0, New HeaderItem("Received", String.Concat("from (", EWSConfig.ReceivedIPAddress.Value(), ") by ", Common.GetLocalDomainName(""), " with CylaTia EWS; ", Common.FormatMailTime(Now))))
            End If
            If bRemoveBCC Then
                ' Both the Bcc header and the BCC recipient list are cleared, so serialisation
                ' cannot regenerate the header from the list.
                oMessage.HeaderValues.Delete("Bcc")


                ' ensure we don't add any BCC recipients to the message
                If oMessage.BCCRecipients IsNot Nothing Then
                    oMessage.BCCRecipients.Clear()
                End If
            End If
        End If

        Dim sSerialisedMailItem As String = oMessage.SerialiseMessage(False, 0L)

        Return sSerialisedMailItem
    End Function

    ''' <summary>
    ''' Appends each address to the running string as "[SMTP:address]", separated by semicolons;
    ''' addresses already starting with "[SMTP:" are kept verbatim. An empty string plus a@x and b@y
    ''' gives "[SMTP:a@x];[SMTP:b@y]". A null array leaves the string unchanged, and the result is
    ''' always True.
    ''' </summary>
    Public Shared Function SerializeRecipients(ByRef sRecipients As String, ByVal ToRecipients As EmailAddressType()) As Boolean
        SerializeRecipients = True
        ' Serialize Recipients
        If ToRecipients IsNot Nothing Then
            For Each eRecipient In ToRecipients
                ' MailMessage.AddRecipients accepts a string which is SMTP using the the format
                ' SMTP:EmailAddress1;SMTP:EmailAddress2;SMTP:EmailAddress3;
                If Not String.IsNullOrEmpty(sRecipients) Then
                    sRecipients &= ";"
                End If
                If Not eRecipient.EmailAddress.StartsWith("[SMTP:") Then
                    sRecipients &= "[SMTP:" & eRecipient.EmailAddress & "]"
                Else
                    sRecipients &= eRecipient.EmailAddress
                End If
            Next
        End If

    End Function

    ''' <summary>
    ''' Creates the store folder for PathDetails and writes the serialised message there, with BCC
    ''' removed, under sSourceMessageId. I/O exceptions propagate to the caller; otherwise the
    ''' result is True.
    ''' </summary>
    Public Shared Function SaveMessage(ByRef messageItem As MessageType, ByVal oUser As EWSUser, ByVal PathDetails As ItemPathDetailsType, ByVal sSourceMessageId As String, Optional ByVal bAddReceived As Boolean = False) As Boolean
        SaveMessage = True

        Dim sMessageFilePath As String = PathDetails.GetStoreFolderPath()

        ' we need to write this message to disk ourselves
        System.IO.Directory.CreateDirectory(sMessageFilePath)

        sMessageFilePath = sMessageFilePath & "\" & sSourceMessageId
        File.WriteAllText(sMessageFilePath, SerializeMessage(messageItem, bAddReceived, True))

    End Function

    Public Shared Function SerializeRecipients(ByRef messageItem As MessageType) As String
        ' We need to figure out the "from" address, pass this in and figure it out in the shell/whatever
        Dim sRecipients As String = ""

        ' To, Cc and Bcc are concatenated in that order into one semicolon-separated string.
        SerializeRecipients(sRecipients, messageItem.ToRecipients)
        SerializeRecipients(sRecipients, messageItem.CcRecipients)
        SerializeRecipients(sRecipients, messageItem.BccRecipients)

        Return sRecipients
    End Function


    ''' <summary>
    ''' Result of CreateMessage: the source id and folder identify the saved copy, the target id
    ''' names the queued copy, and Success starts as True.
    ''' </summary>
    Public Class SendStatus
        Public SourceRelativeFolder As String

        Public SourceMessageId As String

        ' this should come from the test message content
        Public TargetMessageId As String

        Public Success As Boolean = True
    End Class

    ''' <summary>
    ''' An empty RelativePath defaults to "/sent items", and two fresh message ids are drawn. The
    ''' message is saved under the source id. When queuing, the sender and recipients are resolved,
    ''' the saved file is copied into the queue under the target id and a command file is written.
    ''' The saved copy is then either indexed or deleted. Success is False when the user or item is
    ''' missing, or when no recipients are found.
    ''' </summary>
    Public Shared Function CreateMessage(ByRef messageItem As MessageType, ByVal oUser As EWSUser, ByVal PathDetails As ItemPathDetailsType, Optional ByVal bSaveToFolder As Boolean = True, Optional bQueueMessage As Boolean = True) As SendStatus
        Dim SentStatus As New SendStatus
        SentStatus.Success = True

        ' move this to the sent items folder, if required
        If String.IsNullOrEmpty(PathDetails.RelativePath) Then
            PathDetails.RelativePath = "/sent items"
        End If

        ' we have to generate a new ID for the existing file
        SentStatus.SourceMessageId = CylaTia.Messages.MailMessage.GetUniqueMessageID()
        SentStatus.SourceRelativeFolder = PathDetails.RelativePath

        SentStatus.TargetMessageId = CylaTia.Messages.MailMessage.GetUniqueMessageID()

        ' And evaluates both operands; both user and item must be present for any work to happen.
        If Not oUser Is Nothing And Not messageItem Is Nothing Then
            ' File.Copy and File.Delete below use this path, so it must match the folder and name
            ' that SaveMessage wrote to.
            Dim sMessageFilePath As String = ItemPathDetailsType.GetStoreFolderPath(oUser.GetPostoffice, PathDetails.Mailbox, PathDetails.RelativePath, False)
            ' we need to write this message to disk ourselves
            System.IO.Directory.CreateDirectory(sMessageFilePath)

            sMessageFilePath = sMessageFilePath & "\" & SentStatus.SourceMessageId
            If bQueueMessage Or bSaveToFolder Then
                ' A Received header is added exactly when the message is being queued.
                SaveMessage(messageItem, oUser, PathDetails, SentStatus.SourceMessageId, bQueueMessage)
            End If

            If bQueueMessage Then



                ' Sending "from" is port of the RFC822 message itself
                Dim sSender As String = ""
                ' The sender is the item's From address, or the mailbox's default sender when From
                ' is missing.
                If messageItem.From IsNot Nothing AndAlso messageItem.From.Item IsNot Nothing Then
                    sSender = messageItem.From.Item.EmailAddress
                Else
                    sSender = Mailbox.GetDefaultSender(oUser.GetPostoffice, oUser.GetMailboxName, 0)
                End If

                If sSender.StartsWith("[SMTP:") Then
                    SOAPRequestProcessor.DoAssert("we need to strip the contents")
                End If


                Dim sRecipients As String = SerializeRecipients(messageItem)


                ' Error checking
                If String.IsNullOrEmpty(sRecipients) Then
                    Dim mmessage As New MIME.MIMEMessage
                    If messageItem.MimeContent IsNot Nothing Then
                        Dim sContent As String = EWSUtility.DecodeFrom64(messageItem.MimeContent.Value, "UTF-8")
                        Dim bres As Boolean = mmessage.Load(sContent)
                        If bres Then
                            Dim mess As New MessageType

                            SetRecipients(mess, mmessage)

                            sRecipients = SerializeRecipients(mess)

                        End If
                    End If
                End If

                ' now just copy the file from the Sent Items folder (as saved above)

                If Not String.IsNullOrEmpty(sRecipients) Then
                    ' The queued copy uses TargetMessageId, a different id from the saved
                    ' SourceMessageId, so the two copies are separate files.
                    Dim qFileName As String = CylaTia.Administration.modConfig.GetQueueDirectory & "\SF\Inbound\Messages\" & SentStatus.TargetMessageId
                    File.Copy(sMessageFilePath, qFileName)
                    ' copy the found mail message to the client queue directory

                    ' With the queue, it is down there, 
                    ' we just need to write the corresponding command file to the queue

                    Dim mMessage As New CylaTia.Messages.MailMessage
                    mMessage.MessageID = CylaTia.Messages.MailMessage.GetUniqueMessageID

                    ' where does the mail go to for the sent items folder
                    mMessage.RelativeFolderPath = PathDetails.RelativePath
                    mMessage.Postoffice = oUser.GetPostoffice()

                    ' The user name sent with the command file is the mailbox identity, "@", and
                    ' the postoffice.
                    mMessage.UserName = oUser.GetMailboxIdentity & "@" & oUser.GetPostoffice

                    mMessage.CreateCommandFile(sSender, sRecipients, SentStatus.TargetMessageId, "0")
                Else
                    SentStatus.Success = False
                End If
            End If

            If bSaveToFolder Then
                ' The first 0xe9f extended property holding a string array becomes
                ' "0xe9f=first|path/file", with the path left out when it is /inbox in any case.
                ' This mirrors the read side, which puts a path with no slash under "/Inbox".
                ' Exceptions from individual properties are ignored.
                Dim sMeAttributes As String = String.Empty
                If messageItem.ExtendedProperty IsNot Nothing Then
                    For Each ep As ExtendedPropertyType In messageItem.ExtendedProperty
                        Try
                            If ep.ExtendedFieldURI.PropertyTag IsNot Nothing Then
                                Select Case ep.ExtendedFieldURI.PropertyTag.ToLowerInvariant()
                                    Case "0xe9f"
                                        If ep.Item IsNot Nothing AndAlso IsArray(ep.Item) Then
                                            Dim AttributeValues() As String = DirectCast(ep.Item, String())
                                            If AttributeValues.Count > 0 Then
                                                sMeAttributes = "0xe9f=" & AttributeValues(0)
                                                If AttributeValues.Count > 1 Then
                                                    Dim ipd As New ItemPathDetailsType(AttributeValues(1))

                                                    sMeAttributes &= "|"
                                                    If ipd.RelativePath.ToLowerInvariant() <> "/inbox" Then
                                                        sMeAttributes &= ipd.RelativePath & "/"
                                                    End If
                                                    sMeAttributes &= ipd.FileName
                                                End If
                                            End If
                                            Exit For
                                        End If
                                End Select
                            End If

                        Catch ex As Exception
                        End Try
                    Next
                End If
                ' The index attribute argument carries either the 0xe9f entry or, when there is
                ' none, the serialised flag set, never both.
                If String.IsNullOrEmpty(sMeAttributes) Then
                    Dim Flags As New CylaTiaUtility.Flags()

                    Dim FlagResult As EWSItemMessage.FlagChangeResult = EWSItemMessage.GetItemFlags(Flags, messageItem)

                    sMeAttributes = Flags.Serialize()
                End If

                ' This will write the message to the sent items folder.
                CylaTia.Folders.MailFolder.UpdateIndexCache(oUser.GetPostoffice(), PathDetails.Mailbox, "", PathDetails.RelativePath, "ITEM-ADD", SentStatus.SourceMessageId, sMeAttributes, "WEBMAIL")
            Else


                ' we need to delete the file from the IPM.System SMTP submission queue
                File.Delete(sMessageFilePath)
            End If
        Else
            SentStatus.Success = False
        End If

        Return SentStatus
    End Function


    ''' <summary>
    ''' Values written as 0x1090; 2 is read back as \FLAGGED by GetExtendedItemFlags.
    ''' </summary>
    Public Enum FlagStatus
        followupComplete = 1
        followupFlagged = 2
    End Enum

    ''' <summary>
    ''' Unspecified, Readmail and Unreadmail all equal 0, so a test against Unspecified also matches
    ''' the other two. &amp;H102 is 258. SetFlagProperties assigns only Repliedmail and
    ''' Forwardedmail.
    ''' </summary>
    Public Enum IconIndex
        Unspecified = 0
        Newmail = -1
        Readmail = 0
        Unreadmail = 0
        Submittedmail = &H102
        Unsentmail = 259
        Receiptmail = 260
        Repliedmail = 261
        Forwardedmail = 262
        Remotemail = 263
        Deliveryreceipt = 264
        Readreceipt = 265
        Non_deliveryreport = 266
        Non_readreceipt = 267
        Recall_Smails = 268
        Recall_Fmail = 269
    End Enum


    ''' <summary>
    ''' None of the flag-merging methods here return Failure; SuccessWithVerbUpdated signals that a
    ''' reply or forward verb flag was set.
    ''' </summary>
    Public Enum FlagChangeResult
        Failure
        Success
        SuccessWithVerbUpdated
    End Enum


End Class
