' Handles an EWS ResolveNames SOAP call. ParseRequest fills Request from the method node's
' attributes and its UnresolvedEntry child, Execute turns that text into a list of resolutions,
' and WriteResponse serializes the stored Response, so the three must run in that order.
' ResolveNames chooses the sources from the search scope: the organization directory (falling back
' to a mailbox looked up by name), the user's private Contacts folder, and last the user's own
' default address. Each hit becomes a ResolutionType through ResolveDirectoryContact or
' ResolveContactFromEMailAddress. Both start from the address, enrich it from the directory or the
' store when they can, then fill any empty display name, address list or mailbox name with
' fallbacks.
Imports CylaTia.Administration
Imports CylaTia.MIME
Imports CylaTia.Protocols.EWS
Imports System.Xml
Imports System.Text.RegularExpressions
Imports PriraTo
Imports PriraTo.modStrings

Public Class ResolveNamesRequestProcessor
    Inherits SOAPRequestProcessor
    ''' <summary>
    ''' Filled by ParseRequest. Execute, ResolveNames and WriteResponse read its UnresolvedEntry,
    ''' SearchScope, ReturnFullContactData and ContactDataShape, so it must be parsed before any of
    ''' them runs.
    ''' </summary>
    Public Request As EWS.ResolveNamesType = Nothing
    ''' <summary>
    ''' Built by Execute and read by WriteResponse.
    ''' </summary>
    Public Response As EWS.ResolveNamesResponseType

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    ''' <summary>
    ''' Always returns True. Each attribute is parsed in its own Try, so a bad value such as an
    ''' unknown enum name is dropped and that property keeps its default while the other attributes
    ''' still apply. Names are compared lowercased, so their casing in the request does not matter.
    ''' </summary>
    Public Overrides Function ParseRequest() As Boolean
        ParseRequest = True
        Request = New EWS.ResolveNamesType
        Dim xmlAttribute As System.Xml.XmlAttribute
        For Each xmlAttribute In Me.oRequest.xMethodNode.Attributes
            Try
                Select Case xmlAttribute.LocalName.ToLowerInvariant
                    Case "returnfullcontactdata"
                        EWSUtility.StringToBool(xmlAttribute.Value, Request.ReturnFullContactData)
                    Case "searchscope"
                        Request.SearchScope = CType([Enum].Parse(GetType(EWS.ResolveNamesSearchScopeType), xmlAttribute.Value), EWS.ResolveNamesSearchScopeType)
                    Case "contactdatashape"
                        ' The flag is set before the parse, so an unparsable shape still leaves it
                        ' on with the default enum value; WriteResponse uses this flag to decide
                        ' whether to pass a shape.
                        Request.ContactDataShapeSpecified = True
                        Request.ContactDataShape = CType([Enum].Parse(GetType(EWS.DefaultShapeNamesType), xmlAttribute.Value), EWS.DefaultShapeNamesType)
                End Select
            Catch ex As Exception
            End Try
        Next
        Dim xmlElement As XmlElement
        ' Only UnresolvedEntry is read, and if several appear the last one wins; without one the
        ' entry stays Nothing.
        For Each xmlElement In Me.oRequest.xMethodNode.ChildNodes
            Select Case xmlElement.LocalName.ToLowerInvariant
                Case "unresolvedentry"
                    Request.UnresolvedEntry = xmlElement.InnerText
            End Select
        Next
    End Function

    'Search the System Directory for all resolutions based on the search parameters provided
    Private Function ResolveDirectoryContact(Entry As EntryDetails) As EWS.ResolutionType
        ' The row's address and name are captured up front, so the Mailbox part always reports the
        ' directory row's values even after SetContactItemProperties overwrites the contact.
        Dim sem As String = Entry.EMailAddress
        Dim dbem As String = Entry.EMailAddress
        Dim dbdn As String = Entry.DisplayName
        Dim ers As New EWS.ResolutionType
        ers.Contact = New EWS.ContactItemType
        ' The address serves as display name until the single-match lookup replaces it or the
        ' other branch sets the row's display name.
        ers.Contact.DisplayName = Entry.EMailAddress
        ers.Contact.ItemClass = "IPM.Contact"
        ers.Contact.ContactSourceSpecified = True
        ers.Contact.ContactSource = EWS.ContactSourceType.ActiveDirectory
        ' The path points at the "$VCFROOT" root of the requesting user's mailbox; its FileName
        ' carries the entry Id only until a match clears it.
        Dim itempath As New ItemPathDetailsType("$VCFROOT", oRequest.User.GetMailboxName, oRequest.User.GetPostoffice)
        itempath.FileName = Entry.Id
        With ers.Contact
            Dim Directory As New Directory With {.Account = itempath.Postoffice}
            Dim liResultsFound As Integer
            ' Entry and filter state are reset, then the search is filtered by postoffice and by
            ' the DLID derived from the entry Id with its square brackets stripped.
            ' Directory_GetEntry returns the number of entries found.
            With Directory
                .DirectoryEntry_Clear()
                .Directory_ClearFilter()
                .Directory_SetFilterProperty("POSTOFFICE", itempath.Postoffice)
                .Directory_SetFilterProperty("DLID", CylaTia.Administration.Mailbox.GetMailboxDLI(itempath.Postoffice, Entry.Id.Replace("[", "").Replace("]", "")))
                liResultsFound = .Directory_GetEntry
            End With
            ' Only an exact single match fills the contact, using the requested ContactDataShape;
            ' zero or several matches keep the bare contact with the row's display name.
            If liResultsFound = 1 Then
                itempath.FileName = ""
                EWSItemContact.SetContactItemProperties(ers.Contact, Directory, itempath, New ItemResponseShapeType With {.BaseShape = Request.ContactDataShape}, False)
            Else
                .DisplayName = dbdn
            End If
            ' When no addresses were filled, one SMTP EmailAddress1 entry is built from the row,
            ' plus extended property 32900 in the Address set holding the same value. With an
            ' empty address the ExtendedProperty array is still set, but empty.
            If .EmailAddresses Is Nothing OrElse .EmailAddresses.Count = 0 Then 'add the email addess if it's missing from the contact
                Dim tMailDE As New EmailAddressDictionaryEntryType
                tMailDE.MailboxTypeSpecified = False
                tMailDE.Key = EmailAddressKeyType.EmailAddress1
                tMailDE.RoutingType = "SMTP"
                tMailDE.Value = dbem
                tMailDE.Name = dbdn
                .EmailAddresses = New EmailAddressDictionaryEntryType() {tMailDE}
                Dim extProps As New List(Of ExtendedPropertyType)
                If Not String.IsNullOrEmpty(tMailDE.Value) Then
                    EWSUtility.AddExtendedPropertyId(extProps, 32900, MapiPropertyTypeType.String, tMailDE.Value, True, DistinguishedPropertySetType.Address, "")
                End If
                .ExtendedProperty = extProps.ToArray
            End If
            .ContactSourceSpecified = True
            ' A new random GUID is made on every call, so the same directory entry gets a
            ' different DirectoryId in each request and cannot be matched across calls by it.
            Dim dirid As New Guid
            dirid = System.Guid.NewGuid
            Dim sdirid As String = dirid.ToString
            .DirectoryId = "<GUID=" & sdirid & ">"
        End With
        ers.Mailbox = New EmailAddressType
        ers.Mailbox.EmailAddress = sem
        ers.Mailbox.Name = dbdn
        ers.Mailbox.RoutingType = "SMTP"
        ers.Mailbox.MailboxTypeSpecified = True
        ' Ids starting with "[" are reported as mailboxes, all others as one-off addresses.
        If Entry.Id.StartsWith("[") Then
            ers.Mailbox.MailboxType = MailboxTypeType.Mailbox
        Else
            ers.Mailbox.MailboxType = MailboxTypeType.OneOff
        End If
        Return ers
    End Function

    ''' <summary>
    ''' Carrier between GetDirectoryResolutions, which fills it from a directory row, and
    ''' ResolveDirectoryContact, which reads all three fields.
    ''' </summary>
    Public Class EntryDetails
        Public Id As String
        Public EMailAddress As String
        Public DisplayName As String
    End Class

    ''' <summary>
    ''' Returns the text before the first "@": "abc@def" gives "abc". With no "@" the whole string
    ''' comes back, and a Nothing input throws inside the Try and yields an empty string.
    ''' </summary>
    Private Function GetMailboxNameFromEMailAddress(EMailAddress As String) As String
        Try
            Return EMailAddress.Split(New String() {"@"}, StringSplitOptions.None)(0)
        Catch ex As Exception
            GetMailboxNameFromEMailAddress = String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Parses the address with MIMERecipients and uses only the first recipient. If parsing yields
    ''' none, an empty ResolutionType with no Contact or Mailbox is returned, and callers still add
    ''' it to their list.
    ''' </summary>
    Private Function ResolveContactFromEMailAddress(sEMailAddress As String, Optional sDisplayName As String = "", Optional ContactStore As EWS.ContactSourceType = EWS.ContactSourceType.Store) As EWS.ResolutionType
        Dim Resolution As New EWS.ResolutionType
        Dim Recipients As New MIMERecipients
        Recipients.AddRecipient(sEMailAddress)
        If Recipients.Items.Count > 0 Then
            Dim recipient As Recipient
            recipient = Recipients.Items.FirstOrDefault
            Resolution.Contact = New EWS.ContactItemType
            Resolution.Contact.DisplayName = recipient.DisplayName
            Resolution.Contact.ItemClass = "IPM.Contact"
            Resolution.Contact.ContactSourceSpecified = True
            Resolution.Contact.ContactSource = ContactStore
            ' Only when ReturnFullContactData was requested does it search the user's Contacts
            ' folder for an item whose EMAIL_PREF_INTERNET equals the address. Exactly one hit is
            ' required, and that item's id and properties then replace the bare contact.
            If Request.ReturnFullContactData Then
                Dim Store As New StoreItem
                If Store.OpenFolder(Me.oRequest.User.GetPostoffice, Me.oRequest.User.GetMailboxName, "Contacts", 1, 1) <> 0 Then
                    Store.Folder = "Contacts"
                    Dim iResult As Integer = 0
                    iResult = Store.SelectItemByField_Ex("EMAIL_PREF_INTERNET", recipient.EMailAddress, 0)
                    If iResult = 1 Then
                        Dim sMID As String = CType(Store.GetProperty("", "ME_ITEM_ID"), String)
                        Dim itempath As New ItemPathDetailsType(Store.Folder, Me.oRequest.User.GetMailboxName, Me.oRequest.User.GetPostoffice)
                        itempath.FileName = sMID
                        itempath.GetEncodedPath(True, "")
                        ' ItemId is set to the encoded store path of the matched item, so the
                        ' client can address that contact later.
                        If Resolution.Contact.ItemId Is Nothing Then
                            Resolution.Contact.ItemId = New EWS.ItemIdType
                            Resolution.Contact.ItemId.Id = itempath.GetEncodedPath(True, "")
                        End If
                        EWSItemContact.SetContactItemProperties(Resolution.Contact, Store, itempath, Nothing, True)
                        If String.IsNullOrEmpty(Resolution.Contact.DisplayName) Then 'if there's no Display Name then create one
                            Resolution.Contact.DisplayName = GetMailboxNameFromEMailAddress(recipient.EMailAddress)
                        End If
                    End If
                    ' The folder is closed here, after the lookup, which runs only when OpenFolder
                    ' returned nonzero.
                    Store.CloseFolder()
                End If
            End If
            ' Names fall back from the recipient display name to the address's local part, and the
            ' contact's display name is filled from that when still empty. If the store already
            ' filled the address list, only the display-name fallback applies.
            If Resolution.Contact.EmailAddresses Is Nothing Then
                Dim MailDir As New List(Of EmailAddressDictionaryEntryType)
                Dim mailDE As New EmailAddressDictionaryEntryType
                mailDE.Value = recipient.EMailAddress
                mailDE.Name = recipient.DisplayName
                If String.IsNullOrEmpty(mailDE.Name) Then 'if there's no Display Name then create one
                    mailDE.Name = GetMailboxNameFromEMailAddress(recipient.EMailAddress)
                End If
                If String.IsNullOrEmpty(Resolution.Contact.DisplayName) Then
                    Resolution.Contact.DisplayName = mailDE.Name
                End If
                mailDE.RoutingType = "SMTP"
                MailDir.Add(mailDE)
                Resolution.Contact.EmailAddresses = MailDir.ToArray
            Else
                If String.IsNullOrEmpty(Resolution.Contact.DisplayName) Then
                    Resolution.Contact.DisplayName = GetMailboxNameFromEMailAddress(recipient.EMailAddress)
                End If
            End If
            ' GivenName falls back to the display name, so it is not left empty whenever a display
            ' name exists.
            If String.IsNullOrEmpty(Resolution.Contact.GivenName) Then
                Resolution.Contact.GivenName = Resolution.Contact.DisplayName
            End If
            ' The Mailbox part is built from the parsed recipient, not from the store contact, and
            ' is typed Mailbox whatever ContactStore says.
            Resolution.Mailbox = New EWS.EmailAddressType
            Resolution.Mailbox.EmailAddress = recipient.EMailAddress
            Resolution.Mailbox.Name = recipient.DisplayName
            If String.IsNullOrEmpty(Resolution.Mailbox.Name) Then
                Resolution.Mailbox.Name = GetMailboxNameFromEMailAddress(recipient.EMailAddress)
            End If
            Resolution.Mailbox.RoutingType = "SMTP"
            Resolution.Mailbox.MailboxTypeSpecified = True
            Resolution.Mailbox.MailboxType = EWS.MailboxTypeType.Mailbox
        End If
        Return Resolution
    End Function

    ''' <summary>
    ''' Scans every row of a directory view whose ResolveAddress is set and adds matches to
    ''' Suggestions keyed by address. PartialAddress is a regular expression matched
    ''' case-insensitively anywhere in the address or name text, so callers must escape literal
    ''' input. Returns 1 when a view was given and 0 for Nothing, never a match count.
    ''' </summary>
    Public Shared Function GetDirectoryResolutions(ByRef DV As DataView, ByVal PartialAddress As String, ByRef Suggestions As System.Collections.SortedList, Optional ByVal FilterParameters As String = "") As Integer
        GetDirectoryResolutions = 0
        If Not (DV Is Nothing) Then
            For x As Integer = 0 To DV.Count - 1
                Dim sDisplayName As String = Nothing
                Try
                    If Not (DV(x)("ResolveAddress") Is DBNull.Value) Then
                        ' ResolveAddress may carry a bracketed connector prefix; only the parsed
                        ' address is matched and stored.
                        Dim systemaddress As New SystemAddress
                        systemaddress.Parse(CType(DV(x)("ResolveAddress"), String))
                        ' With filter columns the stored value is the joined column text. Without
                        ' them, which is the path ResolveDirectoryContacts uses, it is an
                        ' EntryDetails.
                        If FilterParameters <> "" Then
                            Dim sField As String = ""
                            ' Example: "FirstName, LastName" splits on commas into "FirstName" and
                            ' " LastName", which are then trimmed. Values "Ann" and "Lee" build
                            ' "Ann, Lee, ", and removing the trailing separator leaves "Ann, Lee".
                            ' Empty values are skipped, so no doubled separators appear.
                            Dim sFields As String() = FilterParameters.Split(CType(",", Char()))
                            If sFields.Length > 0 Then
                                Dim sFieldName As String = "" : Dim sFieldVal As String = ""
                                For Each sFieldName In sFields
                                    sFieldName = Trim(sFieldName)
                                    sFieldVal = CType(DV(x)(sFieldName), String)
                                    If Not (sFieldVal Is DBNull.Value) And sFieldVal <> "" Then
                                        sFieldVal = DecodeMIMEHeader(sFieldVal, "UTF-8", False, False)
                                        sField = sField & sFieldVal & ", "
                                    End If
                                Next
                                ' The HTML apostrophe entity "&#39;" is turned back into "'"
                                ' before matching.
                                If InStr(sField, "&#39") > 0 Then sField = Replace(sField, "&#39;", "'")
                                If Right(sField, 2) = ", " Then sField = Left(sField, sField.Length - 2)
                            End If
                            Dim PartialAddressFound As Boolean = False
                            Dim PartialNameFound As Boolean = False
                            If systemaddress.Address IsNot Nothing Then
                                PartialAddressFound = Regex.IsMatch(systemaddress.Address, PartialAddress, RegexOptions.IgnoreCase)
                            End If
                            If sField <> "" Then
                                PartialNameFound = Regex.IsMatch(sField, PartialAddress, RegexOptions.IgnoreCase)
                            End If
                            If PartialAddressFound Or PartialNameFound Then
                                ' Add throws on a key already present under the list's comparer or
                                ' on a Nothing key. The Catch below logs that and moves on, so the
                                ' first row for an address is kept.
                                Suggestions.Add(systemaddress.Address, sField)
                            End If
                        Else
                            ' The display name is decoded as a UTF-8 MIME header; when the column
                            ' is null, the address is used instead.
                            If Not (DV(x)("DisplayName") Is DBNull.Value) Then
                                sDisplayName = DecodeMIMEHeader(DV(x)("DisplayName"), "UTF-8", False, False)
                            Else
                                sDisplayName = systemaddress.Address
                            End If
                            If InStr(sDisplayName, "&#39") > 0 Then sDisplayName = Replace(sDisplayName, "&#39;", "'")
                            Dim PartialAddressFound As Boolean = False
                            Dim PartialNameFound As Boolean = False
                            If Not String.IsNullOrEmpty(systemaddress.Address) Then
                                PartialAddressFound = Regex.IsMatch(systemaddress.Address, PartialAddress, RegexOptions.IgnoreCase)
                            End If
                            If Not String.IsNullOrEmpty(sDisplayName) Then
                                PartialNameFound = Regex.IsMatch(sDisplayName, PartialAddress, RegexOptions.IgnoreCase)
                            End If
                            If PartialAddressFound Or PartialNameFound Then
                                Dim entry As New ResolveNamesRequestProcessor.EntryDetails
                                If Not String.IsNullOrEmpty(sDisplayName) Then
                                    entry.DisplayName = sDisplayName
                                Else
                                    entry.DisplayName = systemaddress.Address
                                End If
                                entry.EMailAddress = systemaddress.Address
                                ' DirectoryEntryID becomes the Id that ResolveDirectoryContact
                                ' turns into a DLID and uses to choose between Mailbox and OneOff.
                                entry.Id = CType(DV(x)("DirectoryEntryID"), String)
                                Suggestions.Add(systemaddress.Address, entry)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' A failure on one row is logged, and only that row is skipped.
                    modLibrary.LogException(ex, "CylaTia", "")
                End Try
            Next
            GetDirectoryResolutions = 1
        End If
    End Function

    Public Class SystemAddress
        Public Connector As String
        Public Address As String
        ''' <summary>
        ''' A string starting with "[" is split by GetSubString: the connector between "[" and ":",
        ''' the address between ":" and "]". Any other string is the address as a whole. Null or
        ''' empty input leaves both fields unchanged, and the method returns True in every case.
        ''' </summary>
        Public Function Parse(ToRecipient As String) As Boolean
            If Not String.IsNullOrEmpty(ToRecipient) Then
                If ToRecipient.StartsWith("[") Then
                    Connector = GetSubString(ToRecipient, "[", ":")
                    Address = GetSubString(ToRecipient, ":", "]")
                Else
                    Address = ToRecipient
                End If
            End If
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Resolves the query against the directory of the organization that owns Postoffice. The query
    ''' is regex-escaped, so it matches as literal text anywhere in the address or display name, and
    ''' results arrive sorted by address. Returns True only when directory matches were added;
    ''' exceptions are logged and give False.
    ''' </summary>
    Public Function ResolveDirectoryContacts(Postoffice As String, Mailbox As String, sQuery As String, ByRef contactlist As List(Of EWS.ResolutionType)) As Boolean
        ResolveDirectoryContacts = False
        Try
            EWSSOAPRequest.LogDebug("Resolve Directory Contacts: Postoffice = " & Postoffice & ", Mailbox = " & Mailbox & ", Query = " & sQuery, Me.oRequest.User, Me.oRequest.RequestId, Nothing)
            Using directory As New CylaTia.Administration.Directory() 'this ensures that the connection does not drop out of scope and get disposed of because it is an MDG
                ' An empty Postoffice skips every lookup and the method returns False.
                If Not String.IsNullOrEmpty(Postoffice) Then
                    ' Case-insensitive keys mean addresses that differ only in case collapse into
                    ' one suggestion.
                    Dim objList As New SortedList(New CaseInsensitiveComparer)
                    Dim objOrganization As ConfigurationManager.Organization = EWSData.Organizations.GetOrganization(Postoffice)
                    If objOrganization IsNot Nothing Then
                        Dim DirectoryView As DataView = objOrganization.GetDirectory
                        ' Kept empty so that GetDirectoryResolutions stores EntryDetails values,
                        ' which ResolveDirectoryContact needs.
                        Dim FilterParameters As String = ""
                        If sQuery IsNot Nothing Then
                            ResolveNamesRequestProcessor.GetDirectoryResolutions(DirectoryView, Regex.Escape(sQuery), objList, FilterParameters)
                        End If
                        If objList.Count > 0 Then
                            EWSSOAPRequest.LogDebug("Resolve Directory Contacts: Num Contacts:" & objList.Count, Me.oRequest.User, Me.oRequest.RequestId, Nothing)
                            For Each entry As Object In objList
                                contactlist.Add(ResolveDirectoryContact(entry.Value))
                            Next
                            ResolveDirectoryContacts = True
                        Else
                            ' With no directory match and an empty list, a mailbox named exactly
                            ' as the query is tried. The method still returns False here even if
                            ' ResolveMailbox added a resolution.
                            If contactlist.Count = 0 Then ResolveMailbox(Postoffice, sQuery, contactlist)
                            ResolveDirectoryContacts = False
                        End If
                    Else
                        EWSSOAPRequest.LogDebug("Unable to find Organisation for " & Postoffice, Me.oRequest.User, Me.oRequest.RequestId, Nothing)
                    End If
                End If
            End Using
        Catch ex As Exception
            EWSSOAPRequest.LogDebug("Resolve Directory Contacts: Exception=" & ex.ToString, Me.oRequest.User, Me.oRequest.RequestId, Nothing)
            ResolveDirectoryContacts = False
        End Try
        EWSSOAPRequest.LogDebug("Resolve Directory Contacts: Completed", Me.oRequest.User, Me.oRequest.RequestId, Nothing)
    End Function

    ''' <summary>
    ''' Looks up a mailbox in Postoffice whose name equals the query and, when found, adds a
    ''' resolution built from its default sender address with source Store. Returns whether the
    ''' mailbox was found; a Nothing list returns False without a lookup.
    ''' </summary>
    Public Function ResolveMailbox(Postoffice As String, sQuery As String, ByRef contactlist As List(Of EWS.ResolutionType)) As Boolean
        ResolveMailbox = False
        If contactlist IsNot Nothing Then
            Using mailbox As New Mailbox()
                mailbox.Postoffice = Postoffice
                mailbox.MailboxName = sQuery
                mailbox.Status = -1 ' don't pull Status
                mailbox.Size = -1 ' don't calculate or pull Size field
                mailbox.RedirectStatus = -1
                mailbox.RedirectAddress = ""
                mailbox.Limit = -1 ' don't pull limit
                ' GetMailbox returns nonzero when the mailbox exists.
                ResolveMailbox = mailbox.GetMailbox <> 0
                If ResolveMailbox Then
                    contactlist.Add(ResolveContactFromEMailAddress(Mailbox.GetDefaultSender(Postoffice, mailbox.MailboxName, 0), mailbox.GetDisplayName, EWS.ContactSourceType.Store))
                End If
            End Using
        End If
    End Function

    ''' <summary>
    ''' Searches the user's own "\Contacts" folder, contacts only without groups, applying the
    ''' user's "AddressBookFilter" WebMail option both to the listing and to the suggestion search.
    ''' Each suggested value is an address string that is MIME-decoded, parsed as a recipient and
    ''' resolved through ResolveContactFromEMailAddress. Returns True when any suggestion was found.
    ''' </summary>
    Public Function ResolvePrivateContacts(Postoffice As String, Mailbox As String, sQuery As String, ByRef contactlist As List(Of EWS.ResolutionType)) As Boolean
        Dim contactsEx As New MailboxContact.ContactsEx()
        contactsEx.Postoffice = Postoffice
        contactsEx.UserName = Mailbox
        contactsEx.RelativeFolderPath = "\Contacts"
        contactsEx.GroupMode = MailboxContact.ContactsEx.contactGroupMode.ContactsOnly
        Dim sFilterParameters As String = Options.GetOptionString("AddressBookFilter", Postoffice, Mailbox, "WebMail")
        contactsEx.FilterParameters = sFilterParameters
        Dim objList As New SortedList(New CaseInsensitiveComparer)
        Dim DV As DataView = contactsEx.ListContacts(False)
        ' A Nothing query skips matching, so the method returns False.
        If sQuery IsNot Nothing Then
            MailboxContact.ContactsEx.GetAddressAutoSuggestions(DV, sQuery, objList, sFilterParameters)
        End If
        If objList.Count > 0 Then
            For Each sAddress As String In objList.GetValueList
                'Format the address for sending the e-mail
                Dim sDecodedAddress As String = DecodeMIMEHeader(sAddress, "", False, False)
                Dim oRcpt As New CylaTia.MIME.Recipient(sDecodedAddress)
                contactlist.Add(ResolveContactFromEMailAddress(oRcpt.EMailAddress, oRcpt.DisplayName, EWS.ContactSourceType.Store))
            Next
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Dispatches on Request.SearchScope and always returns True; results exist only in
    ''' contactlist. defaultsource sets the ContactSource of the last-resort entry: it is Store
    ''' unless a scope that includes the directory found nothing.
    ''' </summary>
    Public Function ResolveNames(Postoffice As String, Mailbox As String, sQuery As String, ByRef contactlist As List(Of EWS.ResolutionType)) As Boolean
        ResolveNames = True
        EWSSOAPRequest.LogDebug("ResolveNames: Query = " & sQuery, Me.oRequest.User, Me.oRequest.RequestId, Nothing)
        Dim defaultsource As EWS.ContactSourceType = ContactSourceType.Store
        Select Case Request.SearchScope
            Case EWS.ResolveNamesSearchScopeType.ActiveDirectory
                ResolveDirectoryContacts(Postoffice, Mailbox, sQuery, contactlist)
                If contactlist.Count = 0 Then
                    defaultsource = ContactSourceType.ActiveDirectory
                End If
            ' The directory is searched first; the private Contacts folder is searched only when
            ' the directory, including its mailbox fallback, found nothing.
            Case EWS.ResolveNamesSearchScopeType.ActiveDirectoryContacts
                ResolveDirectoryContacts(Postoffice, Mailbox, sQuery, contactlist)
                defaultsource = ContactSourceType.ActiveDirectory
                If contactlist.Count = 0 Then
                    ResolvePrivateContacts(Postoffice, Mailbox, sQuery, contactlist)
                    If contactlist.Count = 0 Then
                        defaultsource = ContactSourceType.ActiveDirectory
                    End If
                End If
            Case EWS.ResolveNamesSearchScopeType.Contacts
                ResolvePrivateContacts(Postoffice, Mailbox, sQuery, contactlist)
            ' Only the private Contacts folder is searched here; an empty result just switches the
            ' default source.
            Case EWS.ResolveNamesSearchScopeType.ContactsActiveDirectory
                ResolvePrivateContacts(Postoffice, Mailbox, sQuery, contactlist)
                If contactlist.Count = 0 Then defaultsource = ContactSourceType.ActiveDirectory
        End Select
        ' Last resort: a query equal to the user's own default address, compared
        ' case-insensitively, resolves to the user even when no source matched. Under the Contacts
        ' scope this entry keeps source Store.
        If contactlist.Count = 0 AndAlso oRequest.User.GetDefaultEMailAddress.ToLowerInvariant = sQuery.ToLowerInvariant Then 'if the searchmailbox matches the current user's e-mail add it
            contactlist.Add(ResolveContactFromEMailAddress(oRequest.User.GetDefaultEMailAddress, , defaultsource))
        End If
    End Function


    ''' <summary>
    ''' Runs the resolution and packs it into one ResolveNamesResponseMessage. Always returns True;
    ''' an empty result is reported as ErrorNameResolutionNoResults with an empty resolution set,
    ''' not as a failure of the call.
    ''' </summary>
    Public Overrides Function Execute() As Boolean
        Execute = True
        Response = New EWS.ResolveNamesResponseType
        Dim Results As New GetItemRequestProcessor.GetItemResponse
        Dim Resolutions As New EWS.ResolveNamesResponseMessageType
        Resolutions.ResolutionSet = New EWS.ArrayOfResolutionType
        Dim ResolutionList As New List(Of EWS.ResolutionType)
        ResolveNames(Me.GetPostoffice, Me.GetMailbox, Request.UnresolvedEntry, ResolutionList)
        If ResolutionList.Count > 0 Then
            EWSUtility.SetSuccessResponseMessage(Resolutions, Nothing)
        Else
            EWSUtility.SetErrorResponseMessage(Resolutions, EWS.ResponseCodeType.ErrorNameResolutionNoResults, Nothing)
        End If
        Resolutions.ResolutionSet.Resolution = ResolutionList.ToArray
        Resolutions.ResolutionSet.TotalItemsInViewSpecified = True
        Resolutions.ResolutionSet.TotalItemsInView = ResolutionList.Count
        Resolutions.ResolutionSet.IncludesLastItemInRangeSpecified = True
        Resolutions.ResolutionSet.IncludesLastItemInRange = True
        Resolutions.ResolutionSet.IndexedPagingOffsetSpecified = True
        ' The paging values describe one complete page: with 3 resolutions, TotalItemsInView is 3,
        ' IncludesLastItemInRange is True and IndexedPagingOffset is 4.
        Resolutions.ResolutionSet.IndexedPagingOffset = ResolutionList.Count + 1
        ' GetItemResponse serves only to collect messages with their choice tags; Items and
        ' ItemsElementName come out as parallel arrays in the same order.
        Results.AddItem(Resolutions, EWS.ItemsChoiceType4.ResolveNamesResponseMessage)
        Response.ResponseMessages = New EWS.ArrayOfResponseMessagesType()
        Response.ResponseMessages.Items = Results.ItemResponseList.ToArray
        Response.ResponseMessages.ItemsElementName = Results.Choice.ToArray
    End Function

    ''' <summary>
    ''' Writes the SOAP envelope around the messages Execute built, so Execute must have run first.
    ''' Elements close in reverse order of opening: the two m: elements end before WriteBodyEnd.
    ''' </summary>
    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        WriteResponse = True
        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)
        xmlWriter.WriteStartElement("m", "ResolveNamesResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
        xmlWriter.WriteStartElement("m", "ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")

        ' A contact shape is passed to the writer only when the request named one; otherwise the
        ' writer receives Nothing.
        Dim ItemShape As EWS.ItemResponseShapeType = Nothing
        If Request.ContactDataShapeSpecified Then
            ItemShape = New EWS.ItemResponseShapeType With {.BaseShape = Request.ContactDataShape}
        End If
        If Not Response.ResponseMessages.Items Is Nothing Then
            ' Each item is cast to ResolveNamesResponseMessageType, which holds because Execute
            ' adds only that type.
            For Each Message As EWS.ResolveNamesResponseMessageType In Response.ResponseMessages.Items
                EWSTypeWriter.WriteType(xmlWriter, Message, "ResolveNamesResponseMessage", ItemShape)
            Next
        End If
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()
        WriteBodyEnd(xmlWriter)
    End Function

End Class
