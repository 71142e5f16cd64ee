Imports PriraTo.modQuotedPrintable
Imports System.IO
Imports CylaTia.Administration
Imports CylaTia.Messages
Imports CylaTia.MIME

Namespace Messages
Partial Public Class MailMessage
    Inherits MIMEMessage

    'Compose-time MIME properties

#Region "Save and store new mail"

    ' MIME variables used in compose mail

    Private Function SaveMessageDetails(ByVal MessageInputFileName As String, _
                                              Optional ByVal bQuotedPrintableEncode As Boolean = True, _
                                              Optional ByVal bComposeBodyIsHTML As Boolean = True, _
                                              Optional ByVal MIMEFormat As Long = 0 _
                                              ) As Integer


        ' The MIMEFormat is now implied by the Content Type specified when composing the message.  Arg left in for now in the interests
        ' of somewhat saner outcome from potential code archeological digs.... otherwise, it will go into backward compat limbo forever.

        Dim retVal As Long
        Dim Writer As StreamWriter
        Dim E_Body As String
        Dim encodedSubject As String
        Dim sChSet As String
        Dim sChSetSubject As String

        Dim CS_Val As String
        CS_Val = GetMailboxCharset()

        ' A Nothing body or subject is written as empty. Line feeds are stripped from the subject
        ' so the header stays on one line.
        E_Body = IIf(Body Is Nothing, "", Body)
        Dim E_Subject As String = PriraTo.modStrings.StripLineFeeds(IIf(Subject Is Nothing, "", Subject))

        'Get the body and subject charset from each item to maintain UPP, GB2312 content
        sChSet = GetOutboundMessageCharset(E_Body, CS_Val)
        sChSetSubject = GetOutboundMessageCharset(E_Subject, CS_Val)

        'Encode the subject in the subject charset
        encodedSubject = PriraTo.TransferEncoding.EncodeMIMEHeader(E_Subject, sChSetSubject, False, False)

        'CSBugFix - 2007-03-09:
        'Since the body might be in a different charset to the subject, we need to make sure we encode it in the correct charset
        If bQuotedPrintableEncode Then
            ' Resume Next lets an unknown charset name from GetEncoding fall through to the UTF-8
            ' retry, instead of aborting the save.
            Err.Clear()
            On Error Resume Next
            'Need to get the bytes for the source string using the body charset
            Dim bytesfrmString() As Byte = System.Text.Encoding.GetEncoding(sChSet).GetBytes(E_Body)
            'Check we haven't failed, and retry with the encoding of the source string, not the destination
            If Err.Number <> 0 Then
                'CSBugFix - 2007-03-14
                bytesfrmString = System.Text.Encoding.UTF8.GetBytes(E_Body)
            End If
            'Do the QP encode
            E_Body = PriraTo.modQuotedPrintable.QuotedPrintableEncode(bytesfrmString, False)
        End If


        ' Clearing here discards any error left by the encoding block, so the Err.Number test
        ' below only reflects opening the writer.
        Err.Clear()
        retVal = 1
        On Error GoTo SaveMessageDetailError

        ' A fresh boundary is made on every save. The opening delimiter and the closing "--"
        ' delimiter below must use this same value.
        MIMEBoundary = GetNewMIMEBoundary()
        Writer = New StreamWriter(MessageInputFileName, False, Common.GetDefaultFileWriteEncoding())

        If Err.Number = 0 Then
            Writer.WriteLine("To: " & ToRecipients)
            If Not String.IsNullOrEmpty(Trim(FromRecipientsAlias)) Then
                Writer.WriteLine("From: " & Chr(34) & Trim(FromRecipientsAlias) & Chr(34) & " " & FromRecipients)
            Else
                Writer.WriteLine("From: " & Trim(FromRecipients))
            End If

            ' CC and BCC headers are written only when non-empty. BCC stays in the stored draft
            ' file.
            If Not String.IsNullOrEmpty(CCRecipients) Then
                Writer.WriteLine("CC: " & CCRecipients)
            End If

            If Not String.IsNullOrEmpty(BCCRecipients) Then
                Writer.WriteLine("BCC: " & BCCRecipients)
            End If

            If Not [String].IsNullOrEmpty(ContentClass) Then
                Writer.WriteLine("X-ME-Class: " & ContentClass)
            End If

            'Decide whether to use multipart MIME or not
            Dim bIsMultipart As Boolean = False
            ' Multipart is used only when no content-type method is set, and SMS items below are
            ' always single-part.
            bIsMultipart = (HeaderContentTypeMethod.Length <= 0)

            'Allow for SMS.
            If bIsMultipart Then
                bIsMultipart = Not ContentClass = "IPM.Note.Mobile.SMS"
            End If

            Writer.WriteLine("Subject: " & encodedSubject)
            ' The Date header uses the user's time zone offset, not the server's.
            Writer.WriteLine("Date: " & Common.FormatUserMailTime(Now, UserName, Postoffice, TimezoneOffset))
            Writer.WriteLine("Message-ID: <" & GetUniqueMessageID() & "@" & Common.GetLocalDomainName("") & ">")

            'FB6870
            'do not write mime header if we are sending turnoff messages, check for result of the aggregate if.
            If (bIsMultipart Or Not String.IsNullOrEmpty(HeaderContentType) Or bQuotedPrintableEncode) Then
                Writer.WriteLine("MIME-Version: 1.0")
                Dim strVersionString As String = GetVersionString()
                Writer.WriteLine("X-MimeOLE: Produced By CylaTia WebMail.NET V" & strVersionString & ".0.0")
            End If
            Writer.WriteLine("X-Mailer: CylaTia WebMail.NET")

            ' An empty FlagStatus still writes an X-Read header; only Nothing omits it.
            If Not FlagStatus Is Nothing Then
                Writer.WriteLine("X-Read: " & FlagStatus)
            End If

            If bIsMultipart Then
                ' Write the top part of the message
                Writer.WriteLine("Content-Type: multipart/mixed;")
                Writer.WriteLine(vbTab & "boundary=" & Chr(34) & MIMEBoundary & Chr(34))
                Writer.WriteLine("")
                Writer.WriteLine("This is a multi-part message in MIME format.")
                Writer.WriteLine("")
                Writer.WriteLine("--" & MIMEBoundary)

                ' With no charset resolved, the part's Content-Type is written without a charset
                ' parameter.
                If Len(sChSet) = 0 Then
                    If Len(ContentType) > 0 Then
                        Writer.WriteLine("Content-Type: " & ContentType & ";")
                    Else
                        Writer.WriteLine("Content-Type: text/plain;")
                    End If
                ElseIf Len(ContentType) > 0 Then
                    Writer.WriteLine("Content-Type: " & ContentType & "; charset=" & Chr(34) & sChSet & Chr(34))
                Else
                    If HTMLFormattingEnabled Then
                        Writer.WriteLine("Content-Type: text/html; charset=" & Chr(34) & sChSet & Chr(34))
                    Else
                        Writer.WriteLine("Content-Type: text/plain; charset=" & Chr(34) & sChSet & Chr(34))
                    End If
                End If

                If bQuotedPrintableEncode Then
                    Writer.WriteLine("Content-Transfer-Encoding: quoted-printable")
                End If

                Writer.WriteLine("")

            Else ' Single part body...
                If bQuotedPrintableEncode Then
                    Writer.WriteLine("Content-Transfer-Encoding: quoted-printable")
                End If

                If Not String.IsNullOrEmpty(HeaderContentType) Then
                    Writer.Write("Content-Type: " & HeaderContentType & ";")
                    If HeaderContentTypeMethod.Length > 0 Then
                        Writer.Write(" method=" & HeaderContentTypeMethod & ";")
                    End If
                    Writer.WriteLine("")
                End If

                Writer.WriteLine("")
            End If


            If bQuotedPrintableEncode Then
                ' Write out the message body, inserting new lines on long lines in the interests of white horses in transit.
                Writer.WriteLine(QuotedPrintableSplitBody(E_Body, WrapLine))
            Else
                Writer.WriteLine(E_Body)
            End If

            If bIsMultipart Then
                ' Write out the last part of the mime message to terminate the body and start on the attachments.
                Writer.WriteLine(vbCrLf & "--" & MIMEBoundary & "--")
            End If

            Writer.Close()

        Else
            LogErrorString("Can't open streamwriter in SaveMessageDetails(), for file: " & MessageInputFileName, "CylaTia")
            retVal = 0
        End If

        ' 1 means the file was written and 0 means it failed; callers rely on this same
        ' convention.
        SaveMessageDetails = retVal

        Exit Function

        '_____________________________________________________________________________________________
SaveMessageDetailError:

        ' Any error after the writer is opened ends here. The writer is closed with errors
        ' ignored, and 0 is returned.
        LogAction(11, "ERROR", "SYSTEM", "NONE", "Compose_SaveMessageDetails:: (" & Err.Number & ") " & Err.Description, 0, 0)

        On Error Resume Next
        If Not (IsNothing(Writer)) Then
            Writer.Close()
        End If

        SaveMessageDetails = 0

        Exit Function

    End Function


    ''' <summary>
    ''' Handles a request to save an item in WebMail
    ''' </summary>
    Public Function Compose_SaveMessageDetails(Optional ByVal bQuotedPrintableEncode As Boolean = True, _
                                              Optional ByVal bComposeBodyIsHTML As Boolean = True, _
                                              Optional ByVal MIMEFormat As Long = 0 _
                                              ) As Integer
        Dim RetVal As Integer = 1
        Dim AbsoluteFolderPath As String = ""

        ' Append folder name and extension
        If Not ValidFolderNames() Then
            LogErrorString("Compose_SaveMessageDetails: was passed an invalid folder name", "CylaTia")
            Return 0
        End If

        ' From here on, a failing statement does not end the method; the result comes only from
        ' RetVal.
        On Error Resume Next

        ' Append folder name and extension
        RelativeFolderPathEncoded = Replace(RelativeFolderPathEncoded, "/", "\")
        If Len(RelativeFolderPathEncoded) <= 0 Then
            RelativeFolderPathEncoded = "\Drafts"
        End If

        LogAction(12, "START", Postoffice, UserName, "Compose_SaveMessageDetails::" & RelativeFolderPathEncoded & "\" & MessageID, 0, 0)

        ' The folder is appended right after the user name, so it needs a leading separator. For
        ' example, "Drafts" becomes "\Drafts", giving root\MAILROOT\bob\Drafts\<MessageID>.
        If Left(RelativeFolderPathEncoded, 1) <> "\" Then
            RelativeFolderPathEncoded = "\" & RelativeFolderPathEncoded
        End If

        AbsoluteFolderPath = GetPostofficeRootPath() + "\MAILROOT\" & UserName & RelativeFolderPathEncoded & "\" & MessageID

        ' This check runs before any directory is created or any file is written, so a folder name
        ' containing ".." cannot put a draft in another user's mailbox.
        If Not IsPathWithinBaseFolder(AbsoluteFolderPath, GetPostofficeRootPath() + "\MAILROOT\" & UserName) Then
            LogErrorString("Compose_SaveMessageDetails: message path is outside the user mailbox", "CylaTia")
            Return 0
        End If


        ' Check Drafts folder is there
        If System.IO.Directory.Exists(GetPostofficeRootPath() + "\MAILROOT\" & UserName & RelativeFolderPathEncoded) = False Then
            Common.MakeDir(GetPostofficeRootPath() + "\MAILROOT\" & UserName & RelativeFolderPathEncoded)
        End If

        ' Save the data

        'FIXED CSBugFix:R2-1179 - 2005-04-14:
        ' race condition; if message already exists (and this should theoretically always be the case)
        ' then overwrite the file, otherwise create it. If it is created but something interrupts
        ' the client, when retrying to save the issue (or an incremental save) saving will no longer
        ' succeed, thus breaking the functionality. Client will recieve the same message as when trying
        ' to save a draft without the correct permissions. Possibility of many orphaned files in the
        ' drafts folder, but could change this to overwrite instead of create, if no file exists already.
        If (System.IO.File.Exists(AbsoluteFolderPath) = False) Then
            RetVal = SaveMessageDetails(AbsoluteFolderPath, bQuotedPrintableEncode, bComposeBodyIsHTML, MIMEFormat)
            '--------------------------------------------------
            ' MEWC-Cache Bug - 31/05/06
            ' Add new index in msgcache2.bin so new draft shows immediately
            Call modStore.UpdateIndexCache(Me.Postoffice, Me.UserName, "", Me.RelativeFolderPathEncoded, "ITEM-ADD", Me.MessageID, "", "WEBMAIL")
            '--------------------------------------------------
        Else
            RetVal = UpdateMessageDetails(AbsoluteFolderPath, bQuotedPrintableEncode, bComposeBodyIsHTML, MIMEFormat)
            'Fix u4129 - 2011-12-08
            'Make the current folder dirty as Message Details file changed
            modStore.MakeFolderDirty(Me.Postoffice, Me.UserName, "", Me.RelativeFolderPathEncoded)
        End If

        LogAction(12, "COMPLETED", Postoffice, UserName, "Compose_SaveMessageDetails::" & RelativeFolderPathEncoded & "\" & MessageID, 0, 0)

        Return RetVal

    End Function

    ''' <summary>
    ''' Both paths go through GetFullPath, so "..", "." and mixed separators are resolved before the
    ''' prefix test. The trailing backslash on the base stops "\MAILROOT\bob" from also matching
    ''' "\MAILROOT\bobby\...". Any exception, such as a path with illegal characters, counts as
    ''' outside the folder.
    ''' </summary>
    Private Shared Function IsPathWithinBaseFolder(ByVal CandidatePath As String, ByVal BaseFolder As String) As Boolean
        Try
            Dim sBase As String = Path.GetFullPath(BaseFolder).TrimEnd("\"c, "/"c) & Path.DirectorySeparatorChar
            Dim sFull As String = Path.GetFullPath(CandidatePath)
            Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function


#End Region

    ''' <summary>
    ''' Return the dataset containing the message fields and all attachments.
    ''' </summary>
    ''' <remarks>IncludeComplexContent = false includes the Contents column only for attachment rows otherwise includes
    ''' for all rows.</remarks>
    Public Function GetAttachments(Optional ByVal IncludeComplexContent As Boolean = True, Optional ByVal IncludeInlineContent As Boolean = False) As DataSet
        ' We're typically calling this because we're either pulling up the message contents, or
        ' we're composing a new message.  In that case, single part messages are effectivly null
        ' attachment content, but we need to show that the message body is in the message dataset.

        ' We also hit this on combined format messages.  Problem is that the Property can be read at
        ' any time based on the number of conditions, and if the Inline Content is no longer available
        ' due to the presence of a separate single part body, then the dataset we hand to the UI will
        ' not contain the content it needs (VB Newbie problem class doink).  So, IncludeInlineContent
        ' allows us to invalidate the dataset for refresh.

        If IncludeInlineContent Then ' Refresh if the property is asked for inline content
            ' The cached set may have been built without inline contents, so asking for them
            ' always forces a reload.
            oDS_Attachments = Nothing
        End If

        ' Once cached, the same DataSet is returned whatever arguments later calls pass, until
        ' inline content forces a reload.
        If oDS_Attachments Is Nothing Then
            If UseMIMELibrary Then
                oDS_Attachments = GetAttachmentsFromMessageFile_MIME(True, IncludeInlineContent)
            Else
                oDS_Attachments = GetAttachmentsFromMessageFile_Legacy()
            End If
        End If

        Return oDS_Attachments
    End Function

    ''' <summary>
    ''' Get the message file path from the properties.  As the MessageDetails file has effectively
    ''' disappeared, we have some special cases to handle, most notably when working with drafts.  Some
    ''' attachment routines (inline content) can look at draft messages without the user name being
    ''' display properties.  Handle these cases.
    ''' </summary>
    ''' <remarks>This routine really only handles "Drafts".  Public Folders and FileRoot processing will catch
    ''' the remaining extended path cases, but we'll throw blanket in anyway in case this needs to be pulled out
    ''' for general use at some future date.</remarks>
    Private Function GetMessageFilePath() As String
        Dim sRetVal As String = ""

        ' Matching at position 1 means a prefix test. Mid from 9 skips the 8 characters of
        ' "\PUBLIC\", so "\Public\Sales" maps to PUBROOT\Sales.
        If InStr(1, RelativeFolderPathEncoded.ToUpperInvariant, "\PUBLIC", CompareMethod.Binary) = 1 Then
            If RelativeFolderPathEncoded.ToUpperInvariant = "\PUBLIC" Then
                sRetVal = GetPostofficeRootPath() & "\PUBROOT"
            Else
                sRetVal = GetPostofficeRootPath() & "\PUBROOT\" & Mid(RelativeFolderPathEncoded, 9)
            End If
        ElseIf InStr(1, RelativeFolderPathEncoded.ToUpperInvariant, "$FILEROOT", CompareMethod.Binary) = 1 Then
            'Fix u4449 - 2012-10-11
            sRetVal = GetPostofficeRootPath() & "\FILEROOT\" & UserName & Mid(RelativeFolderPathEncoded, 10)
        Else
            ' Any other folder is treated as relative to the user's mailbox, matching the layout
            ' Compose_SaveMessageDetails writes.
            sRetVal = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPathEncoded
        End If

        sRetVal += "\" & MessageID
        Return sRetVal
    End Function

    Private Function GetAttachmentsFromMessageFile_MIME(Optional ByVal IncludeComplexContent As Boolean = True, Optional ByVal IncludeInlineContent As Boolean = False) As DataSet
        Dim RetVal As DataSet = Nothing

        Dim dsRetVal As New DataSet("CylaTia")
        Dim dtFolders As DataTable
        Dim MessageFolder As String

        MessageFolder = GetMessageFilePath()

        ' A message that fails to load yields an empty attachment table rather than Nothing, so
        ' callers can always add the "Folders" table.
        If MyBase.Load(New DirectoryInfo(MessageFolder), True, False) Then
            ' Both a Nothing charset and an empty charset fall back to UTF-8 before attachments
            ' are listed.
            If Not MyBase.CharSet Is Nothing Then
                If MyBase.CharSet.Length = 0 Then
                    MyBase.CharSet = "UTF-8"   'Default to UTF-8
                End If
            Else
                MyBase.CharSet = "UTF-8"       'Default to UTF-8
            End If
            dtFolders = MyBase.ListAttachments(IncludeComplexContent, IncludeInlineContent)
        Else ' Force an empty attachment set if we can't load the message so we don't inherit an old one accidentally.
            Me.BoundaryList.Clear()
            dtFolders = MyBase.ListAttachments(IncludeComplexContent, IncludeInlineContent)
        End If

        dtFolders.TableName = "Folders"
        dsRetVal.Tables.Add(dtFolders)

        RetVal = dsRetVal

        Return RetVal

    End Function

    ''' <summary>The attachment DataSet of the message file, read through the MIME library.</summary>
    Private Function GetAttachmentsFromMessageFile_Legacy() As DataSet
        Return GetAttachmentsFromMessageFile_MIME(True, False)
    End Function

End Class
End Namespace
