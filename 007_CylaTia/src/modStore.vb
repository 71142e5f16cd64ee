' Keeps the on-disk metadata of a mailbox store. Each folder has an _index.xml that lists its
' message and contact files, each with a UID and values read from the file's headers or card.
' Marker files signal, by their presence or last-write time, that a folder or a mailbox's folder
' list is out of date. UpdateIndexCache turns an ITEM-ADD, ITEM-DEL or ITEM-MOD request into a
' folder directory, hands it to EditFolderIndex and, when the registry allows, broadcasts the
' change through Connections.Notify. EditFolderIndex, ScanFolders and ScanContacts share one
' order: take the folder's in-process lock from mIndexLocks, load the XML, edit it, save it, then
' release the lock in a Finally block.
Option Strict Off
Option Explicit On

Imports PriraTo.TransferEncoding
Imports System.Text
Imports CylaTia.Administration
Imports CylaTia.Connections


Public Module modStore

    Private Const MailboxFoldersUpDateTimeStampFile As String = "_CHANGE.NFY" ' Name of file used to flag that mailbox folders are dirty

    ''' <summary>
    ''' VBFixedString and ByValTStr give every string field a fixed inline length, so the structure
    ''' has a fixed layout that native code can read and fill in place.
    ''' </summary>
    Public Structure ISTOREFOLDERTYPE
        <VBFixedString(512), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=512)> _
        Public Mailbox As String
        <VBFixedString(512), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=512)> _
        Public Postoffice As String
        <VBFixedString(1024), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=1024)> _
        Public RelativeFolderPath As String
        <VBFixedString(512), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=512)> _
        Public FolderName As String
        Public FolderSize As Integer
        Public TotalUnReadMessages As Integer
        Public TotalNewMessages As Integer
        Public TotalMessages As Integer
    End Structure

    ''' <summary>
    ''' Passed by reference to MessagesFindFirst and MessagesFindNext below, which fill it in place.
    ''' </summary>
    Public Structure IMESSAGEFILETYPE
        <VBFixedString(1024), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=1024)> _
        Public FolderPath As String
        Public MessageSize As Integer
        Public MessageDateTime As Integer
        <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> _
        Public MessageID As String
    End Structure

    ''' <summary>
    ''' Passed by reference to the CommandMessage functions below. Recipients is reserved at 24000
    ''' characters, which makes this by far the largest of the structures.
    ''' </summary>
    Public Structure IMESSAGECONTROLTYPE
        <VBFixedString(1024), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=1024)> _
        Public FolderPath As String
        <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> _
        Public ComputerName As String
        <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> _
        Public DomainName As String
        <VBFixedString(24000), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=24000)> _
        Public Recipients As String
        <VBFixedString(512), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=512)> _
        Public MsgSender As String

        Public TimeAcquired As Integer
        Public NextSendTime As Integer
        <VBFixedString(64), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=64)> _
        Public MessageID As String
        Public NumRetries As Integer
        Public CurrentState As Integer
        <VBFixedString(32), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=32)> _
        Public Priority As String
        <VBFixedString(16), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public Status As String

    End Structure

    ''' <summary>
    ''' Passed by reference to the Folder functions below; FolderEdit takes a source and a target
    ''' copy.
    ''' </summary>
    Public Structure IFOLDERTYPE
        <VBFixedString(1024), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=1024)> _
        Public ParentFolderPath As String
        <VBFixedString(512), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=512)> _
        Public FolderName As String
        Public FolderSize As Integer
    End Structure

    ' Used to determine current locking mode of Index file that is being "blocked"
    Public Const ME_IDX_LOCKMODE_DISCRETE As Long = 0
    Public Const ME_IDX_LOCKMODE_HOLD As Long = 1
    Public Const ME_IDX_LOCKMODE_PARENT As Long = 99

    ''' <summary>
    ''' Starting capacity of the buffer handed to the kernel32 GetShortPathName.
    ''' </summary>
    Private Const MAX_PATH_LENGTH As Integer = 260

    ''' <summary>
    ''' -1 means the registry has not been read yet; UseNotificationProvider replaces it with the
    ''' stored value on its first call.
    ''' </summary>
    Private mUseNotificationProvider As Long = -1

    ''' <summary>
    ''' Auto lets the marshaller pick the ANSI or Unicode entry point; the return value is a
    ''' character count, not a success flag.
    ''' </summary>
    Private Declare Auto Function GetShortPathName Lib "kernel32" Alias "GetShortPathName" (ByVal lpszLongPath As String, ByVal lpszShortPath As System.Text.StringBuilder, ByVal cchBuffer As Integer) As Integer

    ''' <summary>
    ''' Reads the registry only once per process. The default is 1, so notifications are on unless
    ''' the value says otherwise, and any stored value other than 1 turns them off.
    ''' </summary>
    Private Function UseNotificationProvider() As Boolean
        If mUseNotificationProvider = -1 Then
            mUseNotificationProvider = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Notification Mode", 1, "")
        End If
        UseNotificationProvider = mUseNotificationProvider = 1
    End Function

    ''' <summary>
    ''' Overloads the kernel32 declaration by parameter count: this one-argument form calls the
    ''' three-argument API and returns the short (8.3) form of the path.
    ''' </summary>
    Public Function GetShortPathName(ByVal LongPath As String) As String
        Dim lBufferLen As Integer
        Dim sBuffer As New Text.StringBuilder(MAX_PATH_LENGTH)

        lBufferLen = GetShortPathName(LongPath, sBuffer, sBuffer.Capacity)
        ' When the buffer is too small, the API returns the length it needs (terminating null
        ' included), so a return above the capacity means retry with a larger buffer. A return of
        ' 0 means failure and skips the loop, leaving the buffer empty.
        Do While lBufferLen > sBuffer.Capacity
            sBuffer = New Text.StringBuilder(MAX_PATH_LENGTH * 2)
            lBufferLen = GetShortPathName(LongPath, sBuffer, sBuffer.Capacity)
        Loop

        Return sBuffer.ToString()
    End Function

    ''' <summary>
    ''' Returns RelativeFolderPath in short form. The whole physical path is shortened and the
    ''' mailbox segment is cut off again, so the result can be joined to a mailbox path just like
    ''' the long form.
    ''' </summary>
    Public Function GetShortRelativePath(ByVal Postoffice As String, ByVal Username As String, ByVal RelativeFolderPath As String) As String
        Dim sFullFolderPath As String
        Dim sShortFullFolderPath As String

        Dim lIdx As Integer

        sFullFolderPath = Common.GetPostofficeRoot(Postoffice) & "\MAILROOT\" & Username & RelativeFolderPath
        sShortFullFolderPath = GetShortPathName(sFullFolderPath)

        ' The offsets are searched in the shortened string, because the mailbox name itself may
        ' also have been shortened and changed length.
        lIdx = InStr(sShortFullFolderPath, "\MAILROOT\", CompareMethod.Text)
        ' Example: short path "D:\PO\MAILROOT\jo\INBOXU~1". "\MAILROOT\" starts at 6, so the
        ' search starts at 16, finds the backslash at 18, and the result is "\INBOXU~1".
        lIdx = InStr(lIdx + Len("\MAILROOT\"), sShortFullFolderPath, "\", CompareMethod.Text)
        If lIdx <> 0 Then
            GetShortRelativePath = Mid(sShortFullFolderPath, lIdx)
        Else
            ' Reached when the API failed, for example because the folder does not exist. The
            ' short path is then empty, both InStr calls give 0, and the caller's long path is
            ' kept.
            GetShortRelativePath = RelativeFolderPath
        End If
    End Function

    ''' <summary>
    ''' Registry default 0, meaning disabled. Callers treat any non-zero value as enabled.
    ''' </summary>
    Public Function IndexFilesEnabled() As Integer
        Dim IFE As Integer
        IFE = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Index Files Enabled", 0, "")
        IndexFilesEnabled = IFE
    End Function


    ''' <summary>
    ''' Direct edits of a folder's _index.xml: Folder is relative to the mailbox (or \PUBLIC\...), MessageID
    ''' one item file or a comma-separated list of them.
    ''' </summary>
    Public Function Direct_StoreIndex_UpdateItem(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Folder As String, ByVal MessageID As String, ByVal Data As String) As Integer
        ' Mode 0 of EditFolderIndex: Data is a list of "+FLAG" and "-FLAG" changes applied to
        ' existing entries only.
        Return EditFolderIndex(IndexFolderPath(Postoffice, Mailbox, Folder), MessageID, Data, 0)
    End Function
    ''' <summary>
    ''' Native counterpart without flags; the managed InsertItemEx below does not call it.
    ''' </summary>
    Public Declare Function Direct_StoreIndex_InsertItem Lib "MEAISP.DLL" (ByVal Postoffice As String, ByVal Mailbox As String, ByVal Folder As String, ByVal MessageID As String) As Integer
    ''' <summary>
    ''' Mode 1 of EditFolderIndex: entries are created or refreshed from the message files, and
    ''' Flags replaces their FLAGSTATUS.
    ''' </summary>
    Public Function Direct_StoreIndex_InsertItemEx(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Folder As String, ByVal MessageID As String, ByVal Flags As String) As Integer
        Return EditFolderIndex(IndexFolderPath(Postoffice, Mailbox, Folder), MessageID, Flags, 1)
    End Function
    ''' <summary>
    ''' Mode -1 of EditFolderIndex: entries are removed, and no Data is used.
    ''' </summary>
    Public Function Direct_StoreIndex_RemoveItem(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Folder As String, ByVal MessageID As String) As Integer
        Return EditFolderIndex(IndexFolderPath(Postoffice, Mailbox, Folder), MessageID, "", -1)
    End Function
    Public Declare Function StoreFolder_CreateFolderIndex Lib "MEAISP.DLL" (ByVal PhysicalPath As String, ByVal bIsMailboxRoot As Boolean) As Integer

    ''' <summary>
    ''' One lock object per block file name, compared case-insensitively. Entries are added but
    ''' never removed in this module, so each folder's lock lives for the life of the process.
    ''' </summary>
    Private ReadOnly mIndexLocks As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Takes the lock of a folder's index, named by its _index.blk file: one thread at a time (re-entrant). 1 once held.</summary>
    Public Function WaitForAccessToIndexFileEx(ByVal BlockFileName As String, ByVal LockMode As Integer, ByRef hBlockFile As IntPtr) As Integer
        Dim oLock As Object = Nothing
        SyncLock mIndexLocks
            ' The dictionary lock is held only while the per-folder object is looked up or
            ' created; the wait for that object happens outside it.
            If Not mIndexLocks.TryGetValue(BlockFileName, oLock) Then
                oLock = New Object
                mIndexLocks.Add(BlockFileName, oLock)
            End If
        End SyncLock
        ' Waits at most 10000 ms, that is 10 seconds, for another thread to release the folder.
        If Not Threading.Monitor.TryEnter(oLock, 10000) Then Return 0
        ' Every successful call allocates its own GCHandle. A re-entrant caller therefore gets a
        ' separate handle, which needs its own UnBlockIndexFileAccessEx call.
        hBlockFile = Runtime.InteropServices.GCHandle.ToIntPtr(Runtime.InteropServices.GCHandle.Alloc(oLock))
        Return 1
    End Function
    ''' <summary>
    ''' Must run on the thread that took the lock, because Monitor.Exit throws if the current thread
    ''' does not own the monitor.
    ''' </summary>
    Public Function UnBlockIndexFileAccessEx(ByVal BlockFileName As String, ByVal LockMode As Integer, ByRef hBlockFile As IntPtr) As Integer
        ' A zero handle means the lock was never taken, so nothing is exited.
        If hBlockFile = IntPtr.Zero Then Return 0
        Dim h As Runtime.InteropServices.GCHandle = Runtime.InteropServices.GCHandle.FromIntPtr(hBlockFile)
        Threading.Monitor.Exit(h.Target)
        h.Free()
        ' Zeroing the caller's handle makes a second release of the same handle return 0 instead
        ' of exiting the monitor twice.
        hBlockFile = IntPtr.Zero
        Return 1
    End Function

    ''' <summary>The directory of a mailbox folder (\PUBLIC\... under PUBROOT).</summary>
    Private Function IndexFolderPath(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Folder As String) As String
        ' Forward slashes from clients are turned into Windows separators before the path is
        ' matched or joined.
        Folder = Replace(Folder, "/", "\")
        ' A folder starting with "\PUBLIC" (any case) maps to the public root: Mid from 8 drops
        ' those seven characters. Example: "\PUBLIC\News" gives root & "\PUBROOT\News".
        If InStr(1, Folder, "\PUBLIC", CompareMethod.Text) = 1 Then Return GetPostofficeRootPath(Postoffice) & "\PUBROOT" & Mid(Folder, 8)
        ' Folder is expected to begin with a backslash, since it is appended straight after the
        ' mailbox name.
        Return GetPostofficeRootPath(Postoffice) & "\MAILROOT\" & Mailbox & Folder
    End Function

    ''' <summary>
    ''' Adds (Mode 1, Data its flags), updates (Mode 0, Data "+FLAG,-FLAG" changes of FLAGSTATUS) or removes
    ''' (Mode -1) the comma-separated MessageIDs in the folder's _index.xml. 1 when one was done.
    ''' </summary>
    Private Function EditFolderIndex(ByVal FolderPath As String, ByVal MessageIDs As String, ByVal Data As String, ByVal Mode As Integer) As Integer
        Dim h As IntPtr
        ' A folder with no index is scanned first. ScanFolders takes and releases the same lock
        ' itself, before this method takes it below.
        If Not System.IO.File.Exists(FolderPath & "\_index.xml") Then ScanFolders(FolderPath, False, False)
        ' If the lock cannot be had within its timeout, the index is left untouched and the result
        ' is 0.
        If WaitForAccessToIndexFileEx(FolderPath & "\_index.blk", ME_IDX_LOCKMODE_DISCRETE, h) <> 1 Then Return 0
        Try
            Dim doc As Xml.XmlDocument = LoadFolderIndex(FolderPath)
            Dim iDone As Integer = 0
            ' IDs are trimmed one by one. An empty MessageIDs still yields one empty ID, which
            ' matches nothing.
            For Each sId As String In Split(MessageIDs, ",")
                Dim e As Xml.XmlElement = FindIndexElement(doc, Trim(sId))
                If Mode = -1 Then
                    ' FindIndexElement skips entries whose UID starts with "-", so only live
                    ' entries can be removed.
                    If e IsNot Nothing Then e.ParentNode.RemoveChild(e) : iDone += 1
                ElseIf Mode = 1 Then
                    ' An existing entry is refreshed in place and keeps its UID; a missing one
                    ' gets the next UID. If the file is absent, nothing is added and nothing is
                    ' counted.
                    If SetIndexElement(doc, FolderPath, Trim(sId), e) Then
                        ' In this mode Data replaces the whole flag list rather than being merged
                        ' into it.
                        e.Item("FLAGSTATUS").InnerText = Trim(Data)
                        iDone += 1
                    End If
                ElseIf e IsNot Nothing Then
                    Dim lstFlags As New List(Of String)(Split(e.Item("FLAGSTATUS").InnerText, " "))
                    ' Runs of spaces in the stored flags would otherwise leave empty tokens in the
                    ' list.
                    lstFlags.RemoveAll(Function(x) x = "")
                    For Each sChange As String In Split(Data, ",")
                        sChange = Trim(sChange)
                        ' A change needs a sign character plus at least one flag character;
                        ' anything shorter is skipped.
                        If sChange.Length < 2 Then Continue For
                        Dim sFlag As String = Mid(sChange, 2)
                        ' Names without "$" become system flags: "+seen" gives "\Seen" and
                        ' "-flagged" gives "\Flagged". Keywords such as "$Label1" are kept as
                        ' written.
                        If Left(sFlag, 1) <> "$" Then sFlag = "\" & StrConv(sFlag, VbStrConv.ProperCase)
                        ' The old copy is removed first, compared case-insensitively, so adding a
                        ' flag never duplicates it. Any first character other than "+" therefore
                        ' acts as a removal.
                        lstFlags.RemoveAll(Function(x) String.Equals(x, sFlag, StringComparison.OrdinalIgnoreCase))
                        If Left(sChange, 1) = "+" Then lstFlags.Add(sFlag)
                    Next
                    e.Item("FLAGSTATUS").InnerText = String.Join(" ", lstFlags.ToArray())
                    ' READ mirrors the final flag list: "1" exactly when "\Seen" is present after
                    ' all changes.
                    e.Item("READ").InnerText = If(lstFlags.Contains("\Seen"), "1", "0")
                    iDone += 1
                End If
            Next
            ' The file is written even when no ID matched; only the return value reflects whether
            ' anything was done.
            SaveFolderIndex(doc, FolderPath)
            Return If(iDone > 0, 1, 0)
        Catch ex As Exception
            Return 0
        Finally
            UnBlockIndexFileAccessEx(FolderPath & "\_index.blk", ME_IDX_LOCKMODE_DISCRETE, h)
        End Try
    End Function

    Private Function LoadFolderIndex(ByVal FolderPath As String) As Xml.XmlDocument
        Dim doc As New Xml.XmlDocument
        ' A missing or malformed file is not an error here: the caller simply starts from an empty
        ' document.
        Try
            doc.Load(FolderPath & "\_index.xml")
        Catch ex As Exception
            doc = New Xml.XmlDocument
        End Try
        ' The root element is named BASEELEMENT; FindIndexElement and ScanFolders look for ELEMENT
        ' children under it.
        If doc.DocumentElement Is Nothing Then doc.AppendChild(doc.CreateElement("BASEELEMENT"))
        ' A missing, empty or one-character LASTUID is reset so that NewIndexElement always has
        ' hex digits after the leading character to parse.
        If doc.DocumentElement.GetAttribute("LASTUID").Length < 2 Then doc.DocumentElement.SetAttribute("LASTUID", "x00000000")
        Return doc
    End Function

    ''' <summary>Adds the element of item ID with the next UID (LASTUID goes up by one).</summary>
    Private Function NewIndexElement(ByVal doc As Xml.XmlDocument, ByVal ID As String) As Xml.XmlElement
        ' The first character of LASTUID is skipped, and the rest is read as hex. Example:
        ' "x0000001F" gives 31, and the new UID is 32.
        Dim iLast As Integer = Convert.ToInt32(Mid(doc.DocumentElement.GetAttribute("LASTUID"), 2), 16) + 1
        ' Stored back as "x" plus eight uppercase hex digits ("x00000020"), while the element's
        ' UID attribute below holds the decimal text "32".
        doc.DocumentElement.SetAttribute("LASTUID", "x" & iLast.ToString("X8"))
        Dim e As Xml.XmlElement = doc.CreateElement("ELEMENT")
        e.SetAttribute("ID", ID)
        e.SetAttribute("UID", CStr(iLast))
        Return doc.DocumentElement.AppendChild(e)
    End Function

    Friend Function FindIndexElement(ByVal doc As Xml.XmlDocument, ByVal MessageID As String) As Xml.XmlElement
        For Each e As Xml.XmlElement In doc.DocumentElement.SelectNodes("ELEMENT")
            ' Only direct ELEMENT children of the root are searched; the first one whose ID
            ' matches case-insensitively and whose UID does not start with "-" wins.
            If String.Equals(e.GetAttribute("ID"), MessageID, StringComparison.OrdinalIgnoreCase) AndAlso Not e.GetAttribute("UID").StartsWith("-") Then Return e
        Next
        Return Nothing
    End Function

    ''' <summary>Writes the index as the store keeps it: no XML declaration, so that it begins &lt;BASEELEMENT LASTUID="x" and 8 hex digits.</summary>
    Private Sub SaveFolderIndex(ByVal doc As Xml.XmlDocument, ByVal FolderPath As String)
        ' UTF-8 without a byte-order mark, indented, no declaration. The existing file is
        ' overwritten, which also updates the last-write time that GetIndexTimeStamp reports.
        Dim oSettings As New Xml.XmlWriterSettings With {.OmitXmlDeclaration = True, .Indent = True, .Encoding = New UTF8Encoding(False)}
        Using w As Xml.XmlWriter = Xml.XmlWriter.Create(FolderPath & "\_index.xml", oSettings)
            doc.Save(w)
        End Using
    End Sub

    ''' <summary>
    ''' Fills the index element of message file MessageID from the file's headers, adding it with the next
    ''' UID when e is Nothing. False when there is no such file.
    ''' </summary>
    Private Function SetIndexElement(ByVal doc As Xml.XmlDocument, ByVal FolderPath As String, ByVal MessageID As String, ByRef e As Xml.XmlElement) As Boolean
        ' The name must be non-empty and free of invalid file-name characters, path separators
        ' included, so the file is always looked up directly inside FolderPath.
        If MessageID = "" OrElse MessageID.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 Then Return False
        Dim fi As New System.IO.FileInfo(FolderPath & "\" & MessageID)
        If Not fi.Exists Then Return False
        Dim dHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim sName As String = ""
        ' ISO-8859-1 (code page 28591) maps every byte to one character, so 8-bit header bytes can
        ' be read without a decoding error.
        Using r As New System.IO.StreamReader(fi.FullName, Encoding.GetEncoding(28591))
            Dim sLine As String = r.ReadLine()
            ' Reading stops at the first empty line, which ends the header block, or at end of
            ' file; the body is never read.
            Do While Not String.IsNullOrEmpty(sLine)
                ' A line starting with a space or tab continues the previous header and is
                ' appended after a single space, unless that header was a skipped duplicate.
                If (sLine.StartsWith(" ") OrElse sLine.StartsWith(vbTab)) AndAlso sName <> "" Then
                    dHeaders(sName) &= " " & sLine.Trim()
                ElseIf sLine.IndexOf(":"c) > 0 Then
                    sName = sLine.Substring(0, sLine.IndexOf(":"c)).Trim()
                    ' The first occurrence of a header name wins. A repeat clears sName, so its
                    ' continuation lines are dropped too; of several Received headers, only the
                    ' topmost is used.
                    If dHeaders.ContainsKey(sName) Then sName = "" Else dHeaders(sName) = sLine.Substring(sLine.IndexOf(":"c) + 1).Trim()
                End If
                sLine = r.ReadLine()
            Loop
        End Using
        ' Absent headers read as "", so every value below is a string, never Nothing.
        Dim H As Func(Of String, String) = Function(n) If(dHeaders.ContainsKey(n), dHeaders(n), "")
        If e Is Nothing Then e = NewIndexElement(doc, fi.Name)
        ' The delivery date is the one after the ";" of the first Received header, else the Date header, else the file's.
        Dim sReceived As String = ""
        ' The delivery time is taken from the text after the last ";" of the first Received
        ' header. If that does not convert, the Date header is tried next, then the file's UTC
        ' write time.
        If InStr(H("Received"), ";") > 0 Then sReceived = ConvertMimeDateToUTDate(Trim(Mid(H("Received"), InStrRev(H("Received"), ";") + 1)))
        If sReceived = "" Then sReceived = ConvertMimeDateToUTDate(H("Date"))
        If sReceived = "" Then sReceived = fi.LastWriteTimeUtc.ToString("yyyy-MM-ddTHH:mm:ss")
        ' Only the first character of X-Priority is used, so "2 (High)" gives "2". Without that
        ' header, Importance high gives "1", low gives "5" and anything else "3".
        Dim sImportance As String = Left(H("X-Priority"), 1)
        If sImportance = "" Then sImportance = If(LCase(H("Importance")) = "high", "1", If(LCase(H("Importance")) = "low", "5", "3"))
        ' FLAGSTATUS is paired with Nothing, so its child is created when missing but keeps its
        ' text. This is how flags survive a rescan. ATTACHMENTS holds "True" or "False".
        Dim sValues(,) As String = {{"MODIFIEDDATE", fi.LastWriteTimeUtc.ToString("yyyy-MM-ddTHH:mm:ss")}, {"MESSAGEDATE", ConvertMimeDateToUTDate(H("Date"))},
            {"IMPORTANCE", sImportance}, {"FLAGSTATUS", Nothing}, {"ATTACHMENTS", CStr(LCase(H("Content-Type")).StartsWith("multipart/mixed"))},
            {"FROM", H("From")}, {"TO", H("To")}, {"CC", H("Cc")}, {"SUBJECT", H("Subject")}, {"RECEIVED", sReceived}, {"READ", If(H("X-Read") = "1", "1", "0")},
            {"STATE", "0"}, {"SIZE", CStr(fi.Length)}, {"CLASS", H("Content-Class")}, {"SENSITIVITY", "0"}, {"CATEGORIES", H("Keywords")}}
        For i As Integer = 0 To sValues.GetUpperBound(0)
            Dim p As Xml.XmlElement = e.Item(sValues(i, 0))
            ' Missing children are appended. Children not named in the table are left alone.
            If p Is Nothing Then p = e.AppendChild(doc.CreateElement(sValues(i, 0)))
            If sValues(i, 1) IsNot Nothing Then p.InnerText = sValues(i, 1)
        Next
        Return True
    End Function


    ''' <summary>
    ''' Returns 0 when index files are enabled, the folder's _index.xml exists and no _CHANGE.DTY
    ''' marker is present. A missing index, a marker, or disabled index files all give 1.
    ''' </summary>
    Public Function FolderIsDirty(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String) As Integer
        On Error Resume Next
        Dim lRetVal As Integer
        Dim lLastWrite As Integer
        Dim sChangeFlagFile As String

        ' if index files are not being used as our cache mechanism, then lets return false ("not dirty")
        ' (prevents further activity in terms of looking for change flag file folder does not exist)
        ' We know if the folder is created then the change flag is initially set
        lRetVal = 1

        ' Any non-zero registry value counts as enabled here.
        If IndexFilesEnabled() Then

            If Len(Dir(GetPostofficeRootPath(Postoffice) & "\MAILROOT\" & UserName & RelativeFolderPath & "\" & "_index.xml")) <= 0 Then
                lRetVal = 1
            Else
                sChangeFlagFile = GetPostofficeRootPath(Postoffice) & "\MAILROOT\" & UserName & RelativeFolderPath & "\" & "_CHANGE.DTY"
                If Len(Dir(sChangeFlagFile)) > 0 Then
                    lRetVal = 1
                Else
                    lRetVal = 0
                End If
            End If
        End If
        FolderIsDirty = lRetVal
    End Function

    Public Function UpdateIndexCache(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String, _
                                        ByVal Action As String, ByVal MessageList As String, ByVal Data As String, Optional ByVal Protocol As String = "WEBMAIL") As Long
        Dim lTempAnswer As Long = 0
        Dim lDelSent As Integer
        Dim lAddSent As Integer
        Dim lModSent As Integer

        ' When HasExtendedChars reports such characters, the short form of the path is used both
        ' for the index edit and for the notification.
        If HasExtendedChars(RelativeFolderPath) Then
            RelativeFolderPath = GetShortRelativePath(Postoffice, UserName, RelativeFolderPath)
        End If
        ' An Action other than the three below edits nothing and returns 0.
        Select Case Action

            Case "ITEM-ADD"

                lTempAnswer = Direct_StoreIndex_InsertItemEx(Postoffice, UserName, RelativeFolderPath, MessageList, Data)

                ' Add and delete notifications go out whenever notifications are enabled, whatever
                ' the index edit returned.
                If UseNotificationProvider Then

                    Dim oNotify As New Connections.Notify()

                    Dim sNotificationMessage As String
                    sNotificationMessage = oNotify.BuildGenericResponseHeader("ADD", "MSG", Postoffice, UserName, RelativeFolderPath, "", oNotify.FormatDelimitedMessageList(MessageList, ","))

                    lAddSent = oNotify.SendToAllClients(Postoffice, UserName, RelativeFolderPath, Protocol, sNotificationMessage, sNotificationMessage.Length)
                End If
            Case "ITEM-DEL"
                lTempAnswer = Direct_StoreIndex_RemoveItem(Postoffice, UserName, RelativeFolderPath, MessageList)

                If UseNotificationProvider Then

                    Dim oNotify As New Connections.Notify()
                    Dim sNotificationMessage As String
                    sNotificationMessage = oNotify.BuildGenericResponseHeader("DEL", "MSG", Postoffice, UserName, RelativeFolderPath, "", oNotify.FormatDelimitedMessageList(MessageList, ","))

                    lDelSent = oNotify.SendToAllClients(Postoffice, UserName, RelativeFolderPath, Protocol, sNotificationMessage, sNotificationMessage.Length)
                End If

            Case "ITEM-MOD"
                lTempAnswer = Direct_StoreIndex_UpdateItem(Postoffice, UserName, RelativeFolderPath, MessageList, Data)

                ' A modify notification is sent only when the update succeeded, and it carries the
                ' flag changes in Data.
                If lTempAnswer = 1 AndAlso UseNotificationProvider Then

                    Dim oNotify As New Connections.Notify()
                    Dim sNotificationMessage As String
                    sNotificationMessage = oNotify.BuildGenericResponseHeader("MOD", "MSG", Postoffice, UserName, RelativeFolderPath, Data, oNotify.FormatDelimitedMessageList(MessageList, ","))

                    lModSent = oNotify.SendToAllClients(Postoffice, UserName, RelativeFolderPath, Protocol, sNotificationMessage, sNotificationMessage.Length)
                End If

        End Select

        ' The index edit result alone is returned; the number from SendToAllClients does not
        ' affect it.
        UpdateIndexCache = lTempAnswer
    End Function

    Public Function GetIndexTimeStamp(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String) As Integer
        Dim lRetVal As Integer
        Dim sFileName As String
        Dim myDateLastWrite As System.DateTime

        sFileName = GetPostofficeRootPath(Postoffice) & "\MAILROOT\" & UserName & RelativeFolderPath & "\" & "_index.xml"

        Try
            myDateLastWrite = System.IO.File.GetLastWriteTimeUtc(sFileName)
            ' Seconds since the Unix epoch of the index file's UTC last write; any exception
            ' yields 0.
            lRetVal = DateDiff(DateInterval.Second, New DateTime(1970, 1, 1, 0, 0, 0), myDateLastWrite)
        Catch ex As Exception
            Return 0
        End Try

        GetIndexTimeStamp = lRetVal
    End Function


    Public Function MarkFolderAsClean(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String) As Integer
        Dim lRetVal As Integer
        Dim sChangeFlagFile As String = ""  ' Change flag file for local folder

        sChangeFlagFile = GetPostofficeRootPath(Postoffice) & "\MAILROOT\" & UserName & RelativeFolderPath & "\" & "_CHANGE.DTY"

        ' Lets just try and delete the change flag file IF it exists and then lets
        ' move on
        If IsWithinMailbox(Postoffice, UserName, sChangeFlagFile) AndAlso System.IO.File.Exists(sChangeFlagFile) Then
            ' Supress error handler
            Try
                System.IO.File.Delete(sChangeFlagFile)
            Catch ex As Exception
            End Try
        End If

        MarkFolderAsClean = lRetVal
    End Function

    ''' <summary>
    ''' Deletes the mailbox's _DIRSIZE.TMP. Returns 1 when it is gone or was never there, and 0 when
    ''' the path is outside the mailbox or the delete throws.
    ''' </summary>
    Public Function UpdateMailboxMetrics(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String) As Integer
        UpdateMailboxMetrics = 1

        Try

            Dim sMBMetricsPath As String
            sMBMetricsPath = GetPostofficeRootPath(Postoffice) & "\MAILROOT\" & UserName & "\_DIRSIZE.TMP"

            If Not IsWithinMailbox(Postoffice, UserName, sMBMetricsPath) Then
                Return 0
            End If

            If System.IO.File.Exists(sMBMetricsPath) Then
                System.IO.File.Delete(sMBMetricsPath)
            End If

        Catch ex As Exception

            UpdateMailboxMetrics = 0

        End Try

    End Function

    Public Function MakeFolderDirty(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String) As Integer
        On Error Resume Next
        Dim lRetVal As Integer
        Dim sLocalChangeFlagFilePath As String              ' Path of change flag file for this particular folder
        Dim nFileHandle As Short = 0                        ' Handle (number) for change flag file

        ' This replaces the Resume Next above, so from here on errors jump to ErrorHandler.
        On Error GoTo ErrorHandler

        ' Set change flag file name/path
        sLocalChangeFlagFilePath = GetPostofficeRootPath(Postoffice) & "\MAILROOT\" & UserName & RelativeFolderPath & "\" & "_CHANGE.DTY"
        ' A path that resolves outside the user's mailbox raises error 75, which becomes the
        ' return value.
        If Not IsWithinMailbox(Postoffice, UserName, sLocalChangeFlagFilePath) Then
            Err.Raise(75)
        End If

        ' As the index file is now a logical part of the local mailbox store, it
        ' is reasonable to move it across to the new folder AS WELL to help "heal"
        ' corrupted catalogues. We just create a stub folder for it to set the
        ' index file as currupt along with the folder.
        '
        ' This way, we dont have to process a "Healing status indicator"
        ' during Mail Consolidation and it heals the catalogue naturally.
        nFileHandle = FreeFile()
        ' Output mode creates the marker or truncates an existing one. Only its presence matters
        ' to FolderIsDirty and MarkFolderAsClean, not the text written.
        FileOpen(nFileHandle, sLocalChangeFlagFilePath, OpenMode.Output)
        PrintLine(nFileHandle, "This file denotes that this folder is out of date")

        FileClose(nFileHandle)

        MakeFolderDirty = 0
        Exit Function

ErrorHandler:
        lRetVal = Err.Number
        On Error Resume Next

        ' The handle is closed only if FreeFile got as far as giving one.
        If nFileHandle > 0 Then
            FileClose(nFileHandle)
        End If

        ' 0 on success, otherwise the VB error number.
        MakeFolderDirty = lRetVal
    End Function

    ''' <summary>
    ''' Same marker as MakeFolderDirty, but for an already-built directory path, with or without a
    ''' trailing backslash. The path is not passed through IsWithinMailbox.
    ''' </summary>
    Public Function MakeFolderPathDirty(ByVal FullFolderPath As String) As Long
        Dim lRetVal As Long
        Dim FileHandle As Integer = 0
        Dim ChangeFlagFile As String

        On Error GoTo ErrorHandler

        Dim sFolderPath As String
        If Right(FullFolderPath, 1) = "\" Then
            sFolderPath = FullFolderPath & "_CHANGE.DTY"
        Else
            sFolderPath = FullFolderPath & "\_CHANGE.DTY"
        End If
        ' Set change flag file name/path
        ChangeFlagFile = sFolderPath
        ' As the index file is now a logical part of the local mailbox store, it
        ' is reasonable to move it across to the new folder AS WELL to help "heal"
        ' corrupted catalogues. We just create a stub folder for it to set the
        ' index file as currupt along with the folder.
        '
        ' This way, we dont have to process a "Healing status indicator"
        ' during Mail Consolidation and it heals the catalogue naturally.
        FileHandle = FreeFile()
        FileOpen(FileHandle, ChangeFlagFile, OpenMode.Output)
        PrintLine(FileHandle, "This file denotes that this folder is out of date")

        FileClose(FileHandle)

        MakeFolderPathDirty = 0
        Exit Function

ErrorHandler:
        lRetVal = Err.Number
        On Error Resume Next

        If FileHandle > 0 Then
            FileClose(FileHandle)
        End If

        MakeFolderPathDirty = lRetVal
    End Function

    Private Function GetPostofficeRootPath(ByVal Postoffice As String) As String
       GetPostofficeRootPath = Common.GetPostofficeRoot(Postoffice)
    End Function

    ''' <summary>
    ''' True only when FilePath lies inside the mailbox folder of UserName, and that folder lies
    ''' strictly inside MAILROOT.
    ''' </summary>
    Private Function IsWithinMailbox(ByVal Postoffice As String, ByVal UserName As String, ByVal FilePath As String) As Boolean
        Try
            Dim sMailRoot As String = System.IO.Path.GetFullPath(GetPostofficeRootPath(Postoffice) & "\MAILROOT\")
            ' GetFullPath resolves ".." segments, and the trailing separator stops "jo" from also
            ' matching a sibling "joe". Example: UserName "..\x" resolves outside MAILROOT and
            ' fails.
            Dim sMailbox As String = System.IO.Path.GetFullPath(GetPostofficeRootPath(Postoffice) & "\MAILROOT\" & UserName).TrimEnd("\"c) & System.IO.Path.DirectorySeparatorChar
            Dim sFile As String = System.IO.Path.GetFullPath(FilePath)
            ' An empty UserName makes the mailbox path equal to MAILROOT, so the length test
            ' rejects it. Malformed paths throw and give False.
            Return sMailbox.Length > sMailRoot.Length AndAlso _
                sMailbox.StartsWith(sMailRoot, StringComparison.OrdinalIgnoreCase) AndAlso _
                sFile.StartsWith(sMailbox, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Seconds since the Unix epoch of the _CHANGE.NFY write time. If reading the time raises an
    ''' error, the marker is rewritten through MakeMailboxFoldersDirty and its new time is returned.
    ''' </summary>
    Public Function MailboxFoldersAreDirty(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String) As Long
        ' Returns the last write time of the mailbox folders update flag in seconds
        On Error Resume Next
        Dim sChangeFlagFile As String
        Dim myDateLastWrite As System.DateTime

        sChangeFlagFile = GetPostofficeRootPath(Postoffice) & "\MAILROOT\" & UserName & "\" & MailboxFoldersUpDateTimeStampFile

        On Error Resume Next
        myDateLastWrite = System.IO.File.GetLastWriteTimeUtc(sChangeFlagFile)
        If Err.Number = 0 Then
            Return DateDiff(DateInterval.Second, New DateTime(1970, 1, 1, 0, 0, 0), myDateLastWrite)
        End If

        ' The following code is designed to self-heal a deleted update timestamp file.
        '
        ' whilst this occurs automatically should it be requested at a time, we will force the update timestamp file to be recreated in order to self heal this potential corruption.
        On Error Resume Next

        MakeMailboxFoldersDirty(Postoffice, UserName, Password)

        myDateLastWrite = System.IO.File.GetLastWriteTimeUtc(sChangeFlagFile)

        Return DateDiff(DateInterval.Second, New DateTime(1970, 1, 1, 0, 0, 0), myDateLastWrite)
        Return 0

    End Function

    ''' <summary>
    ''' Writes the mailbox-level _CHANGE.NFY marker. Rewriting it moves its last-write time forward,
    ''' which GetFoldersTimeStamp and MailboxFoldersAreDirty report. Returns 0, or the VB error
    ''' number (75 for a path outside the mailbox).
    ''' </summary>
    Public Function MakeMailboxFoldersDirty(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String) As Integer
        On Error Resume Next
        Dim lRetVal As Integer
        Dim sChangeFlagFile As String

        Dim nFileHandle As Short = 0

        On Error GoTo ErrorHandler

        sChangeFlagFile = GetPostofficeRootPath(Postoffice) & "\MAILROOT\" & UserName & "\" & MailboxFoldersUpDateTimeStampFile
        If Not IsWithinMailbox(Postoffice, UserName, sChangeFlagFile) Then
            Err.Raise(75)
        End If

        ' Now create change flag file
        ' As the index file is now a logical part of the local mailbox store, it
        ' is reasonable to move it across to the new folder AS WELL to help "heal"
        ' corrupted catalogues. We just create a stub folder for it to set the
        ' index file as currupt along with the folder.
        '
        ' This way, we dont have to process a "Healing status indicator"
        ' during Mail Consolidation and it heals the catalogue naturally.

        nFileHandle = FreeFile()
        FileOpen(nFileHandle, sChangeFlagFile, OpenMode.Output)
        PrintLine(nFileHandle, "This file denotes that mailbox folders have been modified or are out of date")

        FileClose(nFileHandle)

        MakeMailboxFoldersDirty = 0
        Exit Function

ErrorHandler:
        lRetVal = Err.Number
        On Error Resume Next

        If nFileHandle > 0 Then
            FileClose(nFileHandle)
        End If

        MakeMailboxFoldersDirty = lRetVal
    End Function

    ''' <summary>
    ''' Same steps as MailboxFoldersAreDirty, but the result is an Integer.
    ''' </summary>
    Public Function GetFoldersTimeStamp(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String) As Integer
        On Error Resume Next
        Dim sChangeFlagFile As String
        Dim myDateLastWrite As System.DateTime

        sChangeFlagFile = GetPostofficeRootPath(Postoffice) & "\MAILROOT\" & UserName & "\" & MailboxFoldersUpDateTimeStampFile

        On Error Resume Next

        myDateLastWrite = System.IO.File.GetLastWriteTimeUtc(sChangeFlagFile)

        If Err.Number = 0 Then
            Return DateDiff(DateInterval.Second, New DateTime(1970, 1, 1, 0, 0, 0), myDateLastWrite)
        End If

        ' The following code is designed to self-heal a deleted update timestamp file.
        '
        ' whilst this occurs automatically should it be requested at a time, we will force the update timestamp file to be recreated in order to self heal this potential corruption.
        On Error Resume Next

        MakeMailboxFoldersDirty(Postoffice, UserName, Password)

        myDateLastWrite = System.IO.File.GetLastWriteTimeUtc(sChangeFlagFile)

        Return DateDiff(DateInterval.Second, New DateTime(1970, 1, 1, 0, 0, 0), myDateLastWrite)
        On Error Resume Next
        Return 0

    End Function

    Public Declare Function SetCurrentHost Lib "MEAISP.DLL" Alias "SetCurrentHost" (ByVal CurrentHost As String) As Integer
    ''' <summary>
    ''' Brings the _index.xml of the message folder FolderPath (a directory) in line with its .MAI files:
    ''' new files are added with the next UID, entries of .MAI files that are gone are dropped, and with ReScan
    ''' the headers of every file are read again. Flags stay; ClearRecent drops \Recent. 1 when written.
    ''' </summary>
    Public Function ScanFolders(ByVal FolderPath As String, ByVal ReScan As Boolean, ByVal ClearRecent As Boolean) As Integer
        Dim h As IntPtr
        ' Trailing null characters, such as those from fixed-length native strings, and trailing
        ' backslashes are stripped, so the appended "\_index.xml" has exactly one separator.
        FolderPath = FolderPath.TrimEnd(ChrW(0), "\"c)
        ' A missing directory returns 0 without creating any index or lock entry.
        If Not System.IO.Directory.Exists(FolderPath) Then Return 0
        If WaitForAccessToIndexFileEx(FolderPath & "\_index.blk", ME_IDX_LOCKMODE_DISCRETE, h) <> 1 Then Return 0
        Try
            Dim doc As Xml.XmlDocument = LoadFolderIndex(FolderPath)
            ' Holds bare file names, not full paths, of the .MAI files only (extension matched in
            ' any case). Names are taken off this list as entries are matched, so what remains
            ' afterwards are the new files.
            Dim lstFiles As New List(Of String)(From f In System.IO.Directory.GetFiles(FolderPath) Where f.EndsWith(".MAI", StringComparison.OrdinalIgnoreCase) Select System.IO.Path.GetFileName(f))
            For Each e As Xml.XmlElement In doc.DocumentElement.SelectNodes("ELEMENT")
                Dim sId As String = e.GetAttribute("ID")
                ' Entries with a negative UID are dropped, as are .MAI entries whose file is gone.
                ' Entries for other kinds of files are kept, because the Remove below finds
                ' nothing for them.
                If e.GetAttribute("UID").StartsWith("-") OrElse (sId.EndsWith(".MAI", StringComparison.OrdinalIgnoreCase) AndAlso Not lstFiles.Contains(sId)) Then
                    doc.DocumentElement.RemoveChild(e)
                ElseIf lstFiles.Remove(sId) Then
                    ' A rescan rereads the headers, but FLAGSTATUS keeps its text because
                    ' SetIndexElement leaves it alone.
                    If ReScan Then SetIndexElement(doc, FolderPath, sId, e)
                    ' Example: "\Seen \Recent" becomes "\Seen " after the case-insensitive
                    ' replace, and Trim then gives "\Seen".
                    If ClearRecent Then e.Item("FLAGSTATUS").InnerText = Trim(Replace(e.Item("FLAGSTATUS").InnerText, "\Recent", "", , , CompareMethod.Text))
                End If
            Next
            ' Each new file gets the next UID and an empty flag list. New files are numbered in
            ' the order GetFiles returns them.
            For Each sFile As String In lstFiles
                Dim e As Xml.XmlElement = Nothing
                If SetIndexElement(doc, FolderPath, sFile, e) Then e.Item("FLAGSTATUS").InnerText = ""
            Next
            ' The index is saved even when nothing changed, which still moves its last-write time
            ' forward.
            SaveFolderIndex(doc, FolderPath)
            Return 1
        Catch ex As Exception
            Return 0
        Finally
            UnBlockIndexFileAccessEx(FolderPath & "\_index.blk", ME_IDX_LOCKMODE_DISCRETE, h)
        End Try
    End Function
    ''' <summary>
    ''' Adds the .VCF cards of the contacts folder FolderPath (a directory) to its _index.xml, or with ReScan
    ''' reads every card again, as the properties the contact lists read (PR_EMAIL_ADDRESS, PR_DISPLAY_NAME ...).
    ''' Items without a card file are left as they are. 1 when written.
    ''' </summary>
    Public Function ScanContacts(ByVal FolderPath As String, ByVal ReScan As Boolean) As Integer
        Dim h As IntPtr
        FolderPath = FolderPath.TrimEnd(ChrW(0), "\"c)
        If Not System.IO.Directory.Exists(FolderPath) Then Return 0
        If WaitForAccessToIndexFileEx(FolderPath & "\_index.blk", ME_IDX_LOCKMODE_DISCRETE, h) <> 1 Then Return 0
        Try
            Dim doc As Xml.XmlDocument = LoadFolderIndex(FolderPath)
            ' Every file is listed, and only .VCF names are handled. Entries whose card file is
            ' gone are neither touched nor removed.
            For Each sFile As String In System.IO.Directory.GetFiles(FolderPath)
                If Not sFile.EndsWith(".VCF", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim e As Xml.XmlElement = FindIndexElement(doc, System.IO.Path.GetFileName(sFile))
                ' Without ReScan, a card that already has an entry is skipped entirely.
                If e IsNot Nothing AndAlso Not ReScan Then Continue For
                If e Is Nothing Then e = NewIndexElement(doc, System.IO.Path.GetFileName(sFile))
                ' ME_ITEM_MODIFIEDDATE is the card's UTC write time in seconds since the Unix
                ' epoch.
                Dim dProps As New Dictionary(Of String, String) From {{"ME_ITEM_ID", e.GetAttribute("ID")},
                    {"ME_ITEM_MODIFIEDDATE", CStr(DateDiff(DateInterval.Second, New Date(1970, 1, 1), System.IO.File.GetLastWriteTimeUtc(sFile)))}}
                ' Each physical line is parsed on its own: folded continuation lines are not
                ' joined to the line before.
                For Each sLine As String In System.IO.File.ReadAllLines(sFile)
                    Dim iColon As Integer = sLine.IndexOf(":"c)
                    ' Lines with no colon, or with the colon first, carry no property name and are
                    ' skipped.
                    If iColon <= 0 Then Continue For
                    Dim sValue As String = sLine.Substring(iColon + 1)
                    ' Padding with four semicolons makes indexes 0 to 3 always exist. Example:
                    ' "Doe;Jane" gives surname Doe, given name Jane, and empty middle name and
                    ' title.
                    Dim sParts() As String = (sValue & ";;;;").Split(";"c)
                    ' The whole text before the colon, parameters included, is compared in upper
                    ' case. Only the exact spellings listed match, so "TEL;TYPE=WORK" matches none
                    ' of them.
                    Select Case sLine.Substring(0, iColon).ToUpperInvariant()
                        Case "FN" : dProps("PR_DISPLAY_NAME") = sValue
                        Case "N" : dProps("PR_SURNAME") = sParts(0) : dProps("PR_GIVEN_NAME") = sParts(1) : dProps("PR_MIDDLE_NAME") = sParts(2) : dProps("PR_TITLE") = sParts(3)
                        Case "NICKNAME" : dProps("PR_NICKNAME") = sValue
                        Case "ORG" : dProps("PR_COMPANY_NAME") = sParts(0) : dProps("PR_DEPARTMENT_NAME") = sParts(1)
                        ' Only the first matching e-mail line is kept.
                        Case "EMAIL;PREF;INTERNET", "EMAIL;INTERNET", "EMAIL" : If Not dProps.ContainsKey("PR_EMAIL_ADDRESS") Then dProps("PR_EMAIL_ADDRESS") = sValue
                        Case "TEL;WORK;VOICE" : dProps("PR_OFFICE_TELEPHONE_NUMBER") = sValue
                        Case "TEL;HOME;VOICE" : dProps("PR_HOME_TELEPHONE_NUMBER") = sValue
                        Case "TEL;CELL;VOICE" : dProps("PR_CELLULAR_TELEPHONE_NUMBER") = sValue
                        Case "TEL;PAGER;VOICE" : dProps("PR_PAGER_TELEPHONE_NUMBER") = sValue
                        Case "TEL;WORK;FAX" : dProps("PR_BUSINESS_FAX_NUMBER") = sValue
                        Case "URL;WORK" : dProps("PR_BUSINESS_HOME_PAGE") = sValue
                        Case "X-GROUPS" : dProps("PR_CATEGORIES") = sValue
                    End Select
                Next
                ' Values found on the card overwrite existing children. Children for properties
                ' the card no longer has are neither cleared nor removed.
                For Each kv In dProps
                    Dim p As Xml.XmlElement = e.Item(kv.Key)
                    If p Is Nothing Then p = e.AppendChild(doc.CreateElement(kv.Key))
                    p.InnerText = kv.Value
                Next
            Next
            SaveFolderIndex(doc, FolderPath)
            Return 1
        Catch ex As Exception
            Return 0
        Finally
            UnBlockIndexFileAccessEx(FolderPath & "\_index.blk", ME_IDX_LOCKMODE_DISCRETE, h)
        End Try
    End Function
    Public Declare Function ScanTasks Lib "MEAISP.DLL" Alias "ScanTasks" (ByVal FolderPath As String, ByVal ReScan As Boolean) As Integer

    ''' <summary>
    ''' These functions take the fixed-layout structures by reference, so native code reads and
    ''' writes the same fixed-size fields.
    ''' </summary>
    Public Declare Function FolderAdd Lib "MEAISP.DLL" Alias "FolderAdd" (ByRef lpFolder As IFOLDERTYPE) As Integer
    Public Declare Function FolderGet Lib "MEAISP.DLL" Alias "FolderGet" (ByRef lpFolder As IFOLDERTYPE) As Integer
    Public Declare Function FolderRemove Lib "MEAISP.DLL" Alias "FolderRemove" (ByRef lpFolder As IFOLDERTYPE) As Integer
    Public Declare Function FolderEdit Lib "MEAISP.DLL" Alias "FolderEdit" (ByRef lpSourceFolder As IFOLDERTYPE, ByRef lpTargetFolder As IFOLDERTYPE) As Integer
    Public Declare Function FolderFindFirst Lib "MEAISP.DLL" Alias "FolderFindFirst" (ByRef lpList As IFOLDERTYPE) As Integer
    Public Declare Function FolderFindNext Lib "MEAISP.DLL" Alias "FolderFindNext" (ByRef lpList As IFOLDERTYPE) As Integer
    Public Declare Function FolderFindClose Lib "MEAISP.DLL" Alias "FolderFindClose" (ByRef lpList As IFOLDERTYPE) As Integer
    Public Declare Function CommandMessageGet Lib "MEAISP.DLL" Alias "CommandMessageGet" (ByRef MessageCommand As IMESSAGECONTROLTYPE) As Integer
    Public Declare Function CommandMessageSet Lib "MEAISP.DLL" Alias "CommandMessageSet" (ByRef MessageCommand As IMESSAGECONTROLTYPE) As Integer
    Public Declare Function CommandMessageFindNext Lib "MEAISP.DLL" Alias "CommandMessageFindNext" (ByRef MessageCommand As IMESSAGECONTROLTYPE) As Integer
    Public Declare Function CommandMessageFindFirst Lib "MEAISP.DLL" Alias "CommandMessageFindFirst" (ByRef MessageCommand As IMESSAGECONTROLTYPE) As Integer
    Public Declare Function MessagesFindNext Lib "MEAISP.DLL" Alias "MessagesFindNext" (ByRef MessageFile As IMESSAGEFILETYPE) As Integer
    Public Declare Function MessagesFindFirst Lib "MEAISP.DLL" Alias "MessagesFindFirst" (ByRef MessageFile As IMESSAGEFILETYPE) As Integer
    ''' <summary>
    ''' Fixed layout for the three BLOB functions below; Data is reserved at 8192 characters.
    ''' </summary>
    Public Structure IBLOBTYPE
        <VBFixedString(1024), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=1024)> _
        Public FileName As String
        <VBFixedString(8192), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=8192)> _
        Public Data As String
        Public Size As Integer
    End Structure
    Public Declare Function BLOBGetFirstChunk Lib "MEAISP.DLL" Alias "BLOBGetFirstChunk" (ByRef BLOB As IBLOBTYPE) As Integer
    Public Declare Function BLOBGetNextChunk Lib "MEAISP.DLL" Alias "BLOBGetNextChunk" (ByRef BLOB As IBLOBTYPE) As Integer
    Public Declare Function BLOBGetSize Lib "MEAISP.DLL" Alias "BLOBGetSize" (ByRef BLOB As IBLOBTYPE) As Integer
End Module
