' Converts contact items between the message store's named properties and EWS ContactItemType
' objects, in both directions. Reading runs through SetContactItemProperties. It pulls each
' property for the store id in pathDetails.FileName, decodes the MIME-header text, derives FileAs,
' subject and fallback names, builds the email, physical-address and phone dictionaries, and adds
' the contact photo through GetStoreContactAttachments. Writing goes two ways. CreateCylaTiaItem
' names a new .VCF item, fills it through the Set* helpers and saves it.
' UpdateCylaTiaItemProperties sends each change to the unindexed, indexed or extended handler, and
' deletes pass Nothing as the item. AddAttachment works on the vCard file on disk instead, loading
' it with TryGetVCard and writing it back.
Imports CylaTia.Administration
Imports CylaTia.MessageStore
Imports PriraTo.DAVLIB
Imports CylaTia.Protocols.EWS.ItemResponseShapeType
Imports System.IO

''' <summary>
''' Every member is Shared and the class keeps no fields, so calls share no state except the store
''' objects that callers pass in.
''' </summary>
Public Class EWSItemContact
    ''' <summary>
    ''' The entry is built whatever the value, but it joins the list only when Value is neither null
    ''' nor empty. Missing store properties therefore add no entry: a contact with only a mobile
    ''' number yields a one-element list keyed MobilePhone.
    ''' </summary>
    Public Shared Sub AddPhoneNumber(ByRef lstPhoneNumber As List(Of CylaTia.Protocols.EWS.PhoneNumberDictionaryEntryType), Key As CylaTia.Protocols.EWS.PhoneNumberKeyType, Value As String)
        Dim MyPhoneNumber As New Protocols.EWS.PhoneNumberDictionaryEntryType
        MyPhoneNumber.Key = Key
        MyPhoneNumber.Value = Value
        ' Always validate before adding.
        If Not String.IsNullOrEmpty(Value) Then lstPhoneNumber.Add(MyPhoneNumber)
    End Sub

    ''' <summary>
    ''' Returns True only when the item's message file could be read and held text. That text is
    ''' then loaded into the VCard the caller supplies, which must already exist because it is used,
    ''' not replaced. A read error of any kind is swallowed and treated like an empty file, so the
    ''' result is False and oVCard is left untouched. An exception raised by Load is not caught
    ''' here.
    ''' </summary>
    Public Shared Function TryGetVCard(ReferenceItem As ItemPathDetailsType, ByRef oVCard As PriraTo.DAVLIB.VCard) As Boolean
        Dim bSuccess As Boolean = False
        Dim sItemContent As String = ""
        Try
            sItemContent = IO.File.ReadAllText(ReferenceItem.GetMessageFilePath)
        Catch ex As Exception
            sItemContent = ""
        End Try

        ' An empty file and an unreadable one end the same way. The caller cannot tell them apart;
        ' both return False.
        If Not String.IsNullOrEmpty(sItemContent) Then
            oVCard.Load(sItemContent)
            bSuccess = True
        Else
            bSuccess = False
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Loads the contact's vCard from its file and hands it to EWSItemCalendar.AddAttachment, which
    ''' changes the in-memory card. The card is then serialised and the file overwritten at the same
    ''' path. The attach step must come before Serialise, or the written text would not contain the
    ''' attachment. Any exception, including a failed write, turns the result into False.
    ''' </summary>
    Public Shared Function AddAttachment(parentPath As ItemPathDetailsType, ByRef fileAttachment As Protocols.EWS.FileAttachmentType) As Boolean
        Dim bSuccess As Boolean = True
        Try
            ' Fetch the contact details
            Dim oNote As New VCard
            ' When the file is missing or empty, nothing is attached or written and the result is
            ' False.
            If TryGetVCard(parentPath, oNote) Then
                bSuccess = EWSItemCalendar.AddAttachment(oNote, parentPath, fileAttachment)
                Dim sMimeContent = oNote.Serialise(False, True)
                ' The file is overwritten whole with the serialised card, and the write happens
                ' after the attach call whatever flag that call returned.
                System.IO.File.WriteAllText(parentPath.GetMessageFilePath, sMimeContent)
            Else
                bSuccess = False
            End If
        Catch ex As Exception
            bSuccess = False
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Builds at most one attachment: the contact photo, kept base64-encoded in
    ''' PR_ATTACHMENT_CONTACTPHOTO. The result is True only when that property decodes to bytes and
    ''' the photo is appended. lstAttachments is ByRef, so a caller that passes Nothing, as
    ''' SetContactItemProperties does, gets back a new list. ParentId is the encoded item id, and
    ''' bFetchAll decides whether the root item id and change key are filled.
    ''' </summary>
    Public Shared Function GetStoreContactAttachments(ByRef lstAttachments As List(Of Protocols.EWS.AttachmentType),
                                                     oStore As StoreItemBase,
                                                     CylaTiaId As String,
                                                     Optional ParentId As String = Nothing,
                                                     Optional bFetchAll As Boolean = True) As Boolean

        ' The list is created before the early exit, so on return it is never Nothing, even when
        ' no photo is found.
        If lstAttachments Is Nothing Then lstAttachments = New List(Of Protocols.EWS.AttachmentType)
        Dim bHasContacts As Boolean
        ' Attempt to retrieve the contact image.
        ' This contact image is base64 encoded.
        Dim sContactImage As String = oStore.GetProperty(CylaTiaId, "PR_ATTACHMENT_CONTACTPHOTO")
        bHasContacts = False
        ' A missing or empty photo property skips everything below, and the method returns False
        ' with the list unchanged.
        If Not String.IsNullOrEmpty(sContactImage) Then
            ' We are ok.
            Dim ContactImage As New Protocols.EWS.FileAttachmentType
            ContactImage.AttachmentId = New Protocols.EWS.AttachmentIdType
            Dim ParentPathDetails As ItemPathDetailsType
            Dim AttachmentId As String = String.Empty
            ' Build up all the details from the attachment object.
            ParentPathDetails = New ItemPathDetailsType(ParentId)
            ' With bFetchAll False, RootItemId and RootItemChangeKey stay unset, and no change-key
            ' lookup is made against the store.
            If bFetchAll Then
                ContactImage.AttachmentId.RootItemId = ParentId
                If ParentId IsNot Nothing Then
                    ' CType requires oStore to be a StoreItem here; any other StoreItemBase
                    ' throws, and nothing in this method catches it. The last-but-two argument
                    ' passes whether that item's MessageClass is nonzero.
                    ContactImage.AttachmentId.RootItemChangeKey = EWSUtility.GetStoreItemChangeKey(oStore, ParentPathDetails, CType(oStore, StoreItem).MessageClass <> 0, False, Nothing)
                Else
                    ' Without a parent id there is no stored item to read a key from, so the
                    ' current change key is used.
                    ContactImage.AttachmentId.RootItemChangeKey = EWSUtility.GetCurrentChangeKey()
                End If
            End If

            ' The attachment id is the parent's encoded path with the "|photo" suffix. The
            ' item id in CreateCylaTiaItem uses the same path with an empty suffix, so only
            ' the suffix tells the two apart.
            ContactImage.AttachmentId.Id = ParentPathDetails.GetEncodedPath(True, "|photo")
            ' The metadata is fixed: every contact photo is reported as image/jpeg named
            ' ContactPicture.jpg with content id contactphoto, whatever bytes the property holds.
            ContactImage.ContentType = "image/jpeg"
            ContactImage.Name = "ContactPicture.jpg"
            ContactImage.IsContactPhoto = True
            ContactImage.ContentId = "contactphoto"
            ContactImage.LastModifiedTimeSpecified = True
            ' The modified time is the moment of this read in UTC, not a stored value, so it
            ' differs on every request.
            ContactImage.LastModifiedTime = Now.ToUniversalTime
            ContactImage.IsContactPhotoSpecified = True
            ContactImage.IsContactPhoto = True
            ContactImage.IsInlineSpecified = True
            ' Inline is True only when the configured value is exactly 1; any other value gives
            ' False.
            ContactImage.IsInline = EWSConfig.RenderContactDataInline.Value = 1
            Try
                ' Invalid base64 is swallowed and leaves Content as Nothing, which drops the photo
                ' below instead of failing the whole contact.
                ContactImage.Content = PriraTo.TransferEncoding.ConvertFromBase64String(sContactImage)
            Catch ex As Exception
                ContactImage.Content = Nothing
            End Try

            ContactImage.SizeSpecified = False
            ' Size is the decoded byte count. For example, 12 base64 characters without padding
            ' decode to 9 bytes, so Size is 9. Only a photo with content is added and makes the
            ' method return True.
            If ContactImage.Content IsNot Nothing Then
                ContactImage.Size = ContactImage.Content.Length
                ContactImage.SizeSpecified = True
                lstAttachments.Add(ContactImage)
                bHasContacts = True
            Else
                ContactImage.Size = 0
            End If
        End If

        Return bHasContacts
    End Function

    ''' <summary>
    ''' Creates the email display name.
    ''' </summary>
    ''' <param name="sDisplayName">The name of the item.</param>
    ''' <param name="EMailAddress">The email address.</param>
    Public Shared Function GetEmailDisplayName(sDisplayName As String, EMailAddress As String) As String
        ' With a display name the result wraps the address in parentheses, so name "Sales" and
        ' address "addr" give "Sales (addr)". With an empty name, the address alone is returned.
        ' The address is not checked, so an empty one still yields "Sales ()".
        Dim strNameToReturn As String
        If Not String.IsNullOrEmpty(sDisplayName) Then
            strNameToReturn = sDisplayName & " (" & EMailAddress & ")"
        Else
            strNameToReturn = EMailAddress
        End If
        Return strNameToReturn
    End Function

    ''' <summary>
    ''' True when at least one of the five fields (city, country, postal code, state, street) is
    ''' non-empty; for example, an entry with only a postal code counts as populated. The
    ''' non-short-circuit And evaluates all five checks, which is harmless because each is a pure
    ''' test. address must not be Nothing.
    ''' </summary>
    Public Shared Function PhysicalAddressIsPopulated(address As Protocols.EWS.PhysicalAddressDictionaryEntryType) As Boolean
        Dim bIsEmpty As Boolean = String.IsNullOrEmpty(address.City) And _
        String.IsNullOrEmpty(address.CountryOrRegion) And _
        String.IsNullOrEmpty(address.PostalCode) And _
        String.IsNullOrEmpty(address.State) And _
        String.IsNullOrEmpty(address.Street)
        Return Not bIsEmpty
    End Function

    ''' <summary>
    ''' Fills a ContactItemType from the store properties of the item named by pathDetails.FileName.
    ''' The order matters. Names are read first because FileAs is derived from them. DisplayName may
    ''' be backfilled from FileAs before the email names use it. The photo step needs item.ItemId
    ''' already set by the caller. bSuccess is never changed, so the function returns True whenever
    ''' it finishes, and exceptions outside the two date blocks propagate.
    ''' </summary>
    Public Shared Function SetContactItemProperties(ByRef item As Protocols.EWS.ContactItemType, _
                                                    oStore As StoreItemBase, _
                                                    pathDetails As ItemPathDetailsType, _
                                                    itemShape As Protocols.EWS.ItemResponseShapeType, _
                                                    bShowMailboxType As Boolean) As Boolean

        ' Start with the metadata.
        Dim sCylaTiaId As String = pathDetails.FileName
#Region "Get all the properties out of cylatia first in the appropriate place."
        Dim bSuccess As Boolean = True
        With item
            ' Text properties are stored MIME-header encoded (the writers below use
            ' EncodeMIMEHeader with UTF-8), so each one is decoded on the way out.
            .AssistantName = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_ASSISTANT"), "", False, False)
            .CompanyName = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_COMPANY_NAME"), "", False, False)
            item.ContactSourceSpecified = False
            .Department = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_DEPARTMENT_NAME"), "", False, False)
            .DisplayName = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_DISPLAY_NAME"), "", False, False)
            .GivenName = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_GIVEN_NAME"), "", False, False)
            .MiddleName = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_MIDDLE_NAME"), "", False, False)
            .Surname = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_SURNAME"), "", False, False)
            .Nickname = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_NICKNAME"), "", False, False)
            .JobTitle = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_TITLE"), "", False, False)

            ' Last Modified Time
            .LastModifiedTimeSpecified = True
            .LastModifiedTime = StoreIndexUtility.GetStoreItemModifiedDate(oStore, sCylaTiaId, Now.ToUniversalTime)
            ' Get the VCard item.
            Dim VCardContent As String = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_BNP_VCARD"), "", False, False)

            ' MimeContent is produced only when a stored vCard text exists. It is re-encoded with
            ' EncodeTo64 and labelled UTF-8; otherwise MimeContent keeps whatever the item already
            ' held.
            If Not String.IsNullOrEmpty(VCardContent) Then
                .MimeContent = New Protocols.EWS.MimeContentType
                .MimeContent.Value = EWSUtility.EncodeTo64(VCardContent)
                .MimeContent.CharacterSet = "UTF-8"
            End If

            .BusinessHomePage = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_BUSINESS_HOME_PAGE"), "", False, False)
            Dim strMSMessenger = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_MSMESSENGER"), "", False, False)
            ' Attempt to get the msmessenger address.
            If Not String.IsNullOrEmpty(strMSMessenger) Then
                Dim lstIMAddresses = New List(Of Protocols.EWS.ImAddressDictionaryEntryType)
                Dim imaddress = New Protocols.EWS.ImAddressDictionaryEntryType
                imaddress.Key = Protocols.EWS.ImAddressKeyType.ImAddress1
                imaddress.Value = strMSMessenger
                lstIMAddresses.Add(imaddress)
                .ImAddresses = lstIMAddresses.ToArray
            End If

            item.BirthdaySpecified = False
            ' CDate throws on a value that is not a date. The Catch then leaves BirthdaySpecified
            ' False, and so does a value that IsNullDate rejects, so a bad or null birthday is
            ' simply omitted.
            Try
                Dim Birthday = oStore.GetProperty(sCylaTiaId, "PR_BIRTHDAY")
                If Birthday IsNot Nothing AndAlso Not StoreIndexUtility.IsNullDate(CDate(Birthday)) Then
                    item.BirthdaySpecified = True
                    item.Birthday = CDate(Birthday)
                End If
            Catch ex As Exception
                item.BirthdaySpecified = False
            End Try

            item.WeddingAnniversarySpecified = False
            ' The read sits outside the Try, so only the date conversion and null-date check are
            ' guarded for the anniversary.
            Dim AnniversaryObject = oStore.GetProperty(sCylaTiaId, "PR_ANNIVERSARY")
            Try
                If AnniversaryObject IsNot Nothing AndAlso Not StoreIndexUtility.IsNullDate(CDate(AnniversaryObject)) Then
                    item.WeddingAnniversarySpecified = True
                    item.WeddingAnniversary = CDate(AnniversaryObject)
                End If
            Catch ex As Exception
                item.WeddingAnniversarySpecified = False
            End Try

            ' Categories are split on commas without trimming, so "A, B" gives "A" and " B". An
            ' empty property yields an empty array rather than Nothing.
            Dim sCategories = CStr(oStore.GetProperty(sCylaTiaId, "PR_CATEGORIES"))
            If Not String.IsNullOrEmpty(sCategories) Then
                .Categories = sCategories.Split(",")
            Else
                ' Just set it to a zero-value array.
                .Categories = New String() {}
            End If

            ' We do not support the start of the filing settings.
            ' For instance, Last First means that the FileAs property
            ' should be <UserInputLastName>, <UserInputFirstName>.
            item.FileAsMapping = Protocols.EWS.FileAsMappingType.None
            item.FileAsMappingSpecified = False
            Dim sFileAs = ""
            ' FileAs comes from the first rule that gives text. The first is "Surname, GivenName",
            ' used when both are present, with mapping LastCommaFirst. Next comes DisplayName,
            ' then Nickname, and both of those report mapping DisplayName. For example, Surname
            ' "Lee" with no given name and DisplayName "Team" gives FileAs "Team".
            If Not String.IsNullOrEmpty(item.Surname) And Not String.IsNullOrEmpty(item.GivenName) Then
                sFileAs = item.Surname & ", " & item.GivenName
                item.FileAsMapping = Protocols.EWS.FileAsMappingType.LastCommaFirst
                item.FileAsMappingSpecified = True
            End If

            If String.IsNullOrEmpty(sFileAs) Then
                sFileAs = item.DisplayName
                item.FileAsMapping = Protocols.EWS.FileAsMappingType.DisplayName
                item.FileAsMappingSpecified = True
            End If

            ' When every source is empty, sFileAs ends empty, yet the mapping is still reported as
            ' DisplayName and marked specified.
            If String.IsNullOrEmpty(sFileAs) Then
                sFileAs = item.Nickname
                item.FileAsMapping = Protocols.EWS.FileAsMappingType.DisplayName
                item.FileAsMappingSpecified = True
            End If

            ' Subject and FileAs always match. DisplayName is overwritten only when empty, so it
            ' can end up holding the surname-first form or the nickname.
            item.Subject = sFileAs
            item.FileAs = sFileAs
            If String.IsNullOrEmpty(item.DisplayName) Then item.DisplayName = sFileAs
            ' Try to get all the attachments.
            If item.ItemId IsNot Nothing Then
                Dim lstAttachments As List(Of Protocols.EWS.AttachmentType) = Nothing
                If EWSItemContact.GetStoreContactAttachments(lstAttachments, oStore, sCylaTiaId, item.ItemId.Id, False) Then
                    item.HasAttachmentsSpecified = True
                    item.HasAttachments = True
                    item.Attachments = lstAttachments.ToArray
                    .HasPicture = True
                End If
            End If

            ' The list from GetStoreContactAttachments holds only the photo, so a single
            ' attachment is taken as the picture and its bytes are copied into Photo.
            If item.HasAttachments Then
                If item.Attachments.Count = 1 Then
                    Dim photo As Protocols.EWS.FileAttachmentType
                    photo = CType(item.Attachments.FirstOrDefault, Protocols.EWS.FileAttachmentType)
                    If photo IsNot Nothing Then
                        ' We are ok.
                        item.Photo = photo.Content
                    End If
                End If
            End If

            ' Get the primary eMail address from the cache.
            Dim EmailAddressPrimary As String = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_EMAIL_ADDRESS"), "", False, False)
            Dim DisplayName As String = .DisplayName
            ' Now that we have got all our physical/email addresses, we can populate the EmailAddresses object.
            Dim lstAddresses = New List(Of Protocols.EWS.EmailAddressDictionaryEntryType)
            ' Address1 joins the list only when it passes IsValidEmailAddress, while Address2 and
            ' Address3 need only to be non-empty. The list keeps the order 1, 2, 3, and each Name
            ' follows GetEmailDisplayName with the possibly backfilled DisplayName.
            Dim Address1 = New Protocols.EWS.EmailAddressDictionaryEntryType
            Address1.MailboxTypeSpecified = bShowMailboxType
            Address1.MailboxType = Protocols.EWS.MailboxTypeType.Contact
            Address1.Key = Protocols.EWS.EmailAddressKeyType.EmailAddress1
            Address1.RoutingType = "SMTP"
            Address1.Value = EmailAddressPrimary
            Address1.Name = GetEmailDisplayName(.DisplayName, Address1.Value)
            If EWSUtility.IsValidEmailAddress(Address1.Value) Then lstAddresses.Add(Address1)

            Dim Address2 = New Protocols.EWS.EmailAddressDictionaryEntryType
            Address2.Key = Protocols.EWS.EmailAddressKeyType.EmailAddress2
            Address2.MailboxTypeSpecified = bShowMailboxType
            Address2.MailboxType = Protocols.EWS.MailboxTypeType.Contact
            Address2.RoutingType = "SMTP"
            Address2.Value = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_BNP_EMail2Address"), "", False, False)
            ' If the primary address is invalid, set this address as the primary.
            If Not EWSUtility.IsValidEmailAddress(EmailAddressPrimary) Then EmailAddressPrimary = Address2.Value
            Address2.Name = GetEmailDisplayName(.DisplayName, Address2.Value)
            If Not String.IsNullOrEmpty(Address2.Value) Then lstAddresses.Add(Address2)

            Dim Address3 = New Protocols.EWS.EmailAddressDictionaryEntryType
            Address3.Key = Protocols.EWS.EmailAddressKeyType.EmailAddress3
            Address3.MailboxType = Protocols.EWS.MailboxTypeType.Contact
            Address3.MailboxTypeSpecified = bShowMailboxType
            Address3.RoutingType = "SMTP"
            Address3.Value = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_BNP_EMail3Address"), "", False, False)
            ' If the primary address is invalid, set this address as the primary.
            If Not EWSUtility.IsValidEmailAddress(EmailAddressPrimary) Then EmailAddressPrimary = Address3.Value
            Address3.Name = GetEmailDisplayName(.DisplayName, Address3.Value)
            If Not String.IsNullOrEmpty(Address3.Value) Then lstAddresses.Add(Address3)

            .EmailAddresses = lstAddresses.ToArray

            .CompleteName = New Protocols.EWS.CompleteNameType
            ' Title is the only CompleteName part read from its own property; the rest are copied
            ' from fields already set on the item, including Initials, which this method never
            ' fills.
            .CompleteName.Title = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_DISPLAY_NAME_PREFIX"), "", False, False)
            .CompleteName.MiddleName = .MiddleName
            .CompleteName.FirstName = .GivenName
            ' We cannot have both firstname &  lastname emptied
            ' This is a bug in outlook (saving empty string)
            .CompleteName.LastName = .Surname
            .CompleteName.FullName = .DisplayName
            .CompleteName.Nickname = .Nickname
            .CompleteName.Initials = .Initials
            ' When both first and last name are empty, FirstName takes the first non-empty value
            ' in this order: DisplayName, then FileAs, then the chosen primary email, and finally
            ' the literal "(No Name)". CompleteName therefore always carries some name.
            If String.IsNullOrEmpty(.CompleteName.FirstName) And String.IsNullOrEmpty(.CompleteName.LastName) Then
                .CompleteName.FirstName = item.DisplayName
                If String.IsNullOrEmpty(.CompleteName.FirstName) Then .CompleteName.FirstName = sFileAs
                If String.IsNullOrEmpty(.CompleteName.FirstName) Then .CompleteName.FirstName = EmailAddressPrimary
                If String.IsNullOrEmpty(.CompleteName.FirstName) Then .CompleteName.FirstName = "(No Name)"
            End If

            ' Populate the physical addresses object.
            Dim lstPhysicalAddresses = New List(Of Protocols.EWS.PhysicalAddressDictionaryEntryType)
            ' Home, Business and Other addresses are built from three parallel property sets. Each
            ' one is kept only if PhysicalAddressIsPopulated, so an address with every field empty
            ' is left out.
            Dim HomeAddress = New Protocols.EWS.PhysicalAddressDictionaryEntryType
            HomeAddress.Key = Protocols.EWS.PhysicalAddressKeyType.Home
            HomeAddress.Street = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_HOME_STREET_ADDRESS"), "", False, False)
            HomeAddress.City = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_HOME_LOCALITY"), "", False, False)
            HomeAddress.CountryOrRegion = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_HOME_COUNTRY"), "", False, False)
            HomeAddress.State = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_HOME_STATE_OR_PROVINCE"), "", False, False)
            HomeAddress.PostalCode = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_HOME_POSTAL_CODE"), "", False, False)
            If PhysicalAddressIsPopulated(HomeAddress) Then lstPhysicalAddresses.Add(HomeAddress)

            Dim BusinessAddress = New Protocols.EWS.PhysicalAddressDictionaryEntryType
            BusinessAddress.Key = Protocols.EWS.PhysicalAddressKeyType.Business
            BusinessAddress.Street = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_STREET_ADDRESS"), "", False, False)
            BusinessAddress.City = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_LOCALITY"), "", False, False)
            BusinessAddress.CountryOrRegion = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_COUNTRY"), "", False, False)
            BusinessAddress.State = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_STATE_OR_PROVINCE"), "", False, False)
            BusinessAddress.PostalCode = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_POSTAL_CODE"), "", False, False)
            If PhysicalAddressIsPopulated(BusinessAddress) Then lstPhysicalAddresses.Add(BusinessAddress)

            Dim OtherAddress = New Protocols.EWS.PhysicalAddressDictionaryEntryType
            OtherAddress.Key = Protocols.EWS.PhysicalAddressKeyType.Other
            OtherAddress.Street = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_OTHER_STREET_ADDRESS"), "", False, False)
            OtherAddress.City = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_OTHER_LOCALITY"), "", False, False)
            OtherAddress.CountryOrRegion = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_OTHER_COUNTRY"), "", False, False)
            OtherAddress.State = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_OTHER_STATE_OR_PROVINCE"), "", False, False)
            OtherAddress.PostalCode = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_OTHER_POSTAL_CODE"), "", False, False)
            If PhysicalAddressIsPopulated(OtherAddress) Then lstPhysicalAddresses.Add(OtherAddress)

            .PhysicalAddresses = lstPhysicalAddresses.ToArray

            ' Companies always has exactly one element, the decoded company name, which may be
            ' empty.
            Dim lstCompanies = New List(Of String)
            lstCompanies.Add(PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_COMPANY_NAME"), "", False, False))
            .Companies = lstCompanies.ToArray
            .CompanyName = PriraTo.TransferEncoding.DecodeMIMEHeader(oStore.GetProperty(sCylaTiaId, "PR_COMPANY_NAME"), "", False, False)

            ' Five phone keys are read. AddPhoneNumber drops the empty ones, so PhoneNumbers holds
            ' only numbers that exist, in the order home, mobile, business, pager, fax.
            Dim lstPhoneNumbers = New List(Of Protocols.EWS.PhoneNumberDictionaryEntryType)
            AddPhoneNumber(lstPhoneNumbers, Protocols.EWS.PhoneNumberKeyType.HomePhone, CStr(oStore.GetProperty(sCylaTiaId, "PR_HOME_TELEPHONE_NUMBER")))
            AddPhoneNumber(lstPhoneNumbers, Protocols.EWS.PhoneNumberKeyType.MobilePhone, CStr(oStore.GetProperty(sCylaTiaId, "PR_CELLULAR_TELEPHONE_NUMBER")))
            AddPhoneNumber(lstPhoneNumbers, Protocols.EWS.PhoneNumberKeyType.BusinessPhone, CStr(oStore.GetProperty(sCylaTiaId, "PR_OFFICE_TELEPHONE_NUMBER")))
            AddPhoneNumber(lstPhoneNumbers, Protocols.EWS.PhoneNumberKeyType.Pager, CStr(oStore.GetProperty(sCylaTiaId, "PR_PAGER_TELEPHONE_NUMBER")))
            AddPhoneNumber(lstPhoneNumbers, Protocols.EWS.PhoneNumberKeyType.BusinessFax, CStr(oStore.GetProperty(sCylaTiaId, "PR_BUSINESS_FAX_NUMBER")))
            .PhoneNumbers = lstPhoneNumbers.ToArray

            ' Now set the body type.
            Dim sNote = CStr(oStore.GetProperty(sCylaTiaId, "PR_NOTE_UNICODE"))
#End Region
            ' If the item shape is not set or has it explicitly set....
            Dim bSetBodyContent As Boolean = True
            ' With bSetBodyContent set to True, this condition holds for every itemShape, so a
            ' body is built on every call and only its format depends on the shape.
            If itemShape Is Nothing OrElse (itemShape.BodyTypeSpecified Or bSetBodyContent) Then
                Dim bodyType = New Protocols.EWS.BodyType
                If itemShape IsNot Nothing Then
                    ' A requested HTML body converts the plain note with TextToHtml. Text and any
                    ' other requested type, such as Best, return the note as plain text.
                    Select Case itemShape.BodyType
                        Case Protocols.EWS.BodyTypeResponseType.Text
                            bodyType.Value = sNote
                            bodyType.BodyType1 = Protocols.EWS.BodyTypeType.Text
                        Case Protocols.EWS.BodyTypeResponseType.HTML
                            bodyType.Value = EWSItemBase.TextToHtml(sNote)
                            bodyType.BodyType1 = Protocols.EWS.BodyTypeType.HTML
                        Case Else
                            bodyType.Value = sNote
                            bodyType.BodyType1 = Protocols.EWS.BodyTypeType.Text
                    End Select
                Else
                    ' Set it to text.
                    bodyType.Value = sNote
                    bodyType.BodyType1 = Protocols.EWS.BodyTypeType.Text
                End If
                ' The whole note is always returned, so the body is never marked truncated.
                bodyType.IsTruncated = False
                bodyType.IsTruncatedSpecified = True
                .Body = bodyType
            End If
            ' Add the extended properties.
            Dim lstExtendedProperties As New List(Of Protocols.EWS.ExtendedPropertyType)
            If Not String.IsNullOrEmpty(Address1.Value) Then
                EWSUtility.AddExtendedPropertyId(lstExtendedProperties, 32900, _
                               Protocols.EWS.MapiPropertyTypeType.String, _
                               Address1.Value, _
                               True, _
                               Protocols.EWS.DistinguishedPropertySetType.Address, _
                               "")
            End If

            If Not String.IsNullOrEmpty(Address2.Value) Then
                EWSUtility.AddExtendedPropertyId(lstExtendedProperties, 32916, _
                               Protocols.EWS.MapiPropertyTypeType.String, _
                               Address2.Value, _
                               True, _
                               Protocols.EWS.DistinguishedPropertySetType.Address, _
                               "")
            End If

            If Not String.IsNullOrEmpty(Address3.Value) Then
                EWSUtility.AddExtendedPropertyId(lstExtendedProperties, 32932, _
                               Protocols.EWS.MapiPropertyTypeType.String, _
                               Address3.Value, _
                               True, _
                               Protocols.EWS.DistinguishedPropertySetType.Address, _
                               "")
            End If

            ' Also add the has picture extended property.
            EWSUtility.AddExtendedPropertyId(lstExtendedProperties, CInt("32789"), _
                                   Protocols.EWS.MapiPropertyTypeType.Boolean, _
                                   item.HasPicture, _
                                   True, _
                                   Protocols.EWS.DistinguishedPropertySetType.Address, _
                                   "")
            .ExtendedProperty = lstExtendedProperties.ToArray

        End With

        Return bSuccess
    End Function

    ''' <summary>
    ''' Writes the one store property named by PropertyItem.FieldURI from the contact in item. A
    ''' delete passes Nothing, and a fresh ContactItemType takes its place, so the written value is
    ''' that empty contact's field. Each handled string field uses EncodeMIMEHeader with UTF-8 so
    ''' the reader can decode it. When item is not a ContactItemType, Contact is Nothing and the
    ''' field access throws. Exceptions are swallowed and the result is True in every case.
    ''' </summary>
    Private Shared Function SetContactUnindexedProperty(oStoreItem As StoreItem,
                                                        sStoreItemId As String,
                                                        PropertyItem As Protocols.EWS.PathToUnindexedFieldType,
                                                        item As Protocols.EWS.ItemType) As Boolean

        If item Is Nothing Then item = New Protocols.EWS.ContactItemType
        Dim bAppliedValue As Boolean = True
        Try
            ' We are ok to do the conversion.
            Dim Contact As Protocols.EWS.ContactItemType = Nothing
            Contact = TryCast(item, Protocols.EWS.ContactItemType)
            Dim bFullDelete As Boolean = False
            ' if we are doing a full property set.
            If bFullDelete Or PropertyItem.FieldURI = Protocols.EWS.UnindexedFieldURIType.contactsAssistantName Then
                oStoreItem.SetProperty(sStoreItemId, _
                                       "PR_ASSISTANT", _
                                       PriraTo.TransferEncoding.EncodeMIMEHeader(Contact.AssistantName, "UTF-8", False, False), _
                                       -1)

            End If
            If bFullDelete Or PropertyItem.FieldURI = Protocols.EWS.UnindexedFieldURIType.contactsCompanyName Then
                oStoreItem.SetProperty(sStoreItemId, _
                                       "PR_COMPANY_NAME", _
                                       PriraTo.TransferEncoding.EncodeMIMEHeader(Contact.CompanyName, "UTF-8", False, False), _
                                       -1)
            End If

            If bFullDelete Or PropertyItem.FieldURI = Protocols.EWS.UnindexedFieldURIType.contactsDepartment Then
                oStoreItem.SetProperty(sStoreItemId, _
                                       "PR_DEPARTMENT_NAME", _
                                       PriraTo.TransferEncoding.EncodeMIMEHeader(Contact.Department, "UTF-8", False, False), _
                                       -1)
            End If

            If bFullDelete Or PropertyItem.FieldURI = Protocols.EWS.UnindexedFieldURIType.contactsDisplayName Then
                oStoreItem.SetProperty(sStoreItemId, _
                                       "PR_DISPLAY_NAME", _
                                       PriraTo.TransferEncoding.EncodeMIMEHeader(Contact.DisplayName, "UTF-8", False, False), _
                                       -1)
            End If

            If bFullDelete Or PropertyItem.FieldURI = Protocols.EWS.UnindexedFieldURIType.contactsGivenName Then
                oStoreItem.SetProperty(sStoreItemId, _
                                       "PR_GIVEN_NAME", _
                                       PriraTo.TransferEncoding.EncodeMIMEHeader(Contact.GivenName, "UTF-8", False, False), _
                                       -1)

            End If

            If bFullDelete Or PropertyItem.FieldURI = Protocols.EWS.UnindexedFieldURIType.contactsMiddleName Then
                oStoreItem.SetProperty(sStoreItemId, _
                                       "PR_MIDDLE_NAME", _
                                       PriraTo.TransferEncoding.EncodeMIMEHeader(Contact.MiddleName, "UTF-8", False, False), _
                                       -1)
            End If


            If bFullDelete Or PropertyItem.FieldURI = Protocols.EWS.UnindexedFieldURIType.contactsSurname Then
                oStoreItem.SetProperty(sStoreItemId, _
                                       "PR_SURNAME", _
                                       PriraTo.TransferEncoding.EncodeMIMEHeader(Contact.Surname, "UTF-8", False, False), _
                                       -1)

            End If

            If bFullDelete Or PropertyItem.FieldURI = Protocols.EWS.UnindexedFieldURIType.contactsNickname Then
                oStoreItem.SetProperty(sStoreItemId, _
                                       "PR_NICKNAME", _
                                       PriraTo.TransferEncoding.EncodeMIMEHeader(Contact.Nickname, "UTF-8", False, False), _
                                       -1)

            End If

            If bFullDelete Or PropertyItem.FieldURI = Protocols.EWS.UnindexedFieldURIType.contactsJobTitle Then
                oStoreItem.SetProperty(sStoreItemId, _
                                       "PR_TITLE", _
                                       PriraTo.TransferEncoding.EncodeMIMEHeader(Contact.JobTitle, "UTF-8", False, False), _
                                       -1)
            End If

            If bFullDelete Or PropertyItem.FieldURI = Protocols.EWS.UnindexedFieldURIType.contactsBusinessHomePage Then
                oStoreItem.SetProperty(sStoreItemId, _
                                       "PR_BUSINESS_HOME_PAGE", _
                                       PriraTo.TransferEncoding.EncodeMIMEHeader(Contact.BusinessHomePage, "UTF-8", False, False), _
                                       -1)
            End If


            ' Of the complete name, only Title is stored, as PR_DISPLAY_NAME_PREFIX. Nothing is
            ' written when CompleteName is Nothing, which is the case for a delete.
            If bFullDelete Or PropertyItem.FieldURI = Protocols.EWS.UnindexedFieldURIType.contactsCompleteName Then
                If Contact.CompleteName IsNot Nothing Then
                    oStoreItem.SetProperty(sStoreItemId, _
                                           "PR_DISPLAY_NAME_PREFIX", _
                                           PriraTo.TransferEncoding.EncodeMIMEHeader(Contact.CompleteName.Title, "UTF-8", False, False), _
                                           -1)

                End If
            End If

            If bFullDelete Or PropertyItem.FieldURI = Protocols.EWS.UnindexedFieldURIType.contactsBirthday Then
                ' The birthday is written whether or not it was marked specified. On a delete, the
                ' fresh contact's Birthday holds Date's default value, and that is what gets
                ' stored. The Specified flag changes only the request object, after the write.
                oStoreItem.SetProperty(sStoreItemId, _
                                       "PR_BIRTHDAY", _
                                       Contact.Birthday, _
                                       -1)
                Contact.BirthdaySpecified = True
            End If

            If bFullDelete Or PropertyItem.FieldURI = Protocols.EWS.UnindexedFieldURIType.contactsWeddingAnniversary Then
                Contact.WeddingAnniversarySpecified = True
                oStoreItem.SetProperty(sStoreItemId, _
                                       "PR_ANNIVERSARY", _
                                       Contact.WeddingAnniversary, _
                                       -1)
            End If

            ' Update the mail body.
            If bFullDelete Or PropertyItem.FieldURI = Protocols.EWS.UnindexedFieldURIType.itemBody Then
                ' The body is taken from item itself rather than Contact, so this branch runs even
                ' when item is not a ContactItemType. On a delete, the fresh contact has no Body.
                EWSItemBase.SetCylaTiaBodyProperty(oStoreItem, sStoreItemId, item.Body, True)
            End If
        Catch ex As Exception
            ' Do Nothing 
        End Try

        Return bAppliedValue
    End Function

    Private Shared Function SetPhoneNumberDictionaryEntryValue(oStoreItem As StoreItem, ByVal sStoreItemId As String, ByVal item As Protocols.EWS.PhoneNumberDictionaryEntryType, ByVal sValue As String) As Boolean
        Dim bSuccess As Boolean = True
        Return bSuccess
    End Function

    ''' <summary>
    ''' With bClear, all three email slots are blanked first. Each entry then overwrites the slot
    ''' its key names, so a later duplicate key wins and unknown keys are ignored. Values are
    ''' written as given, without MIME-header encoding, and a Nothing array writes nothing beyond
    ''' the optional clear. The result is True in every case.
    ''' </summary>
    Public Shared Function SetEmailAddresses(oStoreItem As StoreItem, ByVal sStoreItemId As String, ByVal addresses As Protocols.EWS.EmailAddressDictionaryEntryType(), Optional bClear As Boolean = False) As Boolean
        Dim bSuccess As Boolean = True
        ' Clear the email addresses.
        If bClear Then
            oStoreItem.SetProperty(sStoreItemId, "PR_EMAIL_ADDRESS", "", -1)
            oStoreItem.SetProperty(sStoreItemId, "PR_BNP_EMail2Address", "", -1)
            oStoreItem.SetProperty(sStoreItemId, "PR_BNP_EMail3Address", "", -1)
        End If
        If addresses IsNot Nothing Then
            For Each addr In addresses
                Select Case addr.Key
                    Case Protocols.EWS.EmailAddressKeyType.EmailAddress1
                        ' Primary email address.
                        oStoreItem.SetProperty(sStoreItemId, "PR_EMAIL_ADDRESS", addr.Value, -1)
                    Case Protocols.EWS.EmailAddressKeyType.EmailAddress2
                        oStoreItem.SetProperty(sStoreItemId, "PR_BNP_EMail2Address", addr.Value, -1)
                    Case Protocols.EWS.EmailAddressKeyType.EmailAddress3
                        oStoreItem.SetProperty(sStoreItemId, "PR_BNP_EMail3Address", addr.Value, -1)
                End Select
            Next
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Writes one address component, chosen by field, for every entry, routed by its Home, Business
    ''' or Other key. For example, field City with Home and Business entries writes PR_HOME_LOCALITY
    ''' and PR_LOCALITY. Postal codes are stored raw; the other components are MIME-header encoded.
    ''' A field outside the five handled cases writes nothing and returns False. For the handled
    ''' ones, addresses must not be Nothing, because For Each would throw.
    ''' </summary>
    Public Shared Function SetPhysicalAddress(oStoreItem As StoreItem, ByVal sStoreItemId As String, ByVal addresses As Protocols.EWS.PhysicalAddressDictionaryEntryType(), ByVal field As Protocols.EWS.DictionaryURIType, Optional bClear As Boolean = False) As Boolean
        Dim bSuccess As Boolean = True
        Select Case field
            Case Protocols.EWS.DictionaryURIType.contactsPhysicalAddressCity
                For Each addr In addresses
                    Select Case addr.Key
                        Case Protocols.EWS.PhysicalAddressKeyType.Business
                            oStoreItem.SetProperty(sStoreItemId, "PR_LOCALITY", PriraTo.TransferEncoding.EncodeMIMEHeader(addr.City, "UTF-8", False, False), -1)
                        Case Protocols.EWS.PhysicalAddressKeyType.Home
                            oStoreItem.SetProperty(sStoreItemId, "PR_HOME_LOCALITY", PriraTo.TransferEncoding.EncodeMIMEHeader(addr.City, "UTF-8", False, False), -1)
                        Case Protocols.EWS.PhysicalAddressKeyType.Other
                            oStoreItem.SetProperty(sStoreItemId, "PR_OTHER_LOCALITY", PriraTo.TransferEncoding.EncodeMIMEHeader(addr.City, "UTF-8", False, False), -1)
                    End Select

                Next

            Case Protocols.EWS.DictionaryURIType.contactsPhysicalAddressCountryOrRegion
                For Each addr In addresses
                    Select Case addr.Key
                        Case Protocols.EWS.PhysicalAddressKeyType.Business
                            oStoreItem.SetProperty(sStoreItemId, "PR_COUNTRY", PriraTo.TransferEncoding.EncodeMIMEHeader(addr.CountryOrRegion, "UTF-8", False, False), -1)
                        Case Protocols.EWS.PhysicalAddressKeyType.Home
                            oStoreItem.SetProperty(sStoreItemId, "PR_HOME_COUNTRY", PriraTo.TransferEncoding.EncodeMIMEHeader(addr.CountryOrRegion, "UTF-8", False, False), -1)
                        Case Protocols.EWS.PhysicalAddressKeyType.Other
                            oStoreItem.SetProperty(sStoreItemId, "PR_OTHER_COUNTRY", PriraTo.TransferEncoding.EncodeMIMEHeader(addr.CountryOrRegion, "UTF-8", False, False), -1)
                    End Select

                Next

            Case Protocols.EWS.DictionaryURIType.contactsPhysicalAddressPostalCode
                For Each addr In addresses
                    Select Case addr.Key
                        Case Protocols.EWS.PhysicalAddressKeyType.Business
                            oStoreItem.SetProperty(sStoreItemId, "PR_POSTAL_CODE", addr.PostalCode, -1)
                        Case Protocols.EWS.PhysicalAddressKeyType.Home
                            oStoreItem.SetProperty(sStoreItemId, "PR_HOME_POSTAL_CODE", addr.PostalCode, -1)
                        Case Protocols.EWS.PhysicalAddressKeyType.Other
                            oStoreItem.SetProperty(sStoreItemId, "PR_OTHER_POSTAL_CODE", addr.PostalCode, -1)
                    End Select
                Next
            Case Protocols.EWS.DictionaryURIType.contactsPhysicalAddressState
                For Each addr In addresses
                    Select Case addr.Key
                        Case Protocols.EWS.PhysicalAddressKeyType.Business
                            oStoreItem.SetProperty(sStoreItemId, "PR_STATE_OR_PROVINCE", PriraTo.TransferEncoding.EncodeMIMEHeader(addr.State, "UTF-8", False, False), -1)
                        Case Protocols.EWS.PhysicalAddressKeyType.Home
                            oStoreItem.SetProperty(sStoreItemId, "PR_HOME_STATE_OR_PROVINCE", PriraTo.TransferEncoding.EncodeMIMEHeader(addr.State, "UTF-8", False, False), -1)
                        Case Protocols.EWS.PhysicalAddressKeyType.Other
                            oStoreItem.SetProperty(sStoreItemId, "PR_OTHER_STATE_OR_PROVINCE", PriraTo.TransferEncoding.EncodeMIMEHeader(addr.State, "UTF-8", False, False), -1)
                    End Select
                Next
            Case Protocols.EWS.DictionaryURIType.contactsPhysicalAddressStreet
                For Each addr In addresses
                    Select Case addr.Key
                        Case Protocols.EWS.PhysicalAddressKeyType.Business
                            oStoreItem.SetProperty(sStoreItemId, "PR_STREET_ADDRESS", PriraTo.TransferEncoding.EncodeMIMEHeader(addr.Street, "UTF-8", False, False), -1)
                        Case Protocols.EWS.PhysicalAddressKeyType.Home
                            oStoreItem.SetProperty(sStoreItemId, "PR_HOME_STREET_ADDRESS", PriraTo.TransferEncoding.EncodeMIMEHeader(addr.Street, "UTF-8", False, False), -1)
                        Case Protocols.EWS.PhysicalAddressKeyType.Other
                            oStoreItem.SetProperty(sStoreItemId, "PR_OTHER_STREET_ADDRESS", PriraTo.TransferEncoding.EncodeMIMEHeader(addr.Street, "UTF-8", False, False), -1)
                    End Select
                Next

            Case Else
                bSuccess = False
        End Select
        Return bSuccess
    End Function

    ''' <summary>
    ''' Writes PR_MSMESSENGER, MIME-header encoded, for entries keyed ImAddress1 or ImAddress2;
    ''' other keys are ignored, and a Nothing array writes nothing.
    ''' </summary>
    Public Shared Function SetIMAddresses(oStoreItem As StoreItem, ByVal sStoreItemId As String, ByVal ImAddresses As Protocols.EWS.ImAddressDictionaryEntryType(), Optional bClear As Boolean = False) As Boolean
        Dim bSuccess As Boolean = True
        If ImAddresses IsNot Nothing Then
            For Each addr In ImAddresses
                Select Case addr.Key
                    Case Protocols.EWS.ImAddressKeyType.ImAddress1
                        ' Primary IM address.
                        oStoreItem.SetProperty(sStoreItemId, "PR_MSMESSENGER", PriraTo.TransferEncoding.EncodeMIMEHeader(addr.Value, "UTF-8", False, False), -1)
                    Case Protocols.EWS.ImAddressKeyType.ImAddress2
                        oStoreItem.SetProperty(sStoreItemId, "PR_MSMESSENGER", PriraTo.TransferEncoding.EncodeMIMEHeader(addr.Value, "UTF-8", False, False), -1)
                End Select
            Next
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Each of the five supported keys writes its own store property, with the value as given;
    ''' other keys fall through to the empty Case Else. When a key repeats, the last entry wins, and
    ''' a Nothing array writes nothing.
    ''' </summary>
    Public Shared Function SetPhoneNumbers(oStoreItem As StoreItem, ByVal sStoreItemId As String, ByVal phoneNumbers As Protocols.EWS.PhoneNumberDictionaryEntryType(), Optional bClear As Boolean = False) As Boolean
        Dim bSuccess As Boolean = True
        If phoneNumbers IsNot Nothing Then
            For Each No In phoneNumbers
                Select Case No.Key
                    Case Protocols.EWS.PhoneNumberKeyType.HomePhone
                        ' Home phone number.
                        oStoreItem.SetProperty(sStoreItemId, "PR_HOME_TELEPHONE_NUMBER", No.Value, -1)
                    Case Protocols.EWS.PhoneNumberKeyType.MobilePhone
                        ' Mobile phone number.
                        oStoreItem.SetProperty(sStoreItemId, "PR_CELLULAR_TELEPHONE_NUMBER", No.Value, -1)
                    Case Protocols.EWS.PhoneNumberKeyType.BusinessPhone
                        oStoreItem.SetProperty(sStoreItemId, "PR_OFFICE_TELEPHONE_NUMBER", No.Value, -1)
                    Case Protocols.EWS.PhoneNumberKeyType.Pager
                        oStoreItem.SetProperty(sStoreItemId, "PR_PAGER_TELEPHONE_NUMBER", No.Value, -1)
                    Case Protocols.EWS.PhoneNumberKeyType.BusinessFax
                        oStoreItem.SetProperty(sStoreItemId, "PR_BUSINESS_FAX_NUMBER", No.Value, -1)
                    Case Else

                End Select
            Next
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Applies one indexed (dictionary) field change. SetPhysicalAddress runs first whenever Item
    ''' is present. For non-address URIs it writes nothing and returns False, and for address URIs
    ''' Contact.PhysicalAddresses must be set. For a delete, where Item is Nothing, a one-entry
    ''' dictionary with an empty value is built for the key in FieldIndex, so only that slot is
    ''' blanked. Exceptions are swallowed and the result is True in every case.
    ''' </summary>
    Private Shared Function SetContactIndexedProperty(oStoreItem As StoreItem, _
                                                      sStoreItemId As String, _
                                                      PropertyItem As Protocols.EWS.PathToIndexedFieldType, _
                                                      Item As Protocols.EWS.ItemType) As Boolean

        ' Attempt to get the contact item.
        Dim bSuccess As Boolean = True
        Try
            ' We are ok to do the conversion.
            Dim Contact As Protocols.EWS.ContactItemType = Nothing
            Contact = TryCast(Item, Protocols.EWS.ContactItemType)
            ' These are all deal with presence of items by the dictionary key.
            ' As this dictionary contains only the values to be deleted or updated, we do not differentiate between the two cases.
            If Item IsNot Nothing Then
                SetPhysicalAddress(oStoreItem, sStoreItemId, Contact.PhysicalAddresses, PropertyItem.FieldURI, False)
            End If

            Select Case PropertyItem.FieldURI
                Case Protocols.EWS.DictionaryURIType.contactsEmailAddress
                    ' Add a blank value.
                    If Item Is Nothing Then
                        Item = New Protocols.EWS.ContactItemType
                        Contact = CType(Item, Protocols.EWS.ContactItemType)
                        Try
                            ' Enum.Parse turns FieldIndex into the key. For example,
                            ' "EmailAddress2" builds an entry that blanks PR_BNP_EMail2Address. If
                            ' parsing fails, EmailAddresses stays Nothing and SetEmailAddresses
                            ' writes nothing.
                            Contact.EmailAddresses = {New Protocols.EWS.EmailAddressDictionaryEntryType With {.Key = System.Enum.Parse(GetType(Protocols.EWS.EmailAddressKeyType), PropertyItem.FieldIndex),
                                                                                                             .Value = ""}}
                            ' we need to zero this field out so EWS knows we are deleting the field.
                        Catch ex As Exception
                            Item = Nothing ' Cannot create the type.
                        End Try

                    End If
                    SetEmailAddresses(oStoreItem, sStoreItemId, Contact.EmailAddresses, False)
                Case Protocols.EWS.DictionaryURIType.contactsImAddress
                    If Item Is Nothing Then
                        Item = New Protocols.EWS.ContactItemType
                        Contact = CType(Item, Protocols.EWS.ContactItemType)
                    End If
                    ' Add a blank value.
                    If Contact.ImAddresses Is Nothing Then
                        Try
                            Contact.ImAddresses = {New Protocols.EWS.ImAddressDictionaryEntryType With {.Key = Protocols.EWS.ImAddressKeyType.ImAddress1, _
                                                                                                        .Value = ""}}
                            ' we need to zero this field out so EWS knows we are deleting the field.
                        Catch ex As Exception
                            Item = Nothing ' Cannot create the type.
                        End Try
                    End If
                    SetIMAddresses(oStoreItem, sStoreItemId, Contact.ImAddresses, False)
                Case Protocols.EWS.DictionaryURIType.contactsPhoneNumber
                    ' Add a blank value.
                    If Item Is Nothing Then
                        Item = New Protocols.EWS.ContactItemType
                        Contact = CType(Item, Protocols.EWS.ContactItemType)
                        Try
                            ' For example, a delete with FieldIndex "MobilePhone" produces a
                            ' MobilePhone entry with an empty value, which SetPhoneNumbers writes
                            ' to PR_CELLULAR_TELEPHONE_NUMBER. A failed parse clears Item and
                            ' skips the write.
                            Contact.PhoneNumbers = {New Protocols.EWS.PhoneNumberDictionaryEntryType With {.Key = System.Enum.Parse(GetType(Protocols.EWS.PhoneNumberKeyType), PropertyItem.FieldIndex), _
                                                                                                           .Value = ""}}
                            ' we need to zero this field out so EWS knows we are deleting the field.
                        Catch ex As Exception
                            Item = Nothing ' Cannot create the type.
                        End Try

                    End If
                    If Item IsNot Nothing Then
                        SetPhoneNumbers(oStoreItem, sStoreItemId, Contact.PhoneNumbers, False)
                    End If
            End Select
        Catch ex As Exception
            ' Do nothing
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Applies each change in array order to the item named by pathDetails.FileName, so a later
    ''' change to the same field overwrites an earlier one. Types are matched exactly with GetType
    ''' Is, so derived change or path types are skipped. Set changes pass the carried item, deletes
    ''' pass Nothing, and append changes do nothing. No Save call is made here, and ItemChanges must
    ''' not be Nothing.
    ''' </summary>
    Public Shared Function UpdateCylaTiaItemProperties(ItemChanges() As Protocols.EWS.ChangeDescriptionType, _
                                      oStoreItem As StoreItem, _
                                      pathDetails As ItemPathDetailsType) As Boolean
        Dim bSuccess As Boolean = True
        Dim sItemClass As String = EWSUtility.GetDefaultItemClass(pathDetails)
        Dim sCylaTiaItemId As String = pathDetails.FileName
        ' Now we will iterate through the item changes.

        For Each change As Protocols.EWS.ItemChangeDescriptionType In ItemChanges
            ' Set the item...
            If change.GetType Is GetType(Protocols.EWS.SetItemFieldType) Then
                Dim setItem As Protocols.EWS.SetItemFieldType
                setItem = CType(change, Protocols.EWS.SetItemFieldType)
                If change.Item.GetType Is GetType(Protocols.EWS.PathToUnindexedFieldType) Then
                    Dim PropertyItem As Protocols.EWS.PathToUnindexedFieldType = Nothing
                    PropertyItem = CType(change.Item, Protocols.EWS.PathToUnindexedFieldType)
                    ' The new value travels in setItem.Item1; the handler copies just the field
                    ' named by the path from it.
                    SetContactUnindexedProperty(oStoreItem, sCylaTiaItemId, PropertyItem, setItem.Item1)
                ElseIf change.Item.GetType Is GetType(Protocols.EWS.PathToIndexedFieldType) Then
                    SetContactIndexedProperty(oStoreItem, sCylaTiaItemId, change.Item, setItem.Item1)
                ElseIf change.Item.GetType Is GetType(Protocols.EWS.PathToExtendedFieldType) Then
                    EWSItemNote.SetExtendedProperty(oStoreItem, sCylaTiaItemId, change.Item, setItem.Item1)
                End If
            ElseIf change.GetType Is GetType(Protocols.EWS.DeleteItemFieldType) Then
                Dim deleteItem As Protocols.EWS.DeleteItemFieldType
                deleteItem = CType(change, Protocols.EWS.DeleteItemFieldType)
                If change.Item.GetType Is GetType(Protocols.EWS.PathToUnindexedFieldType) Then
                    ' A delete passes Nothing, which the handlers read as "write the blank value
                    ' for this field".
                    SetContactUnindexedProperty(oStoreItem, sCylaTiaItemId, change.Item, Nothing)
                ElseIf change.Item.GetType Is GetType(Protocols.EWS.PathToIndexedFieldType) Then
                    SetContactIndexedProperty(oStoreItem, sCylaTiaItemId, change.Item, Nothing)
                ElseIf change.Item.GetType Is GetType(Protocols.EWS.PathToExtendedFieldType) Then
                    EWSItemNote.SetExtendedProperty(oStoreItem, sCylaTiaItemId, change.Item, Nothing)
                End If
            ElseIf change.GetType Is GetType(Protocols.EWS.AppendToItemFieldType) Then

            End If
        Next
        Return bSuccess
    End Function
    ''' <summary>
    ''' Create a cylatia item, based on a contact item.
    ''' </summary>
    Public Shared Function CreateCylaTiaItem(ByRef item As Protocols.EWS.ContactItemType,
                                                oStoreItem As StoreItem,
                                                ByRef pathDetails As ItemPathDetailsType) As Boolean
        Dim bSuccess As Boolean = False
        ' create the item id
        Dim sInternalCylaTiaId As String = StoreLibrary.getGUID & ".VCF"
        ' Now we should set the details of the returned item.
        pathDetails.FileName = sInternalCylaTiaId
        ' We create existential detail in the create item request.
        item.ItemClass = "IPM.Contact"
        Dim iCreateResult As Integer = oStoreItem.CreateItem(sInternalCylaTiaId)
        ' A zero or negative create result skips all writes and the save, leaving bSuccess False.
        If iCreateResult > 0 Then
            ' Write a record for every item

            oStoreItem.SetProperty(pathDetails.FileName, _
                                   "PR_ASSISTANT", _
                                   PriraTo.TransferEncoding.EncodeMIMEHeader(item.AssistantName, "UTF-8", False, False), _
                                   -1)
            oStoreItem.SetProperty(pathDetails.FileName, _
                                   "PR_COMPANY_NAME", _
                                   PriraTo.TransferEncoding.EncodeMIMEHeader(item.CompanyName, "UTF-8", False, False), _
                                   -1)

            oStoreItem.SetProperty(pathDetails.FileName, _
                                   "PR_DEPARTMENT_NAME", _
                                   PriraTo.TransferEncoding.EncodeMIMEHeader(item.Department, "UTF-8", False, False), _
                                   -1)


            ' Office communicator uses the full name to address the recipient when you create an email.
            ' Outlook slots it in at ', <FirstName> <MiddleName> <LastName> (<Initials)'
            ' So logically, this should be display name. This maps to I-NAME, and PR_NORMALIZED_SUBJECT/PR_Subject.
            ' So I will take it to be the supported way of saving a name. It is probably less error prone than
            ' having to parse out the last name, first name & middle name.  

            oStoreItem.SetProperty(pathDetails.FileName, _
                                   "PR_DISPLAY_NAME", _
                                   PriraTo.TransferEncoding.EncodeMIMEHeader(item.DisplayName, "UTF-8", False, False), _
                                   -1)

            oStoreItem.SetProperty(pathDetails.FileName, _
                                   "PR_GIVEN_NAME", _
                                   PriraTo.TransferEncoding.EncodeMIMEHeader(item.GivenName, "UTF-8", False, False), _
                                   -1)
            oStoreItem.SetProperty(pathDetails.FileName, _
                                   "PR_MIDDLE_NAME", _
                                   PriraTo.TransferEncoding.EncodeMIMEHeader(item.MiddleName, "UTF-8", False, False), _
                                   -1)
            oStoreItem.SetProperty(pathDetails.FileName, _
                                   "PR_SURNAME", _
                                   PriraTo.TransferEncoding.EncodeMIMEHeader(item.Surname, "UTF-8", False, False), _
                                   -1)
            oStoreItem.SetProperty(pathDetails.FileName, _
                                   "PR_NICKNAME", _
                                   PriraTo.TransferEncoding.EncodeMIMEHeader(item.Nickname, "UTF-8", False, False), _
                                   -1)
            ' Only the title of CompleteName is kept, as PR_DISPLAY_NAME_PREFIX, matching what
            ' SetContactItemProperties reads back.
            If item.CompleteName IsNot Nothing Then
                oStoreItem.SetProperty(pathDetails.FileName, _
                                       "PR_DISPLAY_NAME_PREFIX", _
                                       PriraTo.TransferEncoding.EncodeMIMEHeader(item.CompleteName.Title, "UTF-8", False, False), _
                                       -1)
            End If

            oStoreItem.SetProperty(pathDetails.FileName, _
                                   "PR_BUSINESS_HOME_PAGE", _
                                   PriraTo.TransferEncoding.EncodeMIMEHeader(item.BusinessHomePage, "UTF-8", False, False), _
                                   -1)


            ' Set the email addresses.
            SetEmailAddresses(oStoreItem, sInternalCylaTiaId, item.EmailAddresses, False)


            oStoreItem.SetProperty(pathDetails.FileName, _
                                   "PR_TITLE", _
                                   PriraTo.TransferEncoding.EncodeMIMEHeader(item.JobTitle, "UTF-8", False, False), _
                                   -1)


            ' The first phone number, whatever its key, is written MIME-header encoded as the
            ' mobile number. SetPhoneNumbers later writes every entry by key without encoding, so
            ' an actual MobilePhone entry replaces this value.
            If item.PhoneNumbers IsNot Nothing AndAlso item.PhoneNumbers.Count > 0 Then
                oStoreItem.SetProperty(pathDetails.FileName, "PR_CELLULAR_TELEPHONE_NUMBER", _
                                       PriraTo.TransferEncoding.EncodeMIMEHeader(item.PhoneNumbers(0).Value, "UTF-8", False, False), _
                                       -1)
            End If

            ' Set the physical addresses.
            If item.PhysicalAddresses IsNot Nothing AndAlso item.PhysicalAddresses.Count > 0 Then
                SetPhysicalAddress(oStoreItem, pathDetails.FileName, item.PhysicalAddresses, Protocols.EWS.DictionaryURIType.contactsPhysicalAddressCity, False)
                SetPhysicalAddress(oStoreItem, pathDetails.FileName, item.PhysicalAddresses, Protocols.EWS.DictionaryURIType.contactsPhysicalAddressCountryOrRegion, False)
                SetPhysicalAddress(oStoreItem, pathDetails.FileName, item.PhysicalAddresses, Protocols.EWS.DictionaryURIType.contactsPhysicalAddressState, False)
                SetPhysicalAddress(oStoreItem, pathDetails.FileName, item.PhysicalAddresses, Protocols.EWS.DictionaryURIType.contactsPhysicalAddressPostalCode, False)
                SetPhysicalAddress(oStoreItem, pathDetails.FileName, item.PhysicalAddresses, Protocols.EWS.DictionaryURIType.contactsPhysicalAddressStreet, False)
            End If

            ' Set the email addresses.
            SetEmailAddresses(oStoreItem, pathDetails.FileName, item.EmailAddresses, False)

            ' Set the phone numbers.
            SetPhoneNumbers(oStoreItem, pathDetails.FileName, item.PhoneNumbers, False)
            ' Dates are written only when flagged as specified, so an unset birthday or
            ' anniversary leaves no property.
            If item.BirthdaySpecified Then oStoreItem.SetProperty(pathDetails.FileName, _
                                                                  "PR_BIRTHDAY", _
                                                                  item.Birthday, _
                                                                  -1)
            If item.WeddingAnniversarySpecified Then oStoreItem.SetProperty(pathDetails.FileName, _
                                                                  "PR_ANNIVERSARY", _
                                                                  item.WeddingAnniversary, _
                                                                  -1)


            EWSItemBase.SetCylaTiaBodyProperty(oStoreItem, pathDetails.FileName, item.Body, True)
            ' Save's nonzero return is the only success signal; the property writes above report
            ' nothing.
            bSuccess = (oStoreItem.Save(1) <> 0)
        End If
        ' Check the item id is not null.
        If item.ItemId Is Nothing Then item.ItemId = New Protocols.EWS.ItemIdType
        item.ItemId.Id = pathDetails.GetEncodedPath(True, "")
        Return bSuccess
    End Function
End Class
