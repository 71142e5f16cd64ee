' Loads, saves and deletes one contact stored as a vCard text file under the post office root,
' then MAILROOT, the user name, RelativeFolderPath and MessageID. Callers fill the public fields
' (Postoffice, UserName, RelativeFolderPath, MessageID and, for saving, the contact properties)
' and then call GetContact, SaveContact or DeleteContact. Each contact and temp file path is
' checked by IsPathInMailbox before it is opened, created or deleted. GetPostofficeRootPath
' resolves the root once and caches it in PostofficeRootPath for later calls. Most text fields
' pass through EncodeField on writing and DecodeField on reading, both steered by the registry
' encoding mode.
Imports CylaTia.Administration
Imports CylaTia.Store.LibraryAPI

Imports System.IO
Imports System.IO.Stream
Imports System.Text

namespace MailboxContact
	Public Class Contact

        Public Postoffice As String
		Public UserName   As String
		Public Password As String
		Public RelativeFolderPath  As String
        ''' <summary>
        ''' File name of the card inside the contact folder; GetUniqueContactID produces a suitable
        ''' new one.
        ''' </summary>
        Public MessageID As String
		''' <summary>
		''' Raw card text as read by GetContact, lines joined by CrLf; it is reset to "" at the
		''' start of each GetContact call.
		''' </summary>
		Public ContactData As String

		'Constants relating to adodb file access
		Const ForWriting As Short = 2 
		Const ForReading As Short = 1 

		Public EMail As String
		Public LastName As String
		Public FirstName As String
		Public Title As String
		Public MiddleName As String
		Public FullName As String
		''' <summary>
		''' Kept in the REV line and written and read without encoding or decoding.
		''' </summary>
		Public VCARDID As String 
		Public NickName As String
		Public Notes As String
		Public PhoneW As String
		Public PhoneH As String
		Public PhoneM As String
		Public PhoneWF As String
		Public PhoneHF As String
		Public Business As String
		Public Department As String 
		Public QuickContact As String
		''' <summary>
		''' Semicolon-separated group names, written to the X-GROUPS line; DeleteContact splits it
		''' on ";".
		''' </summary>
		Public Groups As String
		''' <summary>
		''' When True, DeleteContact first reloads the stored card and removes this contact from
		''' each group named in its X-GROUPS line.
		''' </summary>
		Public UpdateGroups As Boolean = False
        Public HomeStreet As String
        Public HomeCity As String
        Public HomeState As String
        Public HomePostCode As String
        Public HomeCountry As String
        Public PhonePager As String
        Public Homepage As String
        Public AssistantName As String
        Public Birthday As String
		''' <summary>
		''' Cache for GetPostofficeRootPath; setting it before any call skips the post office
		''' lookup.
		''' </summary>
		Public PostofficeRootPath as String


		Public Function GetUniqueContactID() As String
			' A new GUID plus ".VCF" gives a file name to use as MessageID for a new contact.
			Return StoreLibrary.getGUID & ".VCF"
		End Function

		Public Function GetQueueDirectory() As String
			Return CylaTia.Common.GetConnectorRootDirectory()
		End Function


		Public Function GetMailRoot() As String
			Return CylaTia.Common.GetMailroot()
		End Function

        ''' <summary>
        ''' Reads the mode from the registry, falling back to 0 when it is not set; 0 encodes only
        ''' when needed, 1 always encodes, any other value stores plain text.
        ''' </summary>
        Public Function GetEncodongMode() As Int32
            Return RegistryAccess.GetRegistryLong( _
                                "SOFTWARE\cylatia\cylatia\Services\webmail", _
                                "Contact Encoding Mode", _
                                0, "")
        End Function

		''' <summary>
		''' The match is case-insensitive and may sit anywhere in the line, so a line such as
		''' "end:vcard" also ends the read loops in GetContact and SaveContact.
		''' </summary>
		Public Function EndOfVCARD (byref FileLine as string) as boolean
		'Just check for the end of the card
			EndOfVCARD = (FileLine.IndexOf("END:VCARD",0, _
                StringComparison.CurrentCultureIgnoreCase ) > -1)
		End Function

        Private Function DecodeField(ByVal ContactField As String) As String

            ' Modes 0 and 1 both decode as UTF-8, since mode 0 can leave some fields encoded and
            ' others plain; any other mode hands the field back unchanged.
            Select Case GetEncodongMode()
                Case 0
                    Return PriraTo.TransferEncoding.DecodeMIMEHeader( _
                        ContactField, "UTF-8", False, False)

                Case 1
                    Return PriraTo.TransferEncoding.DecodeMIMEHeader( _
                        ContactField, "UTF-8", False, False)
                Case Else
                    Return ContactField
            End Select

        End Function

        Private Function EncodeField(ByVal ContactField As String) As String
            Select Case GetEncodongMode()
                Case 0

                    ' Mode 0 encodes only when StringNeedsEncoding reports a need, so plain text
                    ' stays readable in the file.
                    If PriraTo.TransferEncoding.StringNeedsEncoding(ContactField) Then
                        Return PriraTo.TransferEncoding.EncodeMIMEHeader(ContactField, _
                                "UTF-8", False, False)
                    Else
                        Return ContactField
                    End If

                Case 1
                    Return PriraTo.TransferEncoding.EncodeMIMEHeader(ContactField, _
                     "UTF-8", False, False)

                Case Else
                    Return ContactField
            End Select

        End Function

        ''' <summary>
        ''' Returns True once the card has been found and read and the fields filled, and False when
        ''' the path is outside the mailbox, the file is missing, or an error occurs before reading
        ''' starts.
        ''' </summary>
        Public Function GetContact()

            ContactData = ""
            On Error GoTo ErrorHandler

            'form complete filepath
            dim ContactFilePath as string = GetPostofficeRootPath() & "\MAILROOT\" & _
                    username & RelativeFolderPath
            Dim ContactFile as String = ContactFilePath & "\" & messageID
            dim RecordData As String
            Dim FileStream As StreamReader

            ' Both checks must pass; otherwise control falls through to the False result below.
            if IsPathInMailbox(ContactFile) AndAlso File.Exists(ContactFile) then
                ' This replaces the jump to ErrorHandler, so from here on a failing statement is
                ' skipped and execution continues with the next line.
                On Error Resume Next
                fileStream = File.OpenText(ContactFile)

                ' Read the first line of the file
                RecordData = FileStream.ReadLine()

                ' The first line goes in without a leading CrLf, and each later line gets one;
                ' reading stops after the END:VCARD line or at end of file, so text after the card
                ' is never read.
                Dim sb As New System.Text.StringBuilder
                sb.Append(RecordData)

                Do While Not(EndOfVCard(RecordData) Or (FileStream.Peek() = -1))
                    RecordData = FileStream.ReadLine()
                    sb.Append(vbCrLf)
                    sb.Append(RecordData)
                Loop
    
                On Error Resume Next
                FileStream.Close()
                ContactData = sb.ToString()

				'parse out contact details
                ''''''BEGIN GETTING CONTACT DETAILS
                EMail = DecodeField(PriraTo.modStrings.GetSubString(ContactData, ControlChars.CrLf & "EMAIL;PREF;INTERNET:", ControlChars.CrLf))

                ' Every tag is searched with a leading CrLf so it only matches at the start of a
                ' line. N holds Last;First;Middle;Title, and GetListItem with ";" picks items 1 to
                ' 4, e.g. "N:L;F;M;T" gives LastName "L" and Title "T".
                dim NameData = PriraTo.modStrings.GetSubString(ContactData, ControlChars.CrLf & "N:",ControlChars.CrLf)
                LastName = DecodeField(PriraTo.modStrings.GetListItem(NameData, ";", 1))
                FirstName = DecodeField(PriraTo.modStrings.GetListItem(NameData, ";", 2))
                MiddleName = DecodeField(PriraTo.modStrings.GetListItem(NameData, ";", 3))
                Title = DecodeField(PriraTo.modStrings.GetListItem(NameData, ";", 4))
                FullName = DecodeField(PriraTo.modStrings.GetSubString(ContactData, ControlChars.CrLf & "FN:",ControlChars.CrLf))
                ' REV is kept raw, matching SaveContact, which writes VCARDID without encoding.
                VCARDID = PriraTo.modStrings.GetSubString(ContactData, ControlChars.CrLf & "REV:",ControlChars.CrLf)
                NickName = DecodeField(PriraTo.modStrings.GetSubString(ContactData, ControlChars.CrLf & "NICKNAME:",ControlChars.CrLf))

                ' Phone numbers are read without DecodeField, just as SaveContact writes them
                ' without EncodeField.
                PhoneW = PriraTo.modStrings.GetSubString(ContactData, ControlChars.CrLf & _
                                "TEL;WORK;VOICE:",ControlChars.CrLf)
                PhoneWF = PriraTo.modStrings.GetSubString(ContactData, ControlChars.CrLf & _
                                "TEL;WORK;FAX:",ControlChars.CrLf)
                PhoneH = PriraTo.modStrings.GetSubString(ContactData, ControlChars.CrLf & _
                                "TEL;HOME;VOICE:",ControlChars.CrLf)
                PhoneHF = PriraTo.modStrings.GetSubString(ContactData, ControlChars.CrLf & _
                                "TEL;HOME;FAX:",ControlChars.CrLf)
                PhoneM = PriraTo.modStrings.GetSubString(ContactData, ControlChars.CrLf & _
                                "TEL;CELL;VOICE:",ControlChars.CrLf)
                ' ORG holds Business;Department, split the same way as the name.
                Dim OrgData = PriraTo.modStrings.GetSubString(ContactData, ControlChars.CrLf & "ORG:", ControlChars.CrLf)
                Business = DecodeField(PriraTo.modStrings.GetListItem(OrgData, ";", 1))
                Department = DecodeField(PriraTo.modStrings.GetListItem(OrgData, ";", 2))

                ' The result is set to True here, yet the remaining fields are still parsed before
                ' returning.
                getContact = true
                QuickContact = DecodeField(PriraTo.modStrings.GetSubString( _
                            ContactData, ControlChars.CrLf & "QUICKCONTACT:", ControlChars.CrLf))
                Groups = DecodeField(PriraTo.modStrings.GetSubString(ContactData, _
                        ControlChars.CrLf & "X-GROUPS:", ControlChars.CrLf))
            
                Notes = DecodeField(PriraTo.modStrings.GetSubString(ContactData, _
                            ControlChars.CrLf & "NOTE:", ControlChars.CrLf))
	            exit function
            End if
            getContact = false
            exit function
' Logs action code 11 with the post office and user, then returns False.
ErrorHandler:
                On Error Resume Next
                getContact = false
                modLogging.LogAction(11, "GET_CONTACT-ERROR", Postoffice, UserName,"",0,0)

        End Function

        ''' <summary>
        ''' Only CrLf pairs become "&lt;BR&gt;"; a lone CR or LF is left as it is.
        ''' </summary>
        Public Function FormatStringAsHTML(ByVal InString As String) As String
            Dim TempString As String

            TempString = Replace(InString, ControlChars.CrLf, "<BR>")
            FormatStringAsHTML = TempString
        End Function

        ''' <summary>
        ''' Replace compares case-sensitively by default, so only uppercase "&lt;BR&gt;" turns back
        ''' into CrLf.
        ''' </summary>
        Public Function FormatHTMLAsString(ByVal InString As String) As String
            Dim TempString As String

            TempString = Replace(InString, "<BR>", ControlChars.CrLf)
            FormatHTMLAsString = TempString
        End Function

        Public Function IsInvalidAddress(ByRef Address As String) As String

            ' Returns True if this is an invalid address
            ' If it contains an address to resolve, then the address 
            ' should be prefixed with ?SMTP:, eg : ?SMPT:user@domain.com
            ' Note that the format of this address should be treated as sorta special, 
            ' since it jams a fair bit of stuff into disabled shadow email addresses.

            IsInvalidAddress = Not(Address Like "?SMTP:*@*.*]")

        End Function

		''' <summary>
		''' Returns -1 when the delete call completes and 0 when the path is outside the mailbox or
		''' the delete throws.
		''' </summary>
		Public Function DeleteContact As Integer

		If UpdateGroups Then
			' GetContact runs before the default folder below is applied, so it reads from
			' RelativeFolderPath exactly as set.
			GetContact

			' Splitting an empty Groups still yields one element, an empty name, so the loop body
			' runs at least once.
			dim GroupList = Split(Groups,";")
			dim GroupID As Integer
			'scan through the groups
			For GroupID = 0 To Ubound(GroupList)
				'create an instance of the group library
				dim ContactGroup As ContactGroup
				ContactGroup = New ContactGroup
				contactGroup.Postoffice = Postoffice
				contactGroup.GroupName = GroupList(GroupID)
				contactGroup.UserName = UserName
				contactGroup.RelativeFolderPath = RelativeFolderPath
				contactGroup.RemoveMemberFromGroupFile(MessageID)

				ContactGroup = Nothing
			Next
		End If

        ' An empty folder path falls back to the Contacts folder.
        if (len(RelativeFolderPath)<=0) then RelativeFolderPath=  "\Contacts"
        'return value based on successful completion of delete call
        Try
            'form complete filepath
            dim ContactFilePath as string = GetPostofficeRootPath() & "\MAILROOT\" & _
                    username & RelativeFolderPath & "\" & messageID

            If Not IsPathInMailbox(ContactFilePath) Then
                deletecontact = 0
                Exit Function
            End If

            ' File.Delete does not throw when the file is already gone, so deleting a missing
            ' contact still returns -1.
            IO.File.Delete(ContactFilePath)
            deletecontact = -1

        Catch ex As Exception
            deletecontact = 0

        End Try

        End Function

        ''' <summary>
        ''' Turns "dd/MM/yyyy" into a midnight timestamp, e.g. "25/12/1990" splits into 25, 12, 1990
        ''' and becomes "1990-12-25T00:00:00".
        ''' </summary>
        Private Function FormatBDString(ByVal DateString As String) As String

            'Convert the date from dd/MM/yyyy to the 
            'coresponding item: yyyy-MM-ddT00:00:00
            'basically we strip everything back to midnight

            Dim tokens() As String

            Dim TempDateString As String
            TempDateString = DateString

            Dim newDate As DateTime

            tokens = DateString.Split("/"c)

            ' A string with fewer than three parts is returned unchanged; non-numeric parts or an
            ' impossible day or month throw from the conversion or the DateTime constructor.
            If tokens.Length() > 2 Then

                newDate = New DateTime(tokens(2), tokens(1), tokens(0))
                TempDateString = newDate.ToString("yyyy-MM-dd") & "T00:00:00"

            End If

            Return TempDateString
        End Function

        ''' <summary>
        ''' Returns 1 on success and -1 when a path lies outside the mailbox or a file cannot be
        ''' opened or created; only a result of 1 marks the folder dirty.
        ''' </summary>
        Public Function SaveContact() As Integer
            Dim FileStream As StreamReader
            Dim TempFileStream As StreamWriter
            Dim AppendString As String
            Dim RetValue = 1

            ' An empty folder defaults to Contacts, and forward slashes are turned into
            ' backslashes so the path checks and file calls see one separator style.
            If String.IsNullOrEmpty(RelativeFolderPath) Then
                RelativeFolderPath = "\Contacts"
            Else
                RelativeFolderPath = RelativeFolderPath.Replace("/", "\")
            End If

            'form complete filepath
            dim ContactFilePath as string = GetPostofficeRootPath() & "\MAILROOT\" & _
                     username & RelativeFolderPath & "\" & messageID
            ' The temp file sits in the same folder, named "_" + MessageID + "D", e.g. "_x.VCF"
            ' becomes "__x.VCFD"; staying in one folder lets File.Move replace the card.
            dim TempContactFilePath as string = GetPostofficeRootPath() & "\MAILROOT\" & _
                    username & RelativeFolderPath & "\" & "_" & messageID & "D"

            If Not IsPathInMailbox(ContactFilePath) OrElse _
                    Not IsPathInMailbox(TempContactFilePath) Then
                Return -1
            End If

            ' Create the folder if it does not exist
            try
                ' Any failure to create the folder is ignored here; CreateText then fails and the
                ' result becomes -1.
                If not io.Directory.Exists(GetPostofficeRootPath() & "\MAILROOT\" & _
                        username & RelativeFolderPath) Then

                    CylaTia.Common.MakeDir( _
                        GetPostofficeRootPath() & "\MAILROOT\" & _
                        username & RelativeFolderPath)

                End If
            Catch ex As Exception
            End try

            ' A new contact is written straight to its final path with every known field.
            if Not (IO.File.Exists(ContactFilePath)) Then
                try

                    TempFileStream = io.File.CreateText(ContactFilePath)

                Catch ex As Exception
                    TempFileStream = Nothing

                End Try

                if  not (TempFileStream Is Nothing) Then
                    try

                        ' Phone, email and URL values are written without EncodeField, the text
                        ' fields with it.
                        TempFileStream.WriteLine("BEGIN:VCARD")
                        TempFileStream.WriteLine("VERSION:2.1")
                        TempFileStream.WriteLine("N:" & EncodeField(LastName) & ";" & _
                                EncodeField(FirstName) & ";" & _
                                EncodeField(MiddleName) & ";" & _
                                EncodeField(Title) & ";")
                        TempFileStream.WriteLine("FN:" & EncodeField(FullName))
                        TempFileStream.WriteLine("NICKNAME:" & _
                                EncodeField(NickName))
                        TempFileStream.WriteLine("ORG:" & EncodeField(Business) & _
                                ";" & EncodeField(Department))
                        TempFileStream.WriteLine("TEL;WORK;VOICE:" & PhoneW)
                        TempFileStream.WriteLine("TEL;HOME;VOICE:" & PhoneH)
                        TempFileStream.WriteLine("TEL;WORK;FAX:" & PhoneWF)
                        TempFileStream.WriteLine("TEL;HOME;FAX:" & PhoneHF)
                        TempFileStream.WriteLine("TEL;CELL;VOICE:" & PhoneM)
                        TempFileStream.WriteLine("TEL;PAGER;VOICE:" & PhonePager)
                        TempFileStream.WriteLine("EMAIL;PREF;INTERNET:" & EMail)
                        TempFileStream.WriteLine("BDAY:" & FormatBDString(Birthday))
                        TempFileStream.WriteLine("AGENT:" & EncodeField(AssistantName))
                        TempFileStream.WriteLine("URL;WORK:" & Homepage)
                        TempFileStream.WriteLine("ADR;WORK:;;" & _
                                EncodeField(HomeStreet) & ";" & _
                                EncodeField(HomeCity) & ";" & _
                                EncodeField(HomeState) & ";" & _
                                EncodeField(HomePostCode) & ";" & _
                                EncodeField(HomeCountry))
                        TempFileStream.WriteLine("NOTE:" & EncodeField(Notes))
                        TempFileStream.WriteLine("QUICKCONTACT:" & _
                                EncodeField(QuickContact))
                        ' X-GROUPS is written only when Groups is non-empty.
                        if Groups.Length()>0 Then
                            TempFileStream.WriteLine("X-GROUPS:" & EncodeField(Groups))
                        End IF

                        TempFileStream.WriteLine("REV:" & VCARDID)
                        TempFileStream.WriteLine("END:VCARD")

                    Catch ex as Exception

                    end Try

                    ' An exception while writing lines is caught above, so the file is still
                    ' closed and RetValue stays 1.
                    TempFileStream.Close()
                Else
                    RetValue = -1
                End If
            Else
                'This contact exists. 
                'Attempt to insert  or modify the fields we know about
                try

                    'Stream to read the old contact
                    FileStream = io.File.OpenText(ContactFilePath)

                Catch ex As Exception
                    FileStream = Nothing
                End Try

                ' An existing card is copied line by line into the temp file, with known fields
                ' replaced by the current property values.
                if Not (FileStream Is Nothing) Then
                    Try
                        'Create a temp file for output
                        try

                            TempFileStream = io.File.CreateText(TempContactFilePath)

                        Catch ex As Exception
                            TempFileStream = Nothing
                        End Try

                        if Not (TempFileStream Is Nothing) Then

                            ' These flags record which of four fields the old card already had;
                            ' any still missing are inserted just before the END line.
                            Dim LastNote As String = ""
                            Dim FullNameFound = False
                            Dim NickNameFound  = False
                            Dim PhoneMFound = False
                            Dim EmailFound = False

                            try

                                ' LastNote starts as "", so the loop runs until the END:VCARD line
                                ' has been copied or the file ends; lines after the card are
                                ' dropped.
                                Do While Not(EndOfVCard(LastNote) Or (FileStream.Peek() = -1) )
                                    try
                                        'Read the line, and determine if it needs to be modified
                                        LastNote = FileStream.ReadLine()
                                        'Get the fieldname and value of the current line
                                        AppendString = PriraTo.modStrings.GetListItem(LastNote, ":", 1)
                                        ' The field name is the text before the first ":",
                                        ' uppercased, so "tel;work;voice" matches but a line with
                                        ' other parameters, such as "TEL;TYPE=WORK", falls to Case
                                        ' Else unchanged.
                                        Select Case UCase(AppendString)
                                            'Now find the field(s) it should correspond to
                                            Case "N"
                                                'Name of contact
                                                TempFileStream.WriteLine("N:" & EncodeField(LastName) & ";" & _
                                                        EncodeField(FirstName) & ";" & _
                                                        EncodeField(MiddleName) & ";" & _
                                                        EncodeField(Title))
                                            Case "FN"
                                                'Full Name of contact
                                                TempFileStream.WriteLine("FN:" & EncodeField(FullName))
                                                FullNameFound = true
                                            Case "NICKNAME"
                                                TempFileStream.WriteLine("NICKNAME:" & _
                                                        EncodeField(NickName))
                                                NickNameFound = true
                                            Case "ORG"
                                                'Organization and Department
                                                TempFileStream.WriteLine("ORG:" & Business & _
                                                        ";" & EncodeField(Department))
                                            Case "TEL;WORK;VOICE"
                                                'Work Phone
                                                TempFileStream.WriteLine("TEL;WORK;VOICE:" & PhoneW)
                                            Case "TEL;HOME;VOICE"
                                                'Home Phone
                                                TempFileStream.WriteLine("TEL;HOME;VOICE:" & PhoneH)
                                            Case "TEL;HOME;FAX"
                                                'Home Fax
                                                TempFileStream.WriteLine("TEL;HOME;FAX:" & PhoneHF)
                                            Case "TEL;WORK;FAX"
                                                'Work Fax
                                                TempFileStream.WriteLine("TEL;WORK;FAX:" & PhoneWF)
                                            Case "TEL;CELL;VOICE"
                                                'Phone Mobile
                                                TempFileStream.WriteLine("TEL;CELL;VOICE:" & PhoneM)
                                                PhoneMFound=True
                                            Case "EMAIL;PREF;INTERNET"
                                                'Email Address
                                                TempFileStream.WriteLine("EMAIL;PREF;INTERNET:" & EMail)
                                                EmailFound=True
                                            ' An existing X-GROUPS line is rewritten even when
                                            ' Groups is empty, but a card without one does not
                                            ' gain it here.
                                            Case "X-GROUPS"
                                                'Groups I am a member of
                                                TempFileStream.WriteLine("X-GROUPS:" & EncodeField(Groups))

                                            Case "QUICKCONTACT"
                                                TempFileStream.WriteLine("QUICKCONTACT:" & EncodeField(QuickContact))
                                            Case "REV"
                                                'ID of node
                                                TempFileStream.WriteLine("REV:" & VCARDID)
                                            ' "END" is the name part of "END:VCARD"; the missing
                                            ' fields go in before that line so they stay inside
                                            ' the card.
                                            Case "END"
                                                ' Insert additional fields if
                                                ' they have not been set
                                                If Not(NickNameFound) Then
                                                    TempFileStream.WriteLine("NICKNAME:" & _
                                                                EncodeField(NickName))
                                                End If

                                                If Not(FullNameFound) Then
                                                    TempFileStream.WriteLine("FN:" & _
                                                        EncodeField(FullName))
                                                End If

                                                If Not(EmailFound) Then
                                                    TempFileStream.WriteLine("EMAIL;PREF;INTERNET:" & _
                                                        EMail)
                                                End If

                                                If Not(PhoneMFound) Then
                                                    TempFileStream.WriteLine("TEL;CELL;VOICE:" & PhoneM)
                                                End If

                                                'This is just the end record
                                                TempFileStream.WriteLine(LastNote)
                                            ' Lines such as BEGIN, VERSION, BDAY, AGENT, URL, ADR,
                                            ' NOTE and TEL;PAGER;VOICE land here, so on an
                                            ' existing card those values keep their old text.
                                            Case Else
                                                'No match found for this field.  Write the same field back out again
                                                TempFileStream.WriteLine(LastNote)
                                        End Select

                                    Catch ex As Exception

                                    End Try


                                Loop
                            Catch ex As Exception

                            End Try
                            TempFileStream.Close()
                        Else
                            RetValue = -1
                        End If
                    Catch ex As Exception

                    End Try
                    FileStream.Close()
                Else
                    RetValue = -1
                End If
                'Perform the copy
                If RetValue = 1 Then
                    'replace original file
                    io.File.Delete(contactFilePath)
                    ' The original is deleted and the temp file moved into its place, only when
                    ' both streams were opened.
                    IO.File.Move(tempContactFilepath,contactFilePath)
                End If
            End If

			'if everything was successful, we mark the folder dirty
			If RetValue = 1 Then
                ' Called only after a successful create or rewrite, with the normalized folder
                ' path.
                MakeFolderDirty(postOffice, userName, password, relativeFolderPath)
			End If
            Return RetValue
        End Function

        ''' <summary>
        ''' Returns True only when TargetPath resolves to something strictly inside
        ''' MAILROOT\UserName; any exception, such as an invalid path character, gives False.
        ''' </summary>
        Private Function IsPathInMailbox(ByVal TargetPath As String) As Boolean
            Try
                Dim MailRootPath As String = Path.GetFullPath(GetPostofficeRootPath() & "\MAILROOT")
                Dim MailboxPath As String = Path.GetFullPath(MailRootPath & "\" & UserName)
                ' The mailbox's parent must be MAILROOT itself, which rejects user names that
                ' climb out or go deeper, e.g. "..\x" or "a\b"; an empty UserName resolves to
                ' MAILROOT, whose parent differs, so it fails too.
                If Not String.Equals(Path.GetDirectoryName(MailboxPath.TrimEnd("\"c)), _
                        MailRootPath.TrimEnd("\"c), StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
                ' Appending the separator stops a sibling such as "user2" from matching "user" and
                ' excludes the mailbox folder itself; ".." segments in the target are resolved
                ' first.
                Return Path.GetFullPath(TargetPath).StartsWith( _
                        MailboxPath.TrimEnd("\"c) & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
            Catch ex As Exception
                Return False
            End Try
        End Function

		''' <summary>
		''' Uses PostofficeRootPath when it is non-empty; otherwise it looks up the root for
		''' Postoffice and stores it, so later calls reuse the first result.
		''' </summary>
		Private Function GetPostofficeRootPath() as string
		
			IF Len(PostofficeRootPath) > 0 Then
				GetPostofficeRootPath = PostofficeRootPath
				Exit Function
			End If
			
			PostofficeRootPath = CylaTia.Common.GetPostofficeRoot(Postoffice)

			GetPostofficeRootPath = PostofficeRootPath

		End Function

	End Class
End Namespace
