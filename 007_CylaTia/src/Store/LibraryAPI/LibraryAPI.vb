Imports System.IO
Imports System.Xml
Imports System.Runtime.InteropServices
Imports FILETIME = System.Runtime.InteropServices.ComTypes.FILETIME

Partial Public Class Store

    ''' <summary>
    ''' The store library: folders of items over the mail store on disk. A folder is the directory
    ''' MAILROOT\mailbox\folder of a post office; its items are listed in the folder's _index.xml
    ''' (&lt;BASEELEMENT LASTUID="x.."&gt;&lt;ELEMENT ID="item file" UID="n"&gt;&lt;PROPERTY&gt;value&lt;/PROPERTY&gt;...),
    ''' the format StoreIndex.XMLIndex reads, and each item's properties are the child elements of
    ''' its ELEMENT. Property values are handed out in unmanaged memory, as the callers read them
    ''' with Marshal, and are released with the *_FreeProperty calls. The post office directory
    ''' (address book) calls hand on to CylaTia.Administration.Directory.
    ''' </summary>
    Public NotInheritable Class LibraryAPI
        Private Sub New()
        End Sub

        Public NotInheritable Class StoreLibrary
            Private Sub New()
            End Sub

            Public Enum StoreItemPropertyType
                PropType_STRING = 1
                PropType_LONG_STRING = 2
                PropType_QP_STRING = 3
                PropType_UNICODE = 4
                PropType_DOUBLE = 5
                PropType_BOOL = 6
                PropType_UNIXDATETIME = 7
                PropType_FILETIME = 8
            End Enum

            Private Const IndexFileName As String = "_index.xml"

            ''' <summary>An open folder: its index document and the selected item.</summary>
            Private Class FolderState
                Public FolderPath As String
                Public IndexFile As String
                Public Index As XmlDocument
                Public MessageClass As Integer
                Public Items As List(Of XmlElement)
                Public Position As Integer
                Public Current As XmlElement
                Public Dirty As Boolean
                Public Matches As List(Of XmlElement)
                Public MatchPosition As Integer
            End Class

            <ThreadStatic> Private Shared _Folder As FolderState
            <ThreadStatic> Private Shared _Search As Dictionary(Of String, String)
            Private Shared ReadOnly _Handles As New Dictionary(Of Long, FolderState)
            Private Shared _NextHandle As Long = 0
            Private Shared ReadOnly _Lock As New Object

#Region " Library "

            Public Shared Function StoreLibrary_Init() As Integer
                Return 1
            End Function

            Public Shared Function StoreLibrary_UnInit() As Integer
                SyncLock _Lock
                    _Handles.Clear()
                End SyncLock
                Return 1
            End Function

            Public Shared Function StoreLibrary_ThreadInit() As Integer
                _Folder = Nothing
                Return 1
            End Function

            Public Shared Function StoreLibrary_ThreadRelease() As Integer
                _Folder = Nothing
                _Search = Nothing
                Return 1
            End Function

            Public Shared Function getGUID() As String
                Return Global.CylaTia.Administration.modConfig.GetGUID().ToUpperInvariant()
            End Function

#End Region

#Region " Paths and index "

            ''' <summary>
            ''' The folder map keeps paths in lower case (BTS 11487), while file names on disk can be
            ''' case-sensitive: a "\" segment that names no directory as written takes the name of the
            ''' directory that matches it without regard to case, and stays as written where none exists.
            ''' </summary>
            Public Shared Function MatchFolderCase(RootFolder As String, ChildPath As String) As String
                Dim sSegments As String() = ChildPath.Split("\"c)
                For i As Integer = 1 To sSegments.Length - 1
                    Dim sParent As String = RootFolder + String.Join("\", sSegments, 0, i)
                    Dim sSegment As String = sSegments(i)
                    If sSegment <> "" AndAlso IO.Directory.Exists(sParent) AndAlso Not IO.Directory.Exists(sParent + "\" + sSegment) Then
                        sSegments(i) = If(IO.Directory.GetDirectories(sParent).Select(Function(d) IO.Path.GetFileName(d)).FirstOrDefault(Function(d) d.Equals(sSegment, StringComparison.OrdinalIgnoreCase)), sSegment)
                    End If
                Next
                Return String.Join("\", sSegments)
            End Function

            ''' <summary>The directory of a folder: PUBLIC\... is PUBROOT, $FILEROOT\... is FILEROOT\mailbox, others MAILROOT\mailbox\folder.</summary>
            Private Shared Function GetFolderPath(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sFolder As String) As String
                Dim sRoot As String = CylaTia.Common.GetPostofficeRoot(sPostoffice)
                Dim f As String = If(sFolder, "").Replace("/", "\")
                If Not f.StartsWith("\") Then f = "\" & f
                Dim sPath As String
                If f.StartsWith("\PUBLIC", StringComparison.OrdinalIgnoreCase) Then
                    sPath = sRoot & "\PUBROOT" & MatchFolderCase(sRoot & "\PUBROOT", f.Substring(7))
                ElseIf f.StartsWith("\$FILEROOT", StringComparison.OrdinalIgnoreCase) Then
                    sPath = sRoot & "\FILEROOT\" & sMailbox & f.Substring(10)
                Else
                    sPath = sRoot & "\MAILROOT\" & sMailbox & MatchFolderCase(sRoot & "\MAILROOT\" & sMailbox, f)
                End If
                Return sPath.TrimEnd("\"c)
            End Function

            Private Shared Function OpenState(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sFolder As String, ByVal iMessageClass As Integer) As FolderState
                If String.IsNullOrEmpty(sPostoffice) OrElse String.IsNullOrEmpty(sMailbox) OrElse (sFolder IsNot Nothing AndAlso sFolder.Contains("..")) Then Return Nothing
                Dim st As New FolderState
                st.FolderPath = GetFolderPath(sPostoffice, sMailbox, sFolder)
                If Not System.IO.Directory.Exists(st.FolderPath) Then Return Nothing
                st.IndexFile = Path.Combine(st.FolderPath, IndexFileName)
                st.MessageClass = iMessageClass
                st.Index = New XmlDocument
                If File.Exists(st.IndexFile) Then
                    Try
                        st.Index.Load(st.IndexFile)
                    Catch ex As XmlException
                        st.Index = New XmlDocument
                    End Try
                End If
                If st.Index.DocumentElement Is Nothing Then
                    Dim root As XmlElement = st.Index.CreateElement("BASEELEMENT")
                    root.SetAttribute("LASTUID", "x0")
                    st.Index.AppendChild(root)
                End If
                st.Position = -1
                Return st
            End Function

            ''' <summary>The live items of a folder (deleted ones have a UID starting with "-"), of its class unless it is mixed.</summary>
            Private Shared Function LiveItems(ByVal st As FolderState) As List(Of XmlElement)
                Dim l As New List(Of XmlElement)
                For Each e As XmlElement In st.Index.DocumentElement.SelectNodes("ELEMENT")
                    If e.GetAttribute("UID").StartsWith("-") Then Continue For
                    If st.MessageClass <> CInt(StoreItem.ItemClass.ME_MSG_CLASS_MIXED) AndAlso
                       Not ClassMatches(st.MessageClass, e.GetAttribute("ID")) Then Continue For
                    l.Add(e)
                Next
                Return l
            End Function

            ''' <summary>Item files carry their class in the extension (.VCF, .CAL, .TSK, .GRP, .MAI); a file with another extension belongs to any class.</summary>
            Private Shared Function ClassMatches(ByVal iClass As Integer, ByVal sId As String) As Boolean
                Select Case Path.GetExtension(sId).ToUpperInvariant()
                    Case ".VCF" : Return iClass = StoreItem.ItemClass.ME_MSG_CLASS_CONTACT
                    Case ".CAL" : Return iClass = StoreItem.ItemClass.ME_MSG_CLASS_CALENDAR
                    Case ".TSK" : Return iClass = StoreItem.ItemClass.ME_MSG_CLASS_TASK
                    Case ".GRP" : Return iClass = StoreItem.ItemClass.ME_MSG_CLASS_GROUP OrElse iClass = StoreItem.ItemClass.ME_MSG_CLASS_CONTACTGROUPS
                    Case ".MAI" : Return iClass = StoreItem.ItemClass.ME_MSG_CLASS_NOTE OrElse iClass = StoreItem.ItemClass.ME_MSG_CLASS_STICKYNOTE OrElse iClass = StoreItem.ItemClass.ME_MSG_CLASS_FILE
                    Case Else : Return True
                End Select
            End Function

            Private Shared Function FindItem(ByVal st As FolderState, ByVal sId As String) As XmlElement
                If st Is Nothing OrElse String.IsNullOrEmpty(sId) Then Return Nothing
                Return FindIndexElement(st.Index, sId)
            End Function

            Private Shared Function SaveState(ByVal st As FolderState) As Integer
                If st Is Nothing Then Return 0
                Try
                    st.Index.Save(st.IndexFile)
                    st.Dirty = False
                    Return 1
                Catch ex As IOException
                    Return 0
                Catch ex As UnauthorizedAccessException
                    Return 0
                End Try
            End Function

            Private Shared Function Step1(ByVal st As FolderState, ByVal bFirst As Boolean) As Integer
                If st Is Nothing Then Return 0
                If bFirst Then
                    st.Items = LiveItems(st)
                    st.Position = -1
                End If
                If st.Items Is Nothing Then Return 0
                st.Position += 1
                If st.Position >= st.Items.Count Then
                    st.Current = Nothing
                    Return 0
                End If
                st.Current = st.Items(st.Position)
                Return 1
            End Function

            Private Shared Function SelectByField(ByVal st As FolderState, ByVal Field As String, ByVal FieldValue As String, ByVal bIgnoreCase As Boolean) As Integer
                If st Is Nothing Then Return 0
                For Each e In LiveItems(st)
                    Dim v As String = If(Field = "ID" OrElse Field = "UID", e.GetAttribute(Field), If(e(Field)?.InnerText, Nothing))
                    If v IsNot Nothing AndAlso String.Equals(v, FieldValue, If(bIgnoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)) Then
                        st.Current = e
                        Return 1
                    End If
                Next
                Return 0
            End Function

            ''' <summary>Writes a property of the item ItemKey (the selected item when ItemKey is empty).</summary>
            Private Shared Function SetValue(ByVal st As FolderState, ByVal ItemKey As String, ByVal PropName As String, ByVal Value As String) As Integer
                If st Is Nothing OrElse String.IsNullOrEmpty(PropName) Then Return 0
                Dim e As XmlElement = If(String.IsNullOrEmpty(ItemKey), st.Current, FindItem(st, ItemKey))
                If e Is Nothing Then Return 0
                PropName = IndexName(e, PropName)
                Dim p As XmlElement = e(PropName)
                If p Is Nothing Then
                    p = st.Index.CreateElement(PropName)
                    e.AppendChild(p)
                End If
                p.InnerText = If(Value, "")
                st.Dirty = True
                Return 1
            End Function

            Private Shared Function GetValue(ByVal st As FolderState, ByVal PropName As String) As String
                If st Is Nothing OrElse st.Current Is Nothing OrElse String.IsNullOrEmpty(PropName) Then Return Nothing
                If PropName = "ID" OrElse PropName = "UID" Then Return st.Current.GetAttribute(PropName)
                ' An item with no ME_ITEM_ID of its own is named by its index ID.
                If PropName = "ME_ITEM_ID" AndAlso st.Current(PropName) Is Nothing Then Return st.Current.GetAttribute("ID")
                Return st.Current(IndexName(st.Current, PropName))?.InnerText
            End Function

            ''' <summary>
            ''' A message (.MAI) keeps its summary under the index's own tags (SUBJECT, FROM, FLAGSTATUS,
            ''' CLASS, ...); the property names callers use for them are mapped to those tags.
            ''' </summary>
            Private Shared Function IndexName(ByVal e As XmlElement, ByVal PropName As String) As String
                If Not e.GetAttribute("ID").EndsWith(".MAI", StringComparison.OrdinalIgnoreCase) Then Return PropName
                Select Case PropName.ToUpperInvariant()
                    Case "PR_SUBJECT" : Return "SUBJECT"
                    Case "PR_ME_FROM" : Return "FROM"
                    Case "PR_ME_FLAGSTATUS" : Return "FLAGSTATUS"
                    Case "PR_ME_CLASS" : Return "CLASS"
                    Case "PR_CATEGORIES" : Return "CATEGORIES"
                    Case "PR_SENSITIVITY" : Return "SENSITIVITY"
                    Case "PR_IMPORTANCE" : Return "IMPORTANCE"
                End Select
                Return PropName
            End Function

#End Region

#Region " Property types and values "

            ''' <summary>
            ''' The stored type of a property, from its name: dates are FILETIME, flags BOOL, counts and
            ''' codes 32-bit integers (UNIXDATETIME slots), the percentage DOUBLE, *_UNICODE UTF-8, bodies
            ''' and calendars LONG_STRING, the rest STRING.
            ''' </summary>
            Public Shared Function StoreItemProperty_GetType(ByVal PropName As String, ByVal MessageClass As Integer) As Integer
                Dim n As String = If(PropName, "").ToUpperInvariant()
                Select Case n
                    Case "PR_BNP_NOENDDATE", "PR_BNP_ALLDAYEVENT", "PR_BNP_REMINDERSET", "PR_BNP_COMPLETE"
                        Return StoreItemPropertyType.PropType_BOOL
                    Case "PR_BNP_PERCENTCOMPLETE"
                        Return StoreItemPropertyType.PropType_DOUBLE
                    Case "PR_SENSITIVITY", "PR_BNP_OCCURRENCES", "PR_BNP_REMINDERMINUTESBEFORESTART", "PR_BNP_BUSYSTATUS", "PR_MESSAGE_SIZE",
                         "PR_BNP_STATUS", "PR_BNP_IMPORTANCE", "PR_IMPORTANCE", "PR_ME_READSTATUS", "PR_BNP_TOTALWORK", "PR_BNP_ACTUALWORK", "PR_ME_NUMATTACHMENTS",
                         "PR_BNP_ISRECURRING", "ME_ITEM_MODIFIEDDATE"
                        Return StoreItemPropertyType.PropType_UNIXDATETIME
                    Case "PR_BNP_VCALENDAR", "PR_BODY", "PR_NOTE", "PR_ATTACHMENT_CONTACTPHOTO"
                        Return StoreItemPropertyType.PropType_LONG_STRING
                    Case "PR_BIRTHDAY", "PR_ME_RECEIVED", "PR_BNP_START", "PR_BNP_END"
                        Return StoreItemPropertyType.PropType_FILETIME
                End Select
                If n.StartsWith("PR_BNP_RECURRENCE") Then Return StoreItemPropertyType.PropType_UNIXDATETIME
                If n.EndsWith("_UNICODE") Then Return StoreItemPropertyType.PropType_UNICODE
                If n.EndsWith("DATE") Then Return StoreItemPropertyType.PropType_FILETIME
                Return StoreItemPropertyType.PropType_STRING
            End Function

            ''' <summary>Copies the stored text of a property into unmanaged memory in the layout of its type; Size is the byte count (strings include their terminating zero).</summary>
            Private Shared Function ToMemory(ByVal sValue As String, ByVal iType As Integer, ByRef Ptr As Long, ByRef Size As Integer) As Integer
                Ptr = 0
                Size = 0
                If sValue Is Nothing Then Return 0
                Dim bytes() As Byte
                Select Case iType
                    Case StoreItemPropertyType.PropType_UNIXDATETIME, StoreItemPropertyType.PropType_BOOL
                        Dim i As Integer
                        Integer.TryParse(sValue, i)
                        bytes = BitConverter.GetBytes(i)
                    Case StoreItemPropertyType.PropType_DOUBLE
                        Dim d As Double
                        Double.TryParse(sValue, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d)
                        bytes = BitConverter.GetBytes(d)
                    Case StoreItemPropertyType.PropType_FILETIME
                        Dim l As Long
                        Long.TryParse(sValue, l)
                        bytes = BitConverter.GetBytes(l)
                    Case StoreItemPropertyType.PropType_UNICODE
                        bytes = Text.Encoding.UTF8.GetBytes(sValue)
                    Case Else
                        bytes = Text.Encoding.GetEncoding(28591).GetBytes(sValue & ChrW(0))
                End Select
                Dim p As IntPtr = Marshal.AllocHGlobal(Math.Max(bytes.Length, 1))
                Marshal.Copy(bytes, 0, p, bytes.Length)
                Ptr = p.ToInt64()
                Size = bytes.Length
                Return 1
            End Function

            ''' <summary>Reads the memory of a property of type PropType back into a value.</summary>
            Public Shared Function GetPropTypePointer(ByVal PropType As Integer, ByVal Ptr As Long, ByVal Size As Integer) As Object
                If Ptr = 0 OrElse Size <= 0 Then Return ""
                Dim p As New IntPtr(Ptr)
                Try
                    Select Case PropType
                        Case StoreItemPropertyType.PropType_UNIXDATETIME : Return Marshal.ReadInt32(p)
                        Case StoreItemPropertyType.PropType_BOOL : Return Marshal.ReadInt32(p) <> 0
                        Case StoreItemPropertyType.PropType_DOUBLE : Return BitConverter.Int64BitsToDouble(Marshal.ReadInt64(p))
                        Case StoreItemPropertyType.PropType_FILETIME
                            Return New DateTime(1970, 1, 1).AddSeconds(UnixTimeFromFileTime(CType(Marshal.PtrToStructure(p, GetType(FILETIME)), FILETIME)))
                        Case StoreItemPropertyType.PropType_UNICODE
                            Dim b(Size - 1) As Byte
                            Marshal.Copy(p, b, 0, Size)
                            Return Text.Encoding.UTF8.GetString(b)
                        Case Else : Return Marshal.PtrToStringAnsi(p)
                    End Select
                Finally
                    Marshal.FreeHGlobal(p)
                End Try
            End Function

            Public Shared Function StoreItem_FreeProperty(ByVal Ptr As Long) As Integer
                If Ptr <> 0 Then Marshal.FreeHGlobal(New IntPtr(Ptr))
                Return 1
            End Function

            Public Shared Function FolderIndexItem_FreeProperty(ByVal Ptr As Long) As Integer
                Return StoreItem_FreeProperty(Ptr)
            End Function

            Public Shared Function DirectoryEntry_FreeProperty(ByVal Ptr As Long) As Integer
                Return Global.CylaTia.Administration.Directory.DirectoryEntry_FreeProperty(Ptr)
            End Function

            Private Shared ReadOnly UnixEpochFileTime As Long = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).ToFileTimeUtc()

            Public Shared Function UnixTimeToFileTime(ByVal UnixTime As Long, ByRef ft As FILETIME) As Integer
                Dim l As Long = UnixTime * 10000000L + UnixEpochFileTime
                Dim b() As Byte = BitConverter.GetBytes(l)
                ft.dwLowDateTime = BitConverter.ToInt32(b, 0)
                ft.dwHighDateTime = BitConverter.ToInt32(b, 4)
                Return 1
            End Function

            Public Shared Function UnixTimeFromFileTime(ByVal ft As FILETIME) As Long
                Return (StoreItem.FILETIMEToLong(ft) - UnixEpochFileTime) \ 10000000L
            End Function

            ''' <summary>A FILETIME (UTC) as a UTC date.</summary>
            Public Shared Function FileTimeToDateTime(ByVal ft As FILETIME) As Date
                Return Date.FromFileTimeUtc(StoreItem.FILETIMEToLong(ft))
            End Function

            ''' <summary>A date as an MS-DOS date and time: the date ((year - 1980) &lt;&lt; 9 | month &lt;&lt; 5 | day) in the high 16 bits, the time (hour &lt;&lt; 11 | minute &lt;&lt; 5 | second / 2) in the low 16 bits.</summary>
            Public Shared Function DateTimeToDosDateTime(ByVal Value As Date) As Integer
                If Value.Year < 1980 Then Value = New Date(1980, 1, 1)
                Dim iDate As Integer = ((Value.Year - 1980) << 9) Or (Value.Month << 5) Or Value.Day
                Dim iTime As Integer = (Value.Hour << 11) Or (Value.Minute << 5) Or (Value.Second \ 2)
                Return (iDate << 16) Or iTime
            End Function

            Private Shared Function FileTimeToText(ByVal ft As FILETIME) As String
                Return StoreItem.FILETIMEToLong(ft).ToString(Globalization.CultureInfo.InvariantCulture)
            End Function

#End Region

#Region " StoreFolder: the thread's open folder "

            Public Shared Function StoreFolder_Open(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Folder As String, ByVal MessageClass As Integer, ByVal Flags As Integer) As Integer
                _Folder = OpenState(Postoffice, Mailbox, Folder, MessageClass)
                Return If(_Folder Is Nothing, 0, 1)
            End Function

            Public Shared Function StoreFolder_OpenItem(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Folder As String, ByVal ItemKey As String, ByVal MessageClass As Integer, ByVal Flags As Integer) As Integer
                If StoreFolder_Open(Postoffice, Mailbox, Folder, MessageClass, Flags) = 0 Then Return 0
                Return StoreFolder_SelectItem(ItemKey)
            End Function

            Public Shared Function StoreFolder_FindFirstItem() As Integer
                Return Step1(_Folder, True)
            End Function

            Public Shared Function StoreFolder_FindNextItem() As Integer
                Return Step1(_Folder, False)
            End Function

            Public Shared Function StoreFolder_FindClose() As Integer
                If _Folder IsNot Nothing Then _Folder.Items = Nothing
                Return 1
            End Function

            ''' <summary>Closes the folder, writing the index when items changed.</summary>
            Public Shared Function StoreFolder_Close() As Integer
                If _Folder IsNot Nothing AndAlso _Folder.Dirty Then SaveState(_Folder)
                _Folder = Nothing
                Return 1
            End Function

            Public Shared Function StoreFolder_Save(ByVal Flags As Integer) As Integer
                Return SaveState(_Folder)
            End Function

            Public Shared Function StoreFolder_SelectItem(ByVal ItemID As String) As Integer
                If _Folder Is Nothing Then Return 0
                _Folder.Current = FindItem(_Folder, ItemID)
                Return If(_Folder.Current Is Nothing, 0, 1)
            End Function

            Public Shared Function StoreFolder_SelectItemByField(ByVal Field As String, ByVal FieldValue As String) As Integer
                Return SelectByField(_Folder, Field, FieldValue, False)
            End Function

            ''' <summary>As StoreFolder_SelectItemByField; Options 1 compares the value in any letter case.</summary>
            Public Shared Function StoreFolder_SelectItemByField_Ex(ByVal Field As String, ByVal FieldValue As String, ByVal Options As Integer) As Integer
                Return SelectByField(_Folder, Field, FieldValue, (Options And 1) = 1)
            End Function

            ''' <summary>Adds item ItemID to the folder (with the next UID) and selects it.</summary>
            Public Shared Function StoreFolder_CreateItem(ByVal ItemID As String) As Integer
                Return CreateItem(_Folder, ItemID)
            End Function

            Private Shared Function CreateItem(ByVal st As FolderState, ByVal ItemID As String) As Integer
                If st Is Nothing OrElse String.IsNullOrEmpty(ItemID) OrElse ItemID.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return 0
                Dim e As XmlElement = FindItem(st, ItemID)
                If e Is Nothing Then
                    Dim root As XmlElement = st.Index.DocumentElement
                    Dim iLast As Integer = 0
                    Dim sLast As String = root.GetAttribute("LASTUID")
                    If sLast.Length > 1 Then iLast = Convert.ToInt32(sLast.Substring(1), 16)
                    iLast += 1
                    root.SetAttribute("LASTUID", "x" & Hex(iLast))
                    e = st.Index.CreateElement("ELEMENT")
                    e.SetAttribute("ID", ItemID)
                    e.SetAttribute("UID", CStr(iLast))
                    root.AppendChild(e)
                    st.Dirty = True
                End If
                st.Current = e
                Return 1
            End Function

            ''' <summary>Removes item ItemID from the index and deletes its file.</summary>
            Public Shared Function StoreFolder_DeleteItem(ByVal ItemID As String) As Integer
                Return DeleteItem(_Folder, ItemID)
            End Function

            Private Shared Function DeleteItem(ByVal st As FolderState, ByVal ItemID As String) As Integer
                Dim e As XmlElement = FindItem(st, ItemID)
                If e Is Nothing Then Return 0
                e.ParentNode.RemoveChild(e)
                If st.Current Is e Then st.Current = Nothing
                Dim sFile As String = Path.Combine(st.FolderPath, ItemID)
                If ItemID.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 AndAlso File.Exists(sFile) Then File.Delete(sFile)
                st.Dirty = True
                SaveState(st)
                Return 1
            End Function

#End Region

#Region " StoreItem: the selected item of the thread's folder "

            Public Shared Function StoreItem_GetProperty(ByVal PropName As String, ByRef Ptr As Long, ByRef Size As Integer) As Integer
                If _Folder Is Nothing Then Return 0
                Return ToMemory(GetValue(_Folder, PropName), StoreItemProperty_GetType(PropName, _Folder.MessageClass), Ptr, Size)
            End Function

            Public Shared Function MEAISP_StoreItem_GetProperty(ByVal PropName As String, ByRef Ptr As Long, ByRef Size As Integer) As Integer
                Return StoreItem_GetProperty(PropName, Ptr, Size)
            End Function

            Public Shared Function StoreItem_SetProperty_String(ByVal ItemKey As String, ByVal PropName As String, ByVal Value As String) As Integer
                Return SetValue(_Folder, ItemKey, PropName, Value)
            End Function

            Public Shared Function StoreItem_SetProperty_Int(ByVal ItemKey As String, ByVal PropName As String, ByVal Value As Integer) As Integer
                Return SetValue(_Folder, ItemKey, PropName, Value.ToString(Globalization.CultureInfo.InvariantCulture))
            End Function

            Public Shared Function StoreItem_SetProperty_Dbl(ByVal ItemKey As String, ByVal PropName As String, ByVal Value As Double) As Integer
                Return SetValue(_Folder, ItemKey, PropName, Value.ToString("R", Globalization.CultureInfo.InvariantCulture))
            End Function

            Public Shared Function StoreItem_SetProperty_FT(ByVal ItemKey As String, ByVal PropName As String, ByVal Value As FILETIME) As Integer
                Return SetValue(_Folder, ItemKey, PropName, FileTimeToText(Value))
            End Function

            Public Shared Function StoreItem_SetProperty_Bytes(ByVal ItemKey As String, ByVal PropName As String, ByVal Value() As Byte) As Integer
                Return SetValue(_Folder, ItemKey, PropName, Text.Encoding.UTF8.GetString(If(Value, New Byte() {})))
            End Function

#End Region

#Region " FolderIndex: folders opened by handle, for callers sharing threads "

            Private Shared Function GetState(ByVal Handle As Long) As FolderState
                Dim st As FolderState = Nothing
                SyncLock _Lock
                    _Handles.TryGetValue(Handle, st)
                End SyncLock
                Return st
            End Function

            Public Shared Function FolderIndex_Open(ByRef Handle As Long, ByVal Postoffice As String, ByVal Mailbox As String, ByVal Folder As String, ByVal MessageClass As Integer, ByVal Flags As Integer) As Integer
                Dim st As FolderState = OpenState(Postoffice, Mailbox, Folder, MessageClass)
                If st Is Nothing Then Return 0
                SyncLock _Lock
                    _NextHandle += 1
                    Handle = _NextHandle
                    _Handles(Handle) = st
                End SyncLock
                Return 1
            End Function

            Public Shared Function FolderIndex_FindFirst(ByVal Handle As Long) As Integer
                Return Step1(GetState(Handle), True)
            End Function

            Public Shared Function FolderIndex_FindNext(ByVal Handle As Long) As Integer
                Return Step1(GetState(Handle), False)
            End Function

            Public Shared Function FolderIndex_Close(ByVal Handle As Long) As Integer
                Dim st As FolderState = GetState(Handle)
                If st Is Nothing Then Return 0
                If st.Dirty Then SaveState(st)
                SyncLock _Lock
                    _Handles.Remove(Handle)
                End SyncLock
                Return 1
            End Function

            Public Shared Function FolderIndex_Save(ByVal Handle As Long, ByVal Flags As Integer) As Integer
                Return SaveState(GetState(Handle))
            End Function

            Public Shared Function FolderIndex_SelectItem(ByVal Handle As Long, ByVal ItemID As String) As Integer
                Dim st As FolderState = GetState(Handle)
                If st Is Nothing Then Return 0
                st.Current = FindItem(st, ItemID)
                Return If(st.Current Is Nothing, 0, 1)
            End Function

            Public Shared Function FolderIndex_SelectItemByField(ByVal Handle As Long, ByVal Field As String, ByVal FieldValue As String) As Integer
                Return SelectByField(GetState(Handle), Field, FieldValue, False)
            End Function

            Public Shared Function FolderIndex_SetProperty_String(ByVal Handle As Long, ByVal ItemKey As String, ByVal PropName As String, ByVal Value As String) As Integer
                Return SetValue(GetState(Handle), ItemKey, PropName, Value)
            End Function

            Public Shared Function FolderIndex_SetProperty_Int(ByVal Handle As Long, ByVal ItemKey As String, ByVal PropName As String, ByVal Value As Integer) As Integer
                Return SetValue(GetState(Handle), ItemKey, PropName, Value.ToString(Globalization.CultureInfo.InvariantCulture))
            End Function

            Public Shared Function FolderIndexItem_GetProperty(ByVal Handle As Long, ByVal PropName As String, ByRef Ptr As Long, ByRef Size As Integer) As Integer
                Dim st As FolderState = GetState(Handle)
                If st Is Nothing Then Return 0
                Return ToMemory(GetValue(st, PropName), StoreItemProperty_GetType(PropName, st.MessageClass), Ptr, Size)
            End Function

#End Region

#Region " Search over the thread's folder "

            Public Shared Function MsgSearch_Init() As Integer
                _Search = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Return 1
            End Function

            Public Shared Function MsgSearch_UnInit() As Integer
                _Search = Nothing
                If _Folder IsNot Nothing Then _Folder.Matches = Nothing
                Return 1
            End Function

            ''' <summary>Items match when each parameter's property contains its value (letter case ignored).</summary>
            Public Shared Function MsgSearch_SetParameter(ByVal PropName As String, ByVal PropValue As Object, ByVal PropType As Integer) As Integer
                If _Search Is Nothing Then MsgSearch_Init()
                _Search(PropName) = If(PropValue Is Nothing, "", CStr(PropValue))
                Return 1
            End Function

            Public Shared Function MsgSearch_FindAll() As Integer
                If _Folder Is Nothing Then Return 0
                _Folder.Matches = New List(Of XmlElement)
                For Each e In LiveItems(_Folder)
                    Dim bMatch As Boolean = True
                    If _Search IsNot Nothing Then
                        For Each kv In _Search
                            Dim v As String = If(e(kv.Key)?.InnerText, e.GetAttribute(kv.Key))
                            If v.IndexOf(kv.Value, StringComparison.OrdinalIgnoreCase) < 0 Then
                                bMatch = False
                                Exit For
                            End If
                        Next
                    End If
                    If bMatch Then _Folder.Matches.Add(e)
                Next
                _Folder.MatchPosition = -1
                Return _Folder.Matches.Count
            End Function

            Public Shared Function StoreItem_FirstMatch() As Integer
                If _Folder Is Nothing OrElse _Folder.Matches Is Nothing Then Return 0
                _Folder.MatchPosition = -1
                Return StoreItem_NextMatch()
            End Function

            Public Shared Function StoreItem_NextMatch() As Integer
                If _Folder Is Nothing OrElse _Folder.Matches Is Nothing Then Return 0
                _Folder.MatchPosition += 1
                If _Folder.MatchPosition >= _Folder.Matches.Count Then Return 0
                _Folder.Current = _Folder.Matches(_Folder.MatchPosition)
                Return 1
            End Function

            Public Shared Function StoreItem_GetMatchProp(ByVal PropName As String, ByVal PropType As Integer) As Object
                Dim v As String = GetValue(_Folder, PropName)
                Return If(v, "")
            End Function

#End Region

#Region " Directory: handed on to the post office address book of Administration.Directory "

            Public Shared Function Directory_ClearFilter() As Integer
                Return Global.CylaTia.Administration.Directory.Directory_ClearFilter()
            End Function

            Public Shared Function Directory_SetFilterProperty(ByVal PropName As String, ByVal PropValue As String) As Integer
                Return Global.CylaTia.Administration.Directory.Directory_SetFilterProperty(PropName, PropValue)
            End Function

            Public Shared Function Directory_FindFirstEntry() As Integer
                Return Global.CylaTia.Administration.Directory.Directory_FindFirstEntry()
            End Function

            Public Shared Function Directory_FindNextEntry() As Integer
                Return Global.CylaTia.Administration.Directory.Directory_FindNextEntry()
            End Function

            Public Shared Function Directory_FindClose() As Integer
                Return Global.CylaTia.Administration.Directory.Directory_FindClose()
            End Function

            Public Shared Function Directory_OpenEntry(ByVal ItemKey As String, ByVal XMLParams As String) As Integer
                Return Global.CylaTia.Administration.Directory.Directory_OpenEntry(ItemKey, XMLParams)
            End Function

            Public Shared Function Directory_SelectEntry(ByVal URI As String, ByVal XMLParams As String) As Integer
                Return Global.CylaTia.Administration.Directory.Directory_SelectEntry(URI, XMLParams)
            End Function

            Public Shared Function Directory_GetEntry() As Integer
                Return Global.CylaTia.Administration.Directory.Directory_GetEntry()
            End Function

            Public Shared Function Directory_CreateEntry() As Integer
                Return Global.CylaTia.Administration.Directory.Directory_CreateEntry()
            End Function

            Public Shared Function DirectoryEntry_Clear() As Integer
                Return Global.CylaTia.Administration.Directory.DirectoryEntry_Clear()
            End Function

            Public Shared Function DirectoryEntry_Commit() As Integer
                Return Global.CylaTia.Administration.Directory.DirectoryEntry_Commit()
            End Function

            Public Shared Function Directory_DeleteEntry() As Integer
                Return Global.CylaTia.Administration.Directory.Directory_DeleteEntry()
            End Function

            Public Shared Function DirectoryEntry_GetPropertyType(ByVal PropName As String) As Integer
                Return Global.CylaTia.Administration.Directory.DirectoryEntry_GetPropertyType(PropName)
            End Function

            Public Shared Function MEAIDP_DirectoryEntry_GetProperty(ByVal ItemKey As String, ByVal PropName As String, ByRef Ptr As Long, ByRef Size As Integer) As Integer
                Return Global.CylaTia.Administration.Directory.DirectoryEntry_GetProperty(ItemKey, PropName, Ptr, Size)
            End Function

            Public Shared Function MEAIDP_DirectoryEntry_SetProperty(ByVal ItemKey As String, ByVal PropName As String, ByVal Value As String) As Integer
                Return Global.CylaTia.Administration.Directory.DirectoryEntry_SetProperty(ItemKey, PropName, Value)
            End Function

#End Region

        End Class
    End Class
End Class
