' Rewrites a stored message file into a forward copy that carries this message's Body as its text
' part, and adds helpers for recipient parsing, attachment XML, YouTube link discovery, domain
' encoding and the calendar option. CopyForwardFile_Legacy opens both files and hands a
' MessageParse to ExtractHeadersFromMessage, which copies headers line by line and passes each
' logical header to WriteExtractedHeader. WriteExtractedHeader records flags, held-back part
' headers and the MIMEBoundary field in that shared state. CopyForwardFile_Legacy then branches on
' those flags, and SkipToNextBoundary relies on MIMEBoundary having been set first. MessageLine is
' the cursor that every step reads and leaves for the next.
Imports CylaTia.Administration
Imports CylaTia.MIME
Imports PriraTo
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.DirectoryServices

Namespace Messages
Partial Public Class MailMessage
    Inherits MIMEMessage

    ''' <summary>
    ''' Returns 0 when the destination has been written and 1 when any runtime error reached the
    ''' SourceFileError handler; the destination file is overwritten, not appended to.
    ''' </summary>
    Public Function CopyForwardFile_Legacy(ByRef SourceFile As String, ByRef DestinationFile As String) As Integer
        Dim oMessageParse As New MessageParse
        Dim bPlainTextFound As Boolean
        Dim sContent As String
        Dim sCharset As String
        Dim lResult As Integer
        Dim bTextFound As Boolean
        Dim sMessageBodyCharset As String
        Dim sSubjectCharset As String

        LogAction(LogAreaNumber.Message, "START", "SYSTEM", "NONE", "CopyForwardFile::" & SourceFile, 0, 0)

        ' From here any runtime error, including an unknown charset name at GetEncoding, jumps to
        ' SourceFileError, which logs, closes both streams and returns 1.
        On Error GoTo SourceFileError

        oMessageParse.oInFile = New IO.StreamReader(SourceFile, Common.GetDefaultFileReadEncoding())
        oMessageParse.oOutFile = New IO.StreamWriter(DestinationFile, False, Common.GetDefaultFileWriteEncoding())

        Dim oMailbox As New Mailbox
        oMailbox.Postoffice = Postoffice
        oMailbox.MailboxName = UserName

        ' The mailbox charset is passed to GetOutboundMessageCharset as the fallback when choosing
        ' the charset for the new body part.
        sMessageBodyCharset = oMailbox.GetCharset()

        sCharset = GetOutboundMessageCharset(Me.Body, sMessageBodyCharset)
        sSubjectCharset = GetOutboundMessageCharset(Me.Subject, sMessageBodyCharset)

        ' The first source line is read before header extraction because ExtractHeadersFromMessage
        ' starts from MessageLine rather than reading first.
        oMessageParse.MessageLine = oMessageParse.oInFile.ReadLine()
        ' These flags start False because WriteExtractedHeader sets them to True as it meets the
        ' matching headers.
        oMessageParse.lHeaderCount = 1
        oMessageParse.BoundaryFound = False
        oMessageParse.bHasContentType = False
        oMessageParse.bHasMIMEType = False
        bPlainTextFound = False
        oMessageParse.bConvertToText = False
        oMessageParse.bRemoveAlternate = False

        ' A fresh boundary is prepared up front but becomes MIMEBoundary only when the source has
        ' no multipart Content-Type.
        oMessageParse.NewMIMEBoundary = GetNewMIMEBoundary()

        ExtractHeadersFromMessage(oMessageParse)

        ' bHasContentType is set only for a multipart Content-Type, so a single-part source is
        ' wrapped here in a new multipart/mixed envelope using the fresh boundary.
        If oMessageParse.bHasContentType = False Then
            Me.MIMEBoundary = oMessageParse.NewMIMEBoundary
            oMessageParse.oOutFile.WriteLine("Content-Type: multipart/mixed; boundary=""" & MIMEBoundary & """")
        End If

        ' MIME-Version is added only when the source headers lacked one, so the output never
        ' carries it twice.
        If oMessageParse.bHasMIMEType = False Then
            oMessageParse.oOutFile.WriteLine("MIME-Version: 1.0")
        End If

        ' Writes the blank line that ended the source headers, which ExtractHeadersFromMessage
        ' left in MessageLine.
        oMessageParse.oOutFile.WriteLine(oMessageParse.MessageLine)

        ' BoundaryFound False means the source was a single part whose type headers were held back
        ' rather than copied.
        If oMessageParse.BoundaryFound = False Then
            ' Need to construct the entire body ourselves
            If oMessageParse.bIsAttachment = True Then
                ' Adding to an existing message
                oMessageParse.oOutFile.WriteLine("--" & MIMEBoundary)

                ' The first part is the new Body; with HTML formatting it is written as HTML,
                ' otherwise, since bConvertToText stays False from above, tags are stripped from
                ' Body first.
                If HTMLFormattingEnabled = True Then
                    oMessageParse.oOutFile.WriteLine("Content-Type: text/html;charset=" & sCharset)
                    oMessageParse.oOutFile.WriteLine("Content-Transfer-Encoding: quoted-printable" & vbCrLf)

                    oMessageParse.oOutFile.WriteLine(QuotedPrintableSplitBody(Body, WrapLine))
                Else
                    oMessageParse.oOutFile.WriteLine("Content-Type: text/plain;charset=" & sCharset)
                    oMessageParse.oOutFile.WriteLine("Content-Transfer-Encoding: quoted-printable" & vbCrLf)

                    If oMessageParse.bConvertToText = True Then
                        oMessageParse.oOutFile.WriteLine(QuotedPrintableSplitBody(Body, WrapLine))
                    Else
                        oMessageParse.oOutFile.WriteLine(QuotedPrintableSplitBody(StripTags(Body, True), WrapLine))
                    End If
                End If

                ' The second part is the original single part: its held-back Transfer-Encoding,
                ' Description, Type and Disposition headers are written before its body.
                oMessageParse.oOutFile.WriteLine("--" & MIMEBoundary)

                If Len(oMessageParse.sMessageEncoding) > 0 Then
                    oMessageParse.oOutFile.WriteLine(oMessageParse.sMessageEncoding)
                End If

                If Len(oMessageParse.sContentDescription) > 0 Then
                    oMessageParse.oOutFile.WriteLine(oMessageParse.sContentDescription)
                End If

                ' The type is rebuilt from its base value and name parameter, e.g. sContentType
                ' "application/pdf" with name "a.pdf" gives Content-Type: application/pdf;
                ' name="a.pdf".
                If Len(oMessageParse.sContentType) > 0 Then
                    If Len(oMessageParse.sContentTypeName) > 0 Then
                        oMessageParse.oOutFile.WriteLine("Content-Type: " & oMessageParse.sContentType & "; name=""" & oMessageParse.sContentTypeName & """")
                    Else
                        oMessageParse.oOutFile.WriteLine("Content-Type: " & oMessageParse.sContentType)
                    End If
                End If

                ' The appended vbCrLf plus WriteLine's own line end leaves a blank line that
                ' closes the part headers; a part without its own disposition is marked as an
                ' attachment.
                If Len(oMessageParse.sContentDisposition) > 0 Then
                    oMessageParse.oOutFile.WriteLine(oMessageParse.sContentDisposition & vbCrLf)
                Else
                    oMessageParse.oOutFile.WriteLine("Content-Disposition: attachment" & vbCrLf)
                End If

                ' Write out rest of file
                Do Until oMessageParse.oInFile.Peek = -1
                    ' Peek returns -1 at end of stream, so the original body is copied verbatim up
                    ' to its last line.
                    oMessageParse.MessageLine = oMessageParse.oInFile.ReadLine()
                    oMessageParse.oOutFile.WriteLine(oMessageParse.MessageLine)
                Loop

                ' The trailing "--" after the boundary marks the end of the multipart body.
                oMessageParse.oOutFile.WriteLine("--" & MIMEBoundary & "--")
            Else
                ' Writing to a single part from legacy plain email client, convert temp file
                ' accordingly - end result is a bodied e-mail with optional attachments coming in subsequent
                ' POST requests
                oMessageParse.oOutFile.WriteLine("--" & MIMEBoundary)

                If HTMLFormattingEnabled = True Then
                    oMessageParse.oOutFile.WriteLine("Content-Type: text/html;charset=" & sCharset)
                    oMessageParse.oOutFile.WriteLine("Content-Transfer-Encoding: quoted-printable" & vbCrLf)

                    oMessageParse.oOutFile.WriteLine(QuotedPrintableSplitBody(Body, WrapLine))
                Else
                    oMessageParse.oOutFile.WriteLine("Content-Type: text/plain;charset=" & sCharset)
                    oMessageParse.oOutFile.WriteLine("Content-Transfer-Encoding: quoted-printable" & vbCrLf)

                    If oMessageParse.bConvertToText = True Then
                        oMessageParse.oOutFile.WriteLine(QuotedPrintableSplitBody(Body, WrapLine))
                    Else
                        oMessageParse.oOutFile.WriteLine(QuotedPrintableSplitBody(StripTags(Body, True), WrapLine))
                    End If
                End If

                oMessageParse.oOutFile.WriteLine("--" & MIMEBoundary & "--")
            End If
        Else
            ' Now we're processing multi-part
            Do While InStr(1, oMessageParse.MessageLine, "--" & MIMEBoundary, CompareMethod.Text) <= 0 And _
                        oMessageParse.oInFile.Peek() <> -1
                ' Copies the preamble and stops after writing the first line containing the outer
                ' boundary, so that delimiter is kept.
                oMessageParse.MessageLine = oMessageParse.oInFile.ReadLine()
                oMessageParse.oOutFile.WriteLine(oMessageParse.MessageLine)
            Loop

            ' Collects the first part's header lines, each with CRLF, into sContent; the blank
            ' line that ends them stops the loop and is not added.
            sContent = ""
            bTextFound = False
            Do While bTextFound = False And oMessageParse.oInFile.Peek() <> -1
                oMessageParse.MessageLine = oMessageParse.oInFile.ReadLine()
                oMessageParse.MessageLine = oMessageParse.MessageLine & vbCrLf
                ' Because CRLF is appended after ReadLine, an empty source line becomes exactly
                ' vbCrLf and is the only case where InStr returns 1.
                If InStr(1, oMessageParse.MessageLine, vbCrLf) <> 1 Then
                    sContent = sContent & oMessageParse.MessageLine
                Else
                    bTextFound = True
                End If
            Loop

            Dim sMultiPartBoundary As String

            ' A boundary parameter in the first part's headers means that part is itself
            ' multipart, such as an alternative pair nested inside a mixed message.
            sMultiPartBoundary = Common.GetValueFromString(sContent, "boundary", "=")

            If Len(sMultiPartBoundary) > 0 Then
                ' The whole nested multipart is skipped up to its closing delimiter and not
                ' written; a replacement Content-Type for the new body is written in its place.
                Do While InStr(1, oMessageParse.MessageLine, "--" & sMultiPartBoundary & "--", CompareMethod.Text) <= 0 And _
                    oMessageParse.oInFile.Peek() <> -1
                    oMessageParse.MessageLine = oMessageParse.oInFile.ReadLine()
                Loop
                ' With ContentType set on this message that value is used; otherwise the type
                ' follows HTMLFormattingEnabled, and a non-empty charset is quoted.
                If sCharset = "" Then
                    If Len(Me.ContentType) > 0 Then
                        oMessageParse.oOutFile.WriteLine("Content-Type: " & ContentType & ";")
                    Else
                        If HTMLFormattingEnabled = True Then
                            oMessageParse.oOutFile.WriteLine("Content-Type: text/html;charset=" & sCharset)
                        Else
                            oMessageParse.oOutFile.WriteLine("Content-Type: text/plain;charset=" & sCharset)
                        End If
                    End If
                Else
                    If Len(Me.ContentType) > 0 Then
                        oMessageParse.oOutFile.WriteLine("Content-Type: " & Me.ContentType & "; charset=""" & Me.ComposeCharset & """")
                    Else
                        If HTMLFormattingEnabled = True Then
                            oMessageParse.oOutFile.WriteLine("Content-Type: text/html; charset=""" & sCharset & """")
                        Else
                            oMessageParse.oOutFile.WriteLine("Content-Type: text/plain; charset=""" & sCharset & """")
                        End If
                    End If
                End If
            Else
                ' We need to inject a default MIME part
                If HTMLFormattingEnabled = True Then
                    ' A non-multipart first part with HTML formatting is replaced by an HTML part,
                    ' with UTF-8 named when no charset was chosen.
                    If Len(sCharset) = 0 Then
                        oMessageParse.oOutFile.WriteLine("Content-Type: text/html; charset=""UTF-8""")
                    Else
                        oMessageParse.oOutFile.WriteLine("Content-Type: text/html; charset=""" & sCharset & """")
                    End If
                Else
                    ' In plain mode a first part marked as an attachment is kept: an empty
                    ' text/plain part is inserted before it.
                    oMessageParse.sPos = InStr(1, sContent, "Content-Disposition: attachment", CompareMethod.Text)

                    If oMessageParse.sPos > 0 Then
                        oMessageParse.oOutFile.WriteLine("Content-Type: text/plain")
                        oMessageParse.oOutFile.WriteLine("")
                        oMessageParse.oOutFile.WriteLine("")
                        oMessageParse.oOutFile.WriteLine("--" & MIMEBoundary)

                        ' The first part's headers and the rest of the source are copied
                        ' unchanged, and the function returns 0 here without writing Body or the
                        ' completion log entry.
                        oMessageParse.oOutFile.WriteLine(sContent)

                        Do Until oMessageParse.oInFile.Peek = -1
                            oMessageParse.MessageLine = oMessageParse.oInFile.ReadLine()
                            oMessageParse.oOutFile.WriteLine(oMessageParse.MessageLine)
                        Loop

                        oMessageParse.oOutFile.Close()
                        oMessageParse.oInFile.Close()
                        oMessageParse.oInFile = Nothing
                        oMessageParse.oOutFile = Nothing
                        Return (0)

                    Else
                        ' A text first part is replaced by a plain-text part, naming UTF-8 when no
                        ' charset was chosen.
                        If InStr(1, sContent, "text/html", CompareMethod.Text) > 0 Or _
                            InStr(1, sContent, "text/plain", CompareMethod.Text) > 0 Then
                            If Len(sCharset) = 0 Then
                                oMessageParse.oOutFile.WriteLine("Content-Type: text/plain; charset=""UTF-8""")
                            Else
                                oMessageParse.oOutFile.WriteLine("Content-Type: text/plain; charset=""" & sCharset & """")
                            End If
                        Else
                            If Right(sContent, 4) = vbCrLf & vbCrLf Then
                                oMessageParse.oOutFile.WriteLine(Left(sContent, Len(sContent) - 4))
                            ElseIf Right(sContent, 2) = vbCrLf Then
                                oMessageParse.oOutFile.WriteLine(Left(sContent, Len(sContent) - 2))
                            Else
                                oMessageParse.oOutFile.WriteLine(sContent)
                            End If
                            oMessageParse.oOutFile.WriteLine(sContent)
                        End If
                    End If
                End If
            End If

            ' All paths that reach here end the new part's headers with this encoding line plus a
            ' blank line.
            oMessageParse.oOutFile.WriteLine("Content-Transfer-Encoding: quoted-printable" & vbCrLf)

            Dim sEncodedContent As String
            Dim MIMEHeader As String
            Dim byteNewContent() As Byte

            ' Body is turned into bytes in the chosen charset, or UTF-8 when none was chosen, then
            ' quoted-printable encoded and split at WrapLine.
            If Len(sCharset) = 0 Then
                byteNewContent = System.Text.Encoding.GetEncoding("UTF-8").GetBytes(Body)
            Else
                byteNewContent = System.Text.Encoding.GetEncoding(sCharset).GetBytes(Me.Body)
            End If

            sEncodedContent = QuotedPrintableEncode(byteNewContent, False)

            oMessageParse.oOutFile.WriteLine(QuotedPrintableSplitBody(sEncodedContent, WrapLine))

            ' The base value of the first part's content-type decides whether the original first
            ' part is discarded or kept after the new body.
            MIMEHeader = GetBaseHeaderItem(GetHeaderItem(sContent, "content-type"), "")

            ' A text or multipart first part is replaced by the new body, so its remaining lines
            ' are skipped to the next outer boundary.
            If IsTextBoundary(MIMEHeader) = True Or IsMultiPartBoundary(MIMEHeader) = True Then
                SkipToNextBoundary(oMessageParse.oInFile, oMessageParse.MessageLine)
                ' bRemoveAlternate is set for alternative and related outer types; the remaining
                ' parts are then filtered so that only those carrying a Content-ID header are
                ' kept.
                If oMessageParse.bRemoveAlternate = True Then
                    Dim oInnerBoundaryHeader As String
                    Dim sMIMEType As String
                    Dim sBoundarySplitter As String
                    Dim bWroteFirstContentID As Boolean

                    oInnerBoundaryHeader = ""
                    sMIMEType = ""
                    sBoundarySplitter = ""
                    bWroteFirstContentID = False

                    ' Each pass handles one part, ending at the outer closing delimiter or end of
                    ' file.
                    Do While InStr(1, oMessageParse.MessageLine, "--" & MIMEBoundary & "--", CompareMethod.Text) <= 0 And _
                        oMessageParse.oInFile.Peek() <> -1

                        oInnerBoundaryHeader = ""

                        ' Gathers the part's header lines, starting after the boundary line held
                        ' in MessageLine, until EndOfHeader reports their end.
                        Do While EndOfHeader(oMessageParse.MessageLine) = False And oMessageParse.oInFile.Peek() <> -1
                            oMessageParse.MessageLine = oMessageParse.oInFile.ReadLine()
                            oInnerBoundaryHeader = oInnerBoundaryHeader & oMessageParse.MessageLine & vbCrLf
                        Loop

                        sMIMEType = Common.GetValueFromString(GetHeaderItem(oInnerBoundaryHeader, "content-type"), "boundary", "=")

                        ' A nested boundary found in the part headers is pushed onto
                        ' sBoundarySplitter so its delimiter lines also count as part ends below.
                        Common.AddBoundaryToStack(sMIMEType, sBoundarySplitter)

                        ' A part with a Content-ID is written with a fresh outer delimiter and its
                        ' gathered headers.
                        If Len(GetBaseHeaderItem(oInnerBoundaryHeader, "content-id:")) > 0 Then
                            oMessageParse.oOutFile.WriteLine("--" & MIMEBoundary)
                            oMessageParse.oOutFile.WriteLine(oInnerBoundaryHeader)

                            bWroteFirstContentID = False
                            Do While oMessageParse.oInFile.Peek() <> -1 And _
                                    Common.BoundaryExistsInStack(oMessageParse.MessageLine, sBoundarySplitter) = False

                                ' The first pass skips writing the header-ending line, which is
                                ' already inside oInnerBoundaryHeader; later lines are copied
                                ' until a stacked boundary line is read.
                                If bWroteFirstContentID = True Then
                                    oMessageParse.oOutFile.WriteLine(oMessageParse.MessageLine)
                                Else
                                    bWroteFirstContentID = True
                                End If

                                oMessageParse.MessageLine = oMessageParse.oInFile.ReadLine()
                            Loop
                        Else
                            ' Parts without a Content-ID are read past and nothing of them is
                            ' written.
                            Do While oMessageParse.oInFile.Peek() <> -1 And _
                                Common.BoundaryExistsInStack(oMessageParse.MessageLine, sBoundarySplitter) = False

                                oMessageParse.MessageLine = oMessageParse.oInFile.ReadLine()
                            Loop

                        End If
                    Loop

                    ' Writes the line that stopped the filtering loop after a blank separator.
                    oMessageParse.oOutFile.WriteLine(vbCrLf & oMessageParse.MessageLine)

                    ' Any input left before the outer closing delimiter is read and dropped.
                    Do While InStr(1, oMessageParse.MessageLine, "--" & MIMEBoundary & "--", CompareMethod.Text) <= 0 And _
                        oMessageParse.oInFile.Peek() <> -1
                        oMessageParse.MessageLine = oMessageParse.oInFile.ReadLine()
                    Loop

                Else
                    ' Without filtering, the boundary found by SkipToNextBoundary is written and
                    ' the following parts are copied by the loop below.
                    oMessageParse.oOutFile.WriteLine(vbCrLf & oMessageParse.MessageLine)
                End If
            Else
                ' A first part that is neither text nor multipart is kept after the new body: a
                ' fresh delimiter opens it and its saved headers follow, their last CRLF plus
                ' WriteLine's line end giving the blank line.
                oMessageParse.oOutFile.WriteLine(vbCrLf & "--" & MIMEBoundary)
                oMessageParse.oOutFile.WriteLine(sContent)
            End If

            ' Whatever input remains is copied unchanged.
            Do While oMessageParse.oInFile.Peek <> -1
                oMessageParse.MessageLine = oMessageParse.oInFile.ReadLine()
                oMessageParse.oOutFile.WriteLine(oMessageParse.MessageLine)
            Loop
        End If

        oMessageParse.oOutFile.Close()
        oMessageParse.oInFile.Close()

        oMessageParse.oInFile = Nothing
        oMessageParse.oOutFile = Nothing

        lResult = 0
        LogAction(LogAreaNumber.Message, "COMPLETED", "SYSTEM", "NONE", "CopyForwardFile::" & SourceFile, 0, 0)
        Return (lResult)

SourceFileError:
        lResult = 1
        LogAction(LogAreaNumber.MessageError, "MESSAGE-COPY_FORWARD_FILE_ERROR", Postoffice, UserName, "Source: " & SourceFile & " Destination: " & DestinationFile, 0, 0)
        ' Resume Next lets the close calls run even when a stream was never opened, so the handler
        ' cannot re-enter itself.
        On Error Resume Next

        oMessageParse.oOutFile.Close()
        oMessageParse.oInFile.Close()

        oMessageParse.oInFile = Nothing
        oMessageParse.oOutFile = Nothing

        Return (lResult)
    End Function


    ''' <summary>
    ''' Resets the header-derived fields to empty text or zero and releases the attachment data set.
    ''' </summary>
    Private Sub Clear()
        FlagStatus = ""
        Importance = ""

        ToRecipients = ""
        CCRecipients = ""
        BCCRecipients = ""
        FromRecipients = ""
        Attachment = False
        Subject = ""
        MessageDate = ""
        UnsubscribeCommand = ""
        Received = ""
        Sensitivity = 0
        ContentClass = ""
        DispositionNotificationTo = ""
        Size = 0
        oDS_Attachments = Nothing

    End Sub

    ''' <summary>
    ''' Builds one ITEM element per row, numbering IDs from 1, with text values wrapped by
    ''' TransferEncoding.CDATA; with no rows it returns an empty string.
    ''' </summary>
    Private Function WriteAttachmentRows( _
        ByRef oTable As DataTable, _
        Optional ByVal sURI As String = Nothing) _
    As String
        Dim oSB As New StringBuilder
        Dim oRow As DataRow
        Dim iCount As Integer
        Dim sPath As String
        Dim sHandler As String

        iCount = 0

        For Each oRow In oTable.Rows
            iCount = iCount + 1
            oSB.Append("<ITEM ID=""" & iCount & """>")
            oSB.Append("<SEQUENCE>" & oRow.Item("ContentCount") & "</SEQUENCE>")
            oSB.Append("<NAME>" & PriraTo.TransferEncoding.CDATA(CStr(oRow.Item("ContentTypeName")), True, True) & "</NAME>")
            oSB.Append("<FILENAME>" & PriraTo.TransferEncoding.CDATA(CStr(oRow.Item("ContentDepositionFileName")), True, True) & "</FILENAME>")
            oSB.Append("<TYPE>" & PriraTo.TransferEncoding.CDATA(CStr(oRow.Item("ContentType")), True, True) & "</TYPE>")
            oSB.Append("<SIZE>" & oRow.Item("ContentSize") & "</SIZE>")
            ' CID is written only for rows whose ContentID is not a database null.
            If oRow.Item("ContentID") IsNot DBNull.Value Then
                oSB.Append("<CID>" & PriraTo.TransferEncoding.CDATA(CStr(oRow.Item("ContentID")), True, True) & "</CID>")
            End If

            ' RelativeFolderPath is given a leading backslash; this changes the member itself, and
            ' only when at least one row exists.
            If Left(RelativeFolderPath, 1) <> "\" Then
                RelativeFolderPath = "\" & RelativeFolderPath
            End If


            sHandler = "ReadAttachedVCAL"
            sPath = ""

            ' The type comparison ignores case through UCase; e.g. "text/calendar" with sURI "abc"
            ' gives READER .../CAL/Compose.aspx?URI=abc, MODE ReadAttachedVCAL and a
            ' VCAL_ATTACHMENT flag.
            If UCase(oRow.Item("ContentType")) = "TEXT/CALENDAR" Then
                sHandler = "ReadAttachedVCAL"
                If Not String.IsNullOrEmpty(sURI) Then
                    sPath = ApplicationPath & "/Mondo/lang/sys/Forms/CAL/Compose.aspx?URI=" & sURI
                Else
                    sPath = ApplicationPath & "/Mondo/lang/sys/Forms/CAL/Compose.aspx?"
                End If
                oSB.Append("<VCAL_ATTACHMENT>1</VCAL_ATTACHMENT>")

            Else
                ' Other types get an empty MODE and a GetAttachment reader URL, with "URI=" added
                ' only when sURI is given.
                sHandler = ""
                If Not String.IsNullOrEmpty(sURI) Then
                    sPath = ApplicationPath & "/Mondo/lang/sys/Forms/MAI/GetAttachment.aspx?URI=" & sURI
                Else
                    sPath = ApplicationPath & "/Mondo/lang/sys/Forms/MAI/GetAttachment.aspx?"
                End If
            End If

            oSB.Append("<READER>" & PriraTo.TransferEncoding.CDATA(sPath, True, True) & "</READER>")
            oSB.Append("<MODE>" & PriraTo.TransferEncoding.CDATA(sHandler, True, True) & "</MODE>")

            oSB.Append("</ITEM>")
        Next

        Return oSB.ToString()

    End Function


    Public Shared Function ExtractAddressAlias(ByVal address As String, Optional ByVal MaxRecipients As Integer = -1) As String
        ' This function accepts an address, in the form "Name Lastname" <name@name.com> and extracts out
        ' only the name portion.
        ' In the form <name@name.com>, name@name.com is extracted.

        On Error Resume Next

        Dim listAddresses As Generic.List(Of String)
        Dim oMatch As String
        Dim lPos As Integer
        Dim lPos2 As Integer
        Dim lLastStart As Integer
        Dim lLastEnd As Integer

        Dim tempaddress As String
        Dim lRecipientCounter As Integer

        Dim sbAddressList As New Text.StringBuilder

        tempaddress = ""
        lRecipientCounter = 0

        ' ParseAddressList splits the input into one entry per recipient; -1 is passed through to
        ' it unchanged.
        listAddresses = CylaTia.MIME.MIMERecipients.ParseAddressList(address, -1)

        ' The address portion is required to correctly identify the recipient
        For Each oMatch In listAddresses
            ' There could be many recipients, let's just take the first one if we can
            lPos = -1
            lPos2 = -1

            ' A quoted display name is taken, skipping escaped quotes when finding the closing
            ' quote; e.g. "Ann \"A\" Lee" <a@x> gives lPos 1, lLastEnd 11 and lPos2 15, so Ann
            ' \"A\" Lee is returned.
            lPos = InStr(oMatch, """")
            If lPos > 0 Then
                lLastStart = InStr(lPos + 1, oMatch, "\""")
                lLastEnd = lPos + 1
                Do While lLastStart > 0
                    lLastEnd = lLastStart + 2
                    lLastStart = InStr(lLastEnd, oMatch, "\""")
                Loop

                lPos2 = InStr(lLastEnd, oMatch, """")

                If lPos2 > 0 Then
                    ' Ensure we are only parsing for the first recipient in a list
                    tempaddress = (Mid(oMatch, lPos + 1, lPos2 - lPos - 1))
                End If
            Else
                tempaddress = ""
            End If

            If Len(tempaddress) = 0 Then
                ' This is the edge case where you type in a name and no e-mail address,
                ' i.e. SMTPOK      So let's try to pick up.
                lPos2 = 0
                Dim lPos0 As Integer
                ' Without a quoted name, the text before the last "<" is used; if that is blank,
                ' the address between "<" and ">" is taken, e.g. <a@x> gives a@x.
                lPos0 = oMatch.LastIndexOf("<")
                If lPos0 >= 0 Then
                    tempaddress = oMatch.Substring(0, lPos0).Trim()
                    If String.IsNullOrEmpty(tempaddress) Then
                        lPos = lPos0 + 1
                        lPos2 = oMatch.IndexOf(">", lPos)
                    End If
                ElseIf lPos2 <= 0 Then
                    ' With no "<" at all, the whole entry is taken, since lPos is 0 from the
                    ' failed quote search.
                    lPos2 = oMatch.Length
                End If

                If lPos2 > 0 Then
                    tempaddress = oMatch.Substring(lPos, lPos2 - lPos)
                End If

            End If

            ' The counter rises before the limit check, so with MaxRecipients 2 the second entry
            ' exits the loop before being appended.
            lRecipientCounter = lRecipientCounter + 1

            If MaxRecipients > 0 Then
                If lRecipientCounter >= MaxRecipients Then
                    Exit For
                End If
            End If

            ' Aliases are joined with ", " and no leading separator.
            If sbAddressList.Length = 0 Then
                sbAddressList.Append(tempaddress)
            Else
                sbAddressList.Append(", " & tempaddress)
            End If


        Next

        Return sbAddressList.ToString

    End Function

    Public Sub FindReferencedYouTubeVideos(ByVal MessageContent As String)
        ' The dictionary is cleared first so it holds only the IDs found in this content, and
        ' stays empty for null or empty input.
        ReferencedYouTubeVideoIds.Clear()
        If String.IsNullOrEmpty(MessageContent) Then
            Exit Sub
        End If
        Try
            ' Search for the video id with common patterns, e.g., http://www.youtube.com/watch?v=a93_jLdGhZ or http://youtu.be/a93_jLdGhZ
            Dim oRegexPatternList As New Generic.List(Of String)()
            oRegexPatternList.Add("www\.youtube\.com/(?:watch|watch_popup)\?[a-zA-Z0-9_]*v=(?<VideoId>[a-zA-Z0-9_-]+)")
            oRegexPatternList.Add("http[s]?://youtu\.be/(?<VideoId>[a-zA-Z0-9_-]+)")
            For Each oRegexPattern As String In oRegexPatternList
                Dim oMC As MatchCollection = Regex.Matches(MessageContent, oRegexPattern)
                For Each oM As Match In oMC
                    If oM.Success = True Then
                        ' we have a match
                        Dim oGroup As System.Text.RegularExpressions.Group = oM.Groups("VideoId")
                        If oGroup.Success = True Then
                            If String.IsNullOrEmpty(oGroup.Value) = False Then
                                ' IDs are dictionary keys, so an ID found several times or by both
                                ' patterns is stored once.
                                If ReferencedYouTubeVideoIds.ContainsKey(oGroup.Value) = False Then
                                    ' set the dictionary entry
                                    ReferencedYouTubeVideoIds.Add(oGroup.Value, Nothing)
                                End If
                            End If
                        End If
                    End If
                Next oM
            Next oRegexPattern
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function ExtractAddress(ByVal Address As String, Optional ByVal MaxRecipients As Integer = -1) As String
        ' This function accepts an address, in the form "Name Lastname" <name@name.com> and extracts out only
        ' the e-mail address
        ' In the form <name@name.com>, name@name.com is extracted.

        On Error Resume Next


        Dim listAddresses As Generic.List(Of String)
        Dim oMatch As String
        Dim lPos As Integer
        Dim lPos2 As Integer
        Dim lAddress As String

        ' If the e-mail of the list of recipients contains valid, chars, quotes, etc.
        ' then this function cannot extract the e-mail address.

        lAddress = ""

        ' Each parsed recipient entry is handled on its own and the results are joined with ", ".
        listAddresses = CylaTia.MIME.MIMERecipients.ParseAddressList(Address, -1)

        ' The address portion is required to correctly identify the recipient
        For Each oMatch In listAddresses
            ' There could be many recipients, let's just take the first one if we can
            lPos = oMatch.LastIndexOf("<")
            ' Entries without "<" are passed through unchanged.
            If lPos >= 0 Then
                lPos2 = InStr(lPos + 1, oMatch, ">")

                If lPos >= 0 And lPos2 > lPos Then
                    oMatch = Trim(Mid(oMatch, lPos + 1, lPos2 - lPos + 1))
                End If
            End If

            If String.IsNullOrEmpty(lAddress) Then
                lAddress = oMatch
            Else
                lAddress = lAddress & ", " & oMatch
            End If
        Next

        Return lAddress
    End Function

    ''' <summary>
    ''' Encodes email address so that email recipients with valid extended characters e.g. แอน@เดอะบอดี้ช็อป.com work properly
    ''' </summary>
    Friend Function EncodeEmailAddress(ByVal sAddress As String) As String
        ' The part before the first "@" is kept as written and the part after it is converted to
        ' ASCII by IdnMapping.GetAscii; input without "@" is returned unchanged.
        Dim laddress() As String = sAddress.Split("@")
        Dim sUserName As String = String.Empty
        Dim sDomain As String = String.Empty

        Dim idncalculator As System.Globalization.IdnMapping = New System.Globalization.IdnMapping

        Try
            If laddress.Length >= 1 Then
                sUserName = laddress(0)
            End If
            If laddress.Length >= 2 Then
                sDomain = idncalculator.GetAscii(laddress(1))
                Return sUserName & "@" & sDomain
            Else
                Return sAddress
            End If
        Catch ex As Exception
            ' GetAscii throws on a domain it cannot map, and the original address is then
            ' returned.
            Return sAddress
        End Try

    End Function

    Public Function UseQWSCalendar() As Boolean
        ' -1 marks the value as not yet read, so the registry is read once and cached; a missing
        ' value defaults to 1, giving True.
        If lQWSCalendar = -1 Then
            lQWSCalendar = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "CalendarProvider", 1, "")
        End If
        Return (lQWSCalendar = 1)
    End Function

    ''' <summary>
    ''' Copies the message headers, from MessageLine on, to the output up to the blank line that ends
    ''' them, which is left in MessageLine. A multipart Content-Type is copied and its boundary becomes
    ''' MIMEBoundary (BoundaryFound; alternative and related bodies set bRemoveAlternate). A single
    ''' part's Content-Type, Content-Transfer-Encoding, Content-Description and Content-Disposition are
    ''' held back in the MessageParse, for the part the original becomes, and a non-text part is marked
    ''' bIsAttachment.
    ''' </summary>
    Private Sub ExtractHeadersFromMessage(ByRef oMessageParse As MessageParse)
        ' sHeader accumulates one logical header, joining folded lines that start with a space or
        ' tab, e.g. a Content-Type line and a following tab-indented boundary line, and is handed
        ' to WriteExtractedHeader when the next header or the end arrives.
        Dim sHeader As String = Nothing
        Do
            Dim sLine As String = oMessageParse.MessageLine
            ' A Nothing line from ReadLine at end of stream counts as the end of the headers as
            ' well.
            Dim bEnd As Boolean = sLine Is Nothing OrElse EndOfHeader(sLine)
            If Not bEnd AndAlso sHeader IsNot Nothing AndAlso (sLine.StartsWith(" ") OrElse sLine.StartsWith(vbTab)) Then
                sHeader &= vbCrLf & sLine
            Else
                If sHeader IsNot Nothing Then WriteExtractedHeader(oMessageParse, sHeader)
                sHeader = sLine
            End If
            If bEnd Then
                ' The ending line is not passed on as a header; it stays in MessageLine for the
                ' caller to write.
                oMessageParse.MessageLine = If(sLine, "")
                Exit Do
            End If
            ' At end of file without a blank line, the last header is still flushed and
            ' MessageLine becomes empty, so the caller writes an empty separator.
            If oMessageParse.oInFile.Peek() = -1 Then
                WriteExtractedHeader(oMessageParse, sHeader)
                oMessageParse.MessageLine = ""
                Exit Do
            End If
            oMessageParse.MessageLine = oMessageParse.oInFile.ReadLine()
            oMessageParse.lHeaderCount += 1
        Loop
    End Sub

    Private Sub WriteExtractedHeader(ByRef oMessageParse As MessageParse, ByVal sHeader As String)
        ' Value is the text after the name and its colon, e.g. "Subject: Hi" gives name "subject",
        ' Mid from 9 and value "Hi".
        Dim sName As String = LCase(PriraTo.modStrings.GetListItem(sHeader, ":", 1)).Trim()
        Dim sValue As String = Mid(sHeader, Len(sName) + 2).Trim()
        Select Case sName
            Case "content-type"
                Dim sType As String = GetBaseHeaderItem(sValue, "")
                ' A multipart type is copied through and its boundary parameter becomes
                ' MIMEBoundary for every later delimiter search.
                If IsMultiPartBoundary(sType) Then
                    oMessageParse.bHasContentType = True
                    oMessageParse.BoundaryFound = True
                    Me.MIMEBoundary = HTMLProcessor.TrimItem(Common.GetValueFromString(sValue, "boundary", "="))
                    oMessageParse.bRemoveAlternate = sType.EndsWith("/alternative", StringComparison.OrdinalIgnoreCase) OrElse sType.EndsWith("/related", StringComparison.OrdinalIgnoreCase)
                    oMessageParse.oOutFile.WriteLine(sHeader)
                Else
                    ' A single-part type is held back rather than written, so the caller can place
                    ' it on the part the original body becomes.
                    oMessageParse.sContentType = sType
                    oMessageParse.sContentTypeName = HTMLProcessor.TrimItem(Common.GetValueFromString(sValue, "name", "="))
                    oMessageParse.bIsAttachment = Not IsTextBoundary(sType)
                End If
            Case "content-transfer-encoding"
                oMessageParse.sMessageEncoding = sHeader
            Case "content-description"
                oMessageParse.sContentDescription = sHeader
            Case "content-disposition"
                oMessageParse.sContentDisposition = sHeader
                ' A disposition starting with "attachment", in any case, marks the part as an
                ' attachment even for a text type, unless a later Content-Type header resets the
                ' flag.
                If InStr(1, sValue, "attachment", CompareMethod.Text) = 1 Then oMessageParse.bIsAttachment = True
            Case "mime-version"
                oMessageParse.bHasMIMEType = True
                oMessageParse.oOutFile.WriteLine(sHeader)
            Case Else
                ' Headers not named above are copied unchanged.
                oMessageParse.oOutFile.WriteLine(sHeader)
        End Select
    End Sub

    ''' <summary>Reads on until the next line that opens a part of MIMEBoundary ("--boundary"), left in MessageLine.</summary>
    Private Sub SkipToNextBoundary(ByRef oInFile As IO.StreamReader, ByRef MessageLine As String)
        ' Only lines starting with the delimiter match, case-insensitively, and the closing
        ' delimiter matches as well; if none is found, MessageLine holds the last line read.
        Do While oInFile.Peek() <> -1
            MessageLine = oInFile.ReadLine()
            If InStr(1, MessageLine, "--" & MIMEBoundary, CompareMethod.Text) = 1 Then Exit Do
        Loop
    End Sub

End Class
End Namespace
