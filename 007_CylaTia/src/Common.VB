Option Strict On

Imports System.IO
Imports System.Web
Imports CylaTia.Administration
Imports PriraTo
Imports System.Text
Imports System.Drawing
Public Module Common
    'Structures
    Public Structure TIME_ZONE_INFORMATION
        Dim Bias As Integer
        <VBFixedArray(63)> Dim StandardName() As Byte
        Dim StandardDate As SYSTEMTIME
        Dim StandardBias As Integer
        <VBFixedArray(63)> Dim DaylightName() As Byte
        Dim DaylightDate As SYSTEMTIME
        Dim DaylightBias As Integer

        Public Sub Initialize()
            Bias = 0
            DaylightBias = 0
            StandardBias = 0
            ReDim StandardName(63)
            ReDim DaylightName(63)
            StandardName(63) = 0
            DaylightName(63) = 0
        End Sub
    End Structure

    Public Structure SYSTEMTIME
        Dim wYear As Short
        Dim wMonth As Short
        Dim wDayOfWeek As Short
        Dim wDay As Short
        Dim wHour As Short
        Dim wMinute As Short
        Dim wSecond As Short
        Dim wMilliseconds As Short
    End Structure

	' Low level functions
	Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal Destination As Integer, ByVal Source As Integer, ByVal Length As Integer)
    Declare Function CreateSystemFolder Lib "MEAISO.DLL" Alias "CreateSystemFolder" (ByVal szPath As String) As Int32
	Declare Function GetTimeZoneInformation Lib "kernel32" Alias "GetTimeZoneInformation" (ByRef lpTimeZoneInformation As TIME_ZONE_INFORMATION) As Integer
	Declare Function CharToOem Lib "user32" Alias "CharToOemA" (ByVal lpszSrc As String, ByVal lpszDst As String) As Integer
	Declare Function OemToChar Lib "user32" Alias "OemToCharA" (ByVal lpszSrc As String, ByVal lpszDst As String) As Integer
	Declare Function CharToOemBuff Lib "user32" Alias "CharToOemBuffA" (ByVal lpszSrc As String, ByVal lpszDst As String, ByVal cchDstLength As Integer) As Integer
	Declare Function OemToCharBuff Lib "user32" Alias "OemToCharBuffA" (ByVal lpszSrc As String, ByVal lpszDst As String, ByVal cchDstLength As Integer) As Integer
	Public Const adBSTR As Short = 8
	Public Const adInteger As Short = 3
	Public Const adDate As Short = 7
	Public Const adDBTime As Short = 134
	Public Const adDBDate As Short = 133
    Public iFolderEncodingMode As Int32 = -1

    Public Function GetBaseLangBranch(ByVal sBase As String, ByVal sLang As String) As String
        Select Case sBase.ToUpper
            Case "DEFAULT", "ENTERPRISE", "HOODOO", "MOBILE"
                Return sLang
            Case Else
                Return "sys"
        End Select
    End Function

    Public Function GetMaxMessageListLength() As Integer
        Dim lLength As Integer = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail\Options", "Max Message List Length", 0, "")
        If lLength <= 10 Then
            Return 1000
        Else
            Return lLength
        End If
    End Function

    Public Function GetHideClientIP() As Integer
        Dim lValue As Integer
        lValue = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail\Options", "Hide Client IP", 0, "")
        Return lValue
    End Function

    Public Function GetMailRoot() As String
        On Error Resume Next
        Dim sValue As String = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Mail Root", "", "")
        If Len(sValue) > 0 Then
            Return sValue
        End If
        On Error GoTo L0
        sValue = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Data Directory", "", "")
        sValue = sValue & "\POSTOFFICES"
        Return (sValue)
L0:
        Err.Clear()
        On Error Resume Next
        Return ("C:\Program Files\CylaTia\Postoffices")
    End Function

    Public Function GetDataDirectory() As String
        On Error GoTo L0
        Dim sValue As String = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Data Directory", "", "")
        Return (sValue)
L0:
        Err.Clear()
        On Error Resume Next
        sValue = "C:\Program Files\CylaTia"
        Return (sValue)
    End Function
	Public Function GetConnectorRootDirectory() As String
		On Error GoTo L0
		Dim sValue As String
		sValue = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Connectors", "Connector Root Directory", "", "")
		GetConnectorRootDirectory = sValue
		Exit Function
		
L0: 
		Err.Clear()
		GetConnectorRootDirectory = ""
	End Function

    Public Function GetLocalDomainName(Optional ByRef sServer As String = "") As String
        On Error Resume Next
        Dim sDomain As String = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\connectors\smtp", "Local Domain Name", "", "")
        Return (sDomain)
    End Function

    Public Function GetUniqueAddressList(ByRef AddressList As String) As String
        Dim n As Integer
        Dim sAddress As String
        Dim sList As String = ""
        Dim sDelimiter As String = ""
        Dim sItem As String = ""
        Dim sValue As String
        AddressList = LCase(AddressList)
        If (InStr(1, AddressList, ";") > 0) Then
            sDelimiter = ";"
        Else
            sDelimiter = ","
        End If
        Dim Count As Integer = GetFieldCount(AddressList, sDelimiter)
        For n = 1 To Count
            sItem = PriraTo.modStrings.GetListItem(AddressList, sDelimiter, n)
            If (InStr(1, sList, sDelimiter & sItem & sDelimiter, CompareMethod.Text) >= 1) Or (InStr(1, sList, sItem & sDelimiter, CompareMethod.Text) >= 1) Or (LCase(sList) = LCase(sItem)) Or (InStr(1, sList, sItem & sDelimiter, CompareMethod.Text) = Len(sList) - (Len(sItem) - 1)) Then
            Else
                If Len(sList) <= 0 Then
                    sList = sItem
                Else
                    sList = sList & sDelimiter & sItem
                End If
            End If
        Next

        sValue = sList
        Return (sValue)
    End Function
    Private Function GetCPFromCharset(ByVal sCharSet As String, ByVal LookupMode As Integer) As Integer
        Dim lSourceCP As Long
        Dim lDestinationCP As Long
        Select Case UCase(sCharSet)
            Case "US-ASCII"
                lSourceCP = 20127
                lDestinationCP = 1252
            Case "UTF-8"
                lSourceCP = 65001
                lDestinationCP = 1200
            Case "BIG5"
                lSourceCP = 950
                lDestinationCP = 950
            Case "GB2312"
                lSourceCP = 936
                lDestinationCP = 936
            Case "X-CNS11643-1"
                lSourceCP = 936
                lDestinationCP = 936
            Case "x-CNS11643-2"
                lSourceCP = 936
                lDestinationCP = 936
            Case "WINDOWS-1250"
                lSourceCP = 1250
                lDestinationCP = 1250
            Case "WINDOWS-1251"
                lSourceCP = 1251
                lDestinationCP = 1251
            Case "WINDOWS-1252"
                lSourceCP = 1252
                lDestinationCP = 1252
            Case "WINDOWS-1257"
                lSourceCP = 1257
                lDestinationCP = 1257
            Case "WINDOWS-1258"
                lSourceCP = 1258
                lDestinationCP = 1258
            Case "CP437"
                lSourceCP = 437
                lDestinationCP = 437
            Case "CP850"
                lSourceCP = 850
                lDestinationCP = 850
            Case "CP864"
                lSourceCP = 864
                lDestinationCP = 864
            Case "CP866"
                lSourceCP = 866
                lDestinationCP = 866
            Case "CP874"
                lSourceCP = 874
                lDestinationCP = 874
            Case "EUC-JP"
                lSourceCP = 51932
                lDestinationCP = 932
            Case "EUC-KR"
                lSourceCP = 51949
                lDestinationCP = 949
            Case "X-EUC-TW"
                lSourceCP = 936
                lSourceCP = 936
            Case "GREEK-CCITT"
                lSourceCP = 28597
                lDestinationCP = 1253
            Case "HZ-GB-2312"
                lSourceCP = 52936
                lDestinationCP = 936
            Case "ISO-2022-JP"
                lSourceCP = 50220
                lDestinationCP = 932
            Case "ISO-2022-KR"
                lSourceCP = 50225
                lDestinationCP = 949
            Case "ISO_5428"
                lSourceCP = 20127
                lDestinationCP = 850
            Case "ISO-8859-1"
                lSourceCP = 28591
                lDestinationCP = 1252
            Case "ISO-8859-2"
                lSourceCP = 28592
                lDestinationCP = 1250
            Case "ISO-8859-3"
                lSourceCP = 28593
                lDestinationCP = 1254
            Case "ISO-8859-4"
                lSourceCP = 28594
                lDestinationCP = 1257
            Case "ISO-8859-5"
                lSourceCP = 28595
                lDestinationCP = 1251
            Case "ISO-8859-6"
                lSourceCP = 28596
                lDestinationCP = 1256
            Case "ISO-8859-7"
                lSourceCP = 28597
                lDestinationCP = 1253
            Case "ISO-8859-8"
                lSourceCP = 28598
                lDestinationCP = 1255
            Case "ISO-8859-9"
                lSourceCP = 28599
                lDestinationCP = 1254
            Case "ISO-8859-15"
                lSourceCP = 28605
                lDestinationCP = 1252
            Case "KOI8-R"
                lSourceCP = 20866
                lDestinationCP = 1251
            Case "X-MAC-arabic"
                lSourceCP = 0
                lDestinationCP = 0
            Case "X-MAC-croatian"
                lSourceCP = 0
                lDestinationCP = 0
            Case "X-MAC-cyrillic"
                lSourceCP = 0
                lDestinationCP = 0
            Case "X-MAC-farsi"
                lSourceCP = 0
                lDestinationCP = 0
            Case "X-MAC-greek"
                lSourceCP = 0
                lDestinationCP = 0
            Case "x-MAC-hebrew"
                lSourceCP = 0
                lDestinationCP = 0
            Case "X-MAC-icelandic"
                lSourceCP = 0
                lDestinationCP = 0
            Case "X-MAC-latin1"
                lSourceCP = 0
                lDestinationCP = 0
            Case "MAC"
                lSourceCP = 0
                lDestinationCP = 0
            Case "X-MAC-romanian"
                lSourceCP = 0
                lDestinationCP = 0
            Case "X-MAC-thai"
                lSourceCP = 0
                lDestinationCP = 0
            Case "X-MAC-turkish"
                lSourceCP = 0
                lDestinationCP = 0
            Case "X-MAC-ukrainian"
                lSourceCP = 0
                lDestinationCP = 0
            Case "X-MAC-centraleurroman"
                lSourceCP = 0
                lDestinationCP = 0
            Case "SHIFT_JIS"
                lSourceCP = 0
                lDestinationCP = 0
            Case "TIS-620"
                lSourceCP = 0
                lDestinationCP = 0
            Case "VISCII"
                lSourceCP = 0
                lDestinationCP = 0
            Case "WINDOWS-1256"
                lSourceCP = 1256
                lDestinationCP = 1256
            Case "WINDOWS-1253"
                lSourceCP = 1253
                lDestinationCP = 1253
            Case "WINDOWS-1255"
                lSourceCP = 1255
                lDestinationCP = 1255
            Case "WINDOWS-874"
                lSourceCP = 874
                lDestinationCP = 874
            Case "WINDOWS-1254"
                lSourceCP = 1254
                lDestinationCP = 1254
        End Select
        If LookupMode = 0 Then
            Return CInt(lDestinationCP)
        Else
            Return CInt(lSourceCP)
        End If
    End Function

    Private Function LocalizeStringToCharset(ByVal sCharset As String, ByVal ByteArray() As Byte) As String
        On Error Resume Next
        Dim sTemp As String
        Dim oEncoding As Encoding
        oEncoding = System.Text.Encoding.GetEncoding(sCharset)
        If sCharset.ToUpper = "ISO-8859-1" Then
            oEncoding = System.Text.Encoding.GetEncoding("Windows-1252")
        End If
        sTemp = oEncoding.GetString(ByteArray)

        If (sTemp Is Nothing) Then
            sTemp = System.Text.Encoding.UTF8.GetString(ByteArray)
        End If

        Return sTemp

    End Function

    Public Function UseFolderEncoding() As Boolean
        If iFolderEncodingMode = -1 Then
            'Not set, read it from registry
            iFolderEncodingMode = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Folder Encoding Mode", -1, "")
            If iFolderEncodingMode = -1 Then
                'Registry not written, default to TRUE
                iFolderEncodingMode = 1
            End If
        End If
        If iFolderEncodingMode = 1 Then
            Return True
        ElseIf iFolderEncodingMode = 0 Then
            Return False
        End If
    End Function

    Public Function MakeResponseBuffer(ByVal sStorage() As Byte) As Byte()
        Return sStorage
    End Function

    Public Function MakeUTF8ResponseString(ByVal sStorage() As Byte, Optional ByVal Charset As String = "") As String

        If Charset = "" Then
            If RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "UseDefaultEncoding", 0, "") = 0 Then
                Return System.Text.Encoding.Default.GetString(sStorage)
            End If
            Return System.Text.Encoding.UTF8.GetString(sStorage)
        End If

        On Error Resume Next
        Dim srcEncoding As Encoding
        If Charset.ToUpper = "ISO-8859-1" Then
            srcEncoding = System.Text.Encoding.GetEncoding("Windows-1252")
        Else
            srcEncoding = System.Text.Encoding.GetEncoding(Charset)
            If srcEncoding Is Nothing Then
                srcEncoding = System.Text.Encoding.UTF8
            End If
        End If
        Dim sTemp As String = System.Text.Encoding.UTF8.GetString(System.Text.Encoding.Convert(srcEncoding, System.Text.Encoding.GetEncoding("UTF-8"), sStorage))
        If Err.Number <> 0 Then
            Err.Clear()
            If RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "UseDefaultEncoding", 0, "") = 0 Then
                sTemp = System.Text.Encoding.Default.GetString(sStorage)
            Else
                sTemp = System.Text.Encoding.UTF8.GetString(sStorage)
            End If
        End If
        Return sTemp
    End Function

    Public Function ConvertStringToByteArray(ByVal sStringToConvert As String, Optional ByVal sCharset As String = "") As Byte()
        Dim ByteArray As Byte()
        If sCharset.ToUpper = "UTF-8" Then
            ByteArray = System.Text.Encoding.UTF8.GetBytes(sStringToConvert)
        Else
            ByteArray = GetDefaultFileReadEncoding.GetBytes(sStringToConvert)
        End If
        Return ByteArray
    End Function




    Public Function MakeUnicodeResponseString(ByVal sStorage() As Byte) As String
        Dim sTemp As String
        sTemp = System.Text.Encoding.Unicode.GetString(sStorage)
        Return sTemp
    End Function

    Public Function CopyAndRemoveBCC(ByRef SourceFilename As String, ByRef DestinationFilename As String, ByRef sClientIP As String) As Integer
        On Error GoTo L0

        Dim bValid As Boolean
        Dim sFileLine As String
        Dim bBccField As Boolean

        bValid = True

        Dim sIn As StreamReader
        Dim sOut As StreamWriter

        sIn = New StreamReader(SourceFilename, GetDefaultFileReadEncoding())
        sOut = New StreamWriter(DestinationFilename, False, GetDefaultFileWriteEncoding())
        Dim lDisplay As Integer = GetHideClientIP()
        If lDisplay = 1 Then
            sClientIP = ""
        End If
        If (lDisplay <> 3) Then
            If Len(sClientIP) > 0 Then
                sOut.WriteLine("Received: from ([" & sClientIP & "]) by " & GetLocalDomainName() & " with CylaTia WebMail; " & FormatMailTime(Now()))
            Else
                sOut.WriteLine("Received: by " & GetLocalDomainName & " with CylaTia WebMail; " & FormatMailTime(Now()))
            End If
        End If
        bBccField = False
        While (bValid)
            sFileLine = sIn.ReadLine()
            'BCC busted over multiple lines - remove, irrespective
            If (Len(sFileLine) = 0) Or (sIn.Peek() = -1) Then
                bValid = False
                sOut.WriteLine("")
            Else
                If (bBccField) Then
                    If (Left(sFileLine, 1) = vbTab) Or (Left(sFileLine, 1) = " ") Then
                        GoTo L1
                    End If
                    sOut.WriteLine(sFileLine)
                    bBccField = False
                Else
                    If UCase(Left(sFileLine, 4)) = "BCC:" Then
                        bBccField = True
                        GoTo L1
                    End If
                    If sFileLine.StartsWith("X-Read:", System.StringComparison.InvariantCultureIgnoreCase) Then
                        GoTo L1
                    End If

                    sOut.WriteLine(sFileLine)
                End If
            End If
L1:
        End While

        While (sIn.Peek() <> -1)
            sFileLine = sIn.ReadLine()
            sOut.WriteLine(sFileLine)
        End While

        sOut.Close()
        sIn.Close()
        sOut = Nothing
        sIn = Nothing

        Return (1)

L0:
        Return (0)
    End Function

    Public Function IsEndOfHeader(ByRef FileLine As String) As Boolean
        IsEndOfHeader = False
        If Len(FileLine) <= 0 Then
            IsEndOfHeader = True
        End If
    End Function

    Public Function FilterBody(ByRef sBody As String, ByRef lWrap As Integer) As String
        Dim sReplace As String
        Dim lChar As Integer
        Dim n As Integer
        Dim bSet As Boolean

        If lWrap = 0 Then
            lWrap = 100
        End If

        Dim aBody() As String = Split(sBody, vbCrLf)

        For n = 0 To UBound(aBody)
            If Len(aBody(n)) > lWrap Then

                lChar = lWrap
                While lChar <= Len(aBody(n))
                    bSet = False

                    For m As Integer = 0 To 14
                        sReplace = Mid(aBody(n), lChar - m, 1)
                        If (sReplace = " ") Then
                            Mid(aBody(n), lChar - m, 1) = Chr(13)
                            bSet = True
                            lChar = lChar - m
                            Exit For
                        End If
                    Next

                    If Not bSet Then
                        aBody(n) = Left(aBody(n), lChar) & Chr(13) & Mid(aBody(n), lChar + 1)
                    End If
                    lChar = lChar + lWrap
                End While
                aBody(n) = Replace(aBody(n), Chr(13), vbCrLf)
            End If
        Next

        Return Join(aBody, vbCrLf)

    End Function

    Public Function StripAddress(ByRef sAddress As String) As String
        Dim sReturn As String = ""
        If UCase(Left(sAddress, 6)) = "[SMTP:" AndAlso Right(sAddress, 1) = "]" Then
            sReturn = Mid(sAddress, 7, Len(sAddress) - 7)
        End If
        Return (sReturn)
    End Function

    Public Function AddBoundaryToStack(ByRef sBoundary As String, ByRef sStack As String) As Integer
        If Len(Trim(sBoundary)) = 0 Then
            Return (0)
        End If
        If Len(sStack) > 0 Then
            sStack = sStack & vbTab & sBoundary
        Else
            sStack = sBoundary
        End If
        Return (1)
    End Function

    Public Function BoundaryExistsInStack(ByRef sLine As String, ByRef sStack As String) As Boolean
        Dim n As Integer
        Dim aList() As String
        BoundaryExistsInStack = False

        aList = Split(sStack, vbTab)

        For n = 0 To UBound(aList)
            If InStr(1, sLine, aList(n), CompareMethod.Text) <> 0 Then
                BoundaryExistsInStack = True
                Exit For
            End If
        Next
    End Function
    Public Function PreParse(ByRef sIn As String) As String
        Dim lAsc As Integer
        For n As Integer = 1 To Len(sIn)
            lAsc = Asc(Mid(sIn, n, 1))
            If (lAsc >= 0 And lAsc <= 8) Then
                Mid(sIn, n, 1) = " "
            ElseIf (lAsc >= 11 And lAsc <= 12) Then
                Mid(sIn, n, 1) = " "
            ElseIf (lAsc >= 14 And lAsc <= 31) Then
                Mid(sIn, n, 1) = " "
            End If
        Next
        Return (sIn)
    End Function

    Public Function BitmapToBase64(image As Bitmap) As [String]
        Dim str As String
        Dim ms As New MemoryStream

        image.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp)
        str = Convert.ToBase64String(ms.ToArray())
        ms.Close()
        ms = Nothing

        Return (str)
    End Function

    '// convert base64 string to bitmap
    Public Function BitmapFromBase64(base64 As [String]) As Bitmap
        Dim ms As MemoryStream = New MemoryStream(Convert.FromBase64String(base64))
        Dim image As Bitmap = New Bitmap(ms)
        ms.Close()
        ms = Nothing
        Return (image)
    End Function

    Public Function GetWrapCharacterCount() As Integer
        Dim lValue As Integer
        lValue = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail\Options", "Wrap at character", 0, "")
        Return lValue
    End Function
    Public Function GetFilterHTML() As Long
        Dim lValue As Long
        lValue = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail\Options", "Filter HTML", 1, "")
        Return lValue
    End Function
    Public Function GetBlockRemoteImages() As Long
        Dim lValue As Long
        lValue = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail\Options", "Block remote images", 0, "")
        Return lValue
    End Function

    Public Function FormatMailTime(ByRef CurrentDateTime As DateTime) As String
        Dim sTime As String

        Dim offset As TimeSpan = TimeZone.CurrentTimeZone.GetUtcOffset(CurrentDateTime)
        If (offset.TotalSeconds > 0) Then
            sTime = GetWeekDay(CurrentDateTime) & ", " & Day(CurrentDateTime) & " " & GetMonth(CurrentDateTime) & " " & CurrentDateTime.Year & " " & Format(CurrentDateTime, "HH") & ":" & Format(CurrentDateTime, "mm") & ":" & Format(CurrentDateTime, "ss") & " +" & Format(offset.Hours, "00") & Format(offset.Minutes, "00")
        Else
            sTime = GetWeekDay(CurrentDateTime) & ", " & Day(CurrentDateTime) & " " & GetMonth(CurrentDateTime) & " " & CurrentDateTime.Year & " " & Format(CurrentDateTime, "HH") & ":" & Format(CurrentDateTime, "mm") & ":" & Format(CurrentDateTime, "ss") & " -" & Format(-1 * offset.Hours, "00") & Format(-1 * offset.Minutes, "00")
        End If
        Return (sTime)
    End Function
    ''' <summary>
    ''' The RFC 822 date of CurrentDateTime as seen in the zone whose bias is lOffset (the minutes
    ''' added to local time to reach UTC, as Mailbox.GetGMTAdjustment gives them): 480 gives "-0800".
    ''' </summary>
    Public Function FormatMessageMailTime(ByVal CurrentDateTime As DateTime, ByVal lOffset As Integer) As String
        Dim LocalTime As DateTime = CurrentDateTime.ToUniversalTime().AddMinutes(-lOffset)
        Dim iZone As Integer = Math.Abs(lOffset)
        Return GetWeekDay(LocalTime) & ", " & Day(LocalTime) & " " & GetMonth(LocalTime) & " " & LocalTime.Year & " " & Format(LocalTime, "HH:mm:ss") & " " & If(lOffset > 0, "-", "+") & Format(iZone \ 60, "00") & Format(iZone Mod 60, "00")
    End Function
    Public Function GetMailboxTimeOffset(ByRef CurrentDateTime As DateTime, ByRef sMailbox As String, ByRef sPostoffice As String, ByRef sOffset As String) As Long
        Dim lOffset As Integer = 0
        Dim sTime As String

        ' Get the current UTC time

        Dim utcTime As DateTime
        utcTime = CurrentDateTime.ToUniversalTime()

        ' Get the current timezone offset
        Dim offset As TimeSpan = TimeZone.CurrentTimeZone.GetUtcOffset(CurrentDateTime)
        GetMailboxTimeOffset = CLng(offset.TotalMinutes)
        If Len(sOffset) = 0 Or IsNumeric(sOffset) = False Then
            Dim Mailbox As New CylaTia.Administration.Mailbox
            Mailbox.Postoffice = sPostoffice
            Mailbox.MailboxName = sMailbox
            Dim sZone As String = Mailbox.GetTimeZone()
            If Len(sZone) = 0 Then
                'No time zone, use 0 as the offset
                lOffset = CInt(-1 * GetMailboxTimeOffset)
            Else
                lOffset = CInt(Mailbox.GetGMTAdjustment(sZone))
            End If
        Else
            lOffset = CInt(sOffset)
        End If
        Return lOffset
    End Function
    Public Function FormatUserMailTime(ByRef CurrentDateTime As DateTime, ByRef sMailbox As String, ByRef sPostoffice As String, ByRef sOffset As String) As String
        Dim lOffset As Integer = CInt(GetMailboxTimeOffset(CurrentDateTime, sMailbox, sPostoffice, sOffset))
        Return (FormatMessageMailTime(CurrentDateTime, lOffset))

    End Function

    Public Function GetValueFromString(ByVal sItem As String, ByVal sCheck As String, Optional ByVal sDelimiter As String = "=") As String
        Dim lCount As Integer
        Dim sRetValue As String = ""
        Dim lChar As Integer
        lChar = (InStr(sItem, sCheck, CompareMethod.Text))
        If lChar > 0 Then
            lChar = lChar + Len(sCheck)

            While ((Mid(sItem, lChar, 1) = " " Or Mid(sItem, lChar, 1) = vbTab) And lChar < Len(sItem))
                lChar = lChar + 1
            End While

            If (Mid(sItem, lChar, Len(sDelimiter)) = sDelimiter) Then
                lChar = lChar + Len(sDelimiter)
            End If

            While ((Mid(sItem, lChar, 1) = " " Or Mid(sItem, lChar, 1) = vbTab) And lChar < Len(sItem))
                lChar = lChar + 1
            End While

            If Mid(sItem, lChar, 1) = Chr(34) Then
                Dim lLen As Long
                lLen = sItem.Length
                lChar = lChar + 1
                While (Mid(sItem, lChar, 1) <> Chr(34))
                    sRetValue = sRetValue & (Mid(sItem, lChar, 1))
                    lChar = lChar + 1
                    If (lChar > lLen) Then
                        Exit While
                    End If
                End While
            Else
                While (Mid(sItem, lChar, 1) <> " " And Mid(sItem, lChar, 1) <> vbTab And Mid(sItem, lChar, 1) <> ";" And Mid(sItem, lChar, 1) <> vbCr And Mid(sItem, lChar, 1) <> vbLf And lChar <= Len(sItem))
                    sRetValue = sRetValue & (Mid(sItem, lChar, 1))
                    lChar = lChar + 1
                End While
            End If
        End If

        GetValueFromString = sRetValue

    End Function

    Public Function GetNameFromString(ByVal sItem As String) As String
        Dim sTemp As String = ""

        sTemp = PriraTo.modStrings.GetSubString(LCase(sItem), "name=""", """")
        If Len(sTemp) = 0 Then
            sTemp = PriraTo.modStrings.GetSubString(LCase(sItem), "name=", vbCrLf)
            If Len(sTemp) = 0 Then
                sTemp = PriraTo.modStrings.GetSubString(LCase(sItem), "name = """, """")
            End If
        End If

        If Right(sTemp, 1) = ";" Then
            sTemp = Left(sTemp, Len(sTemp) - 1)
        End If

        Return (sTemp)
    End Function

    Public Function GetAttributeFromHeader(ByVal sHeaderBlock As String, ByVal sHeaderField As String, ByVal sAttribute As String) As String

        ' This function extracts an attribute from the field e.g.

        'To: Header: Header Info; attr1=name1; attr2=name2
        '    Otherinfo= GetAttributeFromHeader(thisblock, "To", "attr1") returns name1

        'in this function, what we do is

        'a) Join the header attributes when required e.g.
        'Content-Disposition: ...
        'BLAH
        '  TAB ; 
        '   TAB attr=value 
        'converts to
        'Content-Disposition: ...BLAH;attr=value

        Dim lBegin As Long
        Dim lEnd As Long
        Dim sJoined As String = ""
        Dim sField As String = ""
        Dim sRet As String

        'Find beginning of header field (it MUST start on a new line)
        lBegin = InStr(1, vbCrLf & sHeaderBlock & vbCrLf, vbCrLf & sHeaderField, CompareMethod.Text)
        If lBegin > 0 Then
            lBegin = lBegin + 1
        End If


        While lBegin > 0
            'Get end-of-line (need a far better way to detect this - because the EOL can be any of 
            ' <CR><LF> or <LF> or <CR> and not mixed. 
            'This is the SMTP standard which should have been enforced. But some emails don't follow it.
            lEnd = InStr(CInt(lBegin), vbCrLf & sHeaderBlock & vbCrLf, vbCrLf, CompareMethod.Binary)
            If (lEnd > 0) Then
                'Get one line of this header field
                sJoined = sJoined & Trim(Mid(vbCrLf & sHeaderBlock & vbCrLf, CInt(lBegin), CInt(lEnd - lBegin)))

                If Right(Trim(sField), 1) = ";" Then
                    sField = sField & Trim(Mid(vbCrLf & sHeaderBlock & vbCrLf, CInt(lBegin), CInt(lEnd - lBegin)))
                Else
                    sField = sField & ";" & Trim(Mid(vbCrLf & sHeaderBlock & vbCrLf, CInt(lBegin), CInt(lEnd - lBegin)))
                End If

                If Mid(vbCrLf & sHeaderBlock & vbCrLf, CInt(lEnd + 2), 1) = vbTab Or Mid(vbCrLf & sHeaderBlock & vbCrLf, CInt(lEnd + 2), 1) = " " Then
                    'Multi-line header field - if the next byte is a (TAB) - it is a part field - add it on
                    lBegin = lEnd + 2
                Else
                    'Next line isn't a tab - so we have already got the header - stop looking
                    lBegin = 0
                End If

            End If

        End While

        If InStr(sJoined, sAttribute & "*=") > 0 Then
            Dim sItemValue As String = ""
            Dim sCharsetVal As String = ""
            Dim sText As String = ""
            Dim sCharset As String
            Dim sData As String
            Dim aList() As String
            sItemValue = GetValueFromString(sJoined & vbCrLf, sAttribute, "*=")
            If InStr(sItemValue, "'") <> 0 Then
                sCharset = PriraTo.modStrings.GetListItem(sItemValue, "'", 1)
                sText = PriraTo.modStrings.GetListItem(sItemValue, "'", 3)
            Else
                sCharset = "US-ASCII"
                sText = sItemValue
            End If
            aList = Split(sJoined, ";")

            If (Not IsNothing(aList)) And (aList.Length > 2) Then
                Dim aList2() As String
                For n As Integer = 2 To aList.Length - 1
                    aList2 = Split(aList(n), "*=")
                    If (Not IsNothing(aList2)) And (aList2.GetUpperBound(0) > 0) Then
                        sText = sText & aList2(1)
                    End If

                Next

            End If
            Dim oEncoding As Encoding
            oEncoding = System.Text.Encoding.GetEncoding(sCharset)

            sData = HttpUtility.UrlDecode(sText, oEncoding)
            Return (sData)


        ElseIf InStr(sJoined, sAttribute & "*0=") > 0 Or InStr(sJoined, sAttribute & "*0*=") > 0 Then
            Dim sItemValue As String = ""
            Dim sCharsetVal As String = ""
            Dim sText As String = ""
            Dim sCharset As String
            Dim sData As String


            Dim aList() As String
            If InStr(sJoined, sAttribute & "*0=") > 0 Then
                sItemValue = GetValueFromString(sField & vbCrLf, sAttribute, "*0=")
            ElseIf InStr(sJoined, sAttribute & "*0*=") > 0 Then
                sItemValue = GetValueFromString(sField & vbCrLf, sAttribute, "*0*=")
            End If

            If InStr(sItemValue, "'") <> 0 Then
                sCharset = PriraTo.modStrings.GetListItem(sItemValue, "'", 1)
                sText = PriraTo.modStrings.GetListItem(sItemValue, "'", 3)
            Else
                sCharset = "US-ASCII"
                sText = sItemValue
            End If
            aList = Split(sField, ";")
            Dim sAltFilename As String = ""
            If (Not IsNothing(aList)) And (aList.Length > 2) Then
                Dim aList2() As String
                For n As Integer = 2 To aList.Length - 1
                    If (aList(n) Like "*name[*]#=*") Then
                        aList2 = Split(aList(n), "=")
                        If (Not IsNothing(aList2)) And (aList2.GetUpperBound(0) > 0) Then
                            sAltFilename = sAltFilename & HTMLProcessor.TrimItem(aList2(1))
                        End If
                    End If
                Next
            End If


            If Not String.IsNullOrEmpty(sAltFilename) Then
                sText = sAltFilename
            End If

            Try
                Dim oEncoding As Encoding
                oEncoding = System.Text.Encoding.GetEncoding(sCharset)
                sData = HttpUtility.UrlDecode(sText, oEncoding)
            Catch ex As Exception
                sData = sText
            End Try


            Return (sData)
        ElseIf Len(sJoined) > 0 Then
            Dim sResult As String
            sResult = GetValueFromString(sJoined & vbCrLf, sAttribute, "=")
            sResult = System.Text.RegularExpressions.Regex.Replace(sResult, "\?=\s+=\?", "?==?")
            Return (sResult)
        End If

        Return ("")
    End Function
    Public Function GetMailboxAddressMaps(ByVal sPostoffice As String, ByVal sMailbox As String) As String

        Using oAddressMap As New CylaTia.Administration.AddressMap
            Dim sAddressList As String = ""
            oAddressMap.Account = sPostoffice
            oAddressMap.DestinationAddress = "[SF:" & sPostoffice & "/" & sMailbox & "]"
            oAddressMap.SourceAddress = ""
            oAddressMap.Scope = ""
            If (oAddressMap.FindFirstAddressMap() = 1) Then
                Do
                    sAddressList = sAddressList & oAddressMap.SourceAddress & ","
                    oAddressMap.Account = sPostoffice
                    oAddressMap.DestinationAddress = "[SF:" & sPostoffice & "/" & sMailbox & "]"
                    oAddressMap.SourceAddress = ""
                    oAddressMap.Scope = ""
                Loop Until Not (oAddressMap.FindNextAddressMap() = 1)
            End If
            oAddressMap.FindClose()
            Return sAddressList
        End Using
    End Function
    Public Function ValidEmail(ByVal sEmail As String) As Boolean
        Dim lChar As Integer
        If InStr(1, sEmail, "@") < 2 Then
            Return False
        End If
        For lChar = 1 To Len(sEmail)
            If InStr(1, ".@!#$&'*+-/0123456789=?ABCDEFGHIJKLMNOPQRSTUVWXYZ^_`abcdefghijklmnopqrstuvwxyz{|}~", Mid(sEmail, lChar, 1)) = 0 Then
                Return False
            End If
        Next lChar

        If Right(sEmail, 1) = "." Then
            Return False
        End If

        Return True

    End Function

    Public Function MakeDir(ByVal sPath As String) As Integer
        Try
            CreateSystemFolder(sPath)
        Catch ex As Exception
            MkDir(sPath)
        End Try
    End Function
    Public Function GetDefaultFileReadEncoding() As System.Text.Encoding
        Return System.Text.Encoding.Default
    End Function

    Public Function GetDefaultFileWriteEncoding() As System.Text.Encoding
        Return System.Text.Encoding.Default
    End Function


    Public Function GetMaxMessageCalcTime() As Integer
        Dim iTimeout As Integer = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail\Options", "Max Message Calc Time", 0, "")
        If (iTimeout <= 1) Then
            Return 500
        Else
            Return iTimeout
        End If
    End Function


    Public Function GetPostofficeRoot(ByVal Postoffice As String) As String

        On Error Resume Next
        Dim sKeyWebmailOptions As String = "SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options"
        If RegistryAccess.GetRegistryLong(sKeyWebmailOptions, "Allow Custom Postoffice Paths", 0, "") = 1 Then

            Using oOption As New SystemOption
                oOption.Scope = 1
                oOption.Query = Postoffice
                oOption.ValueName = "PostOfficeRoot"
                oOption.GetOption()

                If Len(oOption.Value) > 0 Then
                    Return (oOption.Value)
                Else
                    Return GetMailRoot() & "\" & Postoffice
                End If
            End Using

        Else
            Return GetMailRoot() & "\" & Postoffice
        End If


    End Function

    Public Function GetConfigRoot(ByVal Postoffice As String) As String
        On Error Resume Next
        Dim sKeySysConfig As String = "SOFTWARE\CylaTia\CylaTia\"
        Dim sConfigDir As String = RegistryAccess.GetRegistryString(sKeySysConfig, "Configuration Directory", "", "")
        Return (sConfigDir)
    End Function

    Public Function GetAppCompanyName() As String
        Return ("CylaTia")
    End Function


    Public Function WebOptionEnabled(ByVal FeatureName As String, ByVal Account As String, ByVal User As String) As Boolean
        Return RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail\Options", FeatureName, 0, "") = 1
    End Function

    ' Get the CylaTia Application Directory
    Public Function GetApplicationDirectory() As String
        On Error GoTo L0
        Dim sAppDir As String = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory", "", "")
        Return (sAppDir)
L0:
        Err.Clear()
        Return "C:\Program Files\CylaTia\Bin"
    End Function
    ' Get the CylaTia Configuration Directory
    Public Function GetMailConfigDirectory(Optional ByVal _Host As String = "") As String
        On Error GoTo L0
        Return RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Configuration Directory", "", _Host)
L0:
        Err.Clear()
        Return "C:\Program Files\CylaTia\Config"
    End Function

End Module
