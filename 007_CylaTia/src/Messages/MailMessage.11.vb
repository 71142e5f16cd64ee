' Moves and copies message files between mailbox folders on disk, splits and resolves recipient
' address strings, and checks recipients against local-domain or blacklist policy. pvt_MoveMessage
' maps the current and target folders, including "SF:" shared-folder paths, to directories under
' the post office root. It then moves each listed item file, deletes that item's source index
' files, and either marks both folders dirty or updates their index caches. ResolveAddressList and
' FormatRecipientHeader normalise separators the same way, look up contact groups for entries that
' are not addresses, and expand them. MeetsRecipientPolicy builds its domain list once per
' instance in marrLocalDomains. CopyMessages resolves folders through FolderPathOnDisk and reports
' a status for each item.
Imports System.IO
Imports CylaTia.Administration
Imports PriraTo.modStrings
Imports PriraTo.TransferEncoding

Imports System.Text.RegularExpressions
Imports PriraTo.FileAccess

Imports CylaTia.MIME

Imports CylaTia.MailboxContact

Imports System.DirectoryServices

Namespace Messages
    Partial Public Class MailMessage
        Inherits MIMEMessage




        ''' <summary>
        ''' Moves the comma-separated items in MessageID from the current folder to
        ''' RelativeTargetFolder. Returns 0 when source and target are the same folder and 53 when
        ''' shared-folder access is denied. Returns 1 for an invalid folder name or an empty
        ''' MessageID, and also when no item failed; items whose file is missing do not count as
        ''' failures. Returns 0 once any item fails to move.
        ''' </summary>
        Private Function pvt_MoveMessage(ByVal RelativeTargetFolder As String,
                Optional ByRef MoveResults As MoveItemsResult = Nothing) As Integer


            ' The source defaults to this message's owner and folder; a matching "SF:" path
            ' replaces both with the shared folder's owner and path.
            Dim strSourceUser As String = UserName
            Dim strSourceFolder As String = RelativeFolderPathEncoded
            Dim strTargetUser As String
            Dim strTargetFolder As String

            ' The comparison ignores case, so "\Inbox" against "\INBOX" returns 0 before any file
            ' is touched.
            If UCase(RelativeFolderPathEncoded) = UCase(RelativeTargetFolder) Then
                Return 0
            End If

            If Left(RelativeFolderPathEncoded, 3) = "SF:" Then
                ' Captures the segment after the first slash as the owner and the rest as the
                ' folder. For example, "SF:abc/bob/Inbox" gives owner "bob" and folder "/Inbox";
                ' the slashes are turned into backslashes later.
                Dim regExpr As New Regex("SF:[^/\\]*[/\\]([^/\\]*)([/\\].*)$")
                Dim oMatch As Match = regExpr.Match(RelativeFolderPathEncoded)
                If oMatch.Success Then
                    Dim objSecurity As New Security
                    objSecurity.CurrentPostoffice = Postoffice
                    objSecurity.CurrentUser = UserName
                    ' Reading from a shared source needs "R" or "F" access, whereas writing into a
                    ' shared target needs "F" access.
                    If Not (objSecurity.HasAccess(RelativeFolderPathEncoded, "R") Or objSecurity.HasAccess(RelativeFolderPathEncoded, "F")) Then
                        Return 53
                    End If
                    ' When the pattern does not match, the source folder keeps its raw "SF:" text.
                    ' That text does not start with a backslash, so the path mapping below ends
                    ' the method.
                    strSourceUser = oMatch.Groups(1).ToString
                    strSourceFolder = oMatch.Groups(2).ToString
                End If
            End If

            If Left(RelativeTargetFolder, 3) = "SF:" Then
                Dim regExpr As New Regex("SF:[^/\\]*[/\\]([^/\\]*)([/\\].*)$")
                Dim oMatch As Match = regExpr.Match(RelativeTargetFolder)
                If oMatch.Success Then
                    Dim objSecurity As New Security
                    objSecurity.CurrentPostoffice = Postoffice
                    objSecurity.CurrentUser = UserName
                    If Not (objSecurity.HasAccess(RelativeTargetFolder, "F")) Then
                        Return 53
                    End If
                    strTargetUser = oMatch.Groups(1).ToString
                    strTargetFolder = oMatch.Groups(2).ToString
                Else
                    strTargetUser = UserName
                    strTargetFolder = RelativeTargetFolder
                End If
            Else
                strTargetUser = UserName
                strTargetFolder = RelativeTargetFolder
            End If

            If Not ValidFolderName(strTargetFolder) Then Return 1

            If Not ValidFolderNames() Then Return 1

            Dim ItemID As String

            ' MessageID carries the item file names; without it there is nothing to move.
            If Len(MessageID) = 0 Then
                'No MessageID
                Return 1
            End If

            Dim MoveResultItems As New List(Of ItemInfo)

            ' Each comma-separated entry is one item. For example, "A,B" moves A and then B, and
            ' positions 0 and 1 of the flag lists belong to them.
            Dim arrItemIDs As String() = MessageID.Split(New Char() {","c})

            Dim sourceFolder As String = strSourceFolder

            ' An empty folder means the Inbox. The property is also updated, so later calls on
            ' this object see "\Inbox".
            If Len(sourceFolder) = 0 Then
                sourceFolder = "\Inbox"
                RelativeFolderPathEncoded = "\Inbox"
            End If

            Dim strPostofficePath As String = GetPostofficeRootPath()

            'LOG:
            LogAction(10, "MESSAGE-MOVE", Postoffice, UserName, sourceFolder + "\" + MessageID, 0, 0)

            Dim strSourcePath, strSourceMessage, strSourceIndex, strSourceMessageIndex As String
            Dim strTargetPath, strTargetIndex, strTargetMessageIndex As String

            ' Slashes are normalised before the rooted-path test and before the later same-folder
            ' comparison.
            sourceFolder = Replace(sourceFolder, "/", "\")

            'Get the full path to the source folder
            If Left(sourceFolder, 1) = "\" Then
                ' "\PUBLIC" and its subfolders live under PUBROOT. Mid from character 9 drops the
                ' 8-character "\PUBLIC\", so "\PUBLIC\News" maps to root\PUBROOT\News. Any other
                ' folder maps under MAILROOT, so owner "bob" with "\Inbox" gives
                ' root\MAILROOT\bob\Inbox.
                If (sourceFolder.Equals("\PUBLIC", StringComparison.InvariantCultureIgnoreCase) Or
                            sourceFolder.StartsWith("\PUBLIC\", StringComparison.InvariantCultureIgnoreCase)) Then
                    If sourceFolder.ToUpperInvariant = "\PUBLIC" Then
                        strSourcePath = strPostofficePath + "\PUBROOT"
                    Else
                        strSourcePath = strPostofficePath + "\PUBROOT\" + Mid(sourceFolder, 9)
                    End If
                Else
                    strSourcePath = strPostofficePath + "\MAILROOT\" + strSourceUser + sourceFolder
                End If
            Else
                ' Nothing converts to 0 in an Integer function, so a non-rooted source folder
                ' returns 0, the same as the no-op case.
                Return Nothing
            End If

            strTargetFolder = Replace(strTargetFolder, "/", "\")
            ' Catches a shared path that resolves to the folder the message is already in. Unlike
            ' the first check, this comparison is case-sensitive.
            If strTargetUser = strSourceUser And sourceFolder = strTargetFolder Then
                'Nowhere to move it
                Return 0
            End If

            'Get the full path to the target folder
            If Left(strTargetFolder, 1) = "\" Then
                If (strTargetFolder.Equals("\PUBLIC", StringComparison.InvariantCultureIgnoreCase) Or
                            strTargetFolder.StartsWith("\PUBLIC\", StringComparison.InvariantCultureIgnoreCase)) Then
                    If strTargetFolder.ToUpperInvariant = "\PUBLIC" Then
                        strTargetPath = strPostofficePath + "\PUBROOT"
                    Else
                        strTargetPath = strPostofficePath + "\PUBROOT\" + Mid(strTargetFolder, 9)
                    End If
                Else
                    strTargetPath = strPostofficePath + "\MAILROOT\" + strTargetUser + strTargetFolder
                End If
            Else
                Return Nothing
            End If


            Dim strMovedItems As String = ""
            Dim strMovedItemsFlags As String = ""

            ' Starts at 1 and is cleared to 0 by any invalid item name or failed move. Missing
            ' files (status 2) leave it unchanged.
            Dim nOverallStatusCode As Long = 1

            Dim strOrphanedItems As String = ""

            ' The counter is 1-based, and the loop subtracts one to index the flag and class
            ' lists.
            Dim nItemSequence As Long = 0

            Dim objMail As MailMessages

            Dim strMultipleItemFlags As String
            Dim strMultipleItemClasses As String

            objMail = New MailMessages
            objMail.Postoffice = Postoffice
            objMail.UserName = UserName

            ' Details are read from the source owner's mailbox, so items in a shared folder get
            ' the owner's flags.
            If Not String.IsNullOrEmpty(strSourceUser) Then
                objMail.UserName = strSourceUser
            End If

            objMail.RelativeFolderPath = strSourceFolder

            Dim arrFlags As New List(Of String)
            Dim arrItemClasses As New List(Of String)

            ' Fills arrFlags and arrItemClasses. The loop reads them by position, one entry per
            ' MessageID item in the same order.
            objMail.GetMessageDetails(MessageID, arrFlags, arrItemClasses)

            strMultipleItemFlags = SerialzeArray(arrFlags.ToArray, ",")
            strMultipleItemClasses = SerialzeArray(arrItemClasses.ToArray, ",")

            For Each ItemID In arrItemIDs


                nItemSequence += 1

                ' Each item has a message file plus two index files named "_"+ID and "_"+ID+"D".
                ' For ID "X" these are X, _X and _XD. Only the message file moves; the target's
                ' index comes from the cache update below.
                strSourceMessage = strSourcePath + "\" + ItemID
                strSourceIndex = strSourcePath + "\_" + ItemID
                strSourceMessageIndex = strSourcePath + "\_" + ItemID + "D"

                strTargetMessageIndex = strTargetPath + "\" + ItemID

                Dim objItemInfo As New ItemInfo With {.ItemId = ItemID, .Status = 1}

                ' Rejects "." and ".." and any name containing characters invalid in a file name,
                ' so the ID names a file directly inside the folder. The item gets status 0 and
                ' the overall status drops to 0.
                If Not IsPlainItemName(ItemID) Then
                    LogAction(10, "MESSAGE-MOVE-FAILED", Postoffice, UserName, sourceFolder + "\" + ItemID, 0, 0)
                    objItemInfo.Status = 0
                    nOverallStatusCode = 0
                    MoveResultItems.Add(objItemInfo)
                    Continue For
                End If

                ' A listed item with no message file counts as orphaned. It gets status 2 and is
                ' later removed from the source index cache.
                If File.Exists(strSourceMessage) Then
                    'Message mustexist before we will try to move it
                    If File.Exists(strTargetMessageIndex) Then
                        Try
                            ' An existing target file is deleted first, because File.Move fails
                            ' when the destination exists. If the delete fails, only a console
                            ' line is written, and the move below then fails for this item.
                            File.Delete(strTargetMessageIndex)
                        Catch ex As Exception
                            Console.WriteLine("CylaTia Webmail could not delete file:" + strTargetMessageIndex + " before moving a message")
                        End Try
                    End If

                    'Get flags for item

                    Try
                        ' The Try covers flag and class lists shorter than the ID list; such items
                        ' fall back to empty flags and class.
                        objItemInfo.Flags = arrFlags(nItemSequence - 1)
                        objItemInfo.ItemClass = arrItemClasses(nItemSequence - 1)
                    Catch ex As Exception
                        objItemInfo.ItemClass = ""
                        objItemInfo.Flags = ""
                    End Try


                    Try
                        ' On success the ID and its flags are appended to two parallel
                        ' comma-separated lists, which feed the ITEM-ADD update of the target
                        ' cache.
                        File.Move(strSourceMessage, strTargetMessageIndex)

                        If strMovedItems.Length = 0 Then
                            strMovedItems = ItemID
                            strMovedItemsFlags = objItemInfo.Flags
                        Else
                            strMovedItems = strMovedItems + "," + ItemID
                            strMovedItemsFlags = strMovedItemsFlags + "," + objItemInfo.Flags
                        End If

                        'WE SUCEEDED
                        'LOG:
                        LogAction(10, "MESSAGE-MOVE-SUCCEEDED", Postoffice, UserName, sourceFolder + "\" + ItemID, 0, 0)

                        ' Source index files are removed only after the move succeeded, so a
                        ' failed move leaves the item fully intact in the source.
                        If File.Exists(strSourceIndex) Then
                            File.Delete(strSourceIndex)
                        End If

                        If File.Exists(strSourceMessageIndex) Then
                            File.Delete(strSourceMessageIndex)
                        End If


                    Catch ex As Exception
                        Console.WriteLine("CylaTia Webmail could not move file:" + strSourceMessage + " to " + strTargetMessageIndex)
                        'LOG:
                        LogAction(10, "MESSAGE-MOVE-FAILED", Postoffice, UserName, sourceFolder + "\" + ItemID, 0, 0)

                        ' A failed move leaves the file in the source. The item is added to
                        ' neither cache list.
                        objItemInfo.Status = 0
                        nOverallStatusCode = 0 'File could not be moved
                    End Try
                Else

                    If strOrphanedItems = "" Then
                        strOrphanedItems = ItemID
                    Else
                        strOrphanedItems = strOrphanedItems + "," + ItemID
                    End If

                    objItemInfo.Status = 2

                End If

                MoveResultItems.Add(objItemInfo)

            Next ItemID
            ' MoveResults is optional and defaults to Nothing. Results are written only into an
            ' object the caller passed.
            If Not MoveResults Is Nothing Then

                MoveResults.Status = nOverallStatusCode
                MoveResults.Items = MoveResultItems.ToArray
            End If

            '2. delete orphaned items from source cache
            If strOrphanedItems <> "" Then
                'must update index caches
                If bUseDirtyFlag() Then
                    ' bUseDirtyFlag selects between marking the folder dirty for a rebuild and
                    ' removing the orphaned IDs from its cache directly.
                    Call MakeFolderPathDirty(strSourcePath)
                Else
                    UpdateIndexCache(Postoffice, strSourceUser, Password, sourceFolder, "ITEM-DEL", strOrphanedItems, "", "WEBMAIL")
                End If
                LogAction(12, "STATUS-MESSAGE-MOVE", Postoffice, UserName, "Orphaned Index Item: " + sourceFolder + "\" + strOrphanedItems, 0, 0)
            End If

            '3. add items to target cache (must manually set dirty afterwards OR by rebuilding the cache)
            If strMovedItems.Length > 0 Then

                If bUseDirtyFlag() Then
                    Call MakeFolderPathDirty(strTargetPath)
                Else
                    ' The target cache receives the moved IDs together with their flags, so the
                    ' flags carry over to the new folder.
                    UpdateIndexCache(Postoffice, strTargetUser, Password, strTargetFolder, "ITEM-ADD", strMovedItems, strMovedItemsFlags, "WEBMAIL")
                End If

                '4. remove items from source index (setting dirty)

                If bUseDirtyFlag() Then
                    ' In dirty-flag mode the source path may be marked twice, once for orphans and
                    ' once here; each marking targets the same folder.
                    Call MakeFolderPathDirty(strSourcePath)
                Else
                    UpdateIndexCache(Postoffice, strSourceUser, Password, sourceFolder, "ITEM-DEL", strMovedItems, "", "WEBMAIL")
                End If
            End If

            LogAction(12, "COMPLETED-MESSAGE-MOVE", Postoffice, UserName, sourceFolder + "\" + MessageID, 0, 0)

            Return nOverallStatusCode

        End Function

        ''' <summary>
        ''' Returns True for null or empty names, so an empty entry such as the middle one in "A,,B"
        ''' is accepted. It builds a path to the folder itself, which File.Exists reports as
        ''' missing.
        ''' </summary>
        Private Shared Function IsPlainItemName(ByVal name As String) As Boolean
            If String.IsNullOrEmpty(name) Then Return True
            ' "." and ".." contain no invalid characters, so they need an explicit test.
            If name = "." OrElse name = ".." Then Return False
            ' Path.GetInvalidFileNameChars includes the directory separator, so any name with a
            ' path part is rejected.
            Return name.IndexOfAny(Path.GetInvalidFileNameChars()) < 0
        End Function

        Public Function IsInvalidAddress(ByRef Address As String,
                            Optional ByVal AddressType As Integer = 0) As Boolean


            ' AddressType 0==SMTP, 1==EX

            If AddressType = 0 Then

                If Not Address Like "?SMTP:*@*.*]" Then
                    IsInvalidAddress = True
                    Exit Function
                End If

            Else

                Dim blnReturn As Boolean
                blnReturn = True

                blnReturn = Not Address Like "*@*.*"

                If Len(Address) > 320 Then
                    blnReturn = True
                End If

                If InStr(Address, " ") > 0 Then
                    blnReturn = True
                End If

                Return blnReturn

            End If

            ' Reached only by a type-0 address that matched; Nothing converts to False here,
            ' meaning valid.
            Return Nothing

        End Function

        ''' <summary>
        ''' Appends through the ByRef argument: "" plus "a" gives "a", and "a" plus "b" with ";"
        ''' gives "a;b". The Long result is never assigned, so it is always 0, and callers ignore
        ''' it.
        ''' </summary>
        Private Function AppendDelimitedString(ByRef sExistingString As String, ByRef sNewString As String, ByVal Delimiter As String) As Long
            'Appends a string, with the specified delimiter
            'When the terminating string is null it just appends the string

            If Len(sExistingString) > 0 Then
                sExistingString = sExistingString + Delimiter + sNewString
            Else
                sExistingString = sNewString
            End If


        End Function


        ''' <summary>
        ''' Splits FrmMsgAddresses into addresses and appends each to ResolvedRecipients or
        ''' UnResolvedRecipients, separated by ";". Returns False if any top-level address ends up
        ''' unresolved. FrmMsgAddresses is rewritten in place with ";" separators.
        ''' </summary>
        Public Function ResolveAddressList(
                                                        ByRef FrmMsgAddresses As String,
                                                        ByRef ResolvedRecipients As String,
                                                        ByRef UnResolvedRecipients As String,
                                                        Optional ByVal boolExpandGroups As Boolean = False, Optional ByVal lAddressTypes As Long = 0,
                                                        Optional ByVal bCheckSenderPolicy As Boolean = True) As Boolean

            Dim boolReturn As Boolean
            boolReturn = True

            Dim strSMTPAddress As String
            Dim strEmailAddress As String
            Dim strAddress As String

            ' Empty input resolves trivially and leaves both output lists untouched.
            If String.IsNullOrEmpty(FrmMsgAddresses) Then Return True

            ' HTML-escaped angle brackets from form input are turned back into "<" and ">", and
            ' line breaks and tabs are removed.
            FrmMsgAddresses =
            Replace(Replace(FrmMsgAddresses, "&lt;", "<"), "&gt;", ">")

            FrmMsgAddresses = FrmMsgAddresses.Replace(vbCr, "").Replace(vbLf, "").Replace(vbTab, "")


            'Check if string contains either commas or semi-colons
            Dim blnSemiCommon As Boolean
            Dim blnComma As Boolean

            ' Separator presence is recorded before commas are rewritten, because the test below
            ' needs the original input.
            blnSemiCommon = InStr(1, FrmMsgAddresses, ";") > 0
            blnComma = InStr(1, FrmMsgAddresses, ",") > 0
            FrmMsgAddresses = Replace(Trim(FrmMsgAddresses), ",", ";")
            FrmMsgAddresses = Replace(FrmMsgAddresses, vbTab, ";")


            If Not (blnSemiCommon Or blnComma) Then
                If InStr(1, FrmMsgAddresses, "@") > 0 Then
                    FrmMsgAddresses = Replace(FrmMsgAddresses, " ", ";")
                End If
            End If


            Dim objGroup As New ContactGroup

            Dim mintFoundAddresses As Integer

            Dim blnValidBlacklist As Boolean
            ' Blacklist restrictions are on only when this registry value is 1, and below they
            ' also need a blacklist entry for the sender's domain.
            blnValidBlacklist =
            RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Connectors\smtp", "Black List Restrictions", 0, "") = 1

            Dim strSendersEmailAddress As String = String.Empty

            If Not String.IsNullOrEmpty(FromRecipientsEmail) Then
                'Get senders email domain
                strSendersEmailAddress = GetListItem(FromRecipientsEmail, "@", 2)
                blnValidBlacklist = blnValidBlacklist _
                            And SMTPBlacklistEntryExists("", strSendersEmailAddress, 3) = 1
            Else
                blnValidBlacklist = False
            End If


            If Not String.IsNullOrEmpty(FrmMsgAddresses) Then
                ' Each ";" field is one candidate address; empty fields such as the one in "a;;b"
                ' are skipped.
                For mintFoundAddresses = 1 To GetFieldCount(FrmMsgAddresses, ";")

                    strSMTPAddress = GetListItem(FrmMsgAddresses, ";",
                                            mintFoundAddresses)

                    If Not String.IsNullOrEmpty(strSMTPAddress) Then

                        ' An entry that starts with a MIME encoded word is decoded and then
                        ' re-encoded by EncodeEmailAddress before validation.
                        If InStr(1, strSMTPAddress, "=?") = 1 Then
                            strSMTPAddress = DecodeMIMEHeader(strSMTPAddress, "UTF-8", False, False)
                            strSMTPAddress = EncodeEmailAddress(strSMTPAddress)
                        End If

                        If InStr(1, strSMTPAddress, Chr(34)) Then
                            strEmailAddress = GetListItem(strSMTPAddress, " <", 1)
                            strAddress = GetListItem(strSMTPAddress, " <", 2)
                            strAddress = Left(strAddress, Len(strSMTPAddress) - 1)

                        Else
                            strEmailAddress = Replace(Replace(strSMTPAddress, ">", ""), "<", "")
                            strAddress = Replace(Replace(strSMTPAddress, ">", ""), "<", "")

                        End If

                        Dim sTmpEmail As String
                        sTmpEmail = LTrim(RTrim(strEmailAddress))

                        Dim strTargetAddress As String

                        If lAddressTypes = 0 Then
                            strTargetAddress = "[SMTP:" + sTmpEmail + "]"
                        Else
                            strTargetAddress = sTmpEmail
                        End If

                        If Not IsValidEmail(sTmpEmail) Then

                            ' Something that is not an email address may be a contact group name,
                            ' looked up in the user's \Contacts folder.
                            If boolExpandGroups Then

                                objGroup.GroupName = DecodeMIMEHeader(sTmpEmail, "UTF-8", False, False)
                                objGroup.Postoffice = Postoffice
                                objGroup.UserName = UserName
                                objGroup.RelativeFolderPath = "\Contacts"

                                If objGroup.FetchByName Then

                                    Dim strGroupMembers As String = ""
                                    Dim v As DataView = objGroup.ListMembers("", 1)
                                    If v IsNot Nothing Then
                                        For Each row As DataRow In v.Table.Rows

                                            ' Member emails are joined with ";" and resolved
                                            ' recursively. The recursive call leaves
                                            ' boolExpandGroups at False, so nested groups are not
                                            ' expanded. Its result is not used, but unresolved
                                            ' members still land in UnResolvedRecipients.
                                            AppendDelimitedString(strGroupMembers, MailMessages.WebPrep_Subject(row("Email")), ";")

                                        Next
                                    End If
                                    Call ResolveAddressList(strGroupMembers, ResolvedRecipients, UnResolvedRecipients, , lAddressTypes)

                                Else

                                    ' A non-group entry with spaces is resolved again as its own
                                    ' list. Since it holds no "," or ";", it is split on spaces if
                                    ' it contains "@".
                                    If InStr(sTmpEmail, " ") > 0 Then
                                        boolReturn = ResolveAddressList(sTmpEmail,
                                            ResolvedRecipients, UnResolvedRecipients, , lAddressTypes)

                                    Else
                                        boolReturn = False
                                        AppendDelimitedString(UnResolvedRecipients, strTargetAddress, ";")

                                    End If
                                End If

                            Else
                                boolReturn = False
                                AppendDelimitedString(UnResolvedRecipients, strTargetAddress, ";")

                            End If

                        Else

                            'Its a valid SMTP address validate it against MSTO and check if its supressed

                            If bCheckSenderPolicy Then
                                ' Recipients outside the policy's domain list go to the unresolved
                                ' list and make the method return False.
                                If MeetsRecipientPolicy(strTargetAddress, blnValidBlacklist, strSendersEmailAddress) Then
                                    AppendDelimitedString(ResolvedRecipients, strTargetAddress, ";")
                                Else
                                    boolReturn = False
                                    AppendDelimitedString(UnResolvedRecipients, strTargetAddress, ";")
                                End If
                            Else
                                AppendDelimitedString(ResolvedRecipients, strTargetAddress, ";")
                            End If


                        End If

                    End If


                Next
            End If

            objGroup = Nothing

            Return boolReturn

        End Function

        Public Function FormatRecipientHeader(ByRef FrmMsgTo As String,
                Optional ByVal boolAllowGroups As Boolean = False, Optional ByVal boolExpandGroups As Boolean = False) As String

            Dim strSMTPAddress As String
            Dim strEmailAddress As String
            Dim strReturn As String
            strReturn = ""

            Dim mintFoundAddresses As Integer

            FrmMsgTo =
                Replace(Replace(FrmMsgTo, "&lt;", "<"), "&gt;", ">")

            'Check if string contains either commas or semi-colons
            Dim blnSemiCommon As Boolean
            Dim blnComma As Boolean

            If boolAllowGroups Then
                blnSemiCommon = InStr(1, FrmMsgTo, ";") > 0
                blnComma = InStr(1, FrmMsgTo, ",") > 0
                FrmMsgTo = Replace(Trim(FrmMsgTo), ",", ";")
                FrmMsgTo = Replace(FrmMsgTo, vbTab, ";")

                If Not (blnSemiCommon Or blnComma) Then
                    If InStr(1, FrmMsgTo, "@") > 0 Then
                        FrmMsgTo = Replace(FrmMsgTo, " ", ";")
                    End If
                End If

            Else
                FrmMsgTo = Replace(Trim(FrmMsgTo), ",", ";")
                FrmMsgTo = Replace(FrmMsgTo, " ", ";")
                FrmMsgTo = Replace(FrmMsgTo, vbTab, ";")

            End If

            Dim objGroup As New ContactGroup


            If Len(Trim(FrmMsgTo)) > 0 Then
                For mintFoundAddresses = 1 To GetFieldCount(FrmMsgTo, ";")
                    strSMTPAddress = Trim(GetListItem(FrmMsgTo, ";", mintFoundAddresses))

                    If Not String.IsNullOrEmpty(strSMTPAddress) Then

                        Dim strEmailAddressSafeEscaped = strSMTPAddress

                        ' Type-1 validation sends non-addresses, including group names, down the
                        ' group path.
                        If IsInvalidAddress(strSMTPAddress, 1) Then

                            If boolExpandGroups Then

                                ' Brackets are stripped only for the group lookup. The untouched
                                ' entry in strEmailAddressSafeEscaped is what gets emitted when no
                                ' group is found.
                                strSMTPAddress = LTrim(RTrim(Replace(Replace(strSMTPAddress, ">", ""), "<", "")))
                                objGroup.GroupName = DecodeMIMEHeader(strSMTPAddress, "UTF-8", False, False)
                                objGroup.Postoffice = Postoffice
                                objGroup.UserName = UserName
                                objGroup.RelativeFolderPath = "\Contacts"

                                If objGroup.FetchByName Then

                                    Dim v As DataView = objGroup.ListMembers("", 1)

                                    If v IsNot Nothing Then
                                        For Each row As DataRow In v.Table.Rows
                                            ' Each member's Email value is trimmed and bracketed,
                                            ' and group members are added inline to the same ", "
                                            ' list.
                                            AppendDelimitedString(strReturn,
                                                                      "<" + Trim(row("Email")) + ">", ", ")
                                        Next
                                    End If

                                Else

                                    AppendDelimitedString(strReturn,
                                                    "<" + strEmailAddressSafeEscaped + ">", ", ")

                                End If


                            Else

                                AppendDelimitedString(strReturn,
                                                "<" + strEmailAddressSafeEscaped + ">", ", ")

                            End If

                        Else

                            If InStr(1, strSMTPAddress, Chr(34)) Then
                                strEmailAddress = GetListItem(strSMTPAddress, " <", 2)
                                strEmailAddress = Left(strEmailAddress, Len(strSMTPAddress) - 1)

                            Else
                                ' A plain address loses its brackets here and gets exactly one
                                ' pair back when appended below.
                                strEmailAddress =
                                Replace(Replace(strSMTPAddress,
                                ">", ""),
                                "<", "")

                            End If

                            ' A MIME encoded word at the start is decoded and re-encoded by
                            ' EncodeEmailAddress before bracketing.
                            If InStr(1, strEmailAddress, "=?") = 1 Then
                                strEmailAddress = DecodeMIMEHeader(strEmailAddress, "UTF-8", False, False)
                                strEmailAddress = EncodeEmailAddress(strEmailAddress)

                            End If

                            AppendDelimitedString(strReturn,
                                "<" + Trim(strEmailAddress) + ">", ", ")

                        End If

                    End If

                Next
            End If

            Return If(strReturn Is Nothing, "", strReturn)

        End Function


        Private Function SMTPBlacklistEntryExists(ByVal FromDomainName As String, ByVal ToDomainName As String, ByVal Status As Long) As Long

            Dim result As Long = 0

            If Not String.IsNullOrEmpty(ToDomainName) Then

                Using SMTPBlacklist As New DomainBlacklist

                    With SMTPBlacklist

                        .Account = ""
                        .Status = 4 'Validate
                        .BannedDomainName = FromDomainName
                        .TargetDomainName = ToDomainName
                        result = .GetBlacklist()

                    End With

                End Using

                Return result

            End If


        End Function


        ''' <summary>
        ''' Returns True when neither the recipient policy (GetRecipientPolicy = 1) nor
        ''' CheckRestrictions applies. Otherwise it returns True only when the recipient's domain is
        ''' in marrLocalDomains.
        ''' </summary>
        Private Function MeetsRecipientPolicy(ByVal sRecipient As String, ByVal CheckRestrictions As Boolean, ByVal SendersDomainName As String) As Boolean

            'Returns true if the recipient may receive mail

            Dim bValidateLocalDomainKey As Boolean

            bValidateLocalDomainKey = GetRecipientPolicy() = 1

            If bValidateLocalDomainKey Or CheckRestrictions Then

                Dim lngLoop As Long

                ' The domain list is built only on the first call and kept in marrLocalDomains for
                ' later calls on this instance. Whichever branch runs first decides the list, so a
                ' blacklist list built for the first sender's domain is reused for later senders.
                If Not IsArray(marrLocalDomains) Then

                    Dim sLocalDomains As String = ""

                    If bValidateLocalDomainKey Then

                        Using objDomain As New Domain

                            With objDomain

                                .DomainName = ""
                                .DomainRedirectionHosts = ""
                                .DomainRedirectionStatus = -1
                                .Host = ""
                                .Status = 1
                                ' The same filter fields are set again before each FindNextDomain
                                ' call. From the second call on, AccountName limits the search to
                                ' this Postoffice, and FindClose runs whether or not any domain
                                ' was found.
                                If .FindFirstDomain() = 1 Then
                                    Do
                                        Call AppendDelimitedString(sLocalDomains, .DomainName, ";")
                                        .DomainName = ""
                                        .DomainRedirectionHosts = ""
                                        .DomainRedirectionStatus = -1
                                        .Host = ""
                                        .Status = 1
                                        .AccountName = Postoffice
                                    Loop Until .FindNextDomain() = 0
                                End If

                                .FindClose()

                            End With

                        End Using
                    Else

                        Using dbBlacklist As New DomainBlacklist
                            With dbBlacklist

                                .TargetDomainName = SendersDomainName
                                .BannedDomainName = ""
                                .Account = ""
                                .Host = ""
                                .Status = 4

                                ' Collects the banned domains recorded against the sender's
                                ' domain, resetting the same filter before each FindNextBlacklist
                                ' call.
                                If .FindFirstBlacklist() = 1 Then
                                    Do
                                        Call AppendDelimitedString(sLocalDomains, .BannedDomainName, ";")
                                        .TargetDomainName = SendersDomainName
                                        .BannedDomainName = ""
                                        .Account = ""
                                        .Host = ""
                                        .Status = 4
                                    Loop Until .FindNextBlacklist() = 0
                                End If

                                .FindClose()

                            End With
                        End Using

                    End If

                    ' Splitting an empty string gives one empty entry. That entry matches only an
                    ' address with nothing after "@".
                    marrLocalDomains = Split(sLocalDomains, ";")

                End If


                ' From here on, a runtime error skips to the next statement instead of
                ' propagating.
                On Error Resume Next

                If Left(sRecipient, 6) = "[SMTP:" Then

                    For lngLoop = 0 To UBound(marrLocalDomains)

                        If InStr(1, sRecipient, "@" & marrLocalDomains(lngLoop) & "]", vbTextCompare) >= 1 Then
                            Return True
                        End If

                    Next

                Else

                    For lngLoop = 0 To UBound(marrLocalDomains)

                        If InStr(1, sRecipient + ";", "@" & marrLocalDomains(lngLoop) & ";", vbTextCompare) >= 1 Then
                            Return True
                        End If

                    Next

                End If

                Return False

            Else

                'Not doing restriction checking
                'Return default value of true
                Return True

            End If


        End Function


        ''' <summary>Copies one message; 1 when it was copied.</summary>
        Public Function CopyMessage(ByVal RelativeSourceFolder As String, ByVal RelativeTargetFolder As String, ByVal ItemID As String) As Integer
            ' Wraps a single ID for CopyMessages and reports 1 only when that one item was copied.
            Dim oResult As New CopyItemsResult
            Return If(CopyMessages(RelativeSourceFolder, RelativeTargetFolder, New String() {ItemID}, oResult) = 1, 1, 0)
        End Function

        ''' <summary>
        ''' Copies the message files ItemIDs from one folder of the mailbox (or \PUBLIC) to another under the
        ''' same names. Returns how many were copied; CopyResult lists each item with Status 1 (copied), 2
        ''' (no such file) or 0 (failed), and its flags and class.
        ''' </summary>
        Public Function CopyMessages(ByVal RelativeSourceFolder As String, ByVal RelativeTargetFolder As String, ByVal ItemIDs() As String, ByRef CopyResult As CopyItemsResult) As Integer
            ' A caller may pass Nothing; a fresh result object is then created and returned
            ' through the ByRef argument.
            If CopyResult Is Nothing Then CopyResult = New CopyItemsResult
            Dim oItems As New List(Of ItemInfo)
            Dim iCopied As Integer = 0
            Dim sSource As String = FolderPathOnDisk(RelativeSourceFolder)
            Dim sTarget As String = FolderPathOnDisk(RelativeTargetFolder)
            ' An unmappable folder, a null ID array or an invalid target name ends the call with
            ' status 0, no items and 0 copied.
            If sSource Is Nothing OrElse sTarget Is Nothing OrElse ItemIDs Is Nothing OrElse Not ValidFolderName(Replace(RelativeTargetFolder, "/", "\")) Then
                CopyResult.Status = 0
                CopyResult.Items = oItems.ToArray()
                Return 0
            End If

            Dim lstFlags As New List(Of String)
            Dim lstClasses As New List(Of String)
            ' Flags and classes are read from the current user's source folder and taken by
            ' position. Positions the lists do not cover keep "".
            Dim oMessages As New MailMessages With {.Postoffice = Postoffice, .UserName = UserName, .RelativeFolderPath = RelativeSourceFolder}
            oMessages.GetMessageDetails(String.Join(",", ItemIDs), lstFlags, lstClasses)

            For i As Integer = 0 To ItemIDs.Length - 1
                Dim oInfo As New ItemInfo With {.ItemId = ItemIDs(i), .Status = 0, .Flags = "", .ItemClass = ""}
                If i < lstFlags.Count Then oInfo.Flags = lstFlags(i)
                If i < lstClasses.Count Then oInfo.ItemClass = lstClasses(i)
                ' An ID that fails IsPlainItemName keeps status 0 and is never used to build a
                ' path.
                If IsPlainItemName(ItemIDs(i)) Then
                    Dim sFile As String = sSource & "\" & ItemIDs(i)
                    If Not File.Exists(sFile) Then
                        oInfo.Status = 2
                    Else
                        Try
                            ' The copy overwrites an existing file of the same name in the target
                            ' and leaves the source file in place. No index cache is updated here.
                            File.Copy(sFile, sTarget & "\" & ItemIDs(i), True)
                            oInfo.Status = 1
                            iCopied += 1
                            LogAction(10, "MESSAGE-COPY", Postoffice, UserName, RelativeSourceFolder & "\" & ItemIDs(i), 0, 0)
                        Catch ex As IOException
                            oInfo.Status = 0
                        Catch ex As UnauthorizedAccessException
                            oInfo.Status = 0
                        End Try
                    End If
                End If
                oItems.Add(oInfo)
            Next

            CopyResult.Items = oItems.ToArray()
            ' An empty ID array gives 0 copied out of 0, so Status is 1 while the return value is
            ' 0.
            CopyResult.Status = If(iCopied = ItemIDs.Length, 1, 0)
            Return iCopied
        End Function

        ''' <summary>The directory of a mailbox folder, or of \PUBLIC\...; Nothing for a path that is not rooted or leaves the store.</summary>
        Private Function FolderPathOnDisk(ByVal RelativeFolder As String) As String
            ' Nothing is treated as "" and slashes are normalised. Any ".." anywhere rejects the
            ' path, so "\Inbox\..\x" gives Nothing.
            Dim sFolder As String = Replace(If(RelativeFolder, ""), "/", "\")
            If Left(sFolder, 1) <> "\" OrElse InStr(sFolder, "..") > 0 Then Return Nothing
            ' Mid from character 8 keeps everything after "\PUBLIC", including the backslash. So
            ' "\PUBLIC\News" maps to root\PUBROOT\News, and "\PUBLIC" maps to root\PUBROOT. Other
            ' folders go under the current user's MAILROOT directory.
            If MailFolders.FolderRootMatches(sFolder, "PUBLIC") Then Return GetPostofficeRootPath() & "\PUBROOT" & Mid(sFolder, 8)
            Return GetPostofficeRootPath() & "\MAILROOT\" & UserName & sFolder
        End Function

    End Class


End Namespace
