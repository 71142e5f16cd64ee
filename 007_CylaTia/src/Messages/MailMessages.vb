' Lists, searches and inspects the messages of one mailbox folder on disk for a web mail front
' end. It turns either the folder's _index.xml index or a scan of its .MAI message files into a
' DataTable and DataView, using column names that the row mappers, sort helpers and WebPrep
' formatters depend on. Callers set Postoffice, UserName, RelativeFolderPath and the paging
' fields, then call ListMessages or ListFilteredMessages. Those calls resolve the folder, re-index
' a dirty folder, load the index under the _index.blk lock, map rows and run FormatMessageTable,
' in that order. State shared between calls is held in instance fields: the cached post office
' root, UseIndexFiles chosen per call, IndexResult and LastUID from the last index load, and the
' TimezoneOffset read by the date formatters. Inbox delivery details come from the tail of the
' index and from _*.NEW flag files, which are deleted once read.
Imports CylaTia.Administration
Imports CylaTia.MIME
Imports PriraTo
Imports System.Text
Imports System.IO
Imports System.Globalization

Namespace Messages

Public Class MailMessages
''' <summary>
''' Post office name. It is used to look up the root path and is passed to the store, notification
''' and logging calls. ListMessages refuses a value that contains "..".
''' </summary>
Public Postoffice As String
''' <summary>
''' Mailbox folder name under MAILROOT, used in every mailbox path this class builds.
''' </summary>
Public UserName As String
''' <summary>
''' Passed on to MailMessage when message bodies are loaded for body searches.
''' </summary>
Public Password As String
''' <summary>
''' Folder path relative to the mailbox, such as "\Inbox" or "\Public\Sales". Several methods
''' replace an empty value with "\Inbox" and store it back, so the property can show that default
''' after a list call.
''' </summary>
Private RelativeFolderPathEncoded As String
''' <summary>
''' ListMessages has a parameter named SortOrder that hides this field, so this field plays no part
''' in choosing the size-sorted loader.
''' </summary>
Public SortOrder As String
''' <summary>
''' Zero-based index of the first node scanned by the listing and search loops. Negative values are
''' raised to 0 before use.
''' </summary>
Public TopRecord As Integer
''' <summary>
''' Reset to 10 whenever it lies outside 1 to 300.
''' </summary>
Public RecordsPerPage As Integer
''' <summary>
''' Total number of message nodes found in the folder. It is counted before deleted, dead or
''' non-matching entries are dropped.
''' </summary>
Public NumRecords As Integer
''' <summary>
''' Client offset in minutes, held as text. The WebPrep date formatters and
''' ConvertReceivedDateToClientDate apply it. An empty or non-numeric value makes
''' ConvertReceivedDateToClientDate fall back to the server's own time zone.
''' </summary>
Public TimezoneOffset As String
''' <summary>
''' Cache filled by GetPostofficeRootPath. Once set it is reused even if Postoffice changes later,
''' and a value set beforehand by the caller is used without any lookup.
''' </summary>
Public PostofficeRootPath As String
''' <summary>
''' Set from the index's LASTUID attribute by LoadDVFromIndex and stored as the decimal text of the
''' parsed number.
''' </summary>
Public LastUID As String
''' <summary>
''' Late-bound object. When it is set, the received-date formatters call its GetUtcOffset instead of
''' applying TimezoneOffset directly.
''' </summary>
Public MailboxTimeZone As Object

''' <summary>
''' Location codes, passed as iLocation to ListFilteredMessages and GetMatchingMessages, that choose
''' which part of a message the filter text is compared with.
''' </summary>
Public Const SEARCH_FIELD_FROM = 1
Public Const SEARCH_FIELD_TO = 2
Public Const SEARCH_FIELD_SUBJECT = 3
Public Const SEARCH_FIELD_BODY = 4
''' <summary>
''' For this code no text field is read; GetMatchingMessages checks FLAGSTATUS for "$IsMailingList"
''' instead.
''' </summary>
Public Const SEARCH_FIELD_BULK = 11
''' <summary>
''' For this code the filter string is a comma-separated list of index ID attributes, matched
''' exactly.
''' </summary>
Public Const SEARCH_FIELD_ID = 10

''' <summary>
''' 1 when modStore reports that index files are enabled. It is read again at the start of each
''' listing or lookup. GetMatchingMessages uses it to decide whether an ID comes from an ID
''' attribute or from a MESSAGEID child.
''' </summary>
Private UseIndexFiles As Integer
Private Const NODE_ELEMENT As Short = 1

''' <summary>
''' Gives "&lt;root&gt;\MAILROOT\&lt;user&gt;\Inbox\_index.xml", built from the cached post office
''' root.
''' </summary>
Public Function GetInboxIndexFileName() As String

    GetInboxIndexFileName = GetPostofficeRootPath() & "\MAILROOT\" & UserName & "\Inbox\" & "_index.xml"

End Function

''' <summary>
''' Callers can compare this time to tell whether the Inbox changed. For a missing file the
''' framework returns a fixed early date rather than throwing. When the call does throw, the current
''' time is returned, which reads as a fresh change.
''' </summary>
Public Function GetInboxModifiedTime() As Date

    Try
        GetInboxModifiedTime = File.GetLastWriteTime(GetInboxIndexFileName())
    Catch ex As System.Exception
        GetInboxModifiedTime = Now()
    End Try

End Function

''' <summary>
''' Reads two things straight from the Inbox index bytes without parsing the XML. The last UID comes
''' from eight hex characters at byte offset 23; subject and sender come from the last ELEMENT found
''' in the final 2048 bytes. FileShare.ReadWrite lets the read go ahead while another process has
''' the file open for writing. Returns False and sets LastUID to 0 when opening the file, or reading
''' or parsing the UID, throws. A failed subject parse is ignored.
''' </summary>
Public Function GetInboxDeliveryDetails(ByRef DeliveryData As DeliveryData) As Boolean

    Dim buffer() As Byte
    Dim iBytesRead As Integer
    Dim Data As String
    Dim sLastUID As String
    Dim HighVal As Long
    Dim LowVal As Integer
    Dim StartAt As Integer
    GetInboxDeliveryDetails = True
    Try
        ReDim buffer(7)
        Using inputStream As FileStream = New FileStream(GetInboxIndexFileName(), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Data = String.Empty
            If inputStream.CanSeek Then
                ' The eight characters are parsed as hexadecimal, so "0000001A" gives LastUID 26.
                ' A short read leaves LastUID as it was.
                inputStream.Seek(23, SeekOrigin.Begin)
                iBytesRead = inputStream.Read(buffer, 0, 8)
                If iBytesRead = 8 Then
                    sLastUID = System.Text.Encoding.Default.GetString(buffer)
                    DeliveryData.LastUID = Convert.ToInt32(sLastUID, 16)
                End If
                Try
                    Dim bufferHead(2047) As Byte
                    HighVal = inputStream.Length
                    LowVal = 0
                    ' Only the tail is read. For a file over 2048 bytes that is the last 2048
                    ' bytes; for a smaller file the read continues from just after the UID bytes.
                    If HighVal > 2048 Then inputStream.Seek(-2048, SeekOrigin.End)
                    LowVal = inputStream.Read(bufferHead, 0, 2048)
                    Data = System.Text.Encoding.Default.GetString(bufferHead)
                Catch ex As System.Exception
                    Data = String.Empty
                End Try
            End If
            Try
                If Not String.IsNullOrEmpty(Data) Then
                    ' LastIndexOf picks the last element whose opening tag lies in the tail.
                    ' Everything before it is cut off, so the SUBJECT and FROM searches cannot hit
                    ' an earlier element.
                    StartAt = Data.LastIndexOf("<ELEMENT ID=""")
                    If StartAt >= 0 Then
                        Data = Data.Substring(StartAt)
                        DeliveryData.Subject = PriraTo.TransferEncoding.DecodeMIMEHeader(PriraTo.modStrings.GetSubStringEx(Data, "<SUBJECT>", "</SUBJECT>"), "UTF8", False, False)
                        DeliveryData.SenderAddress = PriraTo.TransferEncoding.DecodeMIMEHeader(PriraTo.modStrings.GetSubStringEx(Data, "<FROM>", "</FROM>"), "UTF8", False, False)
                        ' The friendly name gets the same decoded FROM text; no separate
                        ' display-name parsing is done here.
                        DeliveryData.SenderFriendlyName = DeliveryData.SenderAddress
                    End If
                End If
            Catch ex As System.Exception
            End Try
        End Using
    Catch ex As System.Exception
        DeliveryData.LastUID = 0
        GetInboxDeliveryDetails = False
    End Try

End Function

    ''' <summary>
    ''' Scans the user's mail root for flag files named "_&lt;n&gt;.NEW", loads each one into
    ''' DeliveryData and deletes it, so a second call finds none until new flags are written. The
    ''' count comes only from the first file returned. Because Load overwrites Subject and
    ''' SenderAddress, the last file processed wins. A read or delete failure on one file is skipped
    ''' and the scan goes on.
    ''' </summary>
    Public Function GetNewMessageDetails(ByRef DeliveryData As DeliveryData) As Boolean

        Dim FindFileName As String
        Dim NewFileIterator As String
        Dim sFile As String

        DeliveryData.NewMessageCount = 0

        Try
            'Find new message flag files
            FindFileName = GetPostofficeRootPath() & "\MAILROOT\" & UserName & "\" & "_*.NEW"
            ' Dir keeps a process-wide search state. The argument-less Dir() in the loop continues
            ' this search, so no other Dir search may start inside the loop.
            NewFileIterator = Dir(FindFileName, FileAttribute.Normal)

            If Len(NewFileIterator) > 0 Then

                ' "_5.NEW" becomes "5.NEW" through Mid and then "5" through Replace, giving 5. A
                ' name whose middle part is not a number makes CInt throw, which jumps to the
                ' outer handler and skips both loading and deleting.
                DeliveryData.NewMessageCount = CInt(Replace(Mid(NewFileIterator, 2), ".NEW", ""))

                While Len(NewFileIterator) > 0

                    Try
                        sFile = GetPostofficeRootPath() & "\MAILROOT\" & UserName & "\" & NewFileIterator
                        DeliveryData.Load(sFile)
                        File.Delete(sFile)
                    Catch ex As System.Exception
                    End Try

                    NewFileIterator = Dir()
                End While
            End If

        Catch ex As System.Exception

        End Try

    End Function

''' <summary>
''' Gets the count through GetNewMessageDetails, so it also deletes the flag files. ListMessages and
''' ListFilteredMessages both call it.
''' </summary>
Public Function GetNewMessageCount() As Integer

    Dim mdDeliveryData As DeliveryData

    mdDeliveryData = New DeliveryData
    GetNewMessageDetails(mdDeliveryData)

    GetNewMessageCount = mdDeliveryData.NewMessageCount

End Function


''' <summary>
''' Takes the parts by fixed character position. For the layout "2004-09-08 16:29:55" it gives
''' "2004", "09", "08" and "16:29:55". Each separator must be exactly one character, whatever that
''' character is.
''' </summary>
Private Function UTDateToUniversalStringDate(ByVal UTDate As String) As Date

        On Error Resume Next
        Dim sYear As String
        Dim sMonth As String
        Dim sDay As String
        Dim sTime As String

        sYear = Mid(UTDate, 1, 4)
        sMonth = Mid(UTDate, 6, 2)
        sDay = Mid(UTDate, 9, 2)
        sTime = Mid(UTDate, 12)

        Return GetDateFromDateElements(sYear, sMonth, sDay, sTime)

End Function

''' <summary>
''' Returns an XSD that predefines a BASEELEMENT table with a LASTUID attribute, and a nested,
''' unbounded ELEMENT table with ID and UID attributes and sixteen string child fields. Loading it
''' with ReadXmlSchema before ReadXml fixes the table and column names. Tables("ELEMENT") and
''' Tables("BASEELEMENT") then exist even when the index lacks some fields, and every field loads as
''' a string.
''' </summary>
Private Function GetSchema() As String

    GetSchema = ""
    GetSchema = GetSchema & "<?xml version=""1.0"" encoding=""Windows-1252""?>"
    GetSchema = GetSchema & "<xs:schema id=""NewDataSet"" xmlns="""" xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:msdata=""urn:schemas-microsoft-com:xml-msdata"">"
    GetSchema = GetSchema & "  <xs:element name=""BASEELEMENT"">"
    GetSchema = GetSchema & "    <xs:complexType>"
    GetSchema = GetSchema & "      <xs:sequence>"
    GetSchema = GetSchema & "        <xs:element name=""ELEMENT"" minOccurs=""0"" maxOccurs=""unbounded"">"
    GetSchema = GetSchema & "          <xs:complexType>"
    GetSchema = GetSchema & "            <xs:sequence>"
    GetSchema = GetSchema & "              <xs:element name=""MODIFIEDDATE"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""0"" />"
    GetSchema = GetSchema & "              <xs:element name=""MESSAGEDATE"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""1"" />"
    GetSchema = GetSchema & "              <xs:element name=""IMPORTANCE"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""2"" />"
    GetSchema = GetSchema & "              <xs:element name=""FLAGSTATUS"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""3"" />"
    GetSchema = GetSchema & "              <xs:element name=""ATTACHMENTS"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""4"" />"
    GetSchema = GetSchema & "              <xs:element name=""FROM"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""5"" />"
    GetSchema = GetSchema & "              <xs:element name=""TO"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""6"" />"
    GetSchema = GetSchema & "              <xs:element name=""CC"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""7"" />"
    GetSchema = GetSchema & "              <xs:element name=""SUBJECT"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""8"" />"
    GetSchema = GetSchema & "              <xs:element name=""RECEIVED"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""9"" />"
    GetSchema = GetSchema & "              <xs:element name=""READ"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""10"" />"
    GetSchema = GetSchema & "              <xs:element name=""STATE"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""11"" />"
    ' SIZE is typed as a string, which is why the size-sorted loader zero-pads it before any
    ' ordering.
    GetSchema = GetSchema & "              <xs:element name=""SIZE"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""12"" />"
    GetSchema = GetSchema & "              <xs:element name=""CLASS"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""13"" />"
    GetSchema = GetSchema & "              <xs:element name=""SENSITIVITY"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""14"" />"
    GetSchema = GetSchema & "              <xs:element name=""CATEGORIES"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""15"" />"
    GetSchema = GetSchema & "            </xs:sequence>"
    GetSchema = GetSchema & "            <xs:attribute name=""ID"" type=""xs:string"" />"
    GetSchema = GetSchema & "            <xs:attribute name=""UID"" type=""xs:string"" />"
    GetSchema = GetSchema & "          </xs:complexType>"
    GetSchema = GetSchema & "        </xs:element>"
    GetSchema = GetSchema & "      </xs:sequence>"
    GetSchema = GetSchema & "      <xs:attribute name=""LASTUID"" type=""xs:string"" />"
    GetSchema = GetSchema & "    </xs:complexType>"
    GetSchema = GetSchema & "  </xs:element>"
    GetSchema = GetSchema & "  <xs:element name=""NewDataSet"" msdata:IsDataSet=""true"" msdata:Locale=""en-AU"">"
    GetSchema = GetSchema & "    <xs:complexType>"
    GetSchema = GetSchema & "      <xs:choice maxOccurs=""unbounded"">"
    GetSchema = GetSchema & "        <xs:element ref=""BASEELEMENT"" />"
    GetSchema = GetSchema & "      </xs:choice>"
    GetSchema = GetSchema & "    </xs:complexType>"
    GetSchema = GetSchema & "  </xs:element>"
    GetSchema = GetSchema & "</xs:schema>"

End Function

''' <summary>
''' For a comma-separated list of IDs, looks up each ID in the folder's index and appends its
''' FLAGSTATUS text to lstFlags. When lstClasses is given, it also appends the CLASS text. Exactly
''' one entry per ID is appended, in input order, with "" for a missing node or child. For "12,99"
''' with 99 absent, the second flag entry is "". The DOM is loaded from the index whatever
''' UseIndexFiles says, and the function returns True even when On Error Resume Next skipped errors.
''' </summary>
Public Function GetMessageDetails(ByVal MessageIDs As String, ByRef lstFlags As List(Of String), Optional ByRef lstClasses As List(Of String) = Nothing) As Boolean

        On Error Resume Next

        Dim oXMLDOM As Xml.XmlDocument
        Dim ocStoreFolders As StoreFolders
        Dim dataset As DataSet
        Dim CurrentFolder As String
        Dim EscapedMessageID As String = ""
        Dim oNode As Xml.XmlNode
        Dim sAttributeName As String
        Dim arrMessageIDs() As String
        Dim MessageID As String
        dataset = New DataSet
        CurrentFolder = RelativeFolderPathEncoded
        If Len(RelativeFolderPathEncoded) <= 0 Then
            CurrentFolder = "\Inbox"
            RelativeFolderPathEncoded = "\Inbox"
        End If
        oXMLDOM = New Xml.XmlDocument
        ocStoreFolders = New StoreFolders
        ' Forward slashes become backslashes, so "/Inbox" and "\Inbox" resolve the same way. A
        ' path that still does not start with "\" adds nothing to the lists.
        CurrentFolder = Replace(CurrentFolder, "/", "\")
        If Left(CurrentFolder, 1) = "\" Then
            UseIndexFiles = modStore.IndexFilesEnabled()

            ' Paths beginning with "\Public" map to the shared PUBROOT tree. Mid from position 9
            ' drops the eight characters of "\Public\", so "\Public\Sales" becomes
            ' "<root>\PUBROOT\Sales".
            If InStr(1, UCase(RelativeFolderPathEncoded), "\PUBLIC") = 1 Then
                If UCase(RelativeFolderPathEncoded) = "\PUBLIC" Then
                    CurrentFolder = GetPostofficeRootPath() & "\PUBROOT"
                Else
                    CurrentFolder = GetPostofficeRootPath() & "\PUBROOT\" & Mid(CurrentFolder, 9)
                End If
            Else
                CurrentFolder = GetPostofficeRootPath() & "\MAILROOT\" & UserName & CurrentFolder
            End If
            LoadMessagesDOMFromIndex(oXMLDOM, CurrentFolder, ocStoreFolders)

            Dim bStoreClasses As Boolean = (Not lstClasses Is Nothing)

            ' IDs are not trimmed, so "12, 13" looks up " 13" for the second entry.
            arrMessageIDs = MessageIDs.Split(","c)
            For Each MessageID In arrMessageIDs
                ' XPathLiteral quotes the ID, so a quote character inside it cannot end the
                ' literal early and change the query.
                sAttributeName = "//BASEELEMENT/ELEMENT[@ID=" & XPathLiteral(MessageID) & "]"
                oNode = oXMLDOM.SelectSingleNode(sAttributeName)

                If Not IsNothing(oNode) Then
                    Dim oFlagStatusNode As Xml.XmlNode = oNode.SelectSingleNode("FLAGSTATUS")
                    If Not IsNothing(oFlagStatusNode) Then
                        lstFlags.Add(oFlagStatusNode.InnerText)
                    Else
                        lstFlags.Add("")
                    End If

                    If bStoreClasses Then
                        Dim oClassNode As Xml.XmlNode = oNode.SelectSingleNode("CLASS")
                        If Not IsNothing(oClassNode) Then
                            lstClasses.Add(oClassNode.InnerText)
                        Else
                            lstClasses.Add("")
                        End If
                    End If

                Else
                    lstFlags.Add("")
                    If bStoreClasses Then lstClasses.Add("")
                End If
            Next

        End If
        GetMessageDetails = True

    End Function

    ''' <summary>
    ''' XPath 1.0 string literals have no escape character, so the value is wrapped in whichever
    ''' quote it does not contain. When it contains both, it is split at each apostrophe and rebuilt
    ''' with concat: a'b"c gives concat('a',"'",'b"c'). Nothing becomes the empty literal ''.
    ''' </summary>
    Private Shared Function XPathLiteral(ByVal Value As String) As String

        If Value Is Nothing Then Value = String.Empty
        If Not Value.Contains("'") Then Return "'" & Value & "'"
        If Not Value.Contains("""") Then Return """" & Value & """"
        Return "concat('" & Value.Replace("'", "',""'"",'") & "')"

    End Function

    ''' <summary>
    ''' Returns the flags in the same order as the IDs, joined by SerialzeArray with a comma
    ''' separator, with an empty item for each unknown ID.
    ''' </summary>
    Public Function GetMessageFlags(ByVal MessageIDs As String) As String

        Dim lstFlags As New List(Of String)

        GetMessageDetails(MessageIDs, lstFlags)

        GetMessageFlags = Administration.modLibrary.SerialzeArray(lstFlags.ToArray(), ",")

    End Function

''' <summary>
''' Escapes text before it is stored as element text in the file-built message DOM. The ampersand is
''' replaced before the other characters, so the "&amp;" inside the "&amp;#64;", "&amp;lt;" and
''' "&amp;gt;" added afterwards is not escaped a second time. UnEncodeXMLString reverses these
''' replacements. Empty or Nothing gives "".
''' </summary>
Private Function EncodeXMLString(ByRef InString As String) As String

    If Not String.IsNullOrEmpty(InString) Then
        EncodeXMLString = Replace(InString, ":", "&#58;")
        EncodeXMLString = Replace(InString, "&", "&amp;")
        EncodeXMLString = Replace(EncodeXMLString, "@", "&#64;")
        EncodeXMLString = Replace(EncodeXMLString, "<", "&lt;")
        EncodeXMLString = Replace(EncodeXMLString, ">", "&gt;")
    Else
        EncodeXMLString = String.Empty
    End If

End Function

''' <summary>
''' Undoes the entity replacements of EncodeXMLString by plain string replacement. The result goes
''' to HtmlDecode only when a "&amp;#" sequence is still present, such as "&amp;#233;". Text without
''' one is returned as it is, so other named entities, such as "&amp;quot;", stay literal.
''' "a&amp;#64;b" becomes "a@b" without HtmlDecode being called.
''' </summary>
Public Shared Function UnEncodeXMLString(ByRef InString As String) As String

    If Not String.IsNullOrEmpty(InString) Then
        Dim Sb As New StringBuilder(InString)
        Sb.Replace("&#58;", ":")
        Sb.Replace("&amp;", "&")
        Sb.Replace("&#64;", "@")
        Sb.Replace("&lt;", "<")
        Sb.Replace("&gt;", ">")
        Dim s As String = Sb.ToString

        Dim HTMLAsciiCharSpecified As Boolean = (s.Contains("&#"))

        If HTMLAsciiCharSpecified Then
            UnEncodeXMLString = System.Web.HttpUtility.HtmlDecode(s)
        Else
            UnEncodeXMLString = s
        End If
    Else
        UnEncodeXMLString = String.Empty
    End If

End Function

''' <summary>
''' Instance wrapper over modTime.GetDateFromDateElements. The parameter order is year, month, day,
''' time.
''' </summary>
Public Function GetDateFromDateElements(ByVal sYear As String, _
                                   ByVal sMonth As String, _
                                   ByVal sDay As String, _
                                   ByVal sTime As String) As Date
    GetDateFromDateElements = modTime.GetDateFromDateElements(sYear, sMonth, sDay, sTime)
End Function

    ''' <summary>
    ''' Parses a mail-header style date, optionally after a "...;" prefix, into server local time.
    ''' It first moves the parsed time to UT using the trailing numeric zone, then subtracts the
    ''' Windows bias, where UT equals local time plus bias. "Wed, 08 Sep 2004 16:29:55 -0700" gives
    ''' 23:29:55 UT; a server bias of -600 then adds 600 minutes, giving 09:29:55 local on the next
    ''' day. A non-numeric zone such as "EST" is treated as UT. The result is a Date, except the
    ''' fallback returns Now as an OLE Automation double.
    ''' </summary>
    Private Function ConvertReceivedDate(ByVal InDate As String) As Object

        Dim sOutDate As String = ""
        Dim OffsetMinutes As Integer
        Dim OffsetHours As Integer
        Dim VBD As Date
        Dim TIME_ZONE_INFORMATION As Common.TIME_ZONE_INFORMATION
        TIME_ZONE_INFORMATION = New Common.TIME_ZONE_INFORMATION

        On Error Resume Next

        Dim iPrimaryOffset As Integer
        ' GetTimeZoneInformation returns 0 when the zone has no daylight rules, 1 during standard
        ' time and 2 during daylight time. The matching extra bias is added, so iPrimaryOffset is
        ' the current total bias in minutes.
        Dim iReference As Integer = Common.GetTimeZoneInformation(TIME_ZONE_INFORMATION)
        iPrimaryOffset = TIME_ZONE_INFORMATION.Bias

        Select Case iReference
            Case 0
                'Do nothing

            Case 1
                iPrimaryOffset = iPrimaryOffset + TIME_ZONE_INFORMATION.StandardBias

            Case 2
                iPrimaryOffset = iPrimaryOffset + TIME_ZONE_INFORMATION.DaylightBias
        End Select

        'If there is characters after the date string (semi colon) strip it off
        If InStr(1, InDate, ";") > 0 Then
            InDate = PriraTo.modStrings.GetListItem(InDate, ";", 2)
        End If

        ' Collapsing double spaces keeps the token positions fixed, so the piece count alone
        ' chooses the layout below.
        InDate = Replace(Trim(InDate), "  ", " ")

        Dim arrPieces As Object = Split(InDate, " ")

        ' UBound 4 means five tokens: weekday, day, month, year and time, with no zone. UBound 5
        ' adds a zone token. UBound 6 has one extra leading token, which shifts every field one
        ' place to the right.
        Select Case UBound(arrPieces)
            'Wed, 08 Sep 2004 16:29:55 EST
            Case 4
                Dim iMonth As Integer = modTime.GetMonthNumber(arrPieces(2))

                VBD = GetDateFromDateElements(CStr(arrPieces(3)), CStr(iMonth), CStr(arrPieces(1)), CStr(arrPieces(4)))

            Case 5
                Dim iMonth As Integer = modTime.GetMonthNumber(arrPieces(2))

                VBD = GetDateFromDateElements(CStr(arrPieces(3)), CStr(iMonth), CStr(arrPieces(1)), CStr(arrPieces(4)))

                'Calculate the offset minutes or characters offset from GMT
                sOutDate = arrPieces(5)

            Case 6
                Dim iMonth As Integer = modTime.GetMonthNumber(arrPieces(3))

                VBD = GetDateFromDateElements(CStr(arrPieces(4)), CStr(iMonth), CStr(arrPieces(2)), CStr(arrPieces(5)))
                sOutDate = arrPieces(6)

                'We have to strip out the :
                'If it is there it will cause 
                'Cd(sTime) to generate an error
                sOutDate = Replace(sOutDate, ":", "")
            ' Any other token count is not parsed and yields the current time.
            Case Else

                'Return the date Now
                ConvertReceivedDate = Now().ToOADate()
                Exit Function
        End Select

        'Calculate the offset relative to UT time based
        'on value in sOutDate
        Select Case Mid(sOutDate, 1, 1)

            ' A negative zone lies behind UT, so its hours and minutes are added to reach UT.
            ' "-0730" gives 7 hours and, from the fourth character on, 30 minutes. With a colon,
            ' as in "-07:30", the minutes are read from the fifth character.
            Case "-"
                'something like -0700
                OffsetHours = CInt(Mid(sOutDate, 2, 2))
                If InStr(2, sOutDate, ":") <> 0 Then
                    OffsetMinutes = CInt(Mid(sOutDate, 5))
                Else
                    OffsetMinutes = CInt(Mid(sOutDate, 4))
                End If

                VBD = DateAdd(DateInterval.Hour, OffsetHours, VBD)
                VBD = DateAdd(DateInterval.Minute, OffsetMinutes, VBD)

                ConvertReceivedDate = DateAdd(DateInterval.Minute, -1 * iPrimaryOffset, VBD)

            ' A positive zone lies ahead of UT, so its amount is subtracted: "+0930" takes off 9
            ' hours and 30 minutes.
            Case "+"
                'something like +0700
                OffsetHours = CInt(Mid(sOutDate, 2, 2))
                If InStr(2, sOutDate, ":") <> 0 Then
                    OffsetMinutes = CInt(Mid(sOutDate, 5))
                Else
                    OffsetMinutes = CInt(Mid(sOutDate, 4))
                End If

                VBD = DateAdd(DateInterval.Hour, -1 * OffsetHours, VBD)
                VBD = DateAdd(DateInterval.Minute, -1 * OffsetMinutes, VBD)

                ConvertReceivedDate = DateAdd(DateInterval.Minute, -1 * iPrimaryOffset, VBD)
            Case Else

                'The value of VBD contains the UT date-time

                ConvertReceivedDate = DateAdd(DateInterval.Minute, -1 * iPrimaryOffset, VBD)

        End Select

    End Function

    ''' <summary>
    ''' Keeps only the date part of a Received header value, which is the second ';'-separated item,
    ''' with leading blanks removed. A value without a semicolon is returned left-trimmed.
    ''' </summary>
    Private Function GetReceivedDate(ByVal InDate As String) As String

        'If there is characters after the date string (semi colon) strip it off
        If InStr(1, InDate, ";") > 0 Then
            Return LTrim(PriraTo.modStrings.GetListItem(InDate, ";", 2))
        Else
            Return LTrim(InDate)
        End If

    End Function

''' <summary>
''' Splits on single spaces and passes the first four tokens by position to GetDateFromDateElements,
''' whose parameter order is year, month, day, time. The first token therefore lands in the year
''' slot and the third in the day slot, whatever the local names say. Fewer than four tokens throws
''' IndexOutOfRangeException to the caller. The temporary MailMessages instance only forwards the
''' call to modTime.
''' </summary>
Private Function CustomDateStringToVBDate(ByVal sDate As String) As Date

    Dim arrPieces() As String
    Dim sDay As String = ""
    Dim sMonth As String = ""
    Dim sYear As String = ""
    Dim sTime As String = ""
    Dim sTimeZone As String = ""
    Dim sTimeOffset As String = ""
    Dim sOffsetHours As String = ""
    Dim oMailMessages As New MailMessages

    arrPieces = Split(sDate, " ")

    sDay = (arrPieces(0))
    sMonth = arrPieces(1)
    sYear = (arrPieces(2))
    sTime = arrPieces(3)


    Return oMailMessages.GetDateFromDateElements(sDay, sMonth, sYear, sTime)
End Function

''' <summary>
''' Formats with a 24-hour time, then month and day, for example "16:29 Sep 08".
''' </summary>
Public Function GetFormattedDate(ByVal sDate As String) As String
    GetFormattedDate = CustomDateStringToVBDate(sDate).ToString("HH:mm MMM dd")
End Function

''' <summary>
''' Passes an empty offset, so the age is measured against the UTC date, and leaves culture creation
''' to the other overload.
''' </summary>
Public Function GetFormattedDateUsingSelectedRegionalSettings(ByVal sDate As String, Optional ByVal sCultureCode As String = "EN") As String

    Dim oDate As Date = CustomDateStringToVBDate(sDate)
    Dim oCultureInfo As CultureInfo = Nothing

    Return GetFormattedDateUsingSelectedRegionalSettings(oDate, sCultureCode, "", oCultureInfo)

End Function

''' <summary>
''' Chooses a display form from the number of whole calendar days between today and the message
''' date. Under 1 day shows only the short time; under 7 days shows the abbreviated weekday plus the
''' short time; otherwise it shows "d MMM yyyy". Only whether sOffset is empty matters, not its
''' value. When it is non-empty, today is UTC now shifted by the TimezoneOffset field and oDate is
''' taken as already local. When it is empty, oDate is converted to UTC first. oCulture is created
''' once and returned by reference so callers can reuse it across rows.
''' </summary>
Public Function GetFormattedDateUsingSelectedRegionalSettings(ByVal oDate As Date, _
                                                            Optional ByVal sCulture As String = "EN", _
                                                             Optional ByVal sOffset As String = "", _
                                                              Optional ByRef oCulture As CultureInfo = Nothing) As String
    Dim Duration As TimeSpan
    Dim LocalNow As Date

    If sOffset.Length > 0 Then
        LocalNow = PriraTo.modTime.ApplyTimeZoneToDate(Date.UtcNow, Me.TimezoneOffset)
        Duration = LocalNow.Date - oDate.Date
    Else
        LocalNow = Date.UtcNow
        Duration = LocalNow.Date - oDate.ToUniversalTime.Date
    End If

    If oCulture Is Nothing Then
        oCulture = CultureInfo.CreateSpecificCulture(sCulture)
    End If

    ' A future date gives a negative count and shows as time only. With en-US, a message from 08
    ' Sep 2004 at 16:29 shows "4:29 PM" the same day, "Wed 4:29 PM" two days later and "8 Sep
    ' 2004" after a week.
    If Duration.Days < 1 Then
        Return oDate.ToString("t", oCulture)
    ElseIf Duration.Days < 7 Then
        Return String.Format("{0} {1}", oDate.ToString("ddd", oCulture), oDate.ToString("t", oCulture))
    Else
        Return oDate.ToString("d MMM yyyy", oCulture)
    End If

End Function

    ''' <summary>
    ''' Parses like ConvertReceivedDate, but the zone shift is done by
    ''' modTime.ApplyTimeZoneOffsetToDate using the client's TimezoneOffset in minutes. When that
    ''' offset is missing or not numeric, the server-zone conversion is used instead. The five-token
    ''' layout is read differently from ConvertReceivedDate: here the tokens are day, month, year,
    ''' time and zone, with no weekday, as in "08 Sep 2004 16:29:55 -0700".
    ''' </summary>
    Private Function ConvertReceivedDateToClientDate(ByVal InDate As String) As Date

        On Error Resume Next

        Dim VBD As Date
        Dim sTimeIndicator As String
        Dim iClientOffsetMinutes As Integer
        'Now calculate the offset relative to UT time based
        'on value as the client
        If Len(TimezoneOffset) = 0 Or IsNumeric(TimezoneOffset) = False Then
            'No timezone offset set by client 
            'have to use server offset
            ConvertReceivedDateToClientDate = ConvertReceivedDate(InDate)
            Exit Function
        End If
        ' CInt cannot fail here because IsNumeric was checked above. The later call converts
        ' TimezoneOffset again to the same value.
        iClientOffsetMinutes = CInt(TimezoneOffset)
        'If there is characters after the date string (semi colon) strip it off
        If InStr(1, InDate, ";") > 0 Then
            InDate = PriraTo.modStrings.GetListItem(InDate, ";", 2)
        End If

        InDate = Replace(Trim(InDate), "  ", " ")

        Dim arrPieces As Object = Split(InDate, " ")

        Select Case UBound(arrPieces)
            'Wed, 08 Sep 2004 16:29:55 EST
            Case 4
                Dim iMonth As Integer = modTime.GetMonthNumber(arrPieces(1))

                VBD = GetDateFromDateElements(CStr(arrPieces(2)), CStr(iMonth), CStr(arrPieces(0)), CStr(arrPieces(3)))

                sTimeIndicator = arrPieces(4)

            Case 5
                Dim iMonth As Integer = modTime.GetMonthNumber(arrPieces(2))

                VBD = GetDateFromDateElements(CStr(arrPieces(3)), CStr(iMonth), CStr(arrPieces(1)), CStr(arrPieces(4)))

                'Calculate the offset minutes or characters offset from GMT
                sTimeIndicator = arrPieces(5)

            Case 6
                Dim iMonth As Integer = modTime.GetMonthNumber(arrPieces(3))

                VBD = GetDateFromDateElements(CStr(arrPieces(4)), CStr(iMonth), CStr(arrPieces(2)), CStr(arrPieces(5)))
                sTimeIndicator = arrPieces(6)

                'We have to strip out the :
                'If it Is there it will cause 
                'Cd(sTime) to generate an error
                sTimeIndicator = Replace(sTimeIndicator, ":", "")
            ' Any other token count returns the current time without applying a zone.
            Case Else

                'Return the date Now
                ConvertReceivedDateToClientDate = Now()
                Exit Function
        End Select


        ConvertReceivedDateToClientDate = modTime.ApplyTimeZoneOffsetToDate(VBD, sTimeIndicator, CInt(Me.TimezoneOffset))

    End Function


    ''' <summary>
    ''' After any "...;" prefix, expects "weekday, day month year time [zone]" and reads tokens 1 to
    ''' 5 by position. A missing zone token raises an error that On Error Resume Next skips, leaving
    ''' sTimeZone empty, so the date is returned without a zone shift. When a zone is present, it is
    ''' applied together with the client TimezoneOffset.
    ''' </summary>
    Private Function ConvertMIMEDateToVBDate(ByVal sDate As String) As Date

        On Error Resume Next

        Dim sMonth As String
        Dim sDay As String
        Dim sYear As String
        Dim sTime As String
        Dim sTimeZone As String
        Dim arrPieces() As String

        'Any characters before the semi colon must be ignored
        If InStr(sDate, ";") Then
            ' Split(...)(1) keeps the text between the first and second semicolons.
            sDate = Split(sDate, ";")(1)
        End If

        On Error Resume Next

        sDate = Trim(sDate)

        arrPieces = Split(sDate, " ")
        sDay = arrPieces(1)
        sMonth = arrPieces(2)
        sYear = (arrPieces(3))
        sTime = arrPieces(4)
        sTimeZone = arrPieces(5)

        If Len(sTimeZone) > 0 Then
            ConvertMIMEDateToVBDate = modTime.ApplyTimeZoneOffsetToDate(GetDateFromDateElements(sYear, sMonth, sDay, sTime), sTimeZone, CInt(Me.TimezoneOffset))
        Else
            ConvertMIMEDateToVBDate = GetDateFromDateElements(sYear, sMonth, sDay, sTime)
        End If


    End Function

''' <summary>
''' Pads on the left with zeros up to MaxLen by building spaces and then replacing every space:
''' ("42", 5) becomes "   42" and then "00042". Input already MaxLen long or longer is returned
''' unchanged. Spaces inside InString also become zeros.
''' </summary>
Public Function ZeroPrefixString(ByVal InString As String, ByVal MaxLen As Integer) As String
    Dim HowMany As Integer
    HowMany = MaxLen - Len(InString)
    If HowMany > 0 Then
        ZeroPrefixString = Replace(Space(HowMany) & InString, " ", "0")
    Else
        ZeroPrefixString = InString
    End If
End Function

''' <summary>
''' Appends a child element holding ElementValue as its text. InnerText stores the value literally,
''' so an already encoded value such as "&amp;lt;" is read back as "&amp;lt;" and needs
''' UnEncodeXMLString.
''' </summary>
Public Sub AddElement(ByRef oXMLDOMDoc As Xml.XmlDocument, ByRef oMessageRoot As Xml.XmlElement, ByVal ElementName As String, ByVal ElementValue As String)

    Dim oNode As Xml.XmlNode

    oNode = oXMLDOMDoc.CreateElement(ElementName)
    oNode.InnerText = ElementValue
    oMessageRoot.AppendChild(oNode)
    oNode = Nothing

End Sub


''' <summary>
''' Plain access to the relative folder path. No validation or slash conversion happens here; the
''' listing methods do that.
''' </summary>
Public Property RelativeFolderPath() As String
    Get
        RelativeFolderPath = RelativeFolderPathEncoded
    End Get
    Set(ByVal Value As String)
        RelativeFolderPathEncoded = Value
    End Set
End Property

''' <summary>
''' Returns "" for a missing node, so SelectSingleNode results can be passed in directly.
''' </summary>
Public Function GetXMLNodeText(ByRef XMLNode As Xml.XmlNode) As String

    On Error Resume Next

    If XMLNode Is Nothing Then Return ""

    GetXMLNodeText = XMLNode.InnerText
    GetXMLNodeText = GetXMLNodeText

End Function

''' <summary>
''' Copies one MESSAGE element built by LoadMessagesDOMFromFiles into a row shaped by
''' AddColumnsMessagesTable. Missing children become "", an Importance of "" or "0" becomes "3", and
''' the "Read" column is filled from the FLAGSTATUS text. Under On Error Resume Next, a column the
''' row lacks or a non-numeric STATE or SIZE only skips that one assignment. The return value is 1
''' in every case.
''' </summary>
Public Function AddFileSystemNodeToDataRow(ByRef MessageNode As Xml.XmlNode, ByRef Msg_data As Data.DataRow) As Integer

    On Error Resume Next

    Msg_data("MessageID") = GetXMLNodeText(MessageNode.SelectSingleNode("MESSAGEID"))
    Msg_data("Importance") = GetXMLNodeText(MessageNode.SelectSingleNode("IMPORTANCE"))
    If Msg_data("Importance") = "" Or Msg_data("Importance") = "0" Then
        Msg_data("Importance") = "3"
    End If

    Msg_data("Flags Status") = GetXMLNodeText(MessageNode.SelectSingleNode("FLAGSTATUS"))
    Msg_data("Read Status") = GetXMLNodeText(MessageNode.SelectSingleNode("READ"))
    Msg_data("Attachments") = GetXMLNodeText(MessageNode.SelectSingleNode("ATTACHMENTS"))
    Msg_data("From") = GetXMLNodeText(MessageNode.SelectSingleNode("FROM"))
    Msg_data("To") = GetXMLNodeText(MessageNode.SelectSingleNode("TO"))
    Msg_data("Subject") = GetXMLNodeText(MessageNode.SelectSingleNode("SUBJECT"))
    Msg_data("SENSITIVITY") = GetXMLNodeText(MessageNode.SelectSingleNode("SENSITIVITY"))
    Msg_data("RECEIVED") = GetXMLNodeText(MessageNode.SelectSingleNode("RECEIVED"))
    Msg_data("State") = CInt(GetXMLNodeText(MessageNode.SelectSingleNode("STATE")))
    ' SIZE is formatted to 19 digits, so 42 becomes "0000000000000000042". An Integer column turns
    ' that string back into the number.
    Msg_data("SIZE") = Format(CInt(GetXMLNodeText(MessageNode.SelectSingleNode("SIZE"))), "0000000000000000000")
    Msg_data("Read") = GetXMLNodeText(MessageNode.SelectSingleNode("FLAGSTATUS"))
    Msg_data("Class") = GetXMLNodeText(MessageNode.SelectSingleNode("CLASS"))
    AddFileSystemNodeToDataRow = 1

End Function

''' <summary>
''' Same mapping as AddFileSystemNodeToDataRow, but for an index ELEMENT node, whose message ID is
''' its ID attribute rather than a MESSAGEID child.
''' </summary>
Public Function AddIndexNodeToDataRow(ByRef MessageNode As Xml.XmlNode, ByRef Msg_data As Data.DataRow) As Integer

    On Error Resume Next

    Msg_data("MessageID") = GetXMLNodeText(MessageNode.Attributes.GetNamedItem("ID"))
    Msg_data("Importance") = GetXMLNodeText(MessageNode.SelectSingleNode("IMPORTANCE"))
    If Msg_data("Importance") = "" Or Msg_data("Importance") = "0" Then
        Msg_data("Importance") = "3"
    End If
    Msg_data("Read Status") = GetXMLNodeText(MessageNode.SelectSingleNode("READ"))
    Msg_data("Flags Status") = GetXMLNodeText(MessageNode.SelectSingleNode("FLAGSTATUS"))
    Msg_data("Attachments") = GetXMLNodeText(MessageNode.SelectSingleNode("ATTACHMENTS"))
    Msg_data("From") = GetXMLNodeText(MessageNode.SelectSingleNode("FROM"))
    Msg_data("To") = GetXMLNodeText(MessageNode.SelectSingleNode("TO"))
    Msg_data("Subject") = GetXMLNodeText(MessageNode.SelectSingleNode("SUBJECT"))
    Msg_data("RECEIVED") = GetXMLNodeText(MessageNode.SelectSingleNode("RECEIVED"))
    Msg_data("State") = CInt(GetXMLNodeText(MessageNode.SelectSingleNode("STATE")))
    Msg_data("SIZE") = Format(CInt(GetXMLNodeText(MessageNode.SelectSingleNode("SIZE"))), "0000000000000000000")
    Msg_data("Read") = GetXMLNodeText(MessageNode.SelectSingleNode("FLAGSTATUS"))
    Msg_data("SENSITIVITY") = GetXMLNodeText(MessageNode.SelectSingleNode("SENSITIVITY"))
    Msg_data("Class") = GetXMLNodeText(MessageNode.SelectSingleNode("CLASS"))

    AddIndexNodeToDataRow = 1

End Function

    ''' <summary>
    ''' Turns the relative folder into an absolute disk path. "\Public" maps to
    ''' "&lt;root&gt;\PUBROOT", "\Public\Sales" to "&lt;root&gt;\PUBROOT\Sales", and anything else
    ''' to "&lt;root&gt;\MAILROOT\&lt;user&gt;\&lt;folder&gt;". A missing leading slash is added. An
    ''' empty folder becomes "\Inbox", which is also stored back into the field.
    ''' </summary>
    Public Function GetCurrentFolder() As String

        GetCurrentFolder = RelativeFolderPathEncoded
        If Len(RelativeFolderPathEncoded) <= 0 Then
            GetCurrentFolder = "\Inbox"
            RelativeFolderPathEncoded = "\Inbox"
        End If

        If Left(GetCurrentFolder, 1) <> "\" And Left(GetCurrentFolder, 1) <> "/" Then
            GetCurrentFolder = "\" & GetCurrentFolder
        End If

        If MailFolders.FolderRootMatches(RelativeFolderPathEncoded, "PUBLIC") Then
            If UCase(RelativeFolderPathEncoded) = "\PUBLIC" Then
                GetCurrentFolder = GetPostofficeRootPath() & "\PUBROOT"
            Else
                GetCurrentFolder = GetPostofficeRootPath() & "\PUBROOT\" & Mid(GetCurrentFolder, 9)
            End If
        Else
            GetCurrentFolder = GetPostofficeRootPath() & "\MAILROOT\" & UserName & GetCurrentFolder
        End If

    End Function

    ''' <summary>
    ''' Reads "Message Index Mode" from the webmail service registry key, giving 0 when the value is
    ''' absent.
    ''' </summary>
    Public Function GetIndexMode() As Integer
        Dim Mode As Integer = 0
        Mode = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail", "Message Index Mode", 0, "")
        Return Mode
    End Function


    ''' <summary>
    ''' Returns a DataView of the current folder's messages, or Nothing when an identity field
    ''' contains ".." or the folder cannot be loaded. With index files, LoadDVFromIndex is used, or
    ''' LoadDVFromIndex_SizeSorted when SortOrder mentions "Size". Otherwise each .MAI file is read
    ''' into a DOM and mapped row by row from TopRecord, skipping nodes whose FLAGSTATUS contains
    ''' \DELETED. A call also consumes the new-message flag files and may send COMMIT to peer
    ''' clients.
    ''' </summary>
    Public Function ListMessages(Optional ByVal SortOrder As String = "", Optional ByVal SortField As String = "") As DataView

        ListMessages = Nothing

        ' Postoffice, UserName and the folder are concatenated into file system paths, so a ".."
        ' in any of them stops the call before the disk is touched.
        If InStr(1, Postoffice, "..") Then
            Return Nothing
        End If

        If InStr(1, UserName, "..") Then
            Return Nothing
        End If

        If InStr(1, RelativeFolderPathEncoded, "..") Then
            Return Nothing
        End If


        Dim CurrentFolder As String = ""
        Dim NewMessageCount As Integer
        Dim oStoreFolders As StoreFolders
        Dim oMessage As New MailMessage
        Dim oStopWatch As New Stopwatch
        oStopWatch.Start()

        If Len(RelativeFolderPathEncoded) <= 0 Then
            CurrentFolder = "\Inbox"
            RelativeFolderPathEncoded = "\Inbox"
        End If

        If Left(CurrentFolder, 1) <> "\" And Left(CurrentFolder, 1) <> "/" Then
            CurrentFolder = "\" & CurrentFolder
        End If

        If Not Left(CurrentFolder, 1) = "\" Then
            Exit Function
        End If

        ' GetCurrentFolder supplies the actual disk path and may store "\Inbox" into the field.
        CurrentFolder = GetCurrentFolder()
        ' Consumes the _*.NEW flag files as a side effect.
        NewMessageCount = GetNewMessageCount()
        NumRecords = 0

        If TopRecord < 0 Then TopRecord = 0
        ' RecordsPerPage is normalised here, but this method does no paging by it.
        If RecordsPerPage <= 0 Or RecordsPerPage > 300 Then
            RecordsPerPage = 10
        End If

        ' When the registry setting is non-zero (the default is 1), "COMMIT" is sent to every
        ' client connected to this folder, together with its length, before the index is read.
        If CommitPeerIndexesOnLoad() Then
            Dim iResult As Integer
            Dim Msg As String = "COMMIT"
            Dim notify As New Connections.Notify
            iResult = notify.SendToAllClients(Postoffice, UserName, RelativeFolderPathEncoded, "WEBMAIL", Msg, Msg.Length)
        End If

        oStoreFolders = New StoreFolders
        ' Only Drafts is re-indexed here. The index loaders re-index any other dirty folder
        ' themselves.
        If UCase(RelativeFolderPathEncoded) = "\DRAFTS" Then
            UseIndexFiles = modStore.IndexFilesEnabled()
            ReIndexIfFolderIsDirty(CurrentFolder, oStoreFolders)
        Else
            UseIndexFiles = modStore.IndexFilesEnabled()
        End If

        If UseIndexFiles = 1 Then
            ' The SortOrder parameter decides, not the field, using a case-insensitive search for
            ' "Size".
            If SortOrder.IndexOf("Size", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                ListMessages = LoadDVFromIndex_SizeSorted(ListMessages, CurrentFolder, oStoreFolders)
            Else
                ListMessages = LoadDVFromIndex(ListMessages, CurrentFolder, oStoreFolders, SortField)
            End If
            Dim oStopWatchSpan As TimeSpan = oStopWatch.Elapsed()
            ' The logged figure is TimeSpan.Milliseconds, which is only the part below one second
            ' of the elapsed time.
            LogAction(2, "MESSAGES-LIST", Postoffice, UserName, "Listing " & Me.RelativeFolderPathEncoded & " (" & oStopWatchSpan.Milliseconds & "ms)", 0, 0)
        Else

            Dim oXMLDOMDoc As New Xml.XmlDocument
            Dim oMessageNodeList As Xml.XmlNodeList
            Dim iMessage As Integer
            Dim Msg_Table As DataTable
            Dim Msg_data As DataRow

            'Load message list from disk only if not using index files
            LoadMessagesDOMFromFiles(oXMLDOMDoc, CurrentFolder)
            oMessageNodeList = oXMLDOMDoc.SelectNodes("/MESSAGES/MESSAGE")

            LogAction(2, "MESSAGES-LIST", Postoffice, UserName, "List length-" & oMessageNodeList.Count, 0, 0)

            Msg_Table = New DataTable("Messages")
            AddColumnsMessagesTable(Msg_Table)

            If oMessageNodeList.Count > 0 Then

                ' NumRecords counts every node, including those before TopRecord and those later
                ' skipped as deleted.
                NumRecords = oMessageNodeList.Count

                For iMessage = TopRecord To (oMessageNodeList.Count - 1)

                    If InStr(UCase(GetXMLNodeText(oMessageNodeList.Item(iMessage).SelectSingleNode("FLAGSTATUS"))), "\DELETED") > 0 Then
                        'Skip
                    Else
                        Msg_data = Msg_Table.NewRow
                        AddFileSystemNodeToDataRow(oMessageNodeList.Item(iMessage), Msg_data)
                        Msg_Table.Rows.Add(Msg_data)
                    End If
                Next
            End If

            FormatMessageTable(Msg_Table)

            ListMessages = New DataView(Msg_Table)
            oMessageNodeList = Nothing
        End If

    End Function


    ''' <summary>
    ''' Walks the nodes from TopRecord and returns those that match sFilterString at the chosen
    ''' location; a True bSkipMessage marks a node to keep. Quoted phrases are used when the filter
    ''' holds an even number of double quotes, at least two. Otherwise words split on single spaces
    ''' are used. One phrase or word found case-insensitively gives a match, and body searches load
    ''' each message. The loop stops early, returning what matched so far, when the client
    ''' disconnects or MaxTime seconds have passed.
    ''' </summary>
    Private Function GetMatchingMessages(ByVal MessageNodeList As Xml.XmlNodeList, ByVal sFilterString As String, ByVal iLocation As Integer, ByVal Response As System.Web.HttpResponse, ByVal MaxTime As Integer, ByVal Clock As Stopwatch) As List(Of Xml.XmlNode)

        Dim MatchingMessages As New List(Of Xml.XmlNode)
        Dim FilterAsList As List(Of String) = Nothing

        ' The ID list is built before the lower-casing inside the loop, so ID matching is exact
        ' and case-sensitive. Entries are not trimmed.
        If iLocation = MailMessages.SEARCH_FIELD_ID Then
            FilterAsList = New List(Of String)(sFilterString.Split(","c))
        End If

        Dim oNode As Xml.XmlNode

        For iMessage As Integer = TopRecord To (MessageNodeList.Count - 1)

            Dim sSortFrom As String = ""
            Dim sFrom As String = ""
            Dim sSortTo As String = ""
            Dim sTo As String = ""
            Dim sSubject As String = ""
            Dim sMessageID As String = ""
            Dim sFlags As String = ""
            Dim sClass As String = ""
            Dim sFilter As String = ""

            Dim bSkipMessage As Boolean = False
            Dim sID As String = ""

            ' This lower-casing affects phrases and words only; InStr with CompareMethod.Text
            ' compares case-insensitively anyway.
            sFilterString = LCase(sFilterString)
            bSkipMessage = False

            ' With index files the ID is the element's ID attribute. In the file-built DOM it is
            ' the MESSAGEID child, which holds the .MAI file name.
            If UseIndexFiles = 1 Then
                sMessageID = MessageNodeList.Item(iMessage).Attributes.GetNamedItem("ID").InnerText
            Else
                sMessageID = MessageNodeList.Item(iMessage).SelectSingleNode("MESSAGEID").InnerText
            End If

            If iLocation = MailMessages.SEARCH_FIELD_FROM Then
                If Not IsNothing(MessageNodeList.Item(iMessage).SelectSingleNode("FROM")) Then
                    oNode = MessageNodeList.Item(iMessage).SelectSingleNode("FROM")

                    ' FROM is MIME-decoded and XML-unescaped. The filter is then tried against
                    ' both the full text and the lower-cased alias extracted from it.
                    Dim x As String = PriraTo.TransferEncoding.DecodeMIMEHeader(oNode.InnerText)

                    sSortFrom = UnEncodeXMLString(x)
                    sFrom = LCase(MailMessage.ExtractAddressAlias(sSortFrom))
                End If
            ElseIf iLocation = MailMessages.SEARCH_FIELD_TO Then
                If Not IsNothing(MessageNodeList.Item(iMessage).SelectSingleNode("TO")) Then
                    oNode = MessageNodeList.Item(iMessage).SelectSingleNode("TO")

                    Dim y As String = PriraTo.TransferEncoding.DecodeMIMEHeader(oNode.InnerText)

                    sSortTo = UnEncodeXMLString(y)
                    sTo = LCase(MailMessage.ExtractAddressAlias(sSortTo))
                End If
            ElseIf iLocation = MailMessages.SEARCH_FIELD_SUBJECT Then
                If Not IsNothing(MessageNodeList.Item(iMessage).SelectSingleNode("SUBJECT")) Then
                    oNode = MessageNodeList.Item(iMessage).SelectSingleNode("SUBJECT")

                    Dim z As String = PriraTo.TransferEncoding.DecodeMIMEHeader(oNode.InnerText)

                    sSubject = LCase(UnEncodeXMLString(z))
                End If
            ElseIf iLocation = MailMessages.SEARCH_FIELD_BULK Then
                Try
                    Try
                        If Not IsNothing(MessageNodeList.Item(iMessage).SelectSingleNode("FLAGSTATUS")) Then
                            sFlags = MessageNodeList.Item(iMessage).SelectSingleNode("FLAGSTATUS").InnerText
                        End If
                    Catch ex As Exception
                        sFlags = ""
                    End Try

                    ' A node without "$IsMailingList" in FLAGSTATUS is set True here and so is
                    ' kept without any text comparison. A node that has the flag goes on to the
                    ' checks below, where no location test applies to this code, so the result
                    ' holds the nodes that lack the flag.
                    bSkipMessage = sFlags.Contains("$IsMailingList") = False
                Catch ex As Exception
                    bSkipMessage = True
                End Try

            ElseIf iLocation = MailMessages.SEARCH_FIELD_ID Then
                Dim sTemp As String = String.Empty
                Try
                    ' A node with no ID attribute, as in the file-built DOM, throws here and gets
                    ' "", which no list entry matches unless the list has an empty item.
                    sID = MessageNodeList.Item(iMessage).Attributes.GetNamedItem("ID").InnerText
                Catch ex As Exception
                    sID = ""
                End Try

            End If

            If Not bSkipMessage Then

                If InStr(sFilterString, Chr(34)) > 0 Then

                    'We have quoted strings in the search criteria
                    Dim iNumTokens As Integer
                    ' GetTokenCount counts the quote characters: "\"nice day\" \"smile\"" has 4,
                    ' so phrases are used. A single stray quote gives 1.
                    iNumTokens = CInt(GetTokenCount(sFilterString, Chr(34)))

                    If iNumTokens >= 2 And (iNumTokens Mod 2 = 0) Then

                        'There is 2 or more quoted strings - even number,
                        'this indicates we can search for linear strings, including whitespace etc,
                        'each quoted string forms an expression

                        'a list of quoted strings which can be search for with white space
                        'any whitespace outside a quoted string is ignored.
                        ' "hello world" "nice day" "smiling" 
                        Dim arrStrings() As String

                        ' Splitting on the quote character yields the phrases and the gaps between
                        ' them. "\"nice day\" hello" gives "", "nice day" and " hello". Blank
                        ' pieces are skipped, and the trimmed text outside the quotes is also
                        ' tried as a phrase.
                        arrStrings = Split(sFilterString, Chr(34))

                        If iLocation = SEARCH_FIELD_BODY Then

                            If ExistsInMessageBody(sMessageID, arrStrings) Then
                                bSkipMessage = True
                            End If
                        Else

                            For Each sFilter In arrStrings

                                sFilter = Trim(sFilter)
                                If sFilter = "" Then Continue For

                                If ((iLocation = SEARCH_FIELD_FROM) AndAlso ((InStr(sFrom, sFilter, CompareMethod.Text) > 0) Or (InStr(sSortFrom, sFilter, CompareMethod.Text) > 0))) Then
                                    bSkipMessage = True
                                    Exit For
                                End If

                                If ((iLocation = SEARCH_FIELD_TO) AndAlso ((InStr(sTo, sFilter, CompareMethod.Text) > 0) Or (InStr(sSortTo, sFilter, CompareMethod.Text) > 0))) Then
                                    bSkipMessage = True
                                    Exit For
                                End If

                                If ((iLocation = SEARCH_FIELD_SUBJECT) AndAlso (InStr(sSubject, sFilter, CompareMethod.Text) > 0)) Then
                                    bSkipMessage = True
                                    Exit For
                                End If

                            Next
                        End If
                    Else

                        'no quoted strings
                        'A space separated list which can be searched for in any order
                        'and any position in the field
                        Dim arrStrings() As String


                        ' Reached when the quote count is odd. Splitting on spaces keeps each
                        ' quote character inside its word.
                        arrStrings = Split(sFilterString)


                        If iLocation = SEARCH_FIELD_BODY Then

                            If ExistsInMessageBody(sMessageID, arrStrings) Then
                                bSkipMessage = True
                            End If
                        Else

                            If arrStrings.Length > 0 Then
                                For Each sFilter In arrStrings
                                    If ((iLocation = SEARCH_FIELD_FROM) AndAlso ((InStr(sFrom, sFilter, CompareMethod.Text) > 0) Or (InStr(sSortFrom, sFilter, CompareMethod.Text) > 0))) Then
                                        bSkipMessage = True
                                        Exit For
                                    End If

                                    If ((iLocation = SEARCH_FIELD_TO) AndAlso ((InStr(sTo, sFilter, CompareMethod.Text) > 0) Or (InStr(sSortTo, sFilter, CompareMethod.Text) > 0))) Then
                                        bSkipMessage = True
                                        Exit For
                                    End If

                                    If ((iLocation = SEARCH_FIELD_SUBJECT) AndAlso (InStr(sSubject, sFilter, CompareMethod.Text) > 0)) Then
                                        bSkipMessage = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                    End If
                Else

                    'Not a quoted string
                    'We may have a list of words to search for

                    Dim arrStrings() As String = Split(sFilterString)

                    ' For an unquoted body search, the message is loaded here directly and each
                    ' untrimmed word is tested against its body.
                    If iLocation = SEARCH_FIELD_BODY Then
                        Dim oMsg As New MailMessage
                        oMsg.RelativeFolderPath = RelativeFolderPathEncoded
                        oMsg.Postoffice = Postoffice
                        oMsg.UserName = UserName
                        oMsg.Password = Password
                        oMsg.MessageID = sMessageID

                        If oMsg.GetMessage(True, True, False, True, True, True, (Common.GetBlockRemoteImages() = 1), "") Then

                            For Each sFilter In arrStrings

                                If InStr(oMsg.Body, sFilter, CompareMethod.Text) > 0 Then
                                    bSkipMessage = True
                                    Exit For
                                End If

                            Next

                        End If
                    Else

                        If iLocation = SEARCH_FIELD_ID Then
                            ' For the ID location, the node is kept when its ID appears verbatim
                            ' in the comma list.
                            bSkipMessage = FilterAsList.Contains(sID)
                        Else
                            If arrStrings.Length > 0 Then
                                For Each sFilter In arrStrings
                                    sFilter = Trim(sFilter)
                                    If ((iLocation = SEARCH_FIELD_FROM) AndAlso ((InStr(sFrom, sFilter, CompareMethod.Text) > 0) Or (InStr(sSortFrom, sFilter, CompareMethod.Text) > 0))) Then
                                        bSkipMessage = True
                                        Exit For
                                    End If

                                    If ((iLocation = SEARCH_FIELD_TO) AndAlso ((InStr(sTo, sFilter, CompareMethod.Text) > 0) Or (InStr(sSortTo, sFilter, CompareMethod.Text) > 0))) Then
                                        bSkipMessage = True
                                        Exit For
                                    End If

                                    If ((iLocation = SEARCH_FIELD_SUBJECT) AndAlso (InStr(sSubject, sFilter, CompareMethod.Text) > 0)) Then
                                        bSkipMessage = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                    End If

                End If

            End If

            ' Despite the flag's name, True here means the node matched and is kept.
            If bSkipMessage Then
                MatchingMessages.Add(MessageNodeList.Item(iMessage))
            End If

            ' Response is read on every pass, so a live HttpResponse must be supplied.
            If Not Response.IsClientConnected Then
                Exit For
            End If

            ' MaxTime is in seconds; zero or a negative value turns the limit off.
            If MaxTime > 0 Then
                If Clock.Elapsed.TotalSeconds > MaxTime Then
                    Exit For
                End If
            End If
        Next

        Return MatchingMessages

    End Function

    ''' <summary>
    ''' Loads the current folder into an XML DOM, from the index or from the .MAI files according to
    ''' UseIndexFiles. It narrows the message nodes with GetMatchingMessages, or takes every node
    ''' from TopRecord when the filter is empty, and maps the rest into a Messages table. Rows are
    ''' added only while the client is connected and MaxTime has not run out. FormatMessageTable
    ''' then prepares the SortField column and drops rows whose first column starts with "-".
    ''' Returns Nothing when no rows remain, or when the folder path does not start with a backslash
    ''' after slash conversion.
    ''' </summary>
    Public Function ListFilteredMessages(ByVal sFilterString As String, ByVal iLocation As Integer, Optional ByVal SortField As String = "", Optional MaxTime As Integer = -1, Optional Response As System.Web.HttpResponse = Nothing) As Data.DataView

        Dim oMessage As New MailMessage

        Dim CurrentFolder As String
        Dim oMessageNodeList As Xml.XmlNodeList

        Dim NewMessageCount As Integer
        CurrentFolder = RelativeFolderPathEncoded

        If String.IsNullOrEmpty(RelativeFolderPathEncoded) Then
            CurrentFolder = "\Inbox"
            RelativeFolderPathEncoded = "\Inbox"
        End If

        ' Consumes the _*.NEW flag files as a side effect.
        NewMessageCount = GetNewMessageCount()
        NumRecords = 0

        Dim oXMLDOMDoc As New Xml.XmlDocument
        Dim ocStoreFolders As New StoreFolders

        CurrentFolder = Replace(CurrentFolder, "/", "\")

        If Left(CurrentFolder, 1) = "\" Then
            UseIndexFiles = modStore.IndexFilesEnabled()

            ' Same public-folder mapping as GetMessageDetails: Mid from 9 drops "\Public\".
            If InStr(1, UCase(RelativeFolderPathEncoded), "\PUBLIC") = 1 Then
                If UCase(RelativeFolderPathEncoded) = "\PUBLIC" Then
                    CurrentFolder = GetPostofficeRootPath() & "\PUBROOT"
                Else
                    CurrentFolder = GetPostofficeRootPath() & "\PUBROOT\" & Mid(CurrentFolder, 9)
                End If
            Else
                CurrentFolder = GetPostofficeRootPath() & "\MAILROOT\" & UserName & CurrentFolder
            End If
            If UseIndexFiles = 1 Then
                LoadMessagesDOMFromIndex(oXMLDOMDoc, CurrentFolder, ocStoreFolders)
            Else
                LoadMessagesDOMFromFiles(oXMLDOMDoc, CurrentFolder)
            End If

            ' The two sources use different element names, so the XPath must follow the same
            ' UseIndexFiles choice as the load.
            If UseIndexFiles = 1 Then
                oMessageNodeList = oXMLDOMDoc.SelectNodes("/BASEELEMENT/ELEMENT")
            Else
                oMessageNodeList = oXMLDOMDoc.SelectNodes("/MESSAGES/MESSAGE")
            End If


            Dim Msg_Table As DataTable
            Dim Msg_data As DataRow

            Msg_Table = New DataTable("Messages")
            AddColumnsMessagesTable(Msg_Table)

            If oMessageNodeList.Count > 0 Then

                If TopRecord < 0 Then TopRecord = 0
                If RecordsPerPage <= 0 Or RecordsPerPage > 300 Then
                    RecordsPerPage = 10
                End If
                ' Reports the number of nodes in the folder, not the number matched.
                NumRecords = oMessageNodeList.Count

                Dim oClock As New Stopwatch
                oClock.Start()
                Dim MatchingMessageNodeList As List(Of Xml.XmlNode) = Nothing

                ' An empty filter skips matching and takes every node from TopRecord, still
                ' stopping on disconnect or timeout.
                If (Not String.IsNullOrEmpty(sFilterString)) Then
                    MatchingMessageNodeList = GetMatchingMessages(oMessageNodeList, sFilterString, iLocation, Response, MaxTime, oClock)
                Else
                    MatchingMessageNodeList = New List(Of Xml.XmlNode)
                    For iMessage As Integer = TopRecord To (oMessageNodeList.Count - 1)
                        MatchingMessageNodeList.Add(oMessageNodeList.Item(iMessage))
                        If Not Response.IsClientConnected Then
                            Exit For
                        End If
                        If MaxTime > 0 Then
                            If oClock.Elapsed.TotalSeconds > MaxTime Then
                                Exit For
                            End If
                        End If
                    Next
                End If

                ' If the search already ran out of time or the client left, no rows are added and
                ' the method returns Nothing.
                If Response.IsClientConnected Then
                    If MaxTime <= 0 OrElse Not (oClock.Elapsed.TotalSeconds > MaxTime) Then
                        For Each oNode As Xml.XmlNode In MatchingMessageNodeList
                            Msg_data = Msg_Table.NewRow
                            If UseIndexFiles = 1 Then
                                AddIndexNodeToDataRow(oNode, Msg_data)
                            Else
                                AddFileSystemNodeToDataRow(oNode, Msg_data)
                            End If
                            Msg_Table.Rows.Add(Msg_data)
                            If Not Response.IsClientConnected Then
                                Exit For
                            End If
                            If MaxTime > 0 Then
                                If oClock.Elapsed.TotalSeconds > MaxTime Then
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If
            End If
            ' This table comes from AddColumnsMessagesTable and has no UID column, so
            ' FormatMessageTable checks the first column, MessageID, for a leading "-".
            FormatMessageTable(Msg_Table, SortField)

            If Msg_Table.Rows.Count > 0 Then
                ListFilteredMessages = New DataView(Msg_Table)
            Else
                ListFilteredMessages = Nothing
            End If

            oMessageNodeList = Nothing
            Exit Function

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Loads the full message as a MailMessage. Returns True as soon as one trimmed, non-empty word
    ''' occurs in its body, compared case-insensitively, and False when none does or the message
    ''' cannot be loaded.
    ''' </summary>
    Private Function ExistsInMessageBody(ByVal sMessageID As String, ByRef sFilterWords() As String) As Boolean

        Dim oMessage As New MailMessage

        oMessage.RelativeFolderPath = RelativeFolderPathEncoded
        oMessage.Postoffice = Postoffice
        oMessage.UserName = UserName
        oMessage.Password = Password
        oMessage.MessageID = sMessageID
        oMessage.PostofficeRootPath = PostofficeRootPath

        If oMessage.GetMessage(True, True, False, True, True, True, (Common.GetBlockRemoteImages() = 1), "") Then
            For Each sFilter As String In sFilterWords
                sFilter = Trim(sFilter)
                If sFilter = "" Then Continue For
                If InStr(oMessage.Body, sFilter, CompareMethod.Text) > 0 Then
                    Return True
                End If
            Next
        End If

    End Function

    ''' <summary>
    ''' Counts occurrences by restarting one character past each hit, so "a\"b\"" gives 2. The count
    ''' is returned as a String, which the caller converts with CInt.
    ''' </summary>
    Private Function GetTokenCount(ByVal sInStr As String, ByVal sToken As String) As String

        Dim iTokenCount As Integer
        Dim iPointer As Integer = 1
        iTokenCount = 0

        Do
            Dim iPosFound As Integer = InStr(iPointer, sInStr, sToken)
            If iPosFound = 0 Then Exit Do
            If iPosFound >= iPointer Then
                iTokenCount += 1
            End If
            iPointer = iPosFound + 1
        Loop While iPointer <= Len(sInStr)

        Return iTokenCount

    End Function

    ''' <summary>
    ''' Looks up the root once through Common.GetPostofficeRoot and caches it in PostofficeRootPath.
    ''' An empty lookup result is not cached, so the next call tries again.
    ''' </summary>
    Private Function GetPostofficeRootPath() As String

        If Not String.IsNullOrEmpty(PostofficeRootPath) Then Return PostofficeRootPath
        PostofficeRootPath = Common.GetPostofficeRoot(Postoffice)
        Return PostofficeRootPath

    End Function


    Public Function WebPrep_String(ByVal sString As String) As String

        If sString Is DBNull.Value Then Return ""
        Return sString

    End Function

    ''' <summary>
    ''' MIME-decodes and XML-unescapes a stored address list, extracts display aliases with
    ''' MaxRecipients passed through to ExtractAddressAlias, then turns backslash-escaped quotes
    ''' into plain quotes. Any exception gives "".
    ''' </summary>
    Public Shared Function WebPrep_AddressAlias(ByVal AddressDetails As String, Optional ByVal MaxRecipients As Integer = -1) As String

        Dim AddressList As String
        Try
            AddressList = PriraTo.TransferEncoding.DecodeMIMEHeader(AddressDetails)
            Return Replace(MailMessage.ExtractAddressAlias(UnEncodeXMLString(AddressList), MaxRecipients), "\""", """")
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Same steps as WebPrep_AddressAlias, but returns the bare addresses through ExtractAddress.
    ''' </summary>
    Public Shared Function WebPrep_AddressRaw(ByVal AddressDetails As String, Optional ByVal MaxRecipients As Integer = -1) As String
        Try
            Dim AddressList As String = PriraTo.TransferEncoding.DecodeMIMEHeader(AddressDetails)
            Return MailMessage.ExtractAddress(UnEncodeXMLString(AddressList), MaxRecipients).Replace("\""", """")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Decodes a stored subject header and removes the XML escaping added when the DOM was built;
    ''' any exception gives "".
    ''' </summary>
    Public Shared Function WebPrep_Subject(ByVal Subject As String) As String

        Try
            Dim subjectList As String = PriraTo.TransferEncoding.DecodeMIMEHeader(Subject, , False, True)
            Return UnEncodeXMLString(subjectList)
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Converts a byte count to whole kilobytes. Math.Round rounds halves to even by default, so
    ''' "1536" (1.5) gives "2 KB" and "2560" (2.5) also gives "2 KB". Empty input gives "0 KB";
    ''' non-numeric text gives "".
    ''' </summary>
    Public Shared Function WebPrep_Size(ByVal sSize As String) As String
        Try
            If Not String.IsNullOrEmpty(sSize) Then
                WebPrep_Size = CStr(Math.Round(CDbl(sSize) / 1024))
            Else
                WebPrep_Size = CStr(0)
            End If
            WebPrep_Size = WebPrep_Size & " KB"

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns "1" when FlagStatus contains \SEEN in any letter case, or ReadStatus is "1";
    ''' otherwise "0".
    ''' </summary>
    Public Shared Function WebPrep_ReadStatus(ByVal FlagStatus As String, ByVal ReadStatus As String) As String

        If InStr(UCase(FlagStatus), "\SEEN") > 0 Or ReadStatus = "1" Then
            Return "1"
        Else
            Return "0"
        End If

    End Function

    ''' <summary>
    ''' Shifts the date by TimezoneOffset and formats it with the given culture; en-US gives output
    ''' such as "4:29 PM, 8 Sep 2004". Non-dates and failures give "".
    ''' </summary>
    Public Function WebPrep_DateTime(ByVal oDate As Object, Optional ByVal sCulture As String = "en-US") As String

        Try
            If IsDate(oDate) Then
                oDate = PriraTo.modTime.ApplyTimeZoneToDate(CDate(oDate), Me.TimezoneOffset)
                Return CDate(oDate).ToString("h:mm tt, d MMM yyyy", CultureInfo.CreateSpecificCulture(sCulture))
            Else
                Return ""
            End If

        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Shared, so the offset is passed in rather than read from TimezoneOffset. The output is
    ''' "yyyy-MM-dd".
    ''' </summary>
    Public Shared Function WebPrep_StrDate(ByVal oDate As Object, Optional ByVal sOffset As String = "", Optional ByVal sCulture As String = "EN") As String

        Try
            If IsDate(oDate) Then
                Return PriraTo.modTime.ApplyTimeZoneToDate(CDate(oDate), sOffset).ToString("yyyy-MM-dd", CultureInfo.CreateSpecificCulture(sCulture))
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' DBNull, non-dates and failures give "". Otherwise the date is shifted by TimezoneOffset and
    ''' shown as "dd MMM yyyy".
    ''' </summary>
    Public Function WebPrep_Date(ByVal oDate As Object, Optional ByVal sCulture As String = "EN") As String

        Try
            If oDate Is DBNull.Value Then
                Return ""
            End If

            If IsDate(oDate) Then
                Return PriraTo.modTime.ApplyTimeZoneToDate(CDate(oDate), Me.TimezoneOffset).ToString("dd MMM yyyy", CultureInfo.CreateSpecificCulture(sCulture))
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Produces a fixed-width key such as "2004-09-08-16-29" after the TimezoneOffset shift; text
    ''' order of these keys matches time order.
    ''' </summary>
    Public Function WebPrep_DateVal(ByVal oDate As Object) As String

        Try
            If oDate Is DBNull.Value Then
                Return ""
            End If

            If IsDate(oDate) Then
                Return PriraTo.modTime.ApplyTimeZoneToDate(CDate(oDate), Me.TimezoneOffset).ToString("yyyy-MM-dd-HH-mm")
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Parses the stored UT received date and moves it to the viewer's time. When MailboxTimeZone
    ''' is set, its GetUtcOffset result for that instant is added; otherwise the fixed
    ''' TimezoneOffset minutes are applied, so "600" moves 23:00 UT to 09:00 the next day. The
    ''' offset is then passed on as text. CStr of even 0 is non-empty, so the relative formatter
    ''' compares against today shifted by TimezoneOffset.
    ''' </summary>
    Public Function WebPrep_ReceivedDate(ByVal sDate As Object, Optional ByVal sCulture As String = "EN", Optional ByRef oCulture As CultureInfo = Nothing) As String

        Try
            If sDate Is DBNull.Value Then
                Return ""
            End If

            Dim OffsetMinutes As Long = 0
            Dim ReceivedDate As Date = modTime.UTDateToVBDate(CStr(sDate))
            If Not String.IsNullOrEmpty(Me.TimezoneOffset) Then
                If Me.MailboxTimeZone Is Nothing Then
                    OffsetMinutes = CLng(Me.TimezoneOffset)
                    ReceivedDate = PriraTo.modTime.ApplyTimeZoneToDate(ReceivedDate, Me.TimezoneOffset)
                Else
                    ' MailboxTimeZone is declared As Object, so this call is late bound. An object
                    ' without a matching GetUtcOffset fails at run time, and the catch below
                    ' returns "".
                    OffsetMinutes = Me.MailboxTimeZone.GetUtcOffset(ReceivedDate, DateTimeKind.Utc).TotalMinutes
                    ReceivedDate = ReceivedDate.AddMinutes(OffsetMinutes)
                End If
            End If

            Return GetFormattedDateUsingSelectedRegionalSettings(ReceivedDate, sCulture, CStr(OffsetMinutes), oCulture)

        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Converts the date the same way as WebPrep_ReceivedDate. sCultureCode only chooses the
    ''' branch: when it is empty the default ToString is used. Otherwise "dd MMM yyyy hh:mm:ss" is
    ''' applied with oCulture, which this method never creates. hh is the 12-hour clock and no AM/PM
    ''' marker is added. A formatting failure falls back to the default ToString.
    ''' </summary>
    Public Function WebPrep_ReceivedDateFull(ByVal sDate As Object, _
                                             Optional ByVal sCultureCode As String = "", _
                                             Optional ByRef oCulture As CultureInfo = Nothing) As String

        Dim sResult As String = ""

        Try
            If sDate Is DBNull.Value Then
                Return ""
            End If

            Dim OffsetMinutes As Long = 0
            Dim ReceivedDate As Date = modTime.UTDateToVBDate(CStr(sDate))
            If Not String.IsNullOrEmpty(Me.TimezoneOffset) Then
                If Me.MailboxTimeZone Is Nothing Then
                    OffsetMinutes = CLng(Me.TimezoneOffset)
                    ReceivedDate = PriraTo.modTime.ApplyTimeZoneToDate(ReceivedDate, Me.TimezoneOffset)
                Else
                    OffsetMinutes = Me.MailboxTimeZone.GetUtcOffset(ReceivedDate, DateTimeKind.Utc).TotalMinutes
                    ReceivedDate = ReceivedDate.AddMinutes(OffsetMinutes)
                End If
            End If

            If String.IsNullOrEmpty(sCultureCode) Then
                sResult = ReceivedDate.ToString()
            Else
                Try
                    sResult = ReceivedDate.ToString("dd MMM yyyy hh:mm:ss", oCulture)
                Catch ex As Exception
                    sResult = ReceivedDate.ToString()
                End Try
            End If

        Catch ex As Exception
            sResult = ""
        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Re-indexes the folder first when the store marks it dirty, then loads _index.xml into the
    ''' DOM while the lock tied to _index.blk is held. The unlock sits in Finally, so it runs even
    ''' when loading throws. A failed load is swallowed and leaves the DOM unchanged. oMEAOSP is set
    ''' to Nothing, which also clears the caller's variable because it is passed ByRef.
    ''' </summary>
    Private Sub LoadMessagesDOMFromIndex(ByRef oXMLDOMDoc As Xml.XmlDocument, _
                          ByVal sFolderPath As String, _
                          ByRef oMEAOSP As StoreFolders)


        ' -1 means no re-index ran during this call.
        Me.IndexResult = -1
        Dim iWaitHandle As IntPtr

        If modStore.FolderIsDirty(Me.Postoffice, Me.UserName, "", Me.RelativeFolderPathEncoded) Then
            ' A path containing extended characters is replaced by its Windows short path before
            ' it reaches the indexer. The same short path is then used for the lock and the load.
            If PriraTo.TransferEncoding.HasExtendedChars(sFolderPath) Then
                sFolderPath = modStore.GetShortPathName(sFolderPath)
            End If

            oMEAOSP.ParentFolderPath = sFolderPath

            Me.IndexResult = oMEAOSP.IndexFolder

            oMEAOSP = Nothing
            ' The folder is marked clean once IndexFolder returns, whatever result it gave.
            modStore.MarkFolderAsClean(Me.Postoffice, Me.UserName, "", Me.RelativeFolderPathEncoded)
        End If

        ' The handle filled in here must be passed unchanged to the unblock call.
        modStore.WaitForAccessToIndexFileEx(sFolderPath & "\_index.blk", 0, iWaitHandle)

        Try
            oXMLDOMDoc.Load(sFolderPath & "\_index.xml")
        Catch ex As Exception
        Finally
            modStore.UnBlockIndexFileAccessEx(sFolderPath & "\_index.blk", 0, iWaitHandle)
        End Try

    End Sub

    ''' <summary>
    ''' Renames index columns to the names used for file-built tables and by the sort and WebPrep
    ''' code, for example ID to MessageID and READ to Read Status. It then adds the sort helper
    ''' columns that are missing. Flag and Read are added unconditionally. Read is free because READ
    ''' was renamed, but a table that already had a Flag column would throw DuplicateNameException.
    ''' </summary>
    Public Function dvSetColumnNames(ByRef oDVC As DataColumnCollection) As Long

        Dim iCol As Integer

        For iCol = 0 To (oDVC.Count - 1)
            Select Case UCase(oDVC.Item(iCol).ColumnName)
                Case "ID"
                    oDVC.Item(iCol).ColumnName = "MessageID"
                Case "FLAGSTATUS"
                    oDVC.Item(iCol).ColumnName = "Flags Status"
                Case "READ"
                    oDVC.Item(iCol).ColumnName = "Read Status"
                Case "SUBJECT"
                    oDVC.Item(iCol).ColumnName = "Subject"
                Case "CLASS"
                    oDVC.Item(iCol).ColumnName = "Class"
            End Select
        Next

        If oDVC.IndexOf("RECEIVED") = -1 Then
            'Incase received date has been removed from view, ensure it is there
            'because this column is used for sorting
            oDVC.Add("RECEIVED")
        End If


        If oDVC.IndexOf("From") = -1 Then
            'Only necessary for delete to work
            oDVC.Add("From")
        End If
        If oDVC.IndexOf("Raw Subject") = -1 Then
            oDVC.Add("Raw Subject")
        End If
        If oDVC.IndexOf("Sort From") = -1 Then
            oDVC.Add("Sort From")
        End If
        If oDVC.IndexOf("Sort To") = -1 Then
            oDVC.Add("Sort To")
        End If

        oDVC.Add("Flag")
        oDVC.Add("Read")

    End Function

    Public Function GetIndexTimeStamp() As Long

        Dim t As Long

        ' modStore's stored index time stamp for this folder, the same value IndexNeedsUpdating
        ' compares against.
        t = modStore.GetIndexTimeStamp(Postoffice, UserName, "", RelativeFolderPathEncoded)
        Return t

    End Function

    ''' <summary>
    ''' Returns True for a dirty folder. Otherwise TimeStamp chooses the test: -2 skips the time
    ''' check and gives False, and any other negative value, including the default -1, gives True. A
    ''' value of 0 or more is compared with the stored stamp, and a stored 0 also gives True. If the
    ''' caller passes 100 and the store holds 120, TimeStamp becomes 120 and the result is True; a
    ''' second call with 120 returns False.
    ''' </summary>
    Public Function IndexNeedsUpdating(Optional ByRef TimeStamp As Int32 = -1) As Boolean

        If modStore.FolderIsDirty(Me.Postoffice, Me.UserName, "", Me.RelativeFolderPathEncoded) Then
            Return True
        End If

        If TimeStamp = -2 Then
            Return False
        End If

        If TimeStamp >= 0 Then
            Dim t As Integer = modStore.GetIndexTimeStamp(Postoffice, UserName, "", RelativeFolderPathEncoded)
            If t = 0 Then
                Return True
            End If
            If t > TimeStamp Then
                TimeStamp = t
                Return True
            Else
                Return False
            End If
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Re-indexes without checking the dirty flag, unlike the loaders, and leaves the dirty flag
    ''' untouched. Returns the IndexFolder result.
    ''' </summary>
    Public Function UpdateIndex() As Long

        Dim ocStoreFolders As StoreFolders
        Me.IndexResult = -1

        ocStoreFolders = New StoreFolders

        Dim CurrentFolderDisk As String = GetCurrentFolder()
        If PriraTo.TransferEncoding.HasExtendedChars(CurrentFolderDisk) Then
            CurrentFolderDisk = modStore.GetShortPathName(CurrentFolderDisk)
        End If

        ocStoreFolders.ParentFolderPath = CurrentFolderDisk

        Me.IndexResult = ocStoreFolders.IndexFolder

        ocStoreFolders = Nothing

        Return Me.IndexResult

    End Function

    ''' <summary>
    ''' -1 before or without a re-index, 0 when LoadDVFromIndex finds no folder, otherwise the last
    ''' IndexFolder result.
    ''' </summary>
    Public IndexResult As Long = -1

    ''' <summary>
    ''' The default of 1 keeps the peer COMMIT in ListMessages on. The key path differs from
    ''' GetIndexMode's only in letter case, which the registry ignores.
    ''' </summary>
    Private Function CommitPeerIndexesOnLoad() As Integer
        Dim iLevelIn As Integer
        iLevelIn = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WebMail", "Commit Peer Indexes On Load", 1, "")
        Return iLevelIn
    End Function

    ''' <summary>
    ''' The default of 0 turns off the tail-only load in LoadDVFromIndex.
    ''' </summary>
    Private Function GetIndexEndLoadThreshold() As Integer
        Dim iLevelIn As Integer
        iLevelIn = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "Index End Load Threshold", 0, "")
        Return iLevelIn
    End Function


    ''' <summary>
    ''' will use stoidle properties
    ''' </summary>
    ''' <param name="sPropName"></param>
    ''' <returns></returns>
    Public Function GetPropertyForDataRow(ByVal sPropName As String) As String
        ' Builds a StoreItem of the mail message class, reads the named property with an empty
        ' first argument, and encodes the result for a JavaScript string.
        Dim sItem As String = CStr((New StoreItem With {.MessageClass = StoreItem.oMailMessage_t.okMailMessage}).GetProperty("", sPropName))
        Return PriraTo.TransferEncoding.EncodeJSSafeString(sItem)
    End Function


    ''' <summary>
    ''' Produces the message view for an index-backed folder. After re-indexing a dirty folder, it
    ''' takes the index lock and loads the index into a DataSet shaped by GetSchema. It then reads
    ''' LASTUID, renames and formats the message table, releases the lock and syncs the cached
    ''' folder message count with the view. Under On Error Resume Next, errors show up only through
    ''' Err.Number. A failed typed load is retried first with schema inference, then from a copy of
    ''' the raw text with a new XML declaration. Returns Nothing when the folder or index file is
    ''' missing.
    ''' </summary>
    Private Function LoadDVFromIndex(ByRef oDV As DataView, _
                                 ByVal sFolderPath As String, _
                           ByRef oMEAOSP As StoreFolders,
                           Optional ByVal SortField As String = "") As DataView

        Dim iWaitHandle As IntPtr
        On Error Resume Next
        Me.IndexResult = -1

        If System.IO.Directory.Exists(sFolderPath) Then

            If modStore.FolderIsDirty(Me.Postoffice, Me.UserName, "", Me.RelativeFolderPathEncoded) Then
                If PriraTo.TransferEncoding.HasExtendedChars(sFolderPath) Then
                    sFolderPath = modStore.GetShortPathName(sFolderPath)
                End If

                oMEAOSP.ParentFolderPath = sFolderPath

                Me.IndexResult = oMEAOSP.IndexFolder()

                oMEAOSP = Nothing
                modStore.MarkFolderAsClean(Me.Postoffice, Me.UserName, "", Me.RelativeFolderPathEncoded)
            End If

            Dim oDSet As DataSet

            If File.Exists(sFolderPath & "\_index.xml") Then

                On Error Resume Next


                ' Everything below runs only when the wait reports 1. Otherwise oDV is returned as
                ' it was passed in.
                If modStore.WaitForAccessToIndexFileEx(sFolderPath & "\_index.blk", 0, iWaitHandle) = 1 Then

                    Dim sr As StringReader
                    Dim oFileInfo As FileInfo
                    Dim iEndLoadThreshold As Integer
                    Dim bLoadAll As Boolean

                    oDSet = New DataSet()
                    sr = New StringReader(GetSchema())

                    oDSet.ReadXmlSchema(sr)

                    On Error Resume Next
                    'Get the rows we want and set appropriate values ...

                    oDSet.Tables("ELEMENT").BeginLoadData()

                    oFileInfo = New FileInfo(sFolderPath & "\_index.xml")

                    iEndLoadThreshold = GetIndexEndLoadThreshold()

                    ' A partial load happens only when a threshold is set, SortField is exactly
                    ' "{top}", and the index is at least that many bytes. With a threshold of
                    ' 500000, a 2 MB index listed with "{top}" is read from the tail only.
                    bLoadAll = iEndLoadThreshold = 0 _
                        OrElse SortField <> "{top}" _
                        OrElse oFileInfo.Length < iEndLoadThreshold

                    If Not bLoadAll Then

                        Dim bSuccess As Boolean = False

                        Using oFileStream As FileStream = oFileInfo.OpenRead()
                            ' Only the last 150000 bytes are read, so the view holds just the rows
                            ' whose elements start inside that window.
                            oFileStream.Seek(-150000, SeekOrigin.End)

                            Using oReader As StreamReader = New StreamReader(oFileStream)
                                Dim part As String = oReader.ReadToEnd()
                                Dim idxOpeningElement As Integer = part.IndexOf("<ELEMENT")
                                If idxOpeningElement >= 0 Then
                                    ' Cutting at the first "<ELEMENT" drops any partial element at
                                    ' the start of the window. The prepended "<BASEELEMENT>" pairs
                                    ' with the index's closing tag so the fragment parses as one
                                    ' document. This made-up root carries no LASTUID attribute.
                                    part = "<BASEELEMENT>" & part.Substring(idxOpeningElement)

                                    Using ms As MemoryStream = New MemoryStream()
                                        Using writer As StreamWriter = New StreamWriter(ms)
                                            writer.Write(part)
                                            writer.Flush()

                                            ms.Seek(0, SeekOrigin.Begin)
                                            Using ms2 As StreamReader = New StreamReader(ms)
                                                oDSet.ReadXml(ms2, XmlReadMode.Auto)
                                                If Err.Number = 0 Then
                                                    bSuccess = True
                                                End If
                                            End Using

                                        End Using
                                    End Using

                                End If
                            End Using
                        End Using

                        ' Any failure in the partial read falls back to loading the whole file.
                        bLoadAll = Not bSuccess
                    End If

                    If bLoadAll Then
                        oDSet.ReadXml(sFolderPath & "\_index.xml", XmlReadMode.Auto)
                    End If

                    oDSet.Tables("ELEMENT").EndLoadData()

                    If oDSet.Tables("BASEELEMENT").Rows.Count > 0 Then
                        ' A value such as "x0000001A" is hex and gives 26; a value without the
                        ' leading x is read as decimal. A missing root row uses "x00000000", which
                        ' gives 0. The number is stored back into the String field as text.
                        LastUID = oDSet.Tables("BASEELEMENT").Rows(0).Item("LASTUID")
                    Else
                        LastUID = "x00000000"
                    End If

                    If Not String.IsNullOrEmpty(LastUID) Then

                        'Extract HEX number, used by IMAP
                        If LastUID.StartsWith("x") Then
                            LastUID = System.Convert.ToInt32(LastUID.Substring(1), 16)
                        Else
                            LastUID = System.Convert.ToInt32(LastUID, 10)
                        End If

                    End If

                    ' Err.Number holds the latest error raised since On Error Resume Next took
                    ' effect in this method, not only from the last ReadXml.
                    If Err.Number Then
                        'Perhaps some custom data can't be loaded, just load native data

                        oDSet.Clear()

                        oDSet.ReadXml(sFolderPath & "\_index.xml", XmlReadMode.InferSchema)
                        If Err.Number Then
                            'Perhaps some custom data can't be loaded, just load native data

                            oDSet.Clear()

                            'Possibly, a virus has injected binary/invalid chars
                            'into the XML file. Let's try strip invalid chars
                            Using oMemoryStream As New MemoryStream
                                Using oStreamWriter As New StreamWriter(oMemoryStream)
                                    'Can't read  a sub set of data, try to read everything
                                    Dim oReader As New StreamReader(sFolderPath & "\_index.xml", Common.GetDefaultFileReadEncoding())
                                    Dim strXML As String = oReader.ReadToEnd()
                                    oReader.Close()
                                    oReader = Nothing
                                    oStreamWriter.Write("<?xml version=""1.0"" encoding=""iso-8859-1""?>")
                                    oStreamWriter.Write(strXML)
                                    oStreamWriter.Flush()
                                    oMemoryStream.Seek(0, SeekOrigin.Begin)
                                    Using oStreamReader As New StreamReader(oMemoryStream)

                                        oDSet.ReadXml(oStreamReader, XmlReadMode.Auto)

                                        oStreamReader.Close()
                                    End Using
                                    oStreamWriter.Close()

                                End Using
                            End Using
                        End If


                    End If

                    ' Fewer than two tables means no ELEMENT table was loaded. An empty Messages
                    ' table with the standard columns is returned instead of Nothing.
                    If oDSet.Tables.Count <= 1 Then
                        Dim oTable As DataTable
                        oTable = New DataTable("Messages")
                        AddColumnsMessagesTable(oTable)
                        FormatMessageTable(oTable)
                        oDV = New DataView(oTable)
                    Else
                        ' Tables(1) is taken as the message rows. Its columns are renamed first
                        ' because FormatMessageTable looks them up by the new names.
                        dvSetColumnNames(oDSet.Tables(1).Columns)
                        FormatMessageTable(oDSet.Tables(1), SortField)
                        oDV = New DataView(oDSet.Tables(1))
                    End If

                    ' The lock is released only after the table is built, so the index file is
                    ' held for the whole read.
                    modStore.UnBlockIndexFileAccessEx(sFolderPath & "\_index.blk", 0, iWaitHandle)

                    Dim oStatus As MailFolders.IFOLDERSTATUSTYPE
                    ' There is additional processing on loading the folder elements
                    ' to filter items. Ensure that the folder cached NumMessages
                    ' makes reference to the final view count.
                    MailFolders.GetCachedStatus(Postoffice, UserName, RelativeFolderPathEncoded, oStatus)
                    ' A DataView shows current rows only, so rows deleted by FormatMessageTable
                    ' are left out of this count.
                    If oDV.Count <> oStatus.NumMessages Then
                        oStatus.NumMessages = oDV.Count
                        MailFolders.SetCachedStatus(Postoffice, UserName, RelativeFolderPathEncoded, oStatus)
                    End If
                End If
            Else
                oDV = Nothing
                LogAction(2, "MESSAGES-LIST-LOAD_INDEX", Me.Postoffice, Me.UserName, "Index file (XML) doesn't exist", 0, 0)
            End If
        Else
            Me.IndexResult = 0
            oDV = Nothing
            LogAction(2, "MESSAGES-LIST-LOAD", Me.Postoffice, Me.UserName, "Folder doesn't exist", 0, 0)
        End If

        Return oDV

    End Function


    ''' <summary>
    ''' Deletes rows whose ID column is empty. dvGetColumnID returns 0 when there is no ID column,
    ''' and then the first column is tested instead.
    ''' </summary>
    Private Sub PurgeDeletedEntries(ByRef MessageTable As DataTable, Optional ByVal SortField As String = "")

        Dim UIDColumn As Integer
        Dim oRow As DataRow

        UIDColumn = Me.dvGetColumnID(MessageTable.Columns, "ID")

        For Each oRow In MessageTable.Rows
            If oRow.Item(UIDColumn) = "" Then
                oRow.Delete()
            End If
        Next

    End Sub

    ''' <summary>
    ''' Despite its name, this collects rows whose ID column starts with "-", not blank ones. It
    ''' adds them to TargetList instead of deleting them, so the caller can delete after its loop
    ''' over Rows ends. Returns True when the row was collected.
    ''' </summary>
    Private Function RemoveIfBlank(ByRef oRow As DataRow, _
                                    ByRef IDColumn As Integer, _
                                    ByRef TargetList As List(Of DataRow)) As Boolean

        If Left(oRow.Item(IDColumn), 1) = "-" Then
            TargetList.Add(oRow)
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Fills the helper column behind the requested sort. Sort From and Sort To get the address
    ''' alias, Raw Subject gets the decoded subject without Re:/Fw:, Flag gets 1 for \FLAGGED, and
    ''' Read gets "1" for \SEEN. Rows whose UID starts with "-" are collected along the way, or rows
    ''' whose first column does when there is no UID column. The collected rows are deleted only
    ''' after every loop, so no enumeration of Rows sees the collection change.
    ''' </summary>
    Private Sub FormatMessageTable(ByRef MessageTable As DataTable, Optional ByVal SortField As String = "")

        Dim bSortFieldMatched As Boolean = False
        ' Index tables keep a UID column. File-built tables have none, and dvGetColumnID then
        ' returns 0, which makes MessageID the column checked.
        Dim colID As Integer = Me.dvGetColumnID(MessageTable.Columns, "UID")
        Dim Row As DataRow
        Dim sSortFrom As String
        Dim sTo As String

        Dim lstDeadRows As List(Of DataRow) = New List(Of DataRow)

        If SortField = "Sort From" Then
            ' If an exception ends this loop early, bSortFieldMatched stays False and the generic
            ' loop below collects dead rows again.
            Try
                For Each Row In MessageTable.Rows
                    If Row.IsNull("From") Then
                        sSortFrom = ""
                    Else
                        sSortFrom = WebPrep_AddressAlias(Row.Item("From"))
                    End If
                    Row.Item("Sort From") = sSortFrom
                    RemoveIfBlank(Row, colID, lstDeadRows)
                Next
                bSortFieldMatched = True
            Catch ex As Exception
            End Try
        ElseIf SortField = "Sort To" Then
            For Each Row In MessageTable.Rows
                If Row.IsNull("To") Then
                    sTo = ""
                Else
                    sTo = WebPrep_AddressAlias(Row.Item("To"))
                End If
                Row.Item("Sort To") = sTo
                RemoveIfBlank(Row, colID, lstDeadRows)
            Next
            bSortFieldMatched = True
        ElseIf SortField = "Raw Subject" Then
            For Each Row In MessageTable.Rows
                Dim sSubject As String

                If Row.IsNull("Subject") Then
                    sSubject = ""
                Else
                    sSubject = Row("Subject")
                End If

                Dim CharSet As String = ""
                sSubject = PriraTo.TransferEncoding.DecodeMIMEHeader(sSubject, CharSet, False)
                sSubject = GetRawSubject(sSubject)

                Row.Item("Raw Subject") = sSubject
                RemoveIfBlank(Row, colID, lstDeadRows)
            Next
            bSortFieldMatched = True
        ElseIf SortField = "Flag" Then
            For Each Row In MessageTable.Rows
                If Row.IsNull("Flags Status") Then
                    Row.Item("Flag") = 0
                Else
                    If InStr(Row.Item("Flags Status"), "\FLAGGED", CompareMethod.Text) > 0 Then
                        Row.Item("Flag") = 1
                    Else
                        Row.Item("Flag") = 0
                    End If

                End If
                RemoveIfBlank(Row, colID, lstDeadRows)
            Next
            bSortFieldMatched = True
        ElseIf SortField = "Read" Then
            For Each Row In MessageTable.Rows
                If Row.IsNull("Read Status") Then
                    Row.Item("Read") = "0"
                Else
                    Row.Item("Read") = Row.Item("Read Status")
                End If
                If (Not Row.IsNull("Flags Status")) AndAlso Row.Item("Flags Status").ToString.IndexOf("\SEEN", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    Row.Item("Read") = "1"
                End If
                RemoveIfBlank(Row, colID, lstDeadRows)
            Next
            bSortFieldMatched = True
        ElseIf SortField = "RECEIVED" Then
            'WebMail generates a formatted date from messagedate and stores this in _indexes.xml
            'However web delivery may have messagedate in a raw format, strip out the delivery
            'time zone info so that sorting is not broken. The time is not converted here
            'it only applies to message delivery over web services.

            For Each Row In MessageTable.Rows
                ' This branch does not set bSortFieldMatched, so the generic loop below still
                ' collects dead rows. A null RECEIVED is filled from Messagedate.
                If Row.IsNull("RECEIVED") Then
                    Row.Item("RECEIVED") = Row.Item("Messagedate")
                End If
            Next
        End If

        ' Any other SortField value, including "", only collects dead rows.
        If Not bSortFieldMatched Then
            For Each Row In MessageTable.Rows
                RemoveIfBlank(Row, colID, lstDeadRows)
            Next
        End If

        For Each Row In lstDeadRows
            Row.Delete()
        Next

    End Sub

    ''' <summary>
    ''' Finds the last "RE:" or "FW:" anywhere in the subject, ignoring case, and keeps the text
    ''' after it. Each pass searches from the end of the previous hit and tries RE: before FW:. "Re:
    ''' Fw: Testing" finds RE: at 0 (end 3), then FW: at 4 (end 7), then nothing, giving "Testing".
    ''' The search is not anchored to the start, so "Budget re: Q3" also becomes "Q3".
    ''' </summary>
    Private Function GetRawSubject(ByVal Subject As String) As String

        'Allow for RE: and FW: removal from subject
        'Re: Re: Re: Re: Fw: Testing
        Dim idxStart As Integer = 0
        Dim idxEnd As Integer = 0
        Do
            idxStart = idxEnd
            idxStart = (UCase$(Subject)).IndexOf("RE:", idxStart)
            If idxStart = -1 Then idxStart = (UCase$(Subject)).IndexOf("FW:", idxEnd)
            If idxStart <> -1 Then idxEnd = idxStart + 3
        Loop Until (idxStart = -1)

        If idxEnd > 0 Then
            Subject = Subject.Substring(idxEnd)
        End If

        Return Trim$(Subject)

    End Function

    ''' <summary>
    ''' Looks up a column by name, ignoring case. It returns 0 when nothing matches, which callers
    ''' cannot tell apart from a real first column.
    ''' </summary>
    Private Function dvGetColumnID(ByRef oDVC As Data.DataColumnCollection, ByVal ColumnName As String) As Long
        Dim iCol As Integer

        For iCol = 0 To (oDVC.Count - 1)
            If UCase(oDVC.Item(iCol).ColumnName) = UCase(ColumnName) Then
                Return iCol
            End If
        Next

        Return 0

    End Function

    ''' <summary>
    ''' Runs the same dirty-check re-index that the loaders perform inline. Returns True when an
    ''' index run happened, with IndexResult holding its result.
    ''' </summary>
    Private Function ReIndexIfFolderIsDirty(ByVal sFolderPath As String, ByRef oMEAOSP As StoreFolders) As Boolean

        Me.IndexResult = -1
        If modStore.FolderIsDirty(Me.Postoffice, Me.UserName, "", Me.RelativeFolderPathEncoded) Then
            If PriraTo.TransferEncoding.HasExtendedChars(sFolderPath) Then
                sFolderPath = modStore.GetShortPathName(sFolderPath)
            End If

            oMEAOSP.ParentFolderPath = sFolderPath

            Me.IndexResult = oMEAOSP.IndexFolder

            oMEAOSP = Nothing
            modStore.MarkFolderAsClean(Me.Postoffice, Me.UserName, "", Me.RelativeFolderPathEncoded)

            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Loads the whole index, never just the tail, and rewrites each SIZE value as a 19-digit
    ''' zero-padded string. GetSchema types SIZE as a string, so padding makes text order match
    ''' numeric order: "42" and "1000" become "0000000000000000042" and "0000000000000001000".
    ''' Unlike LoadDVFromIndex, it sets neither LastUID nor the cached message count. It holds the
    ''' lock around each ReadXml rather than for the whole build.
    ''' </summary>
    Private Function LoadDVFromIndex_SizeSorted(ByRef oDV As DataView, ByVal sFolderPath As String, ByRef oMEAOSP As StoreFolders) As DataView

        On Error Resume Next
        Dim oDSet As DataSet

        ' Re-indexing happens before the folder is checked for existence.
        Call ReIndexIfFolderIsDirty(sFolderPath, oMEAOSP)

        oDSet = New DataSet

        Dim iWaitHandle As IntPtr

        If System.IO.Directory.Exists(sFolderPath) Then

            If File.Exists(sFolderPath & "\_index.xml") Then

                On Error Resume Next
                Dim sr As StringReader


                sr = New StringReader(GetSchema())

                oDSet.ReadXmlSchema(sr)

                On Error Resume Next
                'Get the rows we want and set appropriate values ...

                oDSet.Tables("ELEMENT").BeginLoadData()
                modStore.WaitForAccessToIndexFileEx(sFolderPath & "\_index.blk", 0, iWaitHandle)
                oDSet.ReadXml(sFolderPath & "\_index.xml", XmlReadMode.Auto)
                modStore.UnBlockIndexFileAccessEx(sFolderPath & "\_index.blk", 0, iWaitHandle)

                oDSet.Tables("ELEMENT").EndLoadData()

                ' A non-zero Err.Number after the typed load triggers a second read with schema
                ' inference under its own lock.
                If Err.Number Then
                    'Perhaps some custom data can't be loaded, just load native data
                    modStore.WaitForAccessToIndexFileEx(sFolderPath & "\_index.blk", 0, iWaitHandle)
                    oDSet.ReadXml(sFolderPath & "\_index.xml", XmlReadMode.InferSchema)
                    modStore.UnBlockIndexFileAccessEx(sFolderPath & "\_index.blk", 0, iWaitHandle)

                End If

                If oDSet.Tables.Count <= 1 Then
                    Dim oTable As DataTable
                    oTable = New DataTable("Messages")
                    AddColumnsMessagesTable(oTable)
                    FormatMessageTable(oTable)
                    oDV = New DataView(oTable)
                Else
                    dvSetColumnNames(oDSet.Tables(1).Columns)
                    FormatMessageTable(oDSet.Tables(1))

                    Dim SIZE_COL As Integer = dvGetColumnID(oDSet.Tables(1).Columns, "SIZE")
                    For i As Integer = 0 To oDSet.Tables(1).Rows.Count - 1
                        ' A non-numeric SIZE makes CLng fail, and On Error Resume Next leaves that
                        ' row's value unchanged.
                        oDSet.Tables(1).Rows(i).Item(SIZE_COL) = Format(CLng(oDSet.Tables(1).Rows(i).Item(SIZE_COL)), "0000000000000000000")
                    Next
                    oDV = New DataView(oDSet.Tables(1))
                End If

            Else
                oDV = Nothing
                LogAction(2, "MESSAGES-LIST-LOAD_INDEX", Me.Postoffice, Me.UserName, "Index file (XML) doesn't exist", 0, 0)
            End If
        Else
            oDV = Nothing
            LogAction(2, "MESSAGES-LIST-LOAD", Me.Postoffice, Me.UserName, "Folder doesn't exist", 0, 0)
        End If

        Return oDV

    End Function


    ''' <summary>
    ''' Builds a &lt;MESSAGES&gt; document with one MESSAGE element for each *.MAI file, matching
    ''' the extension in any letter case, filled from MailMessage.GetMessageSummary. One MailMessage
    ''' object is reused, with its identity properties set again for each file. FLAGSTATUS is
    ''' written empty and the message's FlagStatus goes into READ. On any error the handler logs the
    ''' folder and returns, keeping the messages already appended. A missing folder leaves the
    ''' document without a root, so later XPath queries find nothing.
    ''' </summary>
    Private Sub LoadMessagesDOMFromFiles(ByRef oXMLDOMDoc As Xml.XmlDocument, ByVal sFolderPath As String)

        Dim iNumFiles As Integer

        On Error GoTo ErrorHandler

        Dim oDirInfo As DirectoryInfo
        Dim oFileInfo As FileInfo
        Dim FilesList() As FileInfo
        Dim oMsg As New MailMessage
        Dim oNode As Xml.XmlElement

        FilesList = Nothing

        oDirInfo = New DirectoryInfo(sFolderPath)

        If System.IO.Directory.Exists(sFolderPath) Then

            FilesList = oDirInfo.GetFiles()

        End If

        If Not FilesList Is Nothing Then

            Dim sDummyDoc As String = "<?xml version='1.0'?><MESSAGES></MESSAGES>"

            ' A root element is needed before DocumentElement.AppendChild can add messages.
            oXMLDOMDoc.LoadXml(sDummyDoc)
            Dim msgLimit As Integer = Common.GetMaxMessageListLength()

            For Each oFileInfo In FilesList
                If UCase(oFileInfo.Name) Like "*.MAI" Then
                    iNumFiles += 1
                    oMsg.Postoffice = Me.Postoffice
                    oMsg.RelativeFolderPath = Me.RelativeFolderPathEncoded
                    oMsg.UserName = Me.UserName
                    oMsg.MessageID = oFileInfo.Name
                    oMsg.PostofficeRootPath = Me.PostofficeRootPath
                    Call oMsg.GetMessageSummary()

                    oNode = oXMLDOMDoc.CreateElement("MESSAGE")
                    AddElement(oXMLDOMDoc, oNode, "MESSAGEID", oMsg.MessageID)

                    If oMsg.Importance = "" Then
                        oMsg.Importance = "3"
                    End If

                    AddElement(oXMLDOMDoc, oNode, "IMPORTANCE", oMsg.Importance)
                    AddElement(oXMLDOMDoc, oNode, "FLAGSTATUS", "")
                    AddElement(oXMLDOMDoc, oNode, "READ", Trim(oMsg.FlagStatus))
                    AddElement(oXMLDOMDoc, oNode, "ATTACHMENTS", CType(oMsg.Attachment, String))
                    AddElement(oXMLDOMDoc, oNode, "FROM", Common.PreParse(EncodeXMLString(oMsg.FromRecipients)))
                    AddElement(oXMLDOMDoc, oNode, "TO", Common.PreParse(EncodeXMLString(oMsg.ToRecipients)))
                    AddElement(oXMLDOMDoc, oNode, "SUBJECT", Common.PreParse(EncodeXMLString(oMsg.Subject)))
                    ' RECEIVED holds a UT date converted from the date part of the Received
                    ' header, taken by GetReceivedDate.
                    AddElement(oXMLDOMDoc, oNode, "RECEIVED", modTime.ConvertMimeDateToUTDate(GetReceivedDate(oMsg.Received)))
                    AddElement(oXMLDOMDoc, oNode, "MESSAGEDATE", oMsg.MessageDate)
                    AddElement(oXMLDOMDoc, oNode, "CLASS", oMsg.ContentClass)
                    AddElement(oXMLDOMDoc, oNode, "STATE", "0")
                    ' Padded to 12 digits, so a size of 4096 is stored as "000000004096".
                    AddElement(oXMLDOMDoc, oNode, "SIZE", ZeroPrefixString(CStr(oMsg.Size), 12))
                    AddElement(oXMLDOMDoc, oNode, "SENSITIVITY", CType(oMsg.Sensitivity, String))
                    oXMLDOMDoc.DocumentElement.AppendChild(oNode)

                End If


            Next
        End If

        Exit Sub

ErrorHandler:
        LogAction(11, "MESSAGE-LOAD_DOM_FROM_FILE_ERROR", Me.Postoffice, Me.UserName, "File: " & sFolderPath, 0, 0)
        Err.Number = 0
        On Error Resume Next

    End Sub

    ''' <summary>
    ''' The column names match what dvSetColumnNames gives index tables, so the row mappers,
    ''' FormatMessageTable and the WebPrep callers work with either source. State, SIZE and Flag are
    ''' typed Integer here, while index tables hold those values as strings.
    ''' </summary>
    Private Sub AddColumnsMessagesTable(ByRef oTable As DataTable)

        oTable.Columns.Add("MessageID", GetType(String))
        oTable.Columns.Add("Importance", GetType(String))
        oTable.Columns.Add("Read Status", GetType(String))
        oTable.Columns.Add("Flags Status", GetType(String))
        oTable.Columns.Add("Attachments", GetType(String))
        oTable.Columns.Add("From", GetType(String))
        oTable.Columns.Add("To", GetType(String))
        oTable.Columns.Add("Subject", GetType(String))
        oTable.Columns.Add("RECEIVED", GetType(String))
        oTable.Columns.Add("MessageDate", GetType(String))
        oTable.Columns.Add("State", GetType(Integer))
        oTable.Columns.Add("SIZE", GetType(Integer))
        oTable.Columns.Add("Flag", GetType(Integer))
        oTable.Columns.Add("Read", GetType(String))
        oTable.Columns.Add("Class", GetType(String))
        oTable.Columns.Add("SENSITIVITY", GetType(String))
        oTable.Columns.Add("CATEGORIES", GetType(String))
        oTable.Columns.Add("Raw Subject", GetType(String))
        oTable.Columns.Add("Sort From", GetType(String))
        oTable.Columns.Add("Sort To", GetType(String))

    End Sub

    ''' <summary>
    ''' Carries Inbox delivery details from GetInboxDeliveryDetails and GetNewMessageDetails to
    ''' callers: subject, sender, new-message count, last UID and the raw text of the last flag file
    ''' loaded.
    ''' </summary>
    Public Class DeliveryData
        Public Subject As String
        Public SenderAddress As String
        Public SenderFriendlyName As String
        Public Data As String
        Public NewMessageCount As Integer
        Public LastUID As Integer

        ''' <summary>
        ''' Takes the text after "Subject:" and after "From:", each up to the next CRLF, through
        ''' StoreUtilities.GetSubString.
        ''' </summary>
        Public Function Parse(ByVal sData As String) As Boolean
            Subject = StoreUtilities.GetSubString(sData, "Subject:", vbCrLf)
            SenderAddress = StoreUtilities.GetSubString(sData, "From:", vbCrLf)
        End Function

        ''' <summary>
        ''' Reads the whole flag file into Data and parses it. Returns False when the read throws,
        ''' True otherwise.
        ''' </summary>
        Public Function Load(ByVal sFileName As String) As Boolean

            Load = True

            Try

                Data = System.IO.File.ReadAllText(sFileName)
                Parse(Data)

            Catch ex As Exception
                Return False
            End Try

        End Function
    End Class
End Class

End Namespace
