' Adds per-mailbox settings and message housekeeping to the administration mailbox, working on the
' mail server's files and its scoped system options. Auto-responder text and state live in two
' files in the mailbox's MAILROOT folder. Culture, time zone, charset, display name and signature
' status are options keyed "postoffice/mailbox", and reads fall back to registry defaults. Sizes
' come from the base GetMailbox call, with a directory walk as fallback. Shared helpers convert
' folder names to and from modified UTF-7 and run rule-style matching that counts, deletes or
' moves messages. Most instance methods build paths from Postoffice and MailboxName, so set both
' first.
Imports System.IO
Imports System.Web
Imports System.Runtime.InteropServices
Imports CylaTia.Administration
Imports PriraTo
Imports PriraTo.modQuotedPrintable
Imports PriraTo.TransferEncoding
Imports PriraTo.modStrings
Imports CylaTia.Messages

Public Class Mailbox
    Inherits CylaTia.Administration.Mailbox

    Public Const FastSizeCalc As Long = 1

    ''' <summary>
    ''' Native annotation calls in MEAILS.DLL; each takes the fixed-layout IANNOTATIONTYPE by
    ''' reference so the library can read and fill its buffers in place.
    ''' </summary>
    Private Declare Function AnnotationGet Lib "MEAILS.DLL" (ByRef lpAnnotation As IANNOTATIONTYPE) As Integer
    Private Declare Function AnnotationAdd Lib "MEAILS.DLL" (ByRef lpAnnotation As IANNOTATIONTYPE) As Integer
    Private Declare Function AnnotationRemove Lib "MEAILS.DLL" (ByRef lpAnnotation As IANNOTATIONTYPE) As Integer

    ''' <summary>
    ''' The action ProcessFolderItems takes on the matched messages; Calculate only fills the counts
    ''' and touches no message.
    ''' </summary>
    Public Enum TargetActions
        Archive = 0
        Delete = 1
        SoftDelete = 2
        Move = 3
        Calculate = 4
    End Enum
    ''' <summary>
    ''' The single test ProcessFolderItems applies to each message in a run; criteria cannot be
    ''' combined in one call.
    ''' </summary>
    Public Enum ActionCriteriaMode
        ReceivedDate = 0
        MessageSize = 1
        Sender = 2
        Subject = 3
        Bulk = 4
    End Enum
    Public Enum ActionCriteriaOperator
        LessThan = 0
        GreaterThan = 1
        Equals = 2
    End Enum

    ''' <summary>
    ''' Mirrors a native record of three inline character buffers (256, 256 and 8192 wide);
    ''' ByValTStr marshals each string into its fixed slot, so longer values are cut to fit.
    ''' </summary>
    Private Structure IANNOTATIONTYPE
        <VBFixedString(256), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Public AnnotationName As String
        <VBFixedString(256), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Public AccountName As String
        <VBFixedString(8192), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=8192)> Public AnnotationText As String
    End Structure
    ''' <summary>
    ''' Output of ProcessFolderItems: arrItems collects the MessageId of every match and ItemCount
    ''' is set to that list's count when matching finishes.
    ''' </summary>
    Public Class ProcessResults
        Public ItemCount As Integer = 0
        Public arrItems As New Generic.List(Of String)
    End Class
    ''' <summary>
    ''' Cache for GetPostofficeRootPath; once filled it is reused even if Postoffice changes later,
    ''' so clear it when switching postoffice on the same instance.
    ''' </summary>
    Public PostofficeRootPath As String
    Public Property MailboxName() As String
        Get
            Return MyBase.MailboxName
        End Get
        Set(ByVal value As String)
            MyBase.MailboxName = value
        End Set
    End Property


    ''' <summary>
    ''' Copies the postoffice template mailbox.sys to mailboxes\&lt;name&gt;.sys; a missing template
    ''' leaves things untouched and still returns True, while any exception from the copy returns
    ''' False.
    ''' </summary>
    Public Function SetDefaults() As Boolean
        ' reset the permissions to defaults
        Dim bRet As Boolean = True

        Try
            Dim sMailConfig As String = Common.GetMailConfigDirectory()
            Dim oSource As New IO.FileInfo(sMailConfig & "\postoffices\" & Postoffice & "\mailbox.sys")
            If oSource.Exists = True Then oSource.CopyTo(sMailConfig & "\postoffices\" & Postoffice & "\mailboxes\" & MailboxName & ".sys")
        Catch e As Exception
            bRet = False
        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' Touches the mailbox's _folder.xml by setting its last-write time to now, giving other code a
    ''' timestamp that changes when the folder tree changes; a missing file is skipped and still
    ''' returns True.
    ''' </summary>
    Public Shared Function MarkHierarchyAsChanged(Postoffice As String, Mailbox As String) As Boolean
        Dim bRet As Boolean = True

        Try
            Dim sFolderFile As String = Common.GetMailRoot & "\" & Postoffice & "\MAILROOT\" & Mailbox & "\_folder.xml"
            If System.IO.File.Exists(sFolderFile) = True Then
                System.IO.File.SetLastWriteTime(sFolderFile, Now().ToUniversalTime)
            End If
        Catch e As Exception
            bRet = False
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Enabled state is only the presence of AUTORESPOND.CFG: enabling copies the stored
    ''' AUTORESPOND.CF_ over it, disabling deletes it, and every path returns 1 even when nothing
    ''' was done.
    ''' </summary>
    Public Function SetAutoResponderStatus(ByVal bEnabled As Boolean) As Long
        On Error Resume Next
        Dim sFileName As String
        If bEnabled Then
            sFileName = getpostofficerootpath() & "\MAILROOT" & "\" & MailboxName & "\AUTORESPOND.CF_"
            Dim sFilename2 = getpostofficerootpath() & "\MAILROOT" & "\" & MailboxName & "\AUTORESPOND.CFG"
            ' With no saved content there is nothing to enable, so call SetAutoResponderContents
            ' first; later content edits reach the live CFG only when this is called with True
            ' again.
            If System.IO.File.Exists(sFileName) = False Then
                Return 1
            End If
            System.IO.File.Copy(sFileName, sFilename2, True)
            Return 1
        End If
        sFileName = getpostofficerootpath() & "\MAILROOT" & "\" & MailboxName & "\AUTORESPOND.CFG"
        If System.IO.File.Exists(sFileName) = False Then
            Return 1
        End If
        System.IO.File.Delete(sFileName)
        Return 1
    End Function

    ''' <summary>
    ''' Writes the auto-responder draft (AUTORESPOND.CF_) as a transfer-encoding line, the caller's
    ''' headers, a blank line, then the body in quoted-printable UTF-8; returns 1 on write, 0 if the
    ''' file could not be opened.
    ''' </summary>
    Public Function SetAutoResponderContents(ByVal Headers As String, ByVal MessageBody As String) As Long
        On Error Resume Next
        Dim bEncoded As Byte() = System.Text.Encoding.GetEncoding("UTF-8").GetBytes(MessageBody)
        ' The body is turned into UTF-8 bytes before quoted-printable encoding, so
        ' GetAutoResponderContents must QP-decode and then read the bytes back as UTF-8.
        MessageBody = modQuotedPrintable.QuotedPrintableEncode(bEncoded, False)

        Dim fsOut As System.IO.StreamWriter
        Dim sFileName As String = getpostofficerootpath() & "\MAILROOT\" & MailboxName & "\AUTORESPOND.CF_"
        fsOut = New System.IO.StreamWriter(sFileName, False)
        If Err.Number = 0 Then
            ' The blank line after Headers is the boundary GetAutoResponderContents splits on, so
            ' Headers must not itself contain an empty line.
            fsOut.Write("Content-Transfer-Encoding: quoted-printable" & vbCrLf) : fsOut.Write(Headers & vbCrLf & vbCrLf & MessageBody)
            fsOut.Close()
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Reads the draft file and returns the text after the first "Subject:" up to the end of its
    ''' line, MIME-decoded as UTF-8; a missing file gives an empty string.
    ''' </summary>
    Public Function GetAutoResponderSubject() As String
        Dim lStart, lEnd As Long
        Dim sContents As String, sSubject As String
        Dim fsIn As System.IO.StreamReader
        Dim sFileName As String = getpostofficerootpath() & "\MAILROOT\" & MailboxName & "\AUTORESPOND.CF_"

        On Error Resume Next
        If System.IO.File.Exists(sFileName) = False Then GetAutoResponderSubject = "" : Exit Function

        fsIn = New System.IO.StreamReader(sFileName)
        If System.IO.File.Exists(sFileName) = False Then GetAutoResponderSubject = "" : Exit Function
        sContents = fsIn.ReadToEnd()
        fsIn.Close()

        lStart = InStr(1, sContents, "Subject:")
        If lStart > 0 Then
            ' Skips "Subject: " (9 characters). Example: "Subject: Away" followed by CRLF at
            ' position 1 gives lSubjStart 10 and lEnd 14, so Mid takes 4 characters, "Away".
            Dim lHeader As Long = Len("Subject: ")
            Dim lSubjStart As Long = lStart + lHeader
            lEnd = InStr(CInt(lStart), sContents, ControlChars.CrLf)
            sSubject = Mid(sContents, lSubjStart, lEnd - lSubjStart)
        Else
            ' With no Subject header the whole file is handed to the decoder.
            sSubject = sContents
        End If
        sSubject = TransferEncoding.DecodeMIMEHeader(sSubject, "UTF-8")
        Return sSubject
    End Function

    ''' <summary>
    ''' Returns the auto-responder body from the draft file: everything after the first blank line,
    ''' quoted-printable decoded and read as UTF-8; the whole file is used if no blank line exists.
    ''' </summary>
    Public Function GetAutoResponderContents() As String
        Dim lStart As Long
        Dim sContent As String
        Dim fsIn As System.IO.StreamReader
        Dim sFileName As String = getpostofficerootpath() & "\MAILROOT\" & MailboxName & "\AUTORESPOND.CF_"

        On Error Resume Next
        If System.IO.File.Exists(sFileName) = False Then GetAutoResponderContents = "" : Exit Function
        fsIn = New System.IO.StreamReader(sFileName)
        Dim sContents As String = fsIn.ReadToEnd()
        fsIn.Close()
        ' The first CRLF CRLF ends the header block written by SetAutoResponderContents; the +4
        ' skips both line breaks.
        lStart = InStr(1, sContents, ControlChars.CrLf & ControlChars.CrLf)
        If lStart > 0 Then
            sContent = Mid(sContents, lStart + Len(ControlChars.CrLf & ControlChars.CrLf))
        Else
            sContent = sContents
        End If
        sContent = Common.MakeUTF8ResponseString(ConvertStringToByteArrayEx(modQuotedPrintable.QPDecode(sContent)), "UTF-8")
        Return sContent
    End Function

    ''' <summary>
    ''' True exactly when AUTORESPOND.CFG exists, which is the same test SetAutoResponderStatus
    ''' toggles.
    ''' </summary>
    Public Function GetAutoResponderStatus() As Boolean
        Dim sFileName As String = getpostofficerootpath() & "\MAILROOT" & "\" & MailboxName & "\AUTORESPOND.CFG"
        Return System.IO.File.Exists(sFileName)
    End Function


    ''' <summary>
    ''' Reads the mailbox-level CharSet option (scope 2, query "postoffice/mailbox"); a blank or
    ''' whitespace value falls back to the webmail registry default.
    ''' </summary>
    Public Function GetCharset() As String
        Dim sCharset As String = String.Empty

        Using oSO As New SystemOption
            oSO.Scope = 2
            oSO.Query = Postoffice & "/" & MailboxName
            oSO.ValueName = "CharSet"
            oSO.GetOption()
            sCharset = oSO.Value
            If Len(Trim(sCharset)) = 0 Then
                ' Charset uses the label "Default Characterset", which GetMailboxStringValue's
                ' "Default " & name rule would not produce, so it keeps its own lookup.
                sCharset = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\Services\webmail\Options", "Default Characterset")
            End If
        End Using
        Return sCharset
    End Function


    ''' <summary>
    ''' Generic mailbox-option read with a registry fallback when the stored value is blank.
    ''' </summary>
    Public Function GetMailboxStringValue(ByVal ValueName As String, Optional ByVal RegistryDefaultLabel As String = "") As String
        Dim sRet As String = ""

        Using oSO As New SystemOption
            oSO.Scope = 2
            oSO.Query = Postoffice & "/" & MailboxName
            oSO.ValueName = ValueName
            oSO.GetOption()
            sRet = oSO.Value
        End Using
        ' Without an explicit label the registry name is derived, e.g. "Culture" looks up "Default
        ' Culture" and "TimeZone" looks up "Default TimeZone".
        If RegistryDefaultLabel = "" Then RegistryDefaultLabel = "Default " & ValueName
        If Len(Trim(sRet)) = 0 Then sRet = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\Services\webmail\Options", RegistryDefaultLabel)
        Return sRet
    End Function
    Public Function GetCulture() As String
        Return GetMailboxStringValue("Culture")
    End Function
    Public Function GetTimeZone() As String
        Return GetMailboxStringValue("TimeZone")
    End Function


    ''' <summary>
    ''' Stores a mailbox-level option under the same scope and query the getters read, returning
    ''' SystemOption's result code unchanged.
    ''' </summary>
    Public Function SetMailboxStringValue(ByVal LabelName As String, ByVal LabelValue As String) As Integer
        Dim iRet As Integer = 0
        Using oSO As New SystemOption
            oSO.Scope = 2
            oSO.Query = Postoffice & "/" & MailboxName
            oSO.ValueName = LabelName
            oSO.Value = LabelValue
            iRet = oSO.setOption()
        End Using

        Return iRet
    End Function
    Public Function SetCulture(ByVal CultureValue As String) As Integer
        Return SetMailboxStringValue("Culture", CultureValue)
    End Function
    Public Function SetTimeZone(ByVal TimeZoneValue As String) As Integer
        Return SetMailboxStringValue("TimeZone", TimeZoneValue)
    End Function
    ''' <summary>
    ''' Writes the same CharSet option GetCharset reads; an empty value makes later reads fall back
    ''' to the registry default.
    ''' </summary>
    Public Function SetCharset(ByVal CharSet As String) As Integer
        Dim iRet As Integer = 0
        Using oSO As New SystemOption
            oSO.Scope = 2
            oSO.Query = Postoffice & "/" & MailboxName
            oSO.ValueName = "CharSet"
            oSO.Value = CharSet
            iRet = oSO.SetOption()
        End Using

        Return iRet
    End Function

    ''' <summary>
    ''' Maps a Windows time-zone name to the fixed standard offset in minutes to add to local time
    ''' to reach GMT, so zones west of Greenwich are positive. Example: "Pacific Standard Time"
    ''' gives 480 (8 hours) and "India Standard Time" gives -330 (5.5 hours east). Daylight saving
    ''' is not taken into account.
    ''' </summary>
    Public Function GetGMTAdjustment(ByVal TimeZone As String) As Integer
        Select Case TimeZone
            Case "Dateline Standard Time"
                Return 720
            Case "Samoa Standard Time"
                Return 660
            Case "Hawaiian Standard Time"
                Return 600
            Case "Alaskan Standard Time"
                Return 540
            Case "Pacific Standard Time"
                Return 480
            Case "US Mountain Standard Time"
                Return 420
            Case "Mountain Standard Time"
                Return 420
            Case "Central America Standard Time"
                Return 360
            Case "Central Standard Time"
                Return 360
            Case "Mexico Standard Time"
                Return 360
            Case "Canada Central Standard Time"
                Return 360
            Case "SA Pacific Standard Time"
                Return 300
            Case "Eastern Standard Time"
                Return 300
            Case "US Eastern Standard Time"
                Return 300
            Case "Atlantic Standard Time"
                Return 240
            Case "SA Western Standard Time"
                Return 240
            Case "Pacific SA Standard Time"
                Return 240
            Case "Newfoundland Standard Time"
                Return 210
            Case "E. South America Standard Time"
                Return 180
            Case "SA Eastern Standard Time"
                Return 180
            Case "Greenland Standard Time"
                Return 180
            Case "Mid-Atlantic Standard Time"
                Return 120
            Case "Azores Standard Time"
                Return 60
            Case "Cape Verde Standard Time"
                Return 60
            Case "Greenwich Standard Time"
                Return 0
            Case "GMT Standard Time"
                Return 0
            Case "W. Europe Standard Time"
                Return -60
            Case "Central Europe Standard Time"
                Return -60
            Case "Romance Standard Time"
                Return -60
            Case "Central European Standard Time"
                Return -60
            Case "W. Central Africa Standard Time"
                Return -60
            Case "GTB Standard Time"
                Return -120
            Case "E. Europe Standard Time"
                Return -120
            Case "Egypt Standard Time"
                Return -120
            Case "South Africa Standard Time"
                Return -120
            Case "FLE Standard Time"
                Return -120
            Case "Israel Standard Time"
                Return -120
            Case "Arabic Standard Time"
                Return -180
            Case "Arab Standard Time"
                Return -180
            Case "Russian Standard Time"
                Return -180
            Case "E. Africa Standard Time"
                Return -180
            Case "Iran Standard Time"
                Return -210
            Case "Arabian Standard Time"
                Return -240
            Case "Caucasus Standard Time"
                Return -240
            Case "Afghanistan Standard Time"
                Return -270
            Case "Ekaterinburg Standard Time"
                Return -300
            Case "West Asia Standard Time"
                Return -300
            Case "India Standard Time"
                Return -330
            Case "Nepal Standard Time"
                Return -345
            Case "N. Central Asia Standard Time"
                Return -360
            Case "Central Asia Standard Time"
                Return -360
            Case "Sri Lanka Standard Time"
                Return -360
            Case "Myanmar Standard Time"
                Return -390
            Case "SE Asia Standard Time"
                Return -420
            Case "North Asia Standard Time"
                Return -420
            Case "China Standard Time"
                Return -480
            Case "North Asia East Standard Time"
                Return -480
            Case "Singapore Standard Time"
                Return -480
            Case "W. Australia Standard Time"
                Return -480
            Case "Taipei Standard Time"
                Return -480
            Case "Tokyo Standard Time"
                Return -540
            Case "Korea Standard Time"
                Return -540
            Case "Yakutsk Standard Time"
                Return -540
            Case "Cen. Australia Standard Time"
                Return -570
            Case "AUS Central Standard Time"
                Return -570
            Case "E. Australia Standard Time"
                Return -600
            Case "AUS Eastern Standard Time"
                Return -600
            Case "West Pacific Standard Time"
                Return -600
            Case "Tasmania Standard Time"
                Return -600
            Case "Vladivostok Standard Time"
                Return -600
            Case "Central Pacific Standard Time"
                Return -660
            Case "New Zealand Standard Time"
                Return -720
            Case "Fiji Standard Time"
                Return -720
            Case "Tonga Standard Time"
                Return -780
            ' Unknown or empty names are treated as GMT.
            Case Else
                Return 0
        End Select ' No GMT adjustment
    End Function
    ''' <summary>
    ''' Stores the signature as a MIME-encoded UTF-8 header string in the postoffice's annotations
    ''' folder, creating that folder on first use; uses the Postoffice and Mailbox arguments rather
    ''' than the instance's own values.
    ''' </summary>
    Public Function SetSignature(ByVal Postoffice As String, ByVal Mailbox As String, ByVal SignatureText As String) As Long
        Dim fsOut As System.IO.StreamWriter
        Dim sSigFile As String = CylaTia.Administration.modConfig.GetMailConfigDirectory() & "\Postoffices\" & Postoffice & "\annotations"
        If System.IO.Directory.Exists(sSigFile) = False Then System.IO.Directory.CreateDirectory(sSigFile)
        sSigFile &= "\" & Mailbox & "-AUTOSIG.TXT"
        fsOut = New System.IO.StreamWriter(sSigFile, False)
        If Err.Number = 0 Then
            ' The encoded form is what GetSignature expects, since it runs DecodeMIMEHeader on the
            ' whole file.
            fsOut.Write(PriraTo.TransferEncoding.EncodeMIMEHeader(SignatureText, "UTF-8"))
            fsOut.Close()
            Return 1
        End If
        Return 0
    End Function


    ''' <summary>
    ''' Reads and decodes the file SetSignature writes; a missing file returns an empty string.
    ''' </summary>
    Public Function GetSignature(ByVal Postoffice As String, ByVal Mailbox As String) As String
        Dim fsIn As System.IO.StreamReader
        Dim sSigFile As String = CylaTia.Administration.modConfig.GetMailConfigDirectory() & "\Postoffices\" & Postoffice & "\annotations\" & Mailbox & "-AUTOSIG.TXT"
        If System.IO.File.Exists(sSigFile) = False Then GetSignature = "" : Exit Function
        fsIn = New System.IO.StreamReader(sSigFile)
        If Err.Number = 0 Then
            Dim sSig As String = ""
            sSig = fsIn.ReadToEnd()
            fsIn.Close()
            Return PriraTo.TransferEncoding.DecodeMIMEHeader(sSig, "UTF-8")
        End If
        Return ""
    End Function


    ''' <summary>
    ''' Returns 1 only when the option read succeeds (GetOption returns 1) and its trimmed value is
    ''' "1"; any other result, or an exception, gives 0.
    ''' </summary>
    Public Function GetAutoSignatureStatus(ByVal sAccount As String, ByVal sMailbox As String) As Long
        Dim lRet As Long
        Try
            Using oSO As New SystemOption()
                oSO.Scope = 2
                oSO.Query = sAccount & "/" & sMailbox
                ' This option name is shared with SetAutoSignatureStatus, so keep both spellings
                ' identical or stored values stop being found.
                oSO.ValueName = "AutoSignitureStatus"
                If oSO.GetOption() <> 1 Then
                    lRet = 0
                Else
                    If Trim(oSO.Value) = "1" Then lRet = 1
                End If
            End Using
            Return lRet
        Catch e As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Saves the status as the option value and returns SetOption's code, or 0 if an exception is
    ''' thrown.
    ''' </summary>
    Public Function SetAutoSignatureStatus(ByVal sAccount As String, ByVal sMailbox As String, ByVal lStatus As Long) As Long
        Try
            Using oSO As New SystemOption()
                oSO.Scope = 2
                oSO.Query = sAccount & "/" & sMailbox
                oSO.ValueName = "AutoSignitureStatus"
                ' The Long is stored as text, so only 1 later reads back as enabled in
                ' GetAutoSignatureStatus.
                oSO.Value = lStatus
                Return oSO.SetOption()
            End Using
        Catch e As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Reads the "Mail Root" registry value, turning any error into an empty string.
    ''' </summary>
    Private Function GetMailRoot() As String
        On Error GoTo L0
        GetMailRoot = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Mail Root", "", "")
        Exit Function
L0:
        Err.Clear()
        On Error Resume Next
        GetMailRoot = ""
    End Function

    ''' <summary>
    ''' Primes Limit, RedirectAddress, RedirectStatus and Size before GetMailbox so it fills them;
    ''' mode 0 asks for limit data as well, any other mode for statistics only. Returns GetMailbox's
    ''' result.
    ''' </summary>
    Public Function GetUsage(Optional ByVal lMode As Long = 0) As Long
        On Error Resume Next
        Limit = -1 : RedirectAddress = "" : RedirectStatus = -1
        If (lMode = 0) Then
            Size = -1 ' stats & limit info
        Else
            Size = -2 ' stats
        End If
        GetUsage = GetMailbox()
    End Function
    ''' <summary>
    ''' Modes 0, 100, 200 and 300 ask GetMailbox for the size; 100 and 300 also add the attachment
    ''' folder, and 200 and 300 prime Size with -3 instead of -1. Any other mode, or a GetMailbox
    ''' result other than 1, falls back to measuring the MAILROOT folder on disk.
    ''' </summary>
    Public Function GetSize(Optional ByVal lMode As Long = 0) As Long
        On Error Resume Next

        If (lMode = 0 Or lMode = 100 Or lMode = 200 Or lMode = 300) Then
            Limit = -1 : RedirectAddress = "" : RedirectStatus = -1
            Size = -1 ' stats & limit info
            If (lMode = 200 Or lMode = 300) Then Size = -3

            If (GetMailbox() = 1) Then
                ' Size is in kilobytes here, e.g. 2048 becomes 2,097,152 bytes.
                GetSize = Size * 1024 ' convert to bytes
                If (lMode = 100 Or lMode = 300) Then
                    Dim sAttachPath As String = getpostofficerootpath() & "\FILEROOT" & "\" & MailboxName
                    Dim di As New DirectoryInfo(sAttachPath)
                    ' Attachments kept under FILEROOT\<mailbox> are counted separately from
                    ' messages, so their bytes are added to the reported size.
                    GetSize = GetSize + modDirectory.DirSize(di)
                End If
                Exit Function
            End If
        End If

        ' Fallback result is the disk size of the message folder alone, without attachments.
        Dim sMsgPath As String = getpostofficerootpath() & "\MAILROOT" & "\" & MailboxName
        Dim diTemp As New DirectoryInfo(sMsgPath)
        GetSize = modDirectory.DirSize(diTemp)
    End Function
    ''' <summary>
    ''' Runs GetMailbox with limit info requested and returns the Limit it leaves; GetMailbox's own
    ''' return code is ignored, and an error ends the function with 0.
    ''' </summary>
    Public Function GetQuota() As Long
        On Error GoTo L0
        Limit = -1 : RedirectAddress = "" : RedirectStatus = -1 : Size = -1
        Dim lRet As Long = GetMailbox()
        Return Limit
L0:
    End Function
    ''' <summary>
    ''' Looks up the postoffice root once and caches it in PostofficeRootPath; every MAILROOT and
    ''' FILEROOT path in this class is built from it.
    ''' </summary>
    Private Function GetPostofficeRootPath() As String
        If Len(PostofficeRootPath) > 0 Then Return PostofficeRootPath
        PostofficeRootPath = Common.GetPostofficeRoot(Postoffice)
        Return PostofficeRootPath
    End Function
    ''' <summary>
    ''' Reads the mailbox's DisplayName option (scope "2", key "postoffice/mailbox") from the given
    ''' host and decodes the MIME-encoded UTF-8 text SetDisplayName stores.
    ''' </summary>
    Public Shared Function GetDisplayName(ByVal sMailbox As String, ByVal sPostoffice As String, Optional ByVal sHost As String = "", Optional ByVal oSO As SystemOption = Nothing) As String
        Dim sDisplayName As String = SystemOption.GetSystemOption("2", sPostoffice & "/" & sMailbox, "DisplayName", "", sHost, oSO)
        Return PriraTo.TransferEncoding.DecodeMIMEHeader(sDisplayName, "UTF-8")
    End Function
    Public Function GetDisplayName() As String
        Return GetDisplayName(Me.MailboxName, Me.Postoffice, Me.Host)
    End Function
    ''' <summary>
    ''' Removes the global address list entry found by the mailbox's locator ID and "[mailbox]"
    ''' entry ID; blank name and address with type -1 are passed since only the keys identify the
    ''' entry.
    ''' </summary>
    Public Function RemoveFromDirectory() As Boolean
        ' removes a user from the global address list
        Dim sDLID As String
        Dim sDLEID As String

        sDLID = GetMailboxDLI(Postoffice, MailboxName)
        sDLEID = "[" & MailboxName & "]"

        Dim d As New Directory
        d.Account = Postoffice
        d.DirectoryLocatorID = sDLID
        d.DirectoryEntryID = sDLEID
        d.DisplayName = ""
        d.MailAddress = ""
        d.EntryType = -1

        Return d.RemoveDirectory() = 1
    End Function

    ''' <summary>
    ''' Publishes the mailbox to the global address list, using the same locator and "[mailbox]"
    ''' keys RemoveFromDirectory deletes by; returns False without calling the directory when
    ''' Postoffice or MailboxName is empty.
    ''' </summary>
    Public Function AddToDirectory() As Boolean
        Dim IsSuccess As Boolean = False
        If String.IsNullOrEmpty(Me.Postoffice) = False AndAlso String.IsNullOrEmpty(Me.MailboxName) = False Then
            Dim sDLID As String
            Dim sDLEID As String

            sDLID = GetMailboxDLI(Me.Postoffice, Me.MailboxName)
            sDLEID = "[" & Me.MailboxName & "]"

            Dim d As New Directory
            d.Account = Postoffice
            d.DirectoryLocatorID = sDLID
            d.DirectoryEntryID = sDLEID
            Dim sDisplayName = GetDisplayName()
            ' An unset display name falls back to the mailbox name so the entry never shows blank.
            If String.IsNullOrEmpty(sDisplayName) Then sDisplayName = Me.MailboxName
            d.DisplayName = sDisplayName
            ' The address is wrapped as "[SMTP:address]" using the mailbox's default address.
            d.MailAddress = "[SMTP:" & GetDefaultAddress(Me.Postoffice, Me.MailboxName) & "]"
            d.EntryType = 0

            IsSuccess = d.AddDirectory() = 1
        End If

        Return IsSuccess
    End Function

    ''' <summary>
    ''' Queries the directory through shared filter state: the entry and filter are cleared first so
    ''' earlier filters cannot narrow this lookup, then postoffice and locator ID are set; any
    ''' nonzero result means published.
    ''' </summary>
    Public ReadOnly Property PublishedToDirectory() As Boolean
        Get
            Dim iRet As Integer
            CylaTia.Administration.Directory.DirectoryEntry_Clear()
            CylaTia.Administration.Directory.Directory_ClearFilter()
            CylaTia.Administration.Directory.Directory_SetFilterProperty("POSTOFFICE", Me.Postoffice)
            CylaTia.Administration.Directory.Directory_SetFilterProperty("DLID", Mailbox.GetMailboxDLI(Me.Postoffice, Me.MailboxName))
            iRet = CylaTia.Administration.Directory.Directory_GetEntry()
            PublishedToDirectory = (iRet <> 0)
        End Get
    End Property


    ''' <summary>
    ''' Stores the name MIME-encoded as UTF-8 so non-ASCII text survives in the option store; always
    ''' returns 1 whatever the write does.
    ''' </summary>
    Public Function SetDisplayName(ByVal NewDisplayName As String) As Integer
        NewDisplayName = EncodeMIMEHeader(NewDisplayName, "UTF-8")

        CylaTia.Administration.SystemOption.SetSystemOption(2, Me.Postoffice & "/" & Me.MailboxName, "DisplayName", NewDisplayName, "")
        Return 1
    End Function

    ''' <summary>
    ''' Returns the default address of the given mailbox; Mode does not change the result.
    ''' </summary>
    Public Shared Function GetDefaultSender(ByVal Postoffice As String, ByVal Username As String, Optional ByVal Mode As Integer = 0) As String
        Return CylaTia.Administration.Mailbox.GetDefaultAddress(Postoffice, Username)
    End Function

    Public Function SetCurrentMailbox(ByVal sMailbox As String) As Long
        MailboxName = sMailbox
    End Function

    Public Function GetCurrentMailbox() As String
        Return MailboxName
    End Function

    ''' <summary>
    ''' When folder encoding is on, decodes "&amp;-" to "&amp;" and each "&amp;...-" run through
    ''' BI_B64Decode. Input that breaks the rules (an "&amp;" inside a run, a character that is not
    ''' base64, or a run left open) is returned as given, so decoding a plain name is harmless.
    ''' </summary>
    Public Shared Function RFC3501_DecodeMailbox(ByVal Str As String) As String
        ' RFC3501 Section 5.1.3
        ' all folder names sent to the mailserver encoded in a modified UTF-7.
        ' Any Unicode characters which would normally be encoded in UTF-7
        ' are encoded in a modified aka "RFC 2060 Unicode" format.
        ' All ASCII characters represent themsevlves excepts "&" (wich is "&-" )
        ' Unencodable UTF7 strings return unchanged

        If Not Common.UseFolderEncoding Then Return Str

        Dim sTempString As String = ""
        Dim sDecodeBuffer As String = ""
        Dim c As Integer
        Dim iByte As Integer
        Dim iLen As Long
        Dim bEncoded As Boolean

        iLen = Len(Str)
        bEncoded = False

        For iByte = 1 To Len(Str)
            c = AscW(Mid(Str, iByte, 1))

            If c = 38 Then ' ampersand "&" 
                If bEncoded Then Return Str ' & inside an Unicode section is invalid
                ' Example: "A&-B" yields "A&B"; the index is advanced so the "-" is not read again
                ' as literal text.
                If Mid(Str, iByte + 1, 1) = "-" Then ' ampersand "&-" which represents &
                    sTempString = sTempString & "&"
                    iByte = iByte + 1 ' move past next chsr
                Else ' and ampsen "&xyzzzy-" which is the start of an UCS-2 section
                    bEncoded = True
                End If

            ElseIf bEncoded Then
                If Mid(Str, iByte, 1) = "-" Then ' "-".
                    sTempString = sTempString & BI_B64Decode(sDecodeBuffer)
                    sDecodeBuffer = ""
                    bEncoded = False

                ElseIf IsB64Char(c) Then ' all other B64 valid characters represent themsevles but buffer till "-" is encountered
                    sDecodeBuffer = sDecodeBuffer & Chr(c)

                ElseIf c = 44 Or c = 35 Then ' a "," or "#" substitutes for "/"
                    ' The encoder writes "," or "#" in place of "/", so both are turned back into
                    ' "/" before base64 decoding.
                    sDecodeBuffer = sDecodeBuffer & "/"
                Else
                    Return Str
                End If
            Else
                sTempString = sTempString & ChrW(c)
            End If
        Next

        ' A section that never reached its closing "-" cannot be decoded, so the original string
        ' is kept.
        If bEncoded Then Return Str

        Return sTempString

    End Function

    ''' <summary>
    ''' When folder encoding is on, keeps ASCII as is, writes "&amp;" as "&amp;-", and gathers runs
    ''' of characters above 127 into a buffer that is flushed as "&amp;" + base64 + "-" at the next
    ''' ASCII character or at the end.
    ''' </summary>
    Public Shared Function RFC3501_EncodeMailbox(ByVal Str As String, Optional ByVal bEncodeTrailingCharacters As Boolean = False) As String
        ' RFC3501 Section 5.1.3
        ' all folder names sent to the mailserver encoded in a modified UTF-7.
        ' Any Unicode characters which would normally be encoded in UTF-7
        ' are encoded in a modified aka "RFC 2060 Unicode" format.
        ' All ASCII characters represent themsevlves excepts "&" (wich is "&-" )

        If Not Common.UseFolderEncoding Then Return Str

        Dim sTempString As String = ""
        Dim sEncodeBuffer As String = ""
        Dim c As Integer
        Dim iByte As Integer
        Dim iLen As Long
        Dim bEncoded

        iLen = Str.Length
        bEncoded = False

        For iByte = 1 To iLen
            c = AscW(Str.Chars(iByte - 1))
            ' With bEncodeTrailingCharacters, a final space or "." is encoded as well as non-ASCII
            ' text; e.g. "Notes." ends with an encoded run instead of a literal dot.
            If c = 38 Then ' ampersand "&" - 
                sTempString = sTempString & "&-"
            ElseIf (c > 127) OrElse (bEncodeTrailingCharacters AndAlso ((iByte = iLen) AndAlso ((c = Asc(" ")) OrElse c = Asc(".")))) Then
                ' this character is in an unicode range, record it in binary till next ASCII is encountered
                sEncodeBuffer = sEncodeBuffer & Str.Chars(iByte - 1)
                bEncoded = True
            Else
                If bEncoded Then
                    ' A run closed by a following ASCII character has "/" replaced by ",";
                    ' RFC3501_DecodeMailbox reverses this.
                    sTempString = sTempString & "&" & Replace(BI_B64Encode(sEncodeBuffer), "/", ",") & "-"
                    sEncodeBuffer = ""
                    bEncoded = False
                End If

                sTempString = sTempString & Chr(c)
            End If
        Next

        ' A run still open at the end of the name is flushed here, with "/" replaced by "#" rather
        ' than ","; the decoder accepts either.
        If bEncoded Then sTempString = sTempString & "&" & Replace(BI_B64Encode(sEncodeBuffer), "/", "#") & "-"
        RFC3501_EncodeMailbox = sTempString
    End Function

    ''' <summary>
    ''' Deletes the listed messages from the source folder; returns True only when DeleteMessage
    ''' threw, False when it completed.
    ''' </summary>
    Private Shared Function ActionDeleteMessages(sPostoffice As String, sMailbox As String, sSourceFolder As String, sMessageIds As String) As Boolean
        Dim bBoom As Boolean = False
        Using oM As New Messages.MailMessage
            Try
                oM.Postoffice = sPostoffice
                oM.UserName = sMailbox
                oM.RelativeFolderPath = sSourceFolder
                ' MessageId carries the comma-joined list built by ProcessFolderItems, so every
                ' match is handled in one call.
                oM.MessageId = sMessageIds
                oM.DeleteMessage(False, False)
            Catch ex As Exception
                bBoom = True
            End Try
        End Using
        Return bBoom
    End Function

    ''' <summary>
    ''' Moves messages to a target folder, creating it if needed and, outside Deleted Items,
    ''' rebuilding the source path beneath it. Messages are moved only when the last folder check or
    ''' creation succeeded; the returned flag reports that.
    ''' </summary>
    Private Shared Function ActionMoveMessagesToFolder(sPostoffice As String, sMailbox As String, sSourceFolder As String, sMessageIds As String, sActionTarget As String) As Boolean
        Dim bSuccess As Boolean = True
        Dim sResolvedActionTarget As String = Replace(sActionTarget, "/", "\")

        Dim oM As New Messages.MailMessage()
        Dim sFolderName As String = ""
        oM.Postoffice = sPostoffice
        oM.UserName = sMailbox
        oM.RelativeFolderPath = sSourceFolder
        oM.MessageId = sMessageIds

        ' Soft delete goes to a root-level Deleted Items folder, created as a mail folder if
        ' absent, and the source path is not mirrored there.
        If sActionTarget = "\Deleted Items" Then
            sResolvedActionTarget = sActionTarget
            sFolderName = "Deleted Items"
            If Not Folders.MailFolder.FolderExists(sPostoffice, sMailbox, "", sResolvedActionTarget) Then
                bSuccess = Folders.MailFolder.CreateFolder(sPostoffice, sMailbox, "", "\", sFolderName, "IPF.Note")
            End If
        Else
            Dim sParts() As String = sResolvedActionTarget.Replace("/", "\").Split("\")
            Try
                ' For "\Archive" the split gives "" then "Archive", so index 1 is the top-level
                ' name; a target without a leading slash, such as "Archive", has no index 1 and
                ' falls back to the whole target with backslashes removed.
                sFolderName = sParts(1)
            Catch ex As Exception
                sFolderName = sResolvedActionTarget.Replace("\", "")
            End Try
            If Not Folders.MailFolder.FolderExists(sPostoffice, sMailbox, "", sResolvedActionTarget) Then
                bSuccess = Folders.MailFolder.CreateFolder(sPostoffice, sMailbox, "", "\", sFolderName, "IPF.Note")
            End If

            If bSuccess Then
                ' each part of the target folder needs to exist now, if it already exists then cool, else we need to
                ' try to create it
                Dim sFolder As String
                ' Recreates the source hierarchy under the target: source "Inbox/Clients" with
                ' target "\Archive" checks or creates "\Archive\Inbox" then
                ' "\Archive\Inbox\Clients", and the messages land in the last one.
                For Each sFolder In sSourceFolder.Replace("/", "\").Split("\")
                    If Len(sFolder) > 0 Then
                        If Not Folders.MailFolder.FolderExists(sPostoffice, sMailbox, "", sResolvedActionTarget & "\" & sFolder) Then
                            bSuccess = Folders.MailFolder.CreateFolder(sPostoffice, sMailbox, "", sResolvedActionTarget, sFolder, "IPF.Note")
                        Else
                            bSuccess = True
                        End If

                        ' The target grows by one level per segment so each next folder is created
                        ' inside the one just handled.
                        sResolvedActionTarget = sResolvedActionTarget & "\" & sFolder
                    End If
                Next
            End If
        End If

        If bSuccess Then
            oM.MoveMessage(sResolvedActionTarget)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Lists every message in the source folder, tests each against one criterion, collects
    ''' matching MessageIds into Results, then applies the action to all of them in one call.
    ''' Results is appended to rather than cleared, so pass a fresh instance for each run. Errors
    ''' while testing a row leave that row unmatched.
    ''' </summary>
    Public Shared Function ProcessFolderItems(ByRef Results As ProcessResults,
                                              sMailbox As String,
                                              sPostoffice As String,
                                              sSourceFolder As String,
                                              Action As TargetActions,
                                              sActionTarget As String,
                                              CriteriaOperator As ActionCriteriaOperator,
                                              CriteriaType As ActionCriteriaMode,
                                              dtMaxAge As DateTime,
                                              Optional SizeInKB As Integer = -1,
                                              Optional SkipUnread As Boolean = False,
                                              Optional sTextString As String = "") As Boolean
        Dim oMailbox As New CylaTia.Messages.MailMessages()
        oMailbox.Postoffice = sPostoffice
        oMailbox.UserName = sMailbox
        oMailbox.RelativeFolderPath = sSourceFolder

        Dim oDV As New DataView

        Dim sw As New Stopwatch()
        sw.Start()

        Dim bMatches As Boolean = False

        ' Empty arguments list the whole folder; a Nothing view skips matching, leaving ItemCount
        ' at the current list size.
        oDV = oMailbox.ListMessages("", "")

        If oDV IsNot Nothing Then
            ' One message object is reused for the header checks in Bulk mode, pointed at each row
            ' by setting MessageID.
            Dim oMM As New CylaTia.Messages.MailMessage()
            oMM.Postoffice = oMailbox.Postoffice
            oMM.UserName = oMailbox.Username
            oMailbox.Username = sMailbox
            oMM.RelativeFolderPath = oMailbox.RelativeFolderPath

            For Each oDRV As DataRowView In oDV
                bMatches = False
                Try
                    Select Case CriteriaType
                        Case ActionCriteriaMode.Sender
                            Dim sSender As String = ""
                            Try
                                sSender = oDRV.Item("From")
                            Catch ex As Exception
                                sSender = ""
                            End Try

                            ' VB Like patterns apply (* any run, ? one character, # one digit,
                            ' [..] sets); the default empty pattern matches only an empty sender
                            ' or subject.
                            If sSender Like sTextString Then bMatches = True : Exit Select
                        Case ActionCriteriaMode.Subject
                            Dim sSubject As String = ""
                            Try
                                sSubject = oDRV.Item("Subject")
                            Catch ex As Exception
                                sSubject = ""
                            End Try

                            If sSubject Like sTextString Then bMatches = True
                        Case ActionCriteriaMode.MessageSize
                            Dim iSize As Integer = 0
                            Try
                                iSize = oDRV.Item("Size")
                            Catch ex As Exception
                                iSize = 0
                            End Try
                            ' Size is in bytes and compared in kilobytes, e.g. 2,100,000 bytes is
                            ' about 2050.8 KB and matches when SizeInKB is 2048; with the default
                            ' -1 every message, even size 0, matches.
                            bMatches = (iSize / 1024) > SizeInKB : Exit Select
                        Case ActionCriteriaMode.ReceivedDate
                            Dim sRecived As String = ""
                            Try
                                sRecived = oDRV.Item("Received")
                            Catch ex As Exception
                                sRecived = ""
                            End Try
                            If Not String.IsNullOrEmpty(sRecived) Then
                                ' Only messages received strictly before dtMaxAge match; rows with
                                ' no Received value never match.
                                Dim dtRecieved As DateTime = modTime.UTDateToVBDate(sRecived)
                                bMatches = dtRecieved < dtMaxAge : Exit Select
                            End If
                        Case ActionCriteriaMode.Bulk
                            ' if $IsMailingList or has unsubscribe header
                            Dim bIsMailingList As Boolean = False
                            ' Bulk first looks for the $IsMailingList flag in the row's flags,
                            ' which needs no message read.
                            Try
                                Dim sFlags As String = ""
                                Try
                                    sFlags = oDRV.Item("Flags Status").ToString()
                                    bIsMailingList = Not String.IsNullOrEmpty(sFlags) AndAlso sFlags.Contains("$IsMailingList")
                                Catch ex As Exception
                                    sFlags = ""
                                End Try
                            Catch ex As Exception
                                bIsMailingList = False
                            End Try
                            If bIsMailingList Then
                                bMatches = True : Exit Select
                            End If

                            Try
                                ' Without the flag, the message's headers are checked for
                                ' List-Unsubscribe; any failure in that lookup leaves the row
                                ' unmatched.
                                oMM.MessageID = oDRV.Item("MessageId")
                                bMatches = oMM.HeaderItemExists("List-Unsubscribe:")
                                Exit Select
                            Catch ex As Exception
                                bMatches = False
                            End Try
                    End Select
                Catch ex As Exception
                End Try
                If bMatches Then
                    Results.arrItems.Add(oDRV.Item("MessageId"))
                End If
            Next
        End If

        sw.Stop()
        Results.ItemCount = Results.arrItems.Count

        ' perform the action
        If Not Action = TargetActions.Calculate AndAlso Results.arrItems.Count > 0 Then
            ' Every action gets the full comma-joined list of matched ids from this run.
            Select Case Action
                Case TargetActions.SoftDelete
                    ActionMoveMessagesToFolder(sPostoffice, sMailbox, sSourceFolder, String.Join(",", Results.arrItems.ToArray), "\Deleted Items")
                Case TargetActions.Delete
                    ActionDeleteMessages(sPostoffice, sMailbox, sSourceFolder, String.Join(",", Results.arrItems.ToArray))
                Case TargetActions.Move
                    ' Archive and Move take the same path: the target's "/" become "\" and the
                    ' source hierarchy is rebuilt under it.
                    ActionMoveMessagesToFolder(sPostoffice, sMailbox, sSourceFolder, String.Join(",", Results.arrItems.ToArray), Replace(sActionTarget, "/", "\"))
                Case TargetActions.Archive
                    ActionMoveMessagesToFolder(sPostoffice, sMailbox, sSourceFolder, String.Join(",", Results.arrItems.ToArray), Replace(sActionTarget, "/", "\"))
            End Select
        End If
        ' Always returns True; the helpers' success flags are not passed back, so callers learn
        ' the outcome only through Results.
        Return True
    End Function

End Class
