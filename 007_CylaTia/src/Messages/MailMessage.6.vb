' Builds a mail message's summary fields and display HTML from stored message text.
' GetMessageDetails_Legacy reads the header block of a message file under the post office's
' MAILROOT tree, copies selected headers onto the instance, and logs the start and the completion.
' HTMLFormatBodyBR and HilightLinks both turn plain body text into HTML. They escape angle
' brackets, wrap http URLs in anchors (HilightLinks also does https), and turn e-mail addresses
' into links to the compose page. Both return the text untouched in compose mode and skip link
' detection when the Hyperlinks web option is off. The remaining functions are small parsers for
' header lines and Content-Type values.
Imports System.IO
Imports System.Text

Imports PriraTo

Namespace Messages
    Partial Public Class MailMessage
        Inherits CylaTia.MIME.MIMEMessage

        ''' <summary>
        ''' Reads header lines from the top of the message file until the first empty line and
        ''' stores the recognised values on this instance. Clear() runs first, so fields whose
        ''' headers are absent keep their cleared values. Prefix tests use InStr's default binary
        ''' compare at position 1, so header names must match case exactly, and folded continuation
        ''' lines that begin with whitespace are ignored. A header that appears twice leaves the
        ''' later value in place.
        ''' </summary>
        Public Sub GetMessageDetails_Legacy()
            Dim FileLine As String
            Dim FileEnded As Boolean
            Dim LoopAlarm As Integer


            ' Stops before logging or touching the file when the folder names fail validation.
            If ValidFolderNames() = False Then
                Exit Sub
            End If


            ' The request is logged with the encoded folder path and message ID before any file
            ' access.
            Call LogAction(LogActionTypes.ActionMessageGetDetails, "MESSAGE-GETDETAILS", Postoffice, UserName, RelativeFolderPathEncoded & "\" & MessageID, 0, 0)


            ' From here on errors do not raise; a failing statement is skipped and execution
            ' continues with the next one, so a missing or unreadable file leaves the instance
            ' cleared instead of throwing.
            On Error Resume Next

            Dim CurrentMessage As FileInfo
            Dim Filestr As StreamReader
            Dim MessageFile As String

            ' An empty encoded relative folder path means the user's Inbox. Otherwise no separator
            ' is inserted between the user name and the encoded path.
            If Len(RelativeFolderPathEncoded) <= 0 Then
                MessageFile = GetPostofficeRootPath() & "\MAILROOT\" & UserName & "\Inbox\" & MessageID
            Else
                MessageFile = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPathEncoded & "\" & MessageID
            End If

            Clear()

            CurrentMessage = New FileInfo(MessageFile)
            ' Size is the byte length of the whole file, not only the header block.
            Me.Size = CurrentMessage.Length
            Filestr = New StreamReader(MessageFile, Common.GetDefaultFileReadEncoding)
            FileEnded = False

            LoopAlarm = 0

            ' Stops at end of stream (Peek returns -1) or once the blank line ending the header
            ' block has been read.
            Do While Not FileEnded And Not Filestr.Peek() = -1

                FileLine = Filestr.ReadLine

                ' The counter rises by two per line read, so it reaches 1000 after 500 lines and
                ' 1002 on the 501st. At that point the reader is closed and the method returns
                ' without writing the completion log entry.
                LoopAlarm = LoopAlarm + 1
                LoopAlarm = LoopAlarm + 1

                If LoopAlarm > 1000 Then
                    Filestr.Close()
                    Exit Sub
                End If

                If InStr(1, FileLine, "Importance: ") = 1 Then
                    Importance = GetListItem(FileLine, ": ", 2)
                End If

                If InStr(1, FileLine, "To: ") = 1 Then
                    ToRecipients = GetListItem(FileLine, ": ", 2)
                End If

                If InStr(1, FileLine, "CC: ") = 1 Then
                    CCRecipients = GetListItem(FileLine, ": ", 2)
                End If

                If InStr(1, FileLine, "From: ") = 1 Then
                    FromRecipients = GetListItem(FileLine, ": ", 2)
                End If

                If InStr(1, FileLine, "Disposition-Notification-To: ") = 1 Then
                    DispositionNotificationTo = GetAddressPart(GetListItem(FileLine, ": ", 2))
                End If

                If InStr(1, FileLine, "Content-Type: ") = 1 Then
                    ' Attachment becomes True for any Content-Type value that, lowercased, differs
                    ' from the exact text "text/plain;".
                    Attachment = LCase(GetListItem(FileLine, ": ", 2)) <> "text/plain;"
                End If

                If InStr(1, FileLine, "X-Read: ") = 1 Then
                    FlagStatus = GetListItem(FileLine, ": ", 2)
                End If

                If InStr(1, FileLine, "Subject: ") = 1 Then
                    ' Subject keeps everything after the prefix, including any further colons,
                    ' instead of going through GetListItem.
                    Subject = Mid(FileLine, Len("Subject: ") + 1)
                End If

                If InStr(1, FileLine, "X-ME-Class: ") = 1 Then
                    On Error Resume Next
                    ContentClass = Mid(FileLine, Len("X-ME-Class: ") + 1)
                End If

                If InStr(1, FileLine, "Date: ") = 1 Then
                    MessageDate = GetListItem(FileLine, ": ", 2)
                End If

                If InStr(1, FileLine, "List-Unsubscribe: ") = 1 Then
                    UnsubscribeCommand = GetListItem(FileLine, ": ", 2)
                End If

                If InStr(1, FileLine, "X-Sensitivity: ") = 1 Then
                    On Error Resume Next
                    Sensitivity = GetListItem(FileLine, ": ", 2)
                End If

                ' A zero-length line marks the end of the headers; it has already been tested
                ' against every prefix above, none of which match it.
                If Len(FileLine) <= 0 Then
                    FileEnded = True
                End If
            Loop

            Filestr.Close()
            Filestr = Nothing
            CurrentMessage = Nothing

            ' Reached only when the loop finishes without hitting the line limit.
            Call LogAction(LogActionTypes.ActionMessageGetDetailsCompleted, "COMPLETED-MESSAGE-GETDETAILS", Postoffice, UserName, RelativeFolderPathEncoded & "\" & MessageID, 0, 0)

        End Sub


        ''' <summary>
        ''' Returns the header name up to and including the first colon, with spaces and tabs
        ''' removed. It returns an empty string when there is no colon or the line starts with one.
        ''' For "Content Type : x" the colon is at 14, Mid gives "Content Type :", and the result is
        ''' "ContentType:".
        ''' </summary>
        Public Function GetHeaderToken(ByVal HeaderLine As String) As String
            Dim CurrentPosition As Integer

            GetHeaderToken = ""
            CurrentPosition = InStr(1, HeaderLine, ":")

            If CurrentPosition > 1 Then
                GetHeaderToken = Mid(HeaderLine, 1, CurrentPosition)
                GetHeaderToken = Replace(GetHeaderToken, " ", "")
                GetHeaderToken = Replace(GetHeaderToken, vbTab, "")
            End If

        End Function

        ''' <summary>
        ''' True for a zero-length line, which separates the header block from the body; a Nothing
        ''' string also has length zero and counts as the end.
        ''' </summary>
        Public Function EndOfHeader(ByRef FileLine As String) As Boolean
            EndOfHeader = (Len(FileLine) = 0)
        End Function


        ''' <summary>
        ''' In compose mode the body passes through unchanged; otherwise HTMLFormatText produces the
        ''' display form.
        ''' </summary>
        Private Function HTMLFormatBody(ByVal BodyText As String) As String

            If ComposeMode = True Then
                HTMLFormatBody = BodyText
                Exit Function
            End If

            HTMLFormatBody = HTMLFormatText(BodyText)

        End Function


        ''' <summary>
        ''' Page name used when building the compose-page URLs that e-mail addresses link to.
        ''' </summary>
        Private Function GetEditorPage() As String
            Return "compose.aspx"
        End Function


        ''' <summary>
        ''' The result is HTML even though the name says text. StripTags removes the markup, then
        ''' HTMLFormatBodyBR escapes any remaining angle brackets, links URLs and addresses, and
        ''' converts CRLF to break tags. In compose mode HTMLFormatBodyBR returns the stripped text
        ''' as is.
        ''' </summary>
        Public Function ConvertMessageBodyFromHTMLToText(ByVal BodyText As String) As String
            BodyText = StripTags(BodyText, True)
            ConvertMessageBodyFromHTMLToText = HTMLFormatBodyBR(BodyText)
        End Function


        Private Function HTMLFormatBodyBR(ByVal BodyText As String) As String
            Dim LinkStart As Integer
            Dim LinkPosition As Integer
            Dim LinkEnd As Integer
            Dim LinkStr As Integer
            Dim LinkString As String
            Dim LinkProcessed As Boolean
            Dim CalcBodyText As String
            Dim LinkAddress As String

            Dim CurrentBase As String = ""
            Dim CurrentLanguage As String = ""

            If Len(Me.CurrentBase) = 0 Then
                CurrentBase = "default"
            Else
                CurrentBase = Me.CurrentBase
            End If

            If Len(Me.CurrentLanguage) = 0 Then
                CurrentLanguage = "en"
            Else
                CurrentLanguage = Me.CurrentLanguage
            End If


            ' Compose mode returns the text without escaping or linking.
            If ComposeMode = True Then
                HTMLFormatBodyBR = BodyText
                Exit Function
            End If


            Dim LinkLength As Single
            Dim TempString As String = ""
            Dim TempLink As String = ""


            ' With hyperlinks disabled the text is only escaped, and CRLF becomes an upper-case
            ' "<BR>", unlike the "<br />" used by the linked path.
            If Not Common.WebOptionEnabled("Hyperlinks", Me.Postoffice, Me.UserName) Then
                BodyText = Replace(BodyText, "<", "&lt;")
                BodyText = Replace(BodyText, ">", "&gt;")
                HTMLFormatBodyBR = Replace(BodyText, vbCrLf, "<BR>")
                Exit Function
            End If

            ' Angle brackets are escaped before anchors are added, so only the tags this method
            ' writes remain live markup.
            BodyText = Replace(BodyText, "<", "&lt;")
            BodyText = Replace(BodyText, ">", "&gt;")
            CalcBodyText = BodyText

            LinkLength = Timer()

            LinkStart = 1
            ' Convert embedded links
            Do Until InStr(LinkStart, CalcBodyText, "http://", CompareMethod.Text) = 0

                LinkPosition = InStr(LinkStart, CalcBodyText, "http://", CompareMethod.Text)
                LinkEnd = InStr(LinkPosition, CalcBodyText, " ", CompareMethod.Text)

                LinkStr = InStr(LinkPosition, CalcBodyText, vbCrLf, CompareMethod.Text)

                If LinkStr > 0 Then

                    If LinkStr < LinkEnd Then
                        LinkEnd = LinkStr
                    End If

                    If LinkEnd = 0 Then
                        LinkEnd = LinkStr
                    End If

                End If

                If LinkEnd = 0 Then
                    LinkEnd = Len(CalcBodyText) + 1
                End If

                ' One trailing ".", "!", "?", ">" or "]" is left outside the link; only a single
                ' character is trimmed.
                LinkString = Mid(CalcBodyText, LinkEnd - 1, 1)

                If LinkString = "." Then
                    LinkEnd = LinkEnd - 1
                ElseIf LinkString = "!" Then
                    LinkEnd = LinkEnd - 1
                ElseIf LinkString = "?" Then
                    LinkEnd = LinkEnd - 1
                ElseIf LinkString = ">" Then
                    LinkEnd = LinkEnd - 1
                ElseIf LinkString = "]" Then
                    LinkEnd = LinkEnd - 1
                End If


                ' Construct the string to the point just before the link
                TempString = TempString & Mid(CalcBodyText, LinkStart, LinkPosition - LinkStart)

                TempLink = Mid(CalcBodyText, LinkPosition, LinkEnd - LinkPosition)
                ' Quotes in the URL are escaped for the href attribute, while the visible text is
                ' written as found.
                TempString = TempString & "<a href=""" & Replace(TempLink, """", "&quot;") & """ target=""_blank"">" + TempLink + "</a>"

                ' Scanning resumes at the link's end, so text already copied is never matched
                ' again.
                LinkStart = LinkEnd
            Loop

            ' Copy the rest of the string
            CalcBodyText = TempString & Mid(CalcBodyText, LinkStart)

            ' Convert e-mail addresses to URL's with javascript
            LinkStart = 1
            TempString = ""
            Dim BodyLength As Integer
            BodyLength = Len(CalcBodyText)

            Do Until InStr(LinkStart, CalcBodyText, "@", CompareMethod.Text) = 0

                LinkEnd = InStr(LinkStart, CalcBodyText, "@", CompareMethod.Text)
                LinkStr = LinkEnd + 1

                ' Search backwards for the start
                LinkProcessed = False

                Dim BackSearchPosition As Integer

                BackSearchPosition = LinkEnd - 1

                Do Until BackSearchPosition <= 0

                    If InStr(1, "abcdefghijklmnopqrstuvwxyz-.1234567890", Mid(CalcBodyText, BackSearchPosition, 1), CompareMethod.Text) > 0 Then
                        BackSearchPosition = BackSearchPosition - 1
                    Else
                        ' Stepping forward one undoes the step onto the character that is not part
                        ' of the address.
                        BackSearchPosition = BackSearchPosition + 1
                        Exit Do
                    End If

                Loop

                ' If we cannot find it, treat the address to start at the beginning of the string
                If BackSearchPosition = 0 Then
                    ' Position 0 means every character back to the start matched, so the address
                    ' begins at 1.
                    BackSearchPosition = 1
                End If

                ' Stops at the first character outside the set or past the body length, leaving
                ' LinkStr just after the address.
                Do Until InStr(1, "abcdefghijklmnopqrstuvwxyz-.1234567890@", Mid(CalcBodyText, LinkStr, 1), CompareMethod.Text) <= 0 Or LinkStr <= 0 Or LinkStr > BodyLength
                    LinkStr = LinkStr + 1
                Loop

                ' If the character before the "@" is outside the set, BackSearchPosition equals
                ' the "@" position and the address is not linked.
                If BackSearchPosition < LinkEnd And LinkStr > LinkEnd Then
                    If InStr(1, Mid(CalcBodyText, LinkEnd, LinkStr - LinkEnd), ".") <> 0 Then
                        LinkProcessed = True
                    End If
                End If

                If LinkProcessed = True Then

                    If BackSearchPosition - LinkStart > 0 Then
                        TempString = TempString & Mid(CalcBodyText, LinkStart, BackSearchPosition - LinkStart)
                    End If

                    LinkAddress = Mid(CalcBodyText, BackSearchPosition, LinkStr - BackSearchPosition)

                    ' The compose URL is rooted at "/base/lang/branch/Forms/MAI/", prefixed with
                    ' ApplicationPath, and carries the address as the MsgTo query value.
                    Dim strEditorPageURL As String = "/" & CurrentBase & "/lang/" & Common.GetBaseLangBranch(CurrentBase, CurrentLanguage) & "/Forms/MAI/" & GetEditorPage()
                    TempString = TempString & "<a href=""#"" onclick=""OpenNewWindow('" & ApplicationPath & strEditorPageURL & "?MsgTo=" & LinkAddress & "',570,450)"">" + LinkAddress + "</a>"


                    LinkStart = LinkStr
                Else
                    ' Unlinked text up to the forward-scan end is copied unchanged; LinkStr always
                    ' lies beyond the "@", so the scan always advances.
                    TempString = TempString & Mid(CalcBodyText, LinkStart, LinkStr - LinkStart)
                    LinkStart = LinkStr
                End If

            Loop

            CalcBodyText = TempString & Mid(CalcBodyText, LinkStart)
            ' CRLF becomes "<br />" only after both scans, so a line end can still stop a URL
            ' during the link pass.
            HTMLFormatBodyBR = Replace(CalcBodyText, vbCrLf, "<br />")
        End Function

        ' JavascriptAllowed. When set, e-mail addresses are hyperlinked to the built-in compose message page
        ' using javascript; otherwise a plain hyperlink to the compose message page is written.
        Private Function HilightLinks(ByVal BodyText As String, Optional ByVal JavascriptAllowed As Boolean = True) As String
            Dim LinkStart As Integer
            Dim LinkStartAlternate As Long

            Dim LinkPosition As Integer
            Dim LinkAtPosition As Long
            Dim LinkEnd As Integer
            Dim LinkStr As String
            Dim LinkStrAlternate As Long
            Dim LinkProcessed As Boolean
            Dim CalcBodyText As String
            Dim LinkAddress As String

            Dim CurrentBase As String = ""
            Dim CurrentLanguage As String = ""

            If Len(Me.CurrentBase) = 0 Then
                CurrentBase = "default"
            Else
                CurrentBase = Me.CurrentBase
            End If

            If Len(Me.CurrentLanguage) = 0 Then
                CurrentLanguage = "en"
            Else
                CurrentLanguage = Me.CurrentLanguage
            End If

            If ComposeMode = True Then
                HilightLinks = BodyText
                Exit Function
            End If

            ' A body containing Chr(27) followed by "$B" is returned inside the monospace font
            ' with only double spaces and CRLF converted, skipping escaping and link detection.
            If InStr(1, BodyText, Chr(27) & "$B") > 0 Then
                HilightLinks = "<font face='courier new,courier,arial,helvetica,sans-serif'>" _
                               & Replace(Replace(BodyText, "  ", "&nbsp; "), vbCrLf, "<br />") _
                               & "</font>"
                Exit Function
            End If


            ' With hyperlinks disabled the text is escaped and formatted like the normal path, but
            ' no links are added.
            If Not Common.WebOptionEnabled("Hyperlinks", Me.Postoffice, Me.UserName) Then
                BodyText = Replace(BodyText, "<", "&lt;")
                BodyText = Replace(BodyText, ">", "&gt;")
                HilightLinks = "<font face='courier new,courier,arial,helvetica,sans-serif'>" _
                               & Replace(Replace(BodyText, "  ", "&nbsp; "), vbCrLf, "<br />") _
                               & "</font>"
                Exit Function
            End If


            ' Script blocks are removed before the brackets are escaped.
            BodyText = StripOutScriptBlocks(BodyText)
            BodyText = Replace(BodyText, "<", "&lt;")
            BodyText = Replace(BodyText, ">", "&gt;")
            CalcBodyText = BodyText

            ' Convert embedded links
            Dim LinkLength As Single
            Dim TempLink As String = ""
            Dim TempStringBuilder As StringBuilder = New StringBuilder()

            LinkLength = Timer


            LinkStart = 1
            ' Convert embedded links
            Do Until InStr(LinkStart, CalcBodyText, "http://", CompareMethod.Text) = 0

                LinkPosition = InStr(LinkStart, CalcBodyText, "http://", CompareMethod.Text)
                LinkEnd = InStr(LinkPosition, CalcBodyText, " ", CompareMethod.Text)

                LinkStrAlternate = InStr(LinkPosition, CalcBodyText, vbCrLf, CompareMethod.Text)

                If LinkStrAlternate > 0 Then

                    If LinkStrAlternate < LinkEnd Then
                        LinkEnd = LinkStrAlternate
                    End If

                    If LinkEnd = 0 Then
                        LinkEnd = LinkStrAlternate
                    End If

                End If

                If LinkEnd = 0 Then
                    LinkEnd = Len(CalcBodyText) + 1
                End If

                ' Besides the characters trimmed in HTMLFormatBodyBR, a trailing double quote is
                ' also left outside the link here.
                LinkStr = Mid(CalcBodyText, LinkEnd - 1, 1)

                If LinkStr = "." Then
                    LinkEnd = LinkEnd - 1
                ElseIf LinkStr = "!" Then
                    LinkEnd = LinkEnd - 1
                ElseIf LinkStr = "?" Then
                    LinkEnd = LinkEnd - 1
                ElseIf LinkStr = ">" Then
                    LinkEnd = LinkEnd - 1
                ElseIf LinkStr = "]" Then
                    LinkEnd = LinkEnd - 1
                ElseIf LinkStr = """" Then
                    LinkEnd = LinkEnd - 1
                End If

                ' Construct the string to the point just before the link
                TempStringBuilder.Append(Mid(CalcBodyText, LinkStart, LinkPosition - LinkStart))

                TempLink = Mid(CalcBodyText, LinkPosition, LinkEnd - LinkPosition)
                TempStringBuilder.Append("<a href=""" & Replace(TempLink, """", "&quot;") & """ target=""_blank"">" + TempLink + "</a>")

                LinkStart = LinkEnd
            Loop

            ' Copy the rest of the string
            CalcBodyText = TempStringBuilder.ToString() & Mid(CalcBodyText, LinkStart)

            ' Convert embedded links
            LinkStart = 1
            TempStringBuilder = New StringBuilder()

            Do Until InStr(LinkStart, CalcBodyText, "https://", CompareMethod.Text) = 0

                LinkPosition = InStr(LinkStart, CalcBodyText, "https://", CompareMethod.Text)
                LinkEnd = InStr(LinkPosition, CalcBodyText, " ", CompareMethod.Text)

                LinkStrAlternate = InStr(LinkPosition, CalcBodyText, vbCrLf, CompareMethod.Text)

                If LinkStrAlternate > 0 Then

                    If LinkStrAlternate < LinkEnd Then
                        LinkEnd = LinkStrAlternate
                    End If

                    If LinkEnd = 0 Then
                        LinkEnd = LinkStrAlternate
                    End If

                End If

                If LinkEnd = 0 Then
                    LinkEnd = Len(CalcBodyText) + 1
                End If

                Dim LinkStrHttps As String = Mid(CalcBodyText, LinkEnd - 1, 1)

                If LinkStrHttps = "." Then
                    LinkEnd = LinkEnd - 1
                ElseIf LinkStrHttps = "!" Then
                    LinkEnd = LinkEnd - 1
                ElseIf LinkStrHttps = "?" Then
                    LinkEnd = LinkEnd - 1
                ElseIf LinkStrHttps = ">" Then
                    LinkEnd = LinkEnd - 1
                ElseIf LinkStrHttps = "]" Then
                    LinkEnd = LinkEnd - 1
                ElseIf LinkStrHttps = """" Then
                    LinkEnd = LinkEnd - 1
                End If

                ' Construct the string to the point just before the link
                TempStringBuilder.Append(Mid(CalcBodyText, LinkStart, LinkPosition - LinkStart))

                TempLink = Mid(CalcBodyText, LinkPosition, LinkEnd - LinkPosition)
                TempStringBuilder.Append("<a href=""" & Replace(TempLink, """", "&quot;") & """ target=""_blank"">" + TempLink + "</a>")

                LinkStart = LinkEnd
            Loop

            ' Copy the rest of the string
            CalcBodyText = TempStringBuilder.ToString() & Mid(CalcBodyText, LinkStart)

            Dim LinkPosStartProtocol As Int64
            ' Convert e-mail addresses to URL's with javascript
            LinkStart = 1
            TempStringBuilder = New StringBuilder()
            Dim BodyLength As Long
            BodyLength = Len(CalcBodyText)

            ' Addresses are found as in HTMLFormatBodyBR, except that the character set also
            ' allows "_" and "+".
            Do Until InStr(LinkStart, CalcBodyText, "@", CompareMethod.Binary) = 0

                LinkAtPosition = InStr(LinkStart, CalcBodyText, "@", CompareMethod.Binary)
                LinkEnd = LinkAtPosition + 1

                ' Search backwards for the start
                LinkProcessed = False

                Dim BackSearchPosition As Integer

                BackSearchPosition = LinkAtPosition - 1

                Do Until BackSearchPosition <= 0

                    If InStr(1, "abcdefghijklmnopqrstuvwxyz-_+.1234567890", Mid(CalcBodyText, BackSearchPosition, 1), CompareMethod.Text) > 0 Then
                        BackSearchPosition = BackSearchPosition - 1
                    Else
                        BackSearchPosition = BackSearchPosition + 1
                        Exit Do
                    End If

                Loop

                ' If we cannot find it, treat the address to start at the beginning of the string
                If BackSearchPosition = 0 Then
                    BackSearchPosition = 1
                End If

                Do Until InStr(1, "abcdefghijklmnopqrstuvwxyz-_+.1234567890@", Mid(CalcBodyText, LinkEnd, 1), CompareMethod.Text) <= 0 Or LinkEnd <= 0 Or LinkEnd > BodyLength
                    LinkEnd = LinkEnd + 1
                Loop

                If BackSearchPosition < LinkAtPosition And LinkEnd > LinkAtPosition Then
                    If InStr(1, Mid(CalcBodyText, LinkAtPosition, LinkEnd - LinkAtPosition), ".") <> 0 Then

                        Dim TempCount As Int64

                        LinkPosStartProtocol = InStrRev(CalcBodyText, "http://", BackSearchPosition, CompareMethod.Text)

                        If LinkPosStartProtocol = 0 Then
                            LinkPosStartProtocol = InStrRev(CalcBodyText, "https://", BackSearchPosition, CompareMethod.Text)
                        End If

                        If LinkPosStartProtocol <> 0 Then
                            TempCount = 0

                            For LinkStartAlternate = BackSearchPosition To LinkPosStartProtocol Step -1
                                TempCount = TempCount + 1

                                If TempCount > 100 Then
                                    LinkProcessed = True
                                    Exit For
                                End If

                                If InStr(1, "<> ""'," & vbCrLf & vbTab, Mid(CalcBodyText, LinkStartAlternate, 1), CompareMethod.Text) > 0 Then
                                    LinkProcessed = True
                                    Exit For
                                End If

                            Next

                        Else
                            LinkProcessed = True
                        End If

                    End If
                End If

                If LinkProcessed = True Then

                    If BackSearchPosition - LinkStart > 0 Then
                        TempStringBuilder.Append(Mid(CalcBodyText, LinkStart, BackSearchPosition - LinkStart))
                    End If

                    LinkAddress = Mid(CalcBodyText, BackSearchPosition, LinkEnd - BackSearchPosition)

                    ' The compose-page base URL is computed once and kept in
                    ' EMailAddressMarkupPageURL, so later addresses and later calls on this
                    ' instance reuse it. A missing ApplicationPath gives a root-relative path, and
                    ' an ApplicationPath already naming ComposeMessage.aspx is used as it is.
                    ' Otherwise the path is appended to ApplicationPath.
                    If EMailAddressMarkupPageURL = "" Then
                        If ApplicationPath Is Nothing Then
                            EMailAddressMarkupPageURL = "/" & CurrentBase & "/lang/" & Common.GetBaseLangBranch(CurrentBase, CurrentLanguage) & "/Forms/MAI/" & GetEditorPage()
                        Else
                            If ApplicationPath.Contains("ComposeMessage.aspx") Then
                                EMailAddressMarkupPageURL = ApplicationPath
                            Else
                                EMailAddressMarkupPageURL = ApplicationPath & "/" & CurrentBase & "/lang/" & Common.GetBaseLangBranch(CurrentBase, CurrentLanguage) & "/Forms/MAI/" & GetEditorPage()
                            End If
                        End If
                    End If

                    Dim strEditorPageURL As String = EMailAddressMarkupPageURL & "?MsgTo=" & LinkAddress

                    ' JavascriptAllowed chooses between an onclick that opens a 570 by 450 window
                    ' and a plain href to the same URL.
                    If JavascriptAllowed Then
                        TempStringBuilder.Append("<a href=""#"" onclick=""OpenNewWindow('" & strEditorPageURL & "',570,450)"">" + LinkAddress + "</a>")
                    Else
                        TempStringBuilder.Append("<a href=""" & strEditorPageURL & """>" + LinkAddress + "</a>")
                    End If


                    LinkStart = LinkEnd
                Else
                    TempStringBuilder.Append(Mid(CalcBodyText, LinkStart, LinkEnd - LinkStart))
                    LinkStart = LinkEnd


                End If

            Loop

            CalcBodyText = TempStringBuilder.ToString() & Mid(CalcBodyText, LinkStart)
            Dim CalculatedBodyText As String
            ' Double spaces become "&nbsp; " so runs of spaces keep their width; four spaces, for
            ' example, become "&nbsp; &nbsp; ".
            CalculatedBodyText = Replace(Replace(CalcBodyText, "  ", "&nbsp; "), vbCrLf, "<br />")
            ' CRLF was already replaced, so only lone CR or LF remain here and a CRLF pair yields
            ' one break, not two.
            CalculatedBodyText = Replace(Replace(CalculatedBodyText, vbCr, "<br />"), vbLf, "<br />")

            HilightLinks = "<font face='courier new,courier,arial,helvetica,sans-serif'>" _
                          & CalculatedBodyText _
                          & "</font>"

        End Function


        ''' <summary>
        ''' Returns the value of the first line in sHeader that starts with HeaderLabel plus ":",
        ''' ignoring case; the value is trimmed and cut at the first ";". For "Content-Type:
        ''' text/html; charset=x" with label "content-type" the result is "text/html". Lines are
        ''' split on CRLF and the loop stops one element short of the last, so text after the final
        ''' CRLF is not examined. No match gives "".
        ''' </summary>
        Private Overloads Function GetHeaderValue(ByVal sHeader As String, ByVal HeaderLabel As String) As String
            Dim nLen As Integer
            Dim headerParts() As String
            Dim vTemp() As String
            Dim i As Integer

            On Error Resume Next

            GetHeaderValue = ""

            If Len(sHeader) < 0 Then
                Exit Function
            End If

            Dim TempLabel As String

            TempLabel = UCase(HeaderLabel & ":")
            nLen = Len(TempLabel)
            vTemp = Split(sHeader, vbCrLf)
            Dim lookupHeaderValue As String

            For i = 0 To UBound(vTemp) - 1
                If UCase(Left(vTemp(i), nLen)) = TempLabel Then
                    lookupHeaderValue = Trim(Mid(vTemp(i), nLen + 1))

                    ' Strip off things after ";"
                    headerParts = Split(lookupHeaderValue, ";")
                    lookupHeaderValue = headerParts(0)

                    Return lookupHeaderValue
                End If
            Next


            Return ""
        End Function


        ''' <summary>
        ''' Returns the trimmed media type before the first ";", so " text/plain ; charset=x" gives
        ''' "text/plain". A value with no ";" returns an empty string, not the whole value.
        ''' </summary>
        Private Function GetContentType(ByVal ContentTypeString As String) As String
            Dim CurrentPos As Integer

            CurrentPos = InStr(1, ContentTypeString, ";", CompareMethod.Text)

            If CurrentPos > 0 Then
                GetContentType = Mid(ContentTypeString, 1, CurrentPos - 1)
                GetContentType = GetContentType.Trim()
            Else
                GetContentType = ""
            End If

        End Function


        ''' <summary>
        ''' Returns the raw text after "Parameter=" up to the next ";" or the end of the string. An
        ''' "=" is added to Parameter when missing, and the name is matched case-insensitively at
        ''' its first occurrence anywhere. For "text/plain; charset=utf-8; format=flowed" and
        ''' "charset", the match starts at 13, the value at 21, and ";" is at 26, giving "utf-8".
        ''' Quotes and spaces around the value are kept.
        ''' </summary>
        Private Function GetContentTypeParam(ByVal ContentTypeString As String, ByVal Parameter As String) As String
            Dim Start As Integer
            Dim CurrentPos As Integer

            Start = 0
            CurrentPos = 0

            GetContentTypeParam = ""

            If Len(Parameter) > 0 Then

                If Right(Parameter, 1) <> "=" Then
                    Parameter = Parameter & "="
                End If

                Start = InStr(ContentTypeString, Parameter, CompareMethod.Text)

                If Start > 0 Then

                    Start = Start + Len(Parameter)
                    CurrentPos = InStr(Start, ContentTypeString, ";", CompareMethod.Text)

                    If CurrentPos > 0 Then
                        GetContentTypeParam = Mid(ContentTypeString, Start, CurrentPos - Start)
                    Else
                        ' Mid with a length past the end simply returns the rest of the string.
                        GetContentTypeParam = Mid(ContentTypeString, Start, Len(ContentTypeString))
                    End If

                End If
            Else
                GetContentTypeParam = ""
            End If

        End Function


    End Class
End Namespace
