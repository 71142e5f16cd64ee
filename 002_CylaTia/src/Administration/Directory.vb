' Keeps a postoffice's address-book entries in two ways. The shared DirectoryEntry_* and
' Directory_* functions work on per-thread state over an XML index in the postoffice's VCFROOT
' folder. That index is reloaded whenever an entry is opened or a find starts, and rewritten on
' every create, commit or delete. Entries are written in this order: DirectoryEntry_Clear, then
' property setters, then Directory_CreateEntry or DirectoryEntry_Commit; they are read with
' Directory_SetFilterProperty, Directory_FindFirstEntry, Directory_FindNextEntry and
' Directory_FindClose. The instance methods instead copy their public fields into either a
' provider object (when ProviderPlatform.GetValue is non-zero) or a fixed-size structure handed to
' native routines, then copy the results back into the fields. ListDirectory builds its table
' through the shared path; GetFilteredListDataView uses the instance path.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports CylaTia.Configuration.AdapterBase

Namespace Administration
''' <summary>
''' Registered for COM under this ProgId. Instance fields describe a single entry for the provider
''' and native methods, while the shared functions ignore those fields and act on the calling
''' thread's DirectoryState.
''' </summary>
<Global.System.Runtime.InteropServices.ProgId("Directory_NET.Directory")> <CLSCompliant(True)> _
    Public Class Directory
    Inherits Providers.ProviderAdapterBase

#Region "Constants"
    ''' <summary>
    ''' Type codes reported by DirectoryEntry_GetPropertyType, which the VB_ wrappers use to choose
    ''' how a value is passed. DirectoryEntry_GetPropertyType returns ME_PROPTYPE_STRING for every
    ''' name, so both wrappers take their string branch.
    ''' </summary>
    Public Const ME_PROPTYPE_NOTFOUND = 0
    Public Const ME_PROPTYPE_STRING = 1
    Public Const ME_PROPTYPE_UNIXDATE = 2
    Public Const ME_PROPTYPE_FILETIME = 3
    Public Const ME_PROPTYPE_ISO8601DATE = 4
    Public Const ME_PROPTYPE_VBDATESTRING = 5
    Public Const ME_PROPTYPE_UNIXDATE_STRING = 6
    Public Const ME_PROPTYPE_DWORD = 7
    Public Const ME_PROPTYPE_SZSTRING = 8
    Public Const ME_PROPTYPE_DOUBLE = 9
    Public Const ME_PROPTYPE_BOOLEAN = 10

    Public Const gc_PRS_DISPLAY_NAME As String = "PRS_DISPLAYNAME"
    Public Const gc_PRS_EMAIL_ADDRESS As String = "PRS_EMAIL_ADDRESS"
    Public Const gc_PRS_DLID As String = "PRS_DLID"

    ''' <summary>
    ''' Element names inside an index entry, also used as filter keys. CreateEntry, OpenEntry and
    ''' FindEntries look up POSTOFFICE, DIRECTORYID, DLID and MAILBOX by these literal names.
    ''' </summary>
    Public Const gc_MEPROP_POSTOFFICE_TAG As String = "POSTOFFICE"
    Public Const gc_MEPROP_ACCOUNT_TAG As String = "ACCOUNT"
    Public Const gc_MEPROP_DIRECTORYID_TAG As String = "DIRECTORYID"
    Public Const gc_MEPROP_DLID_TAG As String = "DLID"
    Public Const gc_MEPROP_MAILBOX_TAG As String = "MAILBOX"
    Public Const gc_MEPROP_FOLDER_TAG As String = "FOLDER"
    Public Const gc_MEPROP_PROTOCOL_TAG As String = "PROTOCOL"
    Public Const gc_MEPROP_EMAIL_TAG As String = "EMAIL"
    Public Const gc_MEPROP_DISPLAYNAME_TAG As String = "DISPLAYNAME"

    Public Const gc_MEPROP_NICKNAME_TAG As String = "PR_NICKNAME"
    Public Const gc_MEPROP_EMAIL_BNP = "PR_EMAIL_ADDRESS"

    ''' <summary>
    ''' Property names passed to the getters and setters. Each property is stored as a child element
    ''' with exactly this name, so any name given must be a valid XML element name, or CreateElement
    ''' throws.
    ''' </summary>
    Public Const gc_PROP_ITEMID As String = "ME_ITEM_ID"
    Public Const gc_PROP_COMPANY_NAME As String = "PR_COMPANY_NAME"
    Public Const gc_PROP_EMAIL_ADDRESS As String = "PR_EMAIL_ADDRESS"
    Public Const gc_PROP_BNP_Email1Address As String = "PR_BNP_Email1Address"
    Public Const gc_PROP_DEPARTMENT_NAME As String = "PR_DEPARTMENT_NAME"
    Public Const gc_PROP_DISPLAY_NAME As String = "PR_DISPLAY_NAME"
    Public Const gc_PROP_GIVEN_NAME As String = "PR_GIVEN_NAME"
    Public Const gc_PROP_MIDDLE_NAME As String = "PR_MIDDLE_NAME"
    Public Const gc_PROP_NORMALIZED_SUBJECT As String = "PR_NORMALIZED_SUBJECT"
    Public Const gc_PROP_SUBJECT As String = "PR_SUBJECT"
    Public Const gc_PROP_SURNAME As String = "PR_SURNAME"
    Public Const gc_PROP_NICKNAME As String = "PR_NICKNAME"
    Public Const gc_PROP_TITLE As String = "PR_TITLE"
    Public Const gc_PROP_DISPLAY_NAME_PREFIX As String = "PR_DISPLAY_NAME_PREFIX"
    Public Const gc_PROP_CELLULAR_TELEPHONE_NUMBER As String = "PR_CELLULAR_TELEPHONE_NUMBER"
    Public Const gc_PROP_HOME_TELEPHONE_NUMBER As String = "PR_HOME_TELEPHONE_NUMBER"
    Public Const gc_PROP_OFFICE_TELEPHONE_NUMBER As String = "PR_OFFICE_TELEPHONE_NUMBER"
    Public Const gc_PROP_STATE_OR_PROVINCE As String = "PR_STATE_OR_PROVINCE"
    Public Const gc_PROP_COUNTRY As String = "PR_COUNTRY"
    Public Const gc_PROP_STREET_ADDRESS As String = "PR_STREET_ADDRESS"
    Public Const gc_PROP_LOCALITY As String = "PR_LOCALITY"
    Public Const gc_PROP_POSTAL_CODE As String = "PR_POSTAL_CODE"
    Public Const gc_PROP_HOME_STATE_OR_PROVINCE As String = "PR_HOME_STATE_OR_PROVINCE"
    Public Const gc_PROP_HOME_COUNTRY As String = "PR_HOME_COUNTRY"
    Public Const gc_PROP_HOME_STREET_ADDRESS As String = "PR_HOME_STREET_ADDRESS"
    Public Const gc_PROP_HOME_LOCALITY As String = "PR_HOME_LOCALITY"
    Public Const gc_PROP_HOME_POSTAL_CODE As String = "PR_HOME_POSTAL_CODE"
    Public Const gc_PROP_OTHER_STATE_OR_PROVINCE As String = "PR_OTHER_STATE_OR_PROVINCE"
    Public Const gc_PROP_OTHER_COUNTRY As String = "PR_OTHER_COUNTRY"
    Public Const gc_PROP_OTHER_STREET_ADDRESS As String = "PR_OTHER_STREET_ADDRESS"
    Public Const gc_PROP_OTHER_LOCALITY As String = "PR_OTHER_LOCALITY"
    Public Const gc_PROP_OTHER_POSTAL_CODE As String = "PR_OTHER_POSTAL_CODE"
    Public Const gc_PROP_ASSISTANT As String = "PR_ASSISTANT"
    Public Const gc_PROP_PAGER_TELEPHONE_NUMBER As String = "PR_PAGER_TELEPHONE_NUMBER"
    Public Const gc_PROP_BUSINESS_FAX_NUMBER As String = "PR_BUSINESS_FAX_NUMBER"
    Public Const gc_PROP_BIRTHDAY As String = "PR_BIRTHDAY"
    Public Const gc_PROP_BUSINESS_HOME_PAGE As String = "PR_BUSINESS_HOME_PAGE"
    Public Const gc_PROP_MSMESSENGER As String = "PR_MSMESSENGER"
    Public Const gc_PROP_BNP_Email2Address As String = "PR_BNP_Email2Address"
    Public Const gc_PROP_BNP_Email3Address As String = "PR_BNP_Email3Address"
    Public Const gc_PROP_NOTE As String = "PR_NOTE"


    ''' <summary>
    ''' Describes one entry for the instance methods, which send these values out and overwrite them
    ''' with what comes back. An EntryType of -1 means "not given" in GetMatchingRules and in
    ''' GetFilteredListDataView's reset.
    ''' </summary>
    Public DirectoryEntryID As String
    Public DisplayName As String
    Public Account As String
    Public MailAddress As String
    Public DirectoryLocatorID As String
    Public EntryType As Integer
    Public Host As String
    Public SortOrder As String
    ''' <summary>
    ''' ListDirectory clamps these before listing: a negative TopRecord becomes 0, and a
    ''' RecordsPerPage outside 1..300 becomes 10.
    ''' </summary>
    Public TopRecord As Integer
    Public RecordsPerPage As Integer
    ''' <summary>
    ''' Set by ListDirectory to the number of entries it read, counted before FilterTable removes
    ''' any rows.
    ''' </summary>
    Public NumRecords As Integer
    ''' <summary>
    ''' A Like pattern matched against FullName in ListDirectory. An empty value turns that
    ''' filtering off.
    ''' </summary>
    Public Filter As String = ""

#End Region


#Region "External Declarations (Com+ Wrappers)"

    ' Directory Declarations
    Public Structure IDIRECTORYENTRYTYPE
        ''' <summary>
        ''' Each ByValTStr field is laid out inline as a fixed character buffer of SizeConst, so the
        ''' native routines receive one flat block of the sizes shown.
        ''' </summary>
        <VBFixedString(256), _
       System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> _
        Public DirectoryEntryID As String       ' Identifies the entry in the directory
        <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> _
        Public DisplayName As String            ' The Display name (e.g, a person's name or AllUsers@ for a group list)
        <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> _
        Public Account As String                ' The postoffice of the directory entry (or group list)
        Public EntryType As Integer             ' One of DL_RECIPIENT or DL_GroupAddress
        <VBFixedString(2048), System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=2048)> _
        Public DirectoryLocatorID As String     ' This is the address of the entry - it may not be resolvable - for Exchange 2K+, it is the EX style address
        <VBFixedString(1024), System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=1024)> _
        Public MailAddress As String            ' This is the address of the entry - it is guaranteed to be resolvable - for Exchange 2k+ this is the SMTP address
    End Structure

    ' Special wrapper for .Net framework which has it's own Directory and Filter classes
    Public Declare Function SetCurrentHost Lib "MEAIDP.DLL" (ByVal CurrentHost As String) As Integer


    'Function to clear the current row in memory without comiting
    Public Shared Function DirectoryEntry_Clear() As Integer
        ' The pending entry is a detached element owned by a throwaway document, not by the index.
        ' Because its owner differs from d.Doc, DirectoryEntry_Commit routes it through
        ' Directory_CreateEntry instead of saving in place. Any entry selected before this call is
        ' deselected, but it stays in the loaded index.
        DirState().Current = New System.Xml.XmlDocument().CreateElement("ELEMENT")
        Return 1
    End Function

    'Funtion to start a new directory entry
    ''' <summary>
    ''' Adds the pending entry (the properties set since DirectoryEntry_Clear) to the directory of
    ''' its POSTOFFICE as item DIRECTORYID, in place of an entry with that id, and selects it.
    ''' </summary>
    Public Shared Function Directory_CreateEntry() As Integer
        ' Works on the pending element set up by DirectoryEntry_Clear and filled through
        ' DirectoryEntry_SetProperty. It also accepts a selected entry, which it re-imports into a
        ' freshly loaded index.
        Dim d As DirectoryState = DirState()
        If d.Current Is Nothing Then Return 0
        ' The postoffice comes from the pending entry's own POSTOFFICE child, or failing that from
        ' the POSTOFFICE filter. If neither is present, LoadDirectoryIndex rejects the empty name
        ' and the call returns 0.
        Dim sPostoffice As String = If(d.Current("POSTOFFICE")?.InnerText, "")
        If sPostoffice = "" Then d.Filter.TryGetValue("POSTOFFICE", sPostoffice)
        If Not LoadDirectoryIndex(d, sPostoffice) Then Return 0
        ' The deep import copies the pending element into the index document, which ReplaceChild
        ' and AppendChild require. d.Current still points at the detached original until it is
        ' replaced below.
        Dim e As System.Xml.XmlElement = CType(d.Doc.ImportNode(d.Current, True), System.Xml.XmlElement)
        ' A missing DIRECTORYID becomes a new uppercase GUID in braces. Every stored entry
        ' therefore has an id, and the ID attribute and the lookup in Directory_OpenEntry depend
        ' on that.
        If e("DIRECTORYID") Is Nothing Then SetEntryValue(e, "DIRECTORYID", "{" & Guid.NewGuid().ToString().ToUpper() & "}")
        ' DLID is derived from MAILBOX only when the caller gave a mailbox and no DLID of its own.
        If e("DLID") Is Nothing AndAlso e("MAILBOX") IsNot Nothing Then SetEntryValue(e, "DLID", Mailbox.GetMailboxDLI(sPostoffice, e("MAILBOX").InnerText))
        ' The ID attribute mirrors DIRECTORYID, and the search on the next lines matches on it,
        ' ignoring letter case.
        e.SetAttribute("ID", e("DIRECTORYID").InnerText)
        Dim root As System.Xml.XmlElement = d.Doc.DocumentElement
        Dim old As System.Xml.XmlElement = root.SelectNodes("ELEMENT").Cast(Of System.Xml.XmlElement).FirstOrDefault(Function(x) String.Equals(x.GetAttribute("ID"), e.GetAttribute("ID"), StringComparison.OrdinalIgnoreCase))
        If old Is Nothing Then
            ' LASTUID holds "x" followed by a hex counter. For example, "x1F" gives Substring(1) =
            ' "1F" = 31, plus 1 = 32; it is stored back as "x20" and the entry gets UID "32" in
            ' decimal. "x0", a missing attribute, or a bare "x" all start the count at 1.
            Dim sLast As String = root.GetAttribute("LASTUID")
            Dim iLast As Integer = If(sLast.Length > 1, Convert.ToInt32(sLast.Substring(1), 16), 0) + 1
            root.SetAttribute("LASTUID", "x" & Hex(iLast))
            e.SetAttribute("UID", CStr(iLast))
            root.AppendChild(e)
        Else
            ' A replaced entry keeps its predecessor's UID, so editing an entry never changes its
            ' number, and LASTUID only grows on additions.
            e.SetAttribute("UID", old.GetAttribute("UID"))
            root.ReplaceChild(e, old)
        End If
        ' Selecting the stored element lets a later DirectoryEntry_Commit take the save-in-place
        ' branch rather than creating the entry again.
        d.Current = e
        Return SaveDirectoryIndex(d)
    End Function

    'Directory_OpenEntry
    ''' <summary>
    ''' Selects the entry whose DIRECTORYID or DLID is ItemKey, or whose locator (DLID then
    ''' DIRECTORYID) is; the postoffice is the POSTOFFICE filter, else the one a VCF:// key names.
    ''' </summary>
    Public Shared Function Directory_OpenEntry(ByVal ItemKey As String, ByVal XMLParams As String) As Integer
        Dim d As DirectoryState = DirState()
        Dim sPostoffice As String = Nothing
        If Not d.Filter.TryGetValue("POSTOFFICE", sPostoffice) AndAlso If(ItemKey, "").StartsWith("VCF://", StringComparison.OrdinalIgnoreCase) Then
            sPostoffice = ItemKey.Substring(6).Split("/"c)(0)
        End If
        ' Cleared first, so a failed open leaves nothing selected and later setters and getters
        ' return 0.
        d.Current = Nothing
        ' Every open reloads the index from disk into a new document. Properties set on a
        ' previously selected entry but not committed are therefore dropped.
        If String.IsNullOrEmpty(ItemKey) OrElse Not LoadDirectoryIndex(d, sPostoffice) Then Return 0
        For Each e As System.Xml.XmlElement In d.Doc.DocumentElement.SelectNodes("ELEMENT")
            Dim sID As String = If(e("DIRECTORYID")?.InnerText, "")
            Dim sDLID As String = If(e("DLID")?.InnerText, "")
            ' An entry matches on its DIRECTORYID, on its DLID, or on DLID followed directly by
            ' DIRECTORYID, all ignoring case. With DLID "abc" and id "{X}", any of "{X}", "abc" or
            ' "abc{X}" selects it. The first match in document order wins.
            If ItemKey.Equals(sID, StringComparison.OrdinalIgnoreCase) OrElse ItemKey.Equals(sDLID, StringComparison.OrdinalIgnoreCase) OrElse ItemKey.Equals(sDLID & sID, StringComparison.OrdinalIgnoreCase) Then
                d.Current = e
                Return 1
            End If
        Next
        Return 0
    End Function

    'Function to set property
    Public Shared Function DirectoryEntry_SetProperty(ByVal ItemKey As String, ByVal PropName As String, ByVal PropValue As String) As Integer
        ' With a key, the entry is opened first, which reloads the index. Without a key, the value
        ' goes to whatever is current, pending or selected. The change stays in memory until
        ' DirectoryEntry_Commit or Directory_CreateEntry.
        Dim d As DirectoryState = DirState()
        If Not String.IsNullOrEmpty(ItemKey) Then Directory_OpenEntry(ItemKey, "")
        If d.Current Is Nothing OrElse String.IsNullOrEmpty(PropName) Then Return 0
        SetEntryValue(d.Current, PropName, PropValue)
        Return 1
    End Function
    ''' <summary>
    ''' Kept as a separate name for the string branch of VB_DirectoryEntry_SetProperty; it behaves
    ''' exactly like DirectoryEntry_SetProperty.
    ''' </summary>
    Public Shared Function DirectoryEntry_SetProperty_String(ByVal ItemKey As String, ByVal PropName As String, ByVal PropValue As String) As Integer
        Return DirectoryEntry_SetProperty(ItemKey, PropName, PropValue)
    End Function
    ''' <summary>
    ''' These typed setters bind to the native library's DirectoryEntry_SetProperty export and do
    ''' not touch the per-thread XML state the managed setters use.
    ''' </summary>
    Public Declare Function DirectoryEntry_SetProperty_FT Lib "MEAIDP.DLL" Alias "DirectoryEntry_SetProperty" (ByVal ItemKey As String, ByVal PropName As String, ByRef PropValue As System.Runtime.InteropServices.ComTypes.FILETIME) As Integer
    Public Declare Function DirectoryEntry_SetProperty_Bool Lib "MEAIDP.DLL" Alias "DirectoryEntry_SetProperty" (ByVal ItemKey As String, ByVal PropName As String, ByVal PropValue As Boolean) As Integer
    Public Declare Function DirectoryEntry_SetProperty_Int Lib "MEAIDP.DLL" Alias "DirectoryEntry_SetProperty" (ByVal ItemKey As String, ByVal PropName As String, ByRef PropValue As Integer) As Integer
    Public Declare Function DirectoryEntry_SetProperty_Dbl Lib "MEAIDP.DLL" Alias "DirectoryEntry_SetProperty" (ByVal ItemKey As String, ByVal PropName As String, ByRef PropValue As Double) As Integer

    'Function to get property
    ''' <summary>
    ''' Hands the value out in unmanaged memory (Result) as a null-terminated string; ResultSize
    ''' counts the null. DirectoryEntry_FreeProperty releases it.
    ''' </summary>
    Public Shared Function DirectoryEntry_GetProperty(ByVal ItemKey As String, ByVal PropName As String, ByRef Result As Long, ByRef ResultSize As Integer) As Integer
        Dim d As DirectoryState = DirState()
        ' Zeroed first, so every failure returns a null pointer and size 0, and the caller has
        ' nothing to free.
        Result = 0
        ResultSize = 0
        If Not String.IsNullOrEmpty(ItemKey) Then Directory_OpenEntry(ItemKey, "")
        ' A property the entry lacks is a failure (0), not an empty value. A property set to ""
        ' succeeds with a one-byte buffer holding only the null.
        If d.Current Is Nothing OrElse String.IsNullOrEmpty(PropName) OrElse d.Current(PropName) Is Nothing Then Return 0
        ' Encoded with Encoding.Default plus a trailing null; VB_DirectoryEntry_GetProperty reads
        ' it back with PtrToStringAnsi, so the two encodings must agree. For example, "Ann" gives
        ' 4 bytes, and ResultSize is 4.
        Dim bData() As Byte = System.Text.Encoding.Default.GetBytes(d.Current(PropName).InnerText & vbNullChar)
        Dim pData As IntPtr = Marshal.AllocHGlobal(bData.Length)
        Marshal.Copy(bData, 0, pData, bData.Length)
        ' The pointer is widened to Long so that it fits the ByRef Long slot on both 32- and
        ' 64-bit processes.
        Result = pData.ToInt64()
        ResultSize = bData.Length
        Return 1
    End Function

    'Function to clear a property value that has been obtained with GetProperty
    Public Shared Function DirectoryEntry_FreeProperty(ByVal lpResult As Long) As Integer
        ' Zero is ignored, matching the null pointer that a failed DirectoryEntry_GetProperty
        ' returns. Each non-zero pointer must be freed exactly once.
        If lpResult <> 0 Then Marshal.FreeHGlobal(New IntPtr(lpResult))
        Return 1
    End Function

    'Function to get the value type of a given property name
    Public Shared Function DirectoryEntry_GetPropertyType(ByVal PropName As String) As Integer
        ' Entries keep every property as text.
        Return ME_PROPTYPE_STRING
    End Function

    'Function to generate directory locator id
    Public Declare Function Generate_DirectoryLocatorID Lib "MEAIDP.DLL" (ByVal ItemKey As String, ByVal XMLParams As String) As Integer

    'Function to commit the current directory entry and add it as new entry in the directory table
    Public Shared Function DirectoryEntry_Commit() As Integer
        Dim d As DirectoryState = DirState()
        If d.Current Is Nothing Then Return 0
        ' A pending entry from DirectoryEntry_Clear, or a selected entry that has been removed
        ' from its parent, goes through Directory_CreateEntry. An entry still attached to the
        ' loaded index is saved as it is.
        If d.Current.OwnerDocument IsNot d.Doc OrElse d.Current.ParentNode Is Nothing Then Return Directory_CreateEntry()
        Return SaveDirectoryIndex(d)
    End Function

    'Function to Select an entry for reading, editing, deleting
    Public Shared Function Directory_SelectEntry(ByVal URI As String, ByVal XMLParams As String) As Integer
        ' With a URI the result is 1 or 0 from Directory_OpenEntry. Without one it is
        ' Directory_GetEntry's match count, which can be greater than 1.
        If Not String.IsNullOrEmpty(URI) Then Return Directory_OpenEntry(URI, XMLParams)
        Return Directory_GetEntry()
    End Function

    Public Shared Function Directory_ClearFilter() As Integer
        ' This removes POSTOFFICE as well, so finds return nothing until the postoffice filter is
        ' set again.
        DirState().Filter.Clear()
        Return 1
    End Function

    ''' <summary>
    ''' Selects the first entry matching the filter and returns how many match.
    ''' </summary>
    Public Shared Function Directory_GetEntry() As Integer
        Dim d As DirectoryState = DirState()
        Dim Matches As List(Of System.Xml.XmlElement) = FindEntries(d)
        ' When no postoffice is set, FindEntries returns Nothing; this leaves nothing selected and
        ' returns 0.
        d.Current = Matches?.FirstOrDefault()
        Return If(Matches Is Nothing, 0, Matches.Count)
    End Function

    ''' <summary>
    ''' POSTOFFICE names the directory; any other filter property must equal the entry's (letter
    ''' case ignored).
    ''' </summary>
    Public Shared Function Directory_SetFilterProperty(ByVal PropName As String, ByVal PropValue As String) As Integer
        ' Keys ignore case, and setting a key again replaces its value. A Nothing value is stored
        ' as "", which also matches entries that lack the property, because FindEntries reads a
        ' missing element as "".
        DirState().Filter(PropName) = If(PropValue, "")
        Return 1
    End Function

    Public Shared Function Directory_FindFirstEntry() As Integer
        Dim d As DirectoryState = DirState()
        ' The matches are taken as a list at this point, and the later steps walk that list.
        ' Position -1 makes the first increment in Directory_FindNextEntry land on index 0.
        d.Items = FindEntries(d)
        d.Position = -1
        Return Directory_FindNextEntry()
    End Function

    Public Shared Function Directory_FindNextEntry() As Integer
        Dim d As DirectoryState = DirState()
        ' Cleared on every call, so once the list runs out nothing stays selected from the
        ' previous step.
        d.Current = Nothing
        If d.Items Is Nothing Then Return 0
        d.Position += 1
        ' Past the end it keeps returning 0. Position keeps counting up, but no item is read.
        If d.Position >= d.Items.Count Then Return 0
        d.Current = d.Items(d.Position)
        Return 1
    End Function

    Public Shared Function Directory_DeleteEntry() As Integer
        Dim d As DirectoryState = DirState()
        ' Only an entry attached to the loaded index can be deleted. A pending entry, or one
        ' already removed, returns 0 and nothing is written.
        If d.Current Is Nothing OrElse d.Current.ParentNode Is Nothing OrElse d.Current.OwnerDocument IsNot d.Doc Then Return 0
        d.Current.ParentNode.RemoveChild(d.Current)
        d.Current = Nothing
        ' The removal reaches disk straight away, with the index rewritten and the stamp renewed.
        Return SaveDirectoryIndex(d)
    End Function

    Public Shared Function Directory_FindClose() As Integer
        ' This releases only the find list; the entry last returned stays selected for getters and
        ' setters.
        DirState().Items = Nothing
        Return 1
    End Function

    'Directory SINK functions
    'Used by Exchange 2000 Sink - to list all users by iterating through the proxy addresses
    Public Declare Function Directory_SinkFindFirstEntry Lib "MEAIDP.DLL" () As Integer
    Public Declare Function Directory_SinkFindNextEntry Lib "MEAIDP.DLL" () As Integer
    Public Declare Function Directory_SinkFindClose Lib "MEAIDP.DLL" () As Integer

    'File Time functions
    Public Declare Function UnixTimeToFileTime Lib "MEAISP.DLL" (ByVal unixtime As Integer, ByRef FT As System.Runtime.InteropServices.ComTypes.FILETIME) As Integer
    Public Declare Function UnixTimeFromFileTime Lib "MEAISP.DLL" (ByRef FT As System.Runtime.InteropServices.ComTypes.FILETIME) As Integer
    Public Declare Function UnixTimestampToFileTime Lib "MEAISP.DLL" (ByVal unixtime As Long, ByRef FT As System.Runtime.InteropServices.ComTypes.FILETIME) As Integer
    Public Declare Function UnixTimestampFromFileTime Lib "MEAISP.DLL" (ByRef FT As System.Runtime.InteropServices.ComTypes.FILETIME) As Long

    ' \\Procedure prototypes for MEAIDP.DLL
    Public Declare Function DirectoryGet Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer
    ''' <summary>
    ''' Each native routine takes the structure ByRef and writes its result back into it; the
    ''' instance methods then copy that result into their fields.
    ''' </summary>
    Public Declare Function DirectoryFindFirst Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer
    Public Declare Function DirectoryFindNext Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer
    Public Declare Function DirectoryAdd Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer
    Public Declare Function DirectoryEdit Lib "MEAIDP.DLL" (ByRef TargetDirectory As IDIRECTORYENTRYTYPE, ByRef NewDirectory As IDIRECTORYENTRYTYPE) As Integer
    Public Declare Function DirectoryRemove Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer
    Public Declare Function DirectoryFindClose Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer
    Public Declare Function SetPosition Lib "MEAIDP.DLL" (ByVal CurrentHost As Integer) As Integer
    Public Declare Function GetLength Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer

#End Region

#Region "Directory entries: the postoffice's VCFROOT folder"

    ''' <summary>
    ''' The address book of a postoffice is its $VCFROOT folder, MAILROOT\postoffice\VCFROOT:
    ''' _index.xml in the store's folder index format, &lt;BASEELEMENT LASTUID="xN"&gt; with one
    ''' &lt;ELEMENT ID="DIRECTORYID" UID="n"&gt; per entry and a child element per property
    ''' (POSTOFFICE, MAILBOX, DIRECTORYID, DLID, DISPLAYNAME, PR_EMAIL_ADDRESS, ...). Every change
    ''' rewrites _index.mod beside it, the stamp ConfigurationManager.Organization watches. The
    ''' filter, the find list and the selected (or pending) entry are kept per thread.
    ''' </summary>
    Private Class DirectoryState
        ''' <summary>
        ''' Set by LoadDirectoryIndex and reused by SaveDirectoryIndex, so a save writes to the
        ''' folder the index was last loaded from.
        ''' </summary>
        Public Folder As String
        ''' <summary>
        ''' Replaced by a new document on every load. Elements held from an earlier load no longer
        ''' belong to it.
        ''' </summary>
        Public Doc As System.Xml.XmlDocument
        Public Filter As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' The result of the last Directory_FindFirstEntry; Directory_FindNextEntry walks it.
        ''' </summary>
        Public Items As List(Of System.Xml.XmlElement)
        ''' <summary>
        ''' The index into Items, -1 before the first step.
        ''' </summary>
        Public Position As Integer
        ''' <summary>
        ''' Either an element of Doc (a selected entry) or a detached element (a pending one). The
        ''' owner check in DirectoryEntry_Commit tells the two apart.
        ''' </summary>
        Public Current As System.Xml.XmlElement
    End Class

    ''' <summary>
    ''' A ThreadStatic field initializer would run only on the first thread, so the state is created
    ''' lazily in DirState instead, giving each thread its own filter and selection.
    ''' </summary>
    <ThreadStatic> Private Shared _DirState As DirectoryState

    Private Shared Function DirState() As DirectoryState
        If _DirState Is Nothing Then _DirState = New DirectoryState
        Return _DirState
    End Function

    Private Shared Function LoadDirectoryIndex(ByVal d As DirectoryState, ByVal sPostoffice As String) As Boolean
        ' An empty name, or one containing "..", is refused. Open, create and find then return 0
        ' or Nothing without touching any file.
        If String.IsNullOrEmpty(sPostoffice) OrElse sPostoffice.Contains("..") Then Return False
        d.Folder = modConfig.GetMailRoot() & "\" & sPostoffice & "\VCFROOT"
        d.Doc = New System.Xml.XmlDocument
        ' A missing index gives an empty root with LASTUID "x0", so the first entry gets UID 1.
        ' Nothing is written until SaveDirectoryIndex.
        If IO.File.Exists(d.Folder & "\_index.xml") Then
            d.Doc.Load(d.Folder & "\_index.xml")
        Else
            d.Doc.AppendChild(d.Doc.CreateElement("BASEELEMENT"))
            d.Doc.DocumentElement.SetAttribute("LASTUID", "x0")
        End If
        Return True
    End Function

    Private Shared Function SaveDirectoryIndex(ByVal d As DirectoryState) As Integer
        ' Creates the folder the first time an entry is saved; when the folder already exists this
        ' does nothing.
        IO.Directory.CreateDirectory(d.Folder)
        d.Doc.Save(d.Folder & "\_index.xml")
        ' The stamp is written after the index, so it changes only once the new index is on disk.
        ' It holds the current UTC time in round-trip format.
        IO.File.WriteAllText(d.Folder & "\_index.mod", DateTime.UtcNow.ToString("o"))
        Return 1
    End Function

    Private Shared Function FindEntries(ByVal d As DirectoryState) As List(Of System.Xml.XmlElement)
        Dim sPostoffice As String = Nothing
        ' The postoffice comes only from the filter; without it the load fails and the result is
        ' Nothing, not an empty list.
        d.Filter.TryGetValue("POSTOFFICE", sPostoffice)
        If Not LoadDirectoryIndex(d, sPostoffice) Then Return Nothing
        ' Every filter key other than POSTOFFICE must equal the entry's child text, ignoring case,
        ' with a missing child read as "". With filter {POSTOFFICE: "sales", DISPLAYNAME: "ann"},
        ' an entry whose DISPLAYNAME is "Ann" matches whatever its other properties hold. A filter
        ' holding only POSTOFFICE returns every entry in document order.
        Return d.Doc.DocumentElement.SelectNodes("ELEMENT").Cast(Of System.Xml.XmlElement).Where(
            Function(e) d.Filter.All(Function(f) f.Key.Equals("POSTOFFICE", StringComparison.OrdinalIgnoreCase) OrElse
                                         String.Equals(If(e(f.Key)?.InnerText, ""), f.Value, StringComparison.OrdinalIgnoreCase))).ToList()
    End Function

    Private Shared Sub SetEntryValue(ByVal e As System.Xml.XmlElement, ByVal PropName As String, ByVal PropValue As String)
        ' The child is created on first use, and later calls overwrite the first child of that
        ' name. Nothing is stored as "".
        If e(PropName) Is Nothing Then e.AppendChild(e.OwnerDocument.CreateElement(PropName))
        e(PropName).InnerText = If(PropValue, "")
    End Sub

#End Region

    Public Shared Function VB_DirectoryEntry_SetProperty(ByVal ItemKey As String, ByVal PropName As String, ByVal PropValue As Object) As Long

        ' Manager function to internally implement GetProperty semantics
        ' so we can overcome MSVB holing the VARIANT intact

        VB_DirectoryEntry_SetProperty = 0&
        Dim PropType As Integer
        ' The type decides how the value is passed. Because DirectoryEntry_GetPropertyType answers
        ' ME_PROPTYPE_STRING, the value is turned into text and goes to the managed store.
        PropType = DirectoryEntry_GetPropertyType(PropName)
        Select Case PropType
            Case ME_PROPTYPE_SZSTRING
                VB_DirectoryEntry_SetProperty = DirectoryEntry_SetProperty_String(ItemKey, PropName, PropValue)
            Case ME_PROPTYPE_DOUBLE
                ' On Error Resume Next lets a failed conversion fall through, so res stays 0 and
                ' the native call still runs.
                On Error Resume Next
                Dim res As Double
                res = PropValue
                VB_DirectoryEntry_SetProperty = DirectoryEntry_SetProperty_Dbl(ItemKey, PropName, res)
            Case ME_PROPTYPE_STRING
                VB_DirectoryEntry_SetProperty = DirectoryEntry_SetProperty_String(ItemKey, PropName, PropValue)
            Case ME_PROPTYPE_BOOLEAN
                Dim bResult As Boolean, lResult As Integer
                bResult = PropValue

                'lResult will be the result from the call
                'but then we need to convert the temp result
                'we only change lresult on a success
                lResult = DirectoryEntry_SetProperty_Bool(ItemKey, PropName, bResult)
                bResult = lResult

                VB_DirectoryEntry_SetProperty = lResult
            Case ME_PROPTYPE_DWORD
                Dim res As Integer
                res = PropValue
                VB_DirectoryEntry_SetProperty = DirectoryEntry_SetProperty_Int(ItemKey, PropName, res)
            Case ME_PROPTYPE_FILETIME
                On Error Resume Next
                Dim timeDiff As Long
                Dim result As Integer

                Dim FT As System.Runtime.InteropServices.ComTypes.FILETIME
                ' A non-date value is sent as Integer.MaxValue, which the getter turns back into
                ' 1/1/4501. A date is sent as seconds since 1/1/1970: for example, 1/2/1970 gives
                ' 86400.
                If VarType(PropValue) <> vbDate Then
                    timeDiff = Integer.MaxValue
                    result = UnixTimeToFileTime(timeDiff, FT)
                Else
                    timeDiff = DateDiff(DateInterval.Second, #1/1/1970#, CType(PropValue, Date))
                    result = UnixTimeToFileTime(timeDiff, FT)
                End If

                VB_DirectoryEntry_SetProperty = DirectoryEntry_SetProperty_FT(ItemKey, PropName, FT)
            Case Else
                ' An unknown type code only writes the code to the console, and the function
                ' returns 0.
                Console.Write(PropType)
        End Select
    End Function

    ''' <summary>
    ''' A shallow copy; the entry fields declared here are strings and integers, so changing the
    ''' clone's fields leaves the original's alone.
    ''' </summary>
    Public Function Clone() As Directory
        Return CType(MemberwiseClone(), Directory)
    End Function

    Public Shared Function VB_DirectoryEntry_GetProperty(ByVal ItemKey As String, ByVal PropName As String) As Object

        ' Manager function to internally implement GetProperty semantics
        ' so we can overcome MSVB holing the VARIANT intact
        Dim resultptr As Long
        Dim resultsize As Integer
        Dim result As Long

        ' With an empty ItemKey this reads from the currently selected entry, which is how
        ' ListDirectory reads each find result.
        result = DirectoryEntry_GetProperty(ItemKey, PropName, resultptr, resultsize)

        If result = 0 Then
            VB_DirectoryEntry_GetProperty = ""
        End If

        VB_DirectoryEntry_GetProperty = ""

        ' ResultSize counts the trailing null, so 1 means an empty value and gives "". Only sizes
        ' above 1 are read.
        If resultsize > 0 Then
            Select Case DirectoryEntry_GetPropertyType(PropName)
                Case ME_PROPTYPE_FILETIME
                    If resultsize > 1 Then
                        Dim testres As Long
                        Dim pRes As New IntPtr(resultptr)
                        Dim timeDateUtc As System.Runtime.InteropServices.ComTypes.FILETIME = CType(Marshal.PtrToStructure(pRes, GetType(System.Runtime.InteropServices.ComTypes.FILETIME)), System.Runtime.InteropServices.ComTypes.FILETIME)
                        testres = UnixTimeFromFileTime(timeDateUtc)

                        If testres = Integer.MaxValue Then
                            ' Integer.MaxValue is the value that the setter sends for non-dates,
                            ' and it maps back to 1/1/4501. Other values count seconds from
                            ' 1/1/1970.
                            VB_DirectoryEntry_GetProperty = #1/1/4501#
                        Else
                            VB_DirectoryEntry_GetProperty = DateAdd(DateInterval.Second, testres, #1/1/1970#)
                        End If
                        result = DirectoryEntry_FreeProperty(resultptr)
                    End If
                Case ME_PROPTYPE_DWORD
                Case Else
                    If resultsize > 1 Then
                        Dim bData() As Byte
                        ReDim bData(resultsize - 2)
                        Dim pBuffer As New IntPtr(resultptr)
                        ' Reads up to the first null as ANSI text, matching the Encoding.Default
                        ' bytes written by DirectoryEntry_GetProperty. The buffer is freed
                        ' straight afterwards.
                        VB_DirectoryEntry_GetProperty = Marshal.PtrToStringAnsi(pBuffer)
                        result = DirectoryEntry_FreeProperty(resultptr)
                    End If
            End Select
        End If

    End Function

    ''' <summary>
    ''' Creates the provider once, from Account and Host as they are at the first call; later
    ''' changes to those fields don't replace it.
    ''' </summary>
    Public Overrides Sub ProviderInit()

        If ProviderObject Is Nothing Then
            ProviderObject = New Configuration.Providers.Directory(Account, Host)
        End If
    End Sub

    ''' <summary>
    ''' Only fields holding a value become match rules, and EntryType is skipped when it is -1. With
    ''' no rules at all, the method returns Nothing instead of an empty set.
    ''' </summary>
    Private Function GetMatchingRules() As Configuration.AdapterBase.ColumnMatchingRules

        Dim mrMatching As New Configuration.AdapterBase.ColumnMatchingRules()

        If (Not (String.IsNullOrEmpty(Account))) Then
            mrMatching.AddRule(Configuration.Providers.Directory.Columns.Postoffice, Account, False, True, False)
        End If

        If (Not (String.IsNullOrEmpty(DirectoryEntryID))) Then
            mrMatching.AddRule(Configuration.Providers.Directory.Columns.DirectoryEntryID, DirectoryEntryID, False, True, False)
        End If

        If (Not (String.IsNullOrEmpty(MailAddress))) Then
            mrMatching.AddRule(Configuration.Providers.Directory.Columns.Address, MailAddress, False, True, False)
        End If

        If (Not (String.IsNullOrEmpty(DisplayName))) Then
            mrMatching.AddRule(Configuration.Providers.Directory.Columns.DisplayName, DisplayName, False, True, False)
        End If

        If (Not (-1 = EntryType)) Then
            mrMatching.AddRule(Configuration.Providers.Directory.Columns.EntryType, EntryType, False, True)
        End If

        If (Not (String.IsNullOrEmpty(DirectoryLocatorID))) Then
            mrMatching.AddRule(Configuration.Providers.Directory.Columns.LocatorID, DirectoryLocatorID, False, True, False)
        End If

        If (0 = mrMatching.Count) Then
            mrMatching = Nothing
        End If

        Return mrMatching

    End Function

    Private Function GetColumnValues() As ColumnValues

        Try

            Dim cvColumnvalues As New ColumnValues

            ' Unlike GetMatchingRules, all six fields are added here, empty ones included. If
            ' building the set throws, the method returns Nothing.
            cvColumnvalues.AddValue(Configuration.Providers.Directory.Columns.Postoffice, Account, False, True)
            cvColumnvalues.AddValue(Configuration.Providers.Directory.Columns.DirectoryEntryID, DirectoryEntryID, False, True)
            cvColumnvalues.AddValue(Configuration.Providers.Directory.Columns.DisplayName, DisplayName, False, True)
            cvColumnvalues.AddValue(Configuration.Providers.Directory.Columns.Address, MailAddress, False, True)
            cvColumnvalues.AddValue(Configuration.Providers.Directory.Columns.EntryType, EntryType, False, True)
            cvColumnvalues.AddValue(Configuration.Providers.Directory.Columns.LocatorID, DirectoryLocatorID, False, True)

            Return cvColumnvalues

        Catch exError As Exception

            Return Nothing

        End Try
    End Function

    Private Function GetProperties() As Boolean

        Dim bProperties As Boolean = True

        Try

            ' The fields are read in order from the provider's current row. EntryType is converted
            ' from the string it returns, and an empty or non-numeric value throws. The method
            ' then returns False, and DirectoryLocatorID keeps its earlier value while the fields
            ' before EntryType are already updated.
            Account = ProviderObject.GetPropertyAsString(Configuration.Providers.Directory.Columns.Postoffice, "")
            DirectoryEntryID = ProviderObject.GetPropertyAsString(Configuration.Providers.Directory.Columns.DirectoryEntryID, "")
            DisplayName = ProviderObject.GetPropertyAsString(Configuration.Providers.Directory.Columns.DisplayName, "")
            MailAddress = ProviderObject.GetPropertyAsString(Configuration.Providers.Directory.Columns.Address, "")
            EntryType = ProviderObject.GetPropertyAsString(Configuration.Providers.Directory.Columns.EntryType, "")
            DirectoryLocatorID = ProviderObject.GetPropertyAsString(Configuration.Providers.Directory.Columns.LocatorID, "")

        Catch exError As Exception

            bProperties = False

        End Try

        Return bProperties

    End Function

    Public Function SetHost() As Integer

        Dim Result As Integer

        ' On the provider platform the native host is not used, so the method reports success
        ' without calling it.
        If 0 <> ProviderPlatform.GetValue Then

            Return 1&

        End If

        Result = SetCurrentHost(Host)
        SetHost = Result
    End Function

    Public Sub FilterTable(ByRef DT As Data.DataTable, ByVal Filter As String)
        ' Whether to filter depends on the field Me.Filter, while the pattern used is the Filter
        ' argument. ListDirectory passes the field itself, so there the two agree.
        Dim DoFilter As Boolean = Len(Me.Filter) > 0
        Dim i As Integer
        Dim DoLoad As Boolean = True

        For i = 0 To DT.Rows.Count - 1 'DataTable Indexing starts at Zero
            DoLoad = True

            If DoFilter Then
                ' A row whose FullName is DBNull is kept whatever the pattern is.
                If Not DT.Rows(i)("FullName") Is System.DBNull.Value Then 'Test for null entries (where a contacts is based upon the email address only)
                    ' Like supports the wildcards *, ? and #, so the pattern "A*" keeps "Ann" and
                    ' drops "Bob".
                    If Not DT.Rows(i)("FullName") Like Filter Then
                        DoLoad = False
                    End If
                End If
            End If

            If Not DoLoad Then
                ' These rows were added and never accepted, so Delete takes them out of the
                ' collection and the later rows move down by one.
                DT.Rows(i).Delete()
                'Required to accomodate deleting rows (count method evaluated)
                If DT.Rows.Count = i Then Exit For
                i = i - 1
            End If

        Next
    End Sub

    Public Function ListDirectory() As Data.DataView
        NumRecords = 0
        Dim Result As Integer

        Dim DT As New DataTable("Contacts")
        DT.Columns.Add("MessageID", GetType(String))
        DT.Columns.Add("Email", GetType(String))
        DT.Columns.Add("LastName", GetType(String))
        DT.Columns.Add("FirstName", GetType(String))
        DT.Columns.Add("Title", GetType(String))
        DT.Columns.Add("MiddleName", GetType(String))
        DT.Columns.Add("FullName", GetType(String))
        DT.Columns.Add("VCardID", GetType(String))
        DT.Columns.Add("Nickname", GetType(String))
        DT.Columns.Add("PhoneW", GetType(String))
        DT.Columns.Add("PhoneH", GetType(String))
        DT.Columns.Add("PhoneM", GetType(String))
        DT.Columns.Add("Business", GetType(String))
        DT.Columns.Add("Department", GetType(String))
        DT.Columns.Add("ModifiedDate", GetType(Integer))
        DT.Columns.Add("Categories", GetType(String))

        If TopRecord < 0 Then TopRecord = 0
        ' Values outside 1..300 become 10; a value of 0 also becomes 10.
        If RecordsPerPage <= 0 Or RecordsPerPage > 300 Then RecordsPerPage = 10

        Dim Row As DataRow
        ' The filter is reset so that only the postoffice, taken from Account, limits the listing;
        ' filters left by earlier calls on this thread are dropped.
        Result = Directory_ClearFilter()
        Result = Directory_SetFilterProperty(gc_MEPROP_POSTOFFICE_TAG, Account)

        Result = Directory_FindFirstEntry()
        Do While Result <> 0
            NumRecords = NumRecords + 1
            Row = DT.NewRow
            ' An empty ItemKey makes each getter read the entry that the find step just selected;
            ' a missing property gives "".
            Row("MessageID") = VB_DirectoryEntry_GetProperty("", gc_MEPROP_DIRECTORYID_TAG)

            Row("Email") = VB_DirectoryEntry_GetProperty("", gc_PROP_EMAIL_ADDRESS)
            Row("LastName") = VB_DirectoryEntry_GetProperty("", gc_PROP_SURNAME)
            Row("FirstName") = VB_DirectoryEntry_GetProperty("", gc_PROP_GIVEN_NAME)
            Row("MiddleName") = VB_DirectoryEntry_GetProperty("", gc_PROP_MIDDLE_NAME)
            Row("Title") = VB_DirectoryEntry_GetProperty("", gc_PROP_TITLE)
            Row("FullName") = VB_DirectoryEntry_GetProperty("", gc_MEPROP_DISPLAYNAME_TAG)
            ' ModifiedDate and Categories are not filled here and stay DBNull.
            Row("VCardID") = VB_DirectoryEntry_GetProperty("", "VCARDID")

            Row("Nickname") = VB_DirectoryEntry_GetProperty("", gc_PROP_NICKNAME)


            Row("PhoneW") = VB_DirectoryEntry_GetProperty("", gc_PROP_OFFICE_TELEPHONE_NUMBER)
            Row("PhoneH") = VB_DirectoryEntry_GetProperty("", gc_PROP_HOME_TELEPHONE_NUMBER)
            Row("PhoneM") = VB_DirectoryEntry_GetProperty("", gc_PROP_CELLULAR_TELEPHONE_NUMBER)

            Row("Business") = VB_DirectoryEntry_GetProperty("", gc_PROP_COMPANY_NAME)
            Row("Department") = VB_DirectoryEntry_GetProperty("", gc_PROP_DEPARTMENT_NAME)

            DT.Rows.Add(Row)

            Result = Directory_FindNextEntry()
        Loop

        ' Releases the find list. The last entry stays selected on this thread.
        Directory_FindClose()

        Dim DV As DataView
        DV = New DataView(DT)
        ' DV.Table is DT itself, so FilterTable deletes rows from the very table the view shows.
        FilterTable(DV.Table, Filter)

        Return DV

    End Function

    Public Function GetDirectory() As Integer

        Dim Result As Integer

        If 0 <> ProviderPlatform.GetValue Then

            ' On the provider path, the first row matching the set fields is copied into the
            ' fields, and the connection is closed before returning.
            ProviderInit()

            If (ProviderObject.GetFirst(GetMatchingRules())) Then

                GetProperties()

                Result = 1

            Else

                Result = 0

            End If

            ProviderObject.QueryConnectionClose()

            Return Result

        Else

            Dim lpDirectory As IDIRECTORYENTRYTYPE

            ' CString adds the terminating null that the native side reads from each buffer.
            ' NonCString below keeps the text before the first null it returns.
            lpDirectory.DirectoryEntryID = CString(Me.DirectoryEntryID)
            lpDirectory.DisplayName = CString(Me.DisplayName)
            lpDirectory.EntryType = Me.EntryType
            lpDirectory.Account = CString(Me.Account)
            lpDirectory.MailAddress = CString(Me.MailAddress)
            lpDirectory.DirectoryLocatorID = CString(Me.DirectoryLocatorID)

            Result = DirectoryGet(lpDirectory)

            Me.DirectoryEntryID = NonCString(lpDirectory.DirectoryEntryID)
            Me.DisplayName = NonCString(lpDirectory.DisplayName)
            Me.EntryType = lpDirectory.EntryType
            Me.Account = NonCString(lpDirectory.Account)
            Me.MailAddress = NonCString(lpDirectory.MailAddress)
            Me.DirectoryLocatorID = NonCString(lpDirectory.DirectoryLocatorID)

            Return Result

        End If

    End Function

    Public Function FindFirstDirectory() As Integer

        Dim Result As Integer

        If 0 <> ProviderPlatform.GetValue Then

            ProviderInit()

            ' Unlike GetDirectory, this leaves the connection open, and FindNextDirectory
            ' continues from the provider's position without passing the rules again.
            If (ProviderObject.FindFirst(GetMatchingRules())) Then

                GetProperties()

                Return 1

            End If

            Return 0

        Else

            Dim lpDirectory As IDIRECTORYENTRYTYPE

            lpDirectory.DirectoryEntryID = CString(Me.DirectoryEntryID)
            lpDirectory.DisplayName = CString(Me.DisplayName)
            lpDirectory.EntryType = Me.EntryType
            lpDirectory.Account = CString(Me.Account)
            lpDirectory.MailAddress = CString(Me.MailAddress)
            lpDirectory.DirectoryLocatorID = CString(Me.DirectoryLocatorID)

            ' The current fields go in as the search criteria, and the first match comes back in
            ' the same structure.
            Result = DirectoryFindFirst(lpDirectory)

            Me.DirectoryEntryID = NonCString(lpDirectory.DirectoryEntryID)
            Me.DisplayName = NonCString(lpDirectory.DisplayName)
            Me.EntryType = lpDirectory.EntryType
            Me.Account = NonCString(lpDirectory.Account)
            Me.MailAddress = NonCString(lpDirectory.MailAddress)
            Me.DirectoryLocatorID = NonCString(lpDirectory.DirectoryLocatorID)

            Return Result

        End If

    End Function

    Public Function FindNextDirectory() As Integer

        Dim Result As Integer

        If 0 <> ProviderPlatform.GetValue Then

            ProviderInit()

            ' Continues the provider's find without rules, so the fields that
            ' GetFilteredListDataView blanks between rows don't affect it.
            If (ProviderObject.FindNext()) Then

                GetProperties()

                Return 1

            End If

            Return 0

        Else

            Dim lpDirectory As IDIRECTORYENTRYTYPE

            lpDirectory.DirectoryEntryID = CString(Me.DirectoryEntryID)
            lpDirectory.DisplayName = CString(Me.DisplayName)
            lpDirectory.EntryType = Me.EntryType
            lpDirectory.Account = CString(Me.Account)
            lpDirectory.MailAddress = CString(Me.MailAddress)
            lpDirectory.DirectoryLocatorID = CString(Me.DirectoryLocatorID)

            ' On the native path the fields filled by the previous step, or blanked by the caller,
            ' are sent back to the native routine.
            Result = DirectoryFindNext(lpDirectory)

            Me.DirectoryEntryID = NonCString(lpDirectory.DirectoryEntryID)
            Me.DisplayName = NonCString(lpDirectory.DisplayName)
            Me.EntryType = lpDirectory.EntryType
            Me.Account = NonCString(lpDirectory.Account)
            Me.MailAddress = NonCString(lpDirectory.MailAddress)
            Me.DirectoryLocatorID = NonCString(lpDirectory.DirectoryLocatorID)

            Return Result

        End If

    End Function

    Public Function AddDirectory() As Integer

        Dim Result As Integer

        If 0 <> ProviderPlatform.GetValue Then

            ProviderInit()

            ' Passes every field as a column value, empty ones included (see GetColumnValues).
            If (ProviderObject.Add(GetColumnValues(), True)) Then

                Return 1

            End If

            Return 0

        Else

            Dim lpDirectory As IDIRECTORYENTRYTYPE

            lpDirectory.DirectoryEntryID = CString(Me.DirectoryEntryID)
            lpDirectory.DisplayName = CString(Me.DisplayName)
            lpDirectory.EntryType = Me.EntryType
            lpDirectory.Account = CString(Me.Account)
            lpDirectory.MailAddress = CString(Me.MailAddress)
            lpDirectory.DirectoryLocatorID = CString(Me.DirectoryLocatorID)

            Result = DirectoryAdd(lpDirectory)

            Me.DirectoryEntryID = NonCString(lpDirectory.DirectoryEntryID)
            Me.DisplayName = NonCString(lpDirectory.DisplayName)
            Me.EntryType = lpDirectory.EntryType
            Me.Account = NonCString(lpDirectory.Account)
            Me.MailAddress = NonCString(lpDirectory.MailAddress)
            Me.DirectoryLocatorID = NonCString(lpDirectory.DirectoryLocatorID)

            Return Result

        End If

    End Function

    Public Function RemoveDirectory() As Integer

        Dim Result As Integer

        If 0 <> ProviderPlatform.GetValue Then

            ProviderInit()

            ' Rows are chosen by the non-empty fields; with none set, GetMatchingRules passes
            ' Nothing.
            If (ProviderObject.Delete(GetMatchingRules(), False, True)) Then

                Return 1

            End If

            Return 0

        Else

            Dim lpDirectory As IDIRECTORYENTRYTYPE

            lpDirectory.DirectoryEntryID = CString(Me.DirectoryEntryID)
            lpDirectory.DisplayName = CString(Me.DisplayName)
            lpDirectory.EntryType = Me.EntryType
            lpDirectory.Account = CString(Me.Account)
            lpDirectory.MailAddress = CString(Me.MailAddress)
            lpDirectory.DirectoryLocatorID = CString(Me.DirectoryLocatorID)

            ' On this path the fields are not refreshed from the structure afterwards, unlike the
            ' other native methods.
            Result = DirectoryRemove(lpDirectory)

            Return Result

        End If

    End Function

    Public Function EditDirectory( _
    ByVal NewDirectoryEntryID As String, _
    ByVal NewEntryType As Integer, _
    ByVal NewDirectoryLocatorID As String, _
    ByVal NewAccount As String, _
    ByVal NewMailAddress As String, _
    ByVal NewDisplayName As String _
    ) As Integer

        Dim Result As Integer

        If 0 <> ProviderPlatform.GetValue Then

            ProviderInit()

            Dim cvValues As New ColumnValues

            ' Only new values that are non-empty, and an EntryType other than -1, become column
            ' changes. The row is found by the current fields through GetMatchingRules.
            If (Not (String.IsNullOrEmpty(NewAccount))) Then
                cvValues.AddValue(Configuration.Providers.Directory.Columns.Postoffice, NewAccount, False, True)
            End If

            If (Not (String.IsNullOrEmpty(NewDisplayName))) Then
                cvValues.AddValue(Configuration.Providers.Directory.Columns.DisplayName, NewDisplayName, False, True)
            End If

            If (Not (-1 = NewEntryType)) Then
                cvValues.AddValue(Configuration.Providers.Directory.Columns.EntryType, NewEntryType, False, True)
            End If

            If (Not (String.IsNullOrEmpty(NewMailAddress))) Then
                cvValues.AddValue(Configuration.Providers.Directory.Columns.Address, NewMailAddress, False, True)
            End If

            If (Not (String.IsNullOrEmpty(NewDirectoryEntryID))) Then
                cvValues.AddValue(Configuration.Providers.Directory.Columns.DirectoryEntryID, NewDirectoryEntryID, False, True)
            End If

            If (Not (String.IsNullOrEmpty(NewDirectoryLocatorID))) Then
                cvValues.AddValue(Configuration.Providers.Directory.Columns.LocatorID, NewDirectoryLocatorID, False, True)
            End If

            If (ProviderObject.Edit(GetMatchingRules(), cvValues, True)) Then

                Result = 1

            Else

                Result = 0

            End If

        Else

            Dim lpCurrent As IDIRECTORYENTRYTYPE
            Dim lpDirectory As IDIRECTORYENTRYTYPE

            ' Both structures are filled without CString, unlike the other native methods: the
            ' current values go in one and the new values in the other.
            lpCurrent.DirectoryEntryID = Me.DirectoryEntryID
            lpCurrent.DisplayName = Me.DisplayName
            lpCurrent.EntryType = Me.EntryType
            lpCurrent.Account = Me.Account
            lpCurrent.MailAddress = Me.MailAddress
            lpCurrent.DirectoryLocatorID = Me.DirectoryLocatorID

            lpDirectory.DirectoryEntryID = NewDirectoryEntryID
            lpDirectory.DisplayName = NewDisplayName
            lpDirectory.EntryType = NewEntryType
            lpDirectory.Account = NewAccount
            lpDirectory.MailAddress = NewMailAddress
            lpDirectory.DirectoryLocatorID = NewDirectoryLocatorID

            Result = DirectoryEdit(lpCurrent, lpDirectory)

        End If

        ' If the operation was successful then reset the member vars.
        If (Result = 1) Then

            ' The fields take every New value exactly as given, including empty strings and -1.
            DirectoryEntryID = NewDirectoryEntryID
            DisplayName = NewDisplayName
            EntryType = NewEntryType
            Account = NewAccount
            MailAddress = NewMailAddress
            DirectoryLocatorID = NewDirectoryLocatorID

        End If

        Return Result

    End Function

    Public Function GetLength() As Integer

        Dim lpDirectory As IDIRECTORYENTRYTYPE
        Dim Result As Integer

        ' Uses only the native path, whatever ProviderPlatform says, and returns the native
        ' routine's result unchanged.
        lpDirectory.DirectoryEntryID = CString(Me.DirectoryEntryID)
        lpDirectory.DisplayName = CString(Me.DisplayName)
        lpDirectory.EntryType = Me.EntryType
        lpDirectory.Account = CString(Me.Account)
        lpDirectory.MailAddress = CString(Me.MailAddress)
        lpDirectory.DirectoryLocatorID = CString(Me.DirectoryLocatorID)

        Result = DirectoryRemove(lpDirectory)

        Return Result

    End Function

    Private Sub AddDataTableColumns(ByRef oTable As Data.DataTable)

        ' These three string columns are filled row by row in GetFilteredListDataView.
        oTable.Columns.Add("DirectoryEntryID", GetType(String))
        oTable.Columns.Add("DisplayName", GetType(String))
        oTable.Columns.Add("ResolveAddress", GetType(String))

    End Sub

    ' GetFilteredListDataView
    '  returns a sorted DataView object to be bound to a DataGrid object
    Public Function GetFilteredListDataView(ByVal Postoffice As String, ByVal Filter As String) As Data.DataView

        Dim bDisplay As Boolean
        Dim dvResult As Data.DataView = Nothing
        Dim dtResult As Data.DataTable = Nothing
        Dim drRow As Data.DataRow = Nothing

        ' The fields are reset so that GetMatchingRules yields only the postoffice rule; EntryType
        ' -1 keeps the type out of the rules.
        DirectoryEntryID = ""
        DisplayName = ""
        Account = Postoffice
        MailAddress = ""
        DirectoryLocatorID = ""
        EntryType = -1
        Host = ""
        SortOrder = ""
        Me.Filter = ""

        If (1 = FindFirstDirectory()) Then

            dtResult = New DataTable("Lists")
            AddDataTableColumns(dtResult)

            Do

                bDisplay = False
                If 0 < Len(Filter) Then

                    ' A case-insensitive substring test, so the filter "an" keeps "Ann" and
                    ' "Dean".
                    If 0 < InStr(1, DisplayName, Filter, CompareMethod.Text) Then bDisplay = True

                Else

                    bDisplay = True

                End If

                If (bDisplay) Then

                    drRow = dtResult.NewRow()

                    drRow("DirectoryEntryID") = DirectoryEntryID
                    drRow("DisplayName") = DisplayName
                    drRow("ResolveAddress") = MailAddress

                    dtResult.Rows.Add(drRow)

                End If

                ' Blanking the fields after each row keeps one row's values from showing up in the
                ' next; on the native path these blank values are what FindNextDirectory sends.
                DirectoryEntryID = ""
                DisplayName = ""
                Account = Postoffice
                MailAddress = ""
                DirectoryLocatorID = ""
                EntryType = -1
                Host = ""
                SortOrder = ""
                Me.Filter = ""

            Loop While (1 = FindNextDirectory())

            ' The method returns Nothing when nothing was found or the filter dropped every row,
            ' so callers must check for it.
            If (0 < dtResult.Rows.Count) Then

                dvResult = New Data.DataView(dtResult)

            End If
        End If

        Return dvResult

    End Function

    Private Function NonCString(ByVal InString As String) As String
        Dim NullPos As Integer

        ' InStr is 1-based, so Left takes NullPos - 1 characters: "abc" followed by nulls gives
        ' "abc". A Nothing input gives position 0 and comes back as Nothing.
        NullPos = InStr(1, InString, vbNullChar)
        If NullPos > 0 Then
            NonCString = Left(InString, NullPos - 1)
        Else
            NonCString = InString
        End If
    End Function

    Private Function CString(ByVal InString As String) As String

        ' Adds the single terminating null that the native buffers expect; Nothing becomes a lone
        ' null character.
        CString = InString & vbNullChar

    End Function

End Class
End Namespace
