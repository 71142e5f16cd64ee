' Store wraps the StoreLibrary calls for a mail store: opening folders and items, reading and
' writing item and directory-entry properties, directory filtering and enumeration, message
' search, and library and thread setup. Its only instance state is MessageClass, which is set
' whenever a folder or item is opened. That value chooses the extension of generated item keys and
' is passed to property-type lookups. The property setters look up a type code for the property
' name and convert the value into the form the matching library call takes. The getters turn a
' returned pointer and size into a .NET value. Most other methods forward their arguments and
' return the library's integer result. StoreItemBase is a separate abstract base for item readers.
Imports System
Imports System.Text
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices


Public Class Store

    ''' <summary>
    ''' Message class codes passed to StoreFolder_Open and StoreFolder_OpenItem, and used by
    ''' GenerateUID and the property-type lookups. Group, sticky note and contact groups use values
    ''' outside the 0 to 4 range.
    ''' </summary>
    Public Const ME_MSG_CLASS_MIXED = -1
    Public Const ME_MSG_CLASS_NOTE = 0
    Public Const ME_MSG_CLASS_CONTACT = 1
    Public Const ME_MSG_CLASS_CALENDAR = 2
    Public Const ME_MSG_CLASS_TASK = 3
    Public Const ME_MSG_CLASS_FILE = 4
    Public Const ME_MSG_CLASS_GROUP = 54             'Not a true msg class
    Public Const ME_MSG_CLASS_STICKYNOTE = 23              'Not a true msg class
    Public Const ME_MSG_CLASS_CONTACTGROUPS = 55             'Not a true msg class

    '// Property types, see 'getType' for types
    Public Const ME_PROPTYPE_NOTFOUND = 0
    ''' <summary>
    ''' Type codes that the type lookups return and that the setters branch on. A code with no
    ''' branch in a setter stores nothing.
    ''' </summary>
    Public Const ME_PROPTYPE_STRING = 1
    Public Const ME_PROPTYPE_UNIXDATE = 2
    Public Const ME_PROPTYPE_FILETIME = 3
    Public Const ME_PROPTYPE_ISO8601DATE = 4     ' YYYY-MM-DDTHH:MM:SSZ
    Public Const ME_PROPTYPE_VBDATESTRING = 5     ' Convert to 'Standard' VB date format 
    Public Const ME_PROPTYPE_UNIXDATE_STRING = 6     ' Unix date from user input, YYYY-MM-DD string
    Public Const ME_PROPTYPE_DWORD = 7
    Public Const ME_PROPTYPE_SZSTRING = 8
    Public Const ME_PROPTYPE_DOUBLE = 9
    Public Const ME_PROPTYPE_BOOLEAN = 10

    '' Directory Service properties
    Public Const gc_PRS_DISPLAY_NAME = "PRS_DISPLAYNAME"
    ''' <summary>
    ''' Name strings passed as PropName to the directory calls.
    ''' </summary>
    Public Const gc_PRS_EMAIL_ADDRESS = "PRS_EMAIL_ADDRESS"
    Public Const gc_PRS_DLID = "PRS_DLID"


    ''' <summary>
    ''' These are also plain name strings, which the calls take in place of numeric tags.
    ''' </summary>
    Public Const gc_MEPROP_POSTOFFICE = "POSTOFFICE"
    Public Const gc_MEPROP_DIRECTORYID = "DIRECTORYID"
    Public Const gc_MEPROP_DLID_TAG = "DLID"
    Public Const gc_MEPROP_MAILBOX = "MAILBOX"
    Public Const gc_MEPROP_FOLDER = "FOLDER"
    Public Const gc_MEPROP_PROTOCOL = "PROTOCOL"
    Public Const gc_MEPROP_EMAIL = "EMAIL"
    Public Const gc_MEPROP_DISPLAYNAME = "DISPLAYNAME"

    '' Item properties
    Public Const gc_PR_ITEMID = "ME_ITEM_ID"

    '// Contact item properties
    Public Const gc_PR_COMPANY_NAME = "PR_COMPANY_NAME"
    ''' <summary>
    ''' Item property names passed as PropName to the item getters and setters. The type of each is
    ''' resolved per MessageClass by StoreItemProperty_GetType.
    ''' </summary>
    Public Const gc_PR_EMAIL_ADDRESS = "PR_EMAIL_ADDRESS"
    Public Const gc_PR_BNP_Email1Address = "PR_BNP_Email1Address"
    Public Const gc_PR_DEPARTMENT_NAME = "PR_DEPARTMENT_NAME"
    Public Const gc_PR_DISPLAY_NAME = "PR_DISPLAY_NAME"
    Public Const gc_PR_GIVEN_NAME = "PR_GIVEN_NAME"
    Public Const gc_PR_MIDDLE_NAME = "PR_MIDDLE_NAME"
    Public Const gc_PR_NORMALIZED_SUBJECT = "PR_NORMALIZED_SUBJECT"
    Public Const gc_PR_SUBJECT = "PR_SUBJECT"
    Public Const gc_PR_SURNAME = "PR_SURNAME"
    Public Const gc_PR_TITLE = "PR_TITLE"
    Public Const gc_PR_DISPLAY_NAME_PREFIX = "PR_DISPLAY_NAME_PREFIX"
    Public Const gc_PR_CELLULAR_TELEPHONE_NUMBER = "PR_CELLULAR_TELEPHONE_NUMBER"
    Public Const gc_PR_HOME_TELEPHONE_NUMBER = "PR_HOME_TELEPHONE_NUMBER"
    Public Const gc_PR_OFFICE_TELEPHONE_NUMBER = "PR_OFFICE_TELEPHONE_NUMBER"
    Public Const gc_PR_STATE_OR_PROVINCE = "PR_STATE_OR_PROVINCE"
    Public Const gc_PR_COUNTRY = "PR_COUNTRY"
    Public Const gc_PR_STREET_ADDRESS = "PR_STREET_ADDRESS"
    Public Const gc_PR_LOCALITY = "PR_LOCALITY"
    Public Const gc_PR_POSTAL_CODE = "PR_POSTAL_CODE"
    Public Const gc_PR_HOME_STATE_OR_PROVINCE = "PR_HOME_STATE_OR_PROVINCE"
    Public Const gc_PR_HOME_COUNTRY = "PR_HOME_COUNTRY"
    Public Const gc_PR_HOME_STREET_ADDRESS = "PR_HOME_STREET_ADDRESS"
    Public Const gc_PR_HOME_LOCALITY = "PR_HOME_LOCALITY"
    Public Const gc_PR_HOME_POSTAL_CODE = "PR_HOME_POSTAL_CODE"
    Public Const gc_PR_NOTE = "PR_NOTE"

    Public Const gc_PR_SENSITIVITY = "PR_SENSITIVITY"
    Public Const gc_PR_IMPORTANCE = "PR_IMPORTANCE"
    Public Const gc_PR_MESSAGE_SIZE = "PR_MESSAGE_SIZE"
    Public Const gc_PR_SENT_REPRESENTING_NAME = "SENT_REPRESENTING_NAME"
    Public Const gc_PR_SENT_REPRESENTING_EMAIL_ADDRESS = "PR_SENT_REPRESENTING_EMAIL_ADDRESS"
    Public Const gc_PR_BNP_Status = "PR_BNP_Status"
    Public Const gc_PR_BNP_StartDate = "PR_BNP_StartDate"
    Public Const gc_PR_BNP_DueDate = "PR_BNP_DueDate"
    Public Const gc_PR_BNP_Mileage = "PR_BNP_Mileage"
    Public Const gc_PR_BNP_Companies = "PR_BNP_Companies"
    Public Const gc_PR_BNP_BillingInformation = "PR_BNP_BillingInformation"
    Public Const gc_PR_BNP_PercentComplete = "PR_BNP_PercentComplete"
    Public Const gc_PR_BNP_Complete = "PR_BNP_Complete"
    Public Const gc_PR_BNP_TotalWork = "PR_BNP_TotalWork"
    Public Const gc_PR_BNP_ActualWork = "PR_BNP_ActualWork"
    Public Const gc_PR_BODY = "PR_BODY"
    Public Const gc_PR_ME_NumAttachments = "ME_NumAttachments"
    Public Const gc_PR_ME_ReadStatus = "PR_ME_ReadStatus"

    '// Recurring appointments
    Public Const gc_PR_BNP_IsRecurring = "PR_BNP_IsRecurring"
    Public Const gc_PR_BNP_RecurrenceType = "PR_BNP_RecurrenceType"
    Public Const gc_PR_BNP_RecurrenceInterval = "PR_BNP_RecurrenceInterval"
    Public Const gc_PR_BNP_Occurrences = "PR_BNP_Occurrences"
    Public Const gc_PR_BNP_PatternStartDate = "PR_BNP_PatternStartDate"
    Public Const gc_PR_BNP_PatternEndDate = "PR_BNP_PatternEndDate"
    Public Const gc_PR_BNP_NoEndDate = "PR_BNP_NoEndDate"
    Public Const gc_PR_BNP_RecurrenceDayOfMonth = "PR_BNP_RecurrenceDayOfMonth"
    Public Const gc_PR_BNP_RecurrenceDayOfWeekMask = "PR_BNP_RecurrenceDayOfWeekMask"
    Public Const gc_PR_BNP_RecurrenceMonthOfYear = "PR_BNP_RecurrenceMonthOfYear"

    Public Const gc_PR_START_DATE = "PR_START_DATE"
    Public Const gc_PR_BNP_Start = "PR_BNP_Start"
    Public Const gc_PR_BNP_End = "PR_BNP_End"
    Public Const gc_PR_END_DATE = "PR_END_DATE"
    Public Const gc_PR_LOCATION = "PR_LOCATION"
    Public Const gc_PR_BNP_AllDayEvent = "PR_BNP_AllDayEvent"
    Public Const gc_PR_BNP_ReminderSet = "PR_BNP_ReminderSet"
    Public Const gc_PR_BNP_Importance = "PR_BNP_Importance"
    Public Const gc_PR_BNP_BusyStatus = "PR_BNP_BusyStatus"
    Public Const gc_PR_ATTENDEES = "PR_ATTENDEES"
    Public Const gc_PR_BNP_AppointmentUID = "PR_BNP_AppointmentUID"
    Public Const gc_PR_OPTIONAL_ATTENDEES = "PR_OPTIONAL_ATTENDEES"
    Public Const gc_PR_RESOURCES = "PR_RESOURCES"

    Public Const gc_PR_CLASS = "PR_CLASS"
    Public Const gc_PR_BNP_vCalendar = "PR_BNP_vCalendar"

    ''' <summary>
    ''' Starts as NOTE and is overwritten by StoreFolder_Open and StoreFolder_OpenItem. Type lookups
    ''' and GenerateUID therefore follow whichever folder or item was opened last.
    ''' </summary>
    Public MessageClass As Integer = ME_MSG_CLASS_NOTE

    ''' <summary>
    ''' Appends an extension chosen by MessageClass to StoreLibrary.getGUID(). A contact gives
    ''' ".VCF", a calendar ".CAL" and a task ".TSK". Note, file, group, mixed and any other class
    ''' all fall back to ".MAI".
    ''' </summary>
    Public Function GenerateUID() As String
        Dim Ext As String = ""

        Select Case MessageClass
            Case ME_MSG_CLASS_NOTE
                Ext = ".MAI"
            Case ME_MSG_CLASS_CONTACT
                Ext = ".VCF"
            Case ME_MSG_CLASS_CALENDAR
                Ext = ".CAL"
            Case ME_MSG_CLASS_TASK
                Ext = ".TSK"
            Case Else
                Ext = ".MAI"
        End Select

        Dim retStr As String = StoreLibrary.getGUID() & Ext

        Return retStr
    End Function

    ''' <summary>
    ''' Whatever type the directory reports, the value is converted to text before it is passed on.
    ''' A Double goes through CType(D, String), a Boolean becomes "True" or "False", and a DWORD
    ''' becomes its decimal digits. A failed conversion throws to the caller. A type with no branch
    ''' writes its code to the console and returns 0.
    ''' </summary>
    Public Function DirectoryEntry_SetProperty(ByVal PropName As String, _
                                                ByVal PropValue As Object, Optional ByVal ItemKey As String = "") As Long

        Dim lRet As Long = 0
        Dim result As Long
        Dim iType As Integer = StoreLibrary.DirectoryEntry_GetPropertyType(PropName)
        Select Case iType
            Case ME_PROPTYPE_SZSTRING
                Dim S As String = CType(PropValue, String)
                lRet = StoreLibrary.MEAIDP_DirectoryEntry_SetProperty(ItemKey, PropName, S)
            Case ME_PROPTYPE_DOUBLE
                Dim D As Double = CType(PropValue, Double)
                Dim S As String = CType(D, String)
                lRet = StoreLibrary.MEAIDP_DirectoryEntry_SetProperty(ItemKey, PropName, S)
            Case ME_PROPTYPE_STRING
                Dim S As String = CType(PropValue, String)
                lRet = StoreLibrary.MEAIDP_DirectoryEntry_SetProperty(ItemKey, PropName, S)
            Case ME_PROPTYPE_BOOLEAN
                Dim B As Boolean = CType(PropValue, Boolean)
                Dim S As String = CType(B, String)
                lRet = StoreLibrary.MEAIDP_DirectoryEntry_SetProperty(ItemKey, PropName, S)
            Case ME_PROPTYPE_DWORD
                Dim i As Integer = CType(PropValue, Integer)
                Dim S As String = CType(i, String)
                lRet = StoreLibrary.MEAIDP_DirectoryEntry_SetProperty(ItemKey, PropName, S)
            Case Else
                Console.Write(iType)
        End Select


        result = lRet
        Return result
    End Function

    ''' <summary>
    ''' The result starts as "" and is replaced only when the library reports more than one byte for
    ''' a non-DWORD type. In that case the ANSI text at the pointer is read, and the memory is then
    ''' released through DirectoryEntry_FreeProperty.
    ''' </summary>
    Public Function DirectoryEntry_GetProperty(ByVal PropName As String, Optional ByVal ItemKey As String = "") As Object
        Dim lRet As Long
        Dim pPropMem As Long
        Dim iPropMemSize As Integer
        lRet = StoreLibrary.MEAIDP_DirectoryEntry_GetProperty(ItemKey, PropName, pPropMem, iPropMemSize)

        If (lRet = 0) Then
            DirectoryEntry_GetProperty = ""
        End If


        Dim iType As Integer

        DirectoryEntry_GetProperty = ""

        'Handle the memory returned
        If (iPropMemSize > 0) Then
            'Extract the value that is stored in this memory allocation
            Dim PropValue() As Byte

            iType = StoreLibrary.DirectoryEntry_GetPropertyType(PropName)


            If (iType = ME_PROPTYPE_DWORD) Then
                If (iPropMemSize > 1) Then
                End If
            Else
                ' A size of 0 or 1 leaves the result as "" and skips the free call.
                If (iPropMemSize > 1) Then
                    ReDim PropValue(0 To iPropMemSize - 2)
                    ' The Long address is wrapped in an IntPtr, and PtrToStringAnsi reads bytes up
                    ' to the first null.
                    Dim pStr As System.IntPtr = New IntPtr(pPropMem)

                    DirectoryEntry_GetProperty = Marshal.PtrToStringAnsi(pStr)
                    lRet = StoreLibrary.DirectoryEntry_FreeProperty(pPropMem)
                End If
            End If
        End If

        'The function returns the requested property value as a string

    End Function



    ''' <summary>
    ''' ItemKey is not passed to the library here. The pointer is narrowed with CInt before
    ''' conversion, so the address must fit in 32 bits. The type passed to GetPropTypePointer is
    ''' resolved from PropName and the current MessageClass.
    ''' </summary>
    Public Function StoreItem_GetProperty(ByVal PropName As String, Optional ByVal ItemKey As String = "") As Object
        Dim lRet As Long
        Dim pPropMem As Long
        Dim iPropMemSize As Integer
        lRet = StoreLibrary.MEAISP_StoreItem_GetProperty((PropName), pPropMem, iPropMemSize)

        StoreItem_GetProperty = StoreLibrary.GetPropTypePointer(StoreLibrary.StoreItemProperty_GetType(PropName, MessageClass), CInt(pPropMem), iPropMemSize)
    End Function

    ''' <summary>
    ''' A PropType of -1 means look the type up from PropName and MessageClass, and any other value
    ''' is used as given. On Error Resume Next stays active for the rest of the call. If a
    ''' conversion fails, the variable keeps its default (Nothing, 0, False or a zero date), and
    ''' that default is still written.
    ''' </summary>
    Public Function StoreItem_SetProperty(ByVal PropName As String, _
                                        ByVal PropValue As Object, _
                                        Optional ByVal ItemKey As String = "", Optional ByVal PropType As Integer = -1) As Long
        Dim lRet As Long = 0

        If PropType = -1 Then PropType = StoreLibrary.StoreItemProperty_GetType(PropName, MessageClass)
        Select Case PropType
            Case ME_PROPTYPE_SZSTRING
                Dim S As String
                On Error Resume Next
                S = CStr(PropValue)
                lRet = StoreLibrary.StoreItem_SetProperty_String(ItemKey, PropName, S)
            Case ME_PROPTYPE_DOUBLE
                Dim d As Double
                On Error Resume Next
                d = CDbl(PropValue)
                lRet = StoreLibrary.StoreItem_SetProperty_Dbl(ItemKey, PropName, d)
            Case ME_PROPTYPE_STRING
                Dim S As String
                On Error Resume Next
                S = CStr(PropValue)
                lRet = StoreLibrary.StoreItem_SetProperty_String(ItemKey, PropName, S)
            Case ME_PROPTYPE_BOOLEAN
                Dim B As Boolean
                On Error Resume Next
                B = CBool(PropValue)
                ' CInt(True) is -1 in VB, so Math.Abs stores True as 1 and False as 0.
                lRet = StoreLibrary.StoreItem_SetProperty_Int(ItemKey, PropName, Math.Abs(CInt(B)))
            Case ME_PROPTYPE_DWORD
                Dim i As Integer

                On Error Resume Next
                i = CInt(PropValue)

                ' A failed CInt leaves Err.Number nonzero. The value is then retried as Boolean,
                ' and that Boolean widens to Integer as -1 for True and 0 for False.
                If (Err.Number = 0) Then
                Else
                    i = CBool(PropValue)
                End If


                lRet = StoreLibrary.StoreItem_SetProperty_Int(ItemKey, PropName, i)
            Case ME_PROPTYPE_FILETIME
                Dim lUnixDate As Long
                Dim lReturn As Long
                Dim ft As System.Runtime.InteropServices.ComTypes.FILETIME

                On Error Resume Next
                ' Counts the whole seconds from 1970-01-01 00:00 to the date as given, with no
                ' time-zone shift; for example, #1/2/1970# gives 86400. UnixTimeToFileTime then
                ' fills ft from that count.
                lUnixDate = DateDiff(DateInterval.Second, #1/1/1970#, CDate(PropValue))

                lReturn = StoreLibrary.UnixTimeToFileTime(lUnixDate, ft)
                lRet = StoreLibrary.StoreItem_SetProperty_FT(ItemKey, PropName, ft)
            Case ME_PROPTYPE_UNIXDATE
                Dim lUnixDate As Long

                On Error Resume Next
                ' The seconds count itself is stored as the integer value.
                lUnixDate = DateDiff(DateInterval.Second, #1/1/1970#, CDate(PropValue))
                lRet = StoreLibrary.StoreItem_SetProperty_Int(ItemKey, PropName, lUnixDate)
            Case ME_PROPTYPE_UNIXDATE_STRING
                Dim lUnixDate As Long

                On Error Resume Next
                ' Same conversion as the Unix date branch. Here the input is typically a date
                ' string that CDate parses.
                lUnixDate = DateDiff(DateInterval.Second, #1/1/1970#, CDate(PropValue))
                lRet = StoreLibrary.StoreItem_SetProperty_Int(ItemKey, PropName, lUnixDate)
            ' Type code 16 has no named constant. The value is encoded as UTF-8 bytes, and
            ' GetBytes does not prepend the byte-order mark that the True argument enables.
            Case 16
                On Error Resume Next

                Dim u8Encoding As New System.Text.UTF8Encoding(True)
                Dim bData() As Byte
                bData = u8Encoding.GetBytes(PropValue)

                lRet = StoreLibrary.StoreItem_SetProperty_Bytes(ItemKey, PropName, bData)
            ' An unhandled type code is written to the console and returns 0 without calling the
            ' library.
            Case Else
                Console.Write(PropType)
        End Select

        Return lRet
    End Function


    ''' <summary>
    ''' MessageClass is stored before the folder is opened, so that later type lookups and
    ''' GenerateUID use the class of this folder.
    ''' </summary>
    Public Function StoreFolder_Open(ByVal Postoffice As String, _
                            ByVal Mailbox As String, _
                            ByVal Folder As String, _
                            ByVal MessageClass As Integer, _
                            Optional ByVal Flags As Integer = 1) As Integer
        Me.MessageClass = MessageClass
        StoreFolder_Open = StoreLibrary.StoreFolder_Open(Postoffice, Mailbox, Folder, MessageClass, Flags)
    End Function

    Public Function StoreFolder_FindFirstItem() As Integer
        StoreFolder_FindFirstItem = StoreLibrary.StoreFolder_FindFirstItem()
    End Function

    Public Function StoreFolder_FindNextItem() As Integer
        StoreFolder_FindNextItem = StoreLibrary.StoreFolder_FindNextItem()
    End Function

    Public Function StoreFolder_FindClose() As Integer
        StoreFolder_FindClose = StoreLibrary.StoreFolder_FindClose()
    End Function


    Public Function StoreFolder_Save(Optional ByVal Flags As Integer = 1) As Integer
        StoreFolder_Save = StoreLibrary.StoreFolder_Save(Flags)

    End Function

    Public Function StoreFolder_Close() As Integer
        Dim result As Integer = StoreLibrary.StoreFolder_Close()
        Return result
    End Function


    Public Function StoreFolder_SelectItem(ByVal ItemKey As String) As Integer

        StoreFolder_SelectItem = StoreLibrary.StoreFolder_SelectItem(ItemKey)
    End Function

    Public Function StoreFolder_SelectItemByField(ByVal Field As String, ByVal FieldValue As String) As Integer
        StoreFolder_SelectItemByField = StoreLibrary.StoreFolder_SelectItemByField(Field, FieldValue)
    End Function

    Public Function StoreFolder_SelectItemByField_Ex(ByVal Field As String, ByVal FieldValue As String, ByVal Options As Integer) As Integer
        StoreFolder_SelectItemByField_Ex = StoreLibrary.StoreFolder_SelectItemByField_Ex(Field, FieldValue, Options)
    End Function


    ''' <summary>
    ''' With an empty key, a UID is generated for the current MessageClass and written as the
    ''' ME_ITEM_ID property before CreateItem is called with the same key. The property write is
    ''' addressed to the new key, which does not exist yet at that point.
    ''' </summary>
    Public Function StoreFolder_CreateItem(ByVal ItemKey As String) As Integer
        If (ItemKey = "") Then
            ItemKey = GenerateUID()
            StoreItem_SetProperty(gc_PR_ITEMID, ItemKey, ItemKey)
        End If

        StoreFolder_CreateItem = StoreLibrary.StoreFolder_CreateItem(ItemKey)
    End Function

    Public Function StoreFolder_DeleteItem(ByVal ItemKey As String) As Integer
        StoreFolder_DeleteItem = StoreLibrary.StoreFolder_DeleteItem(ItemKey)
    End Function

    Public Function StoreFolder_OpenItem(ByVal Postoffice As String _
                                        , ByVal Mailbox As String _
                                        , ByVal Folder As String _
                                        , ByVal ItemKey As String _
                                        , ByVal MessageClass As Integer _
                                        , ByVal Flags As Integer) As Integer
        ' As with StoreFolder_Open, MessageClass is updated first so that property access on the
        ' opened item resolves types for its class.
        Me.MessageClass = MessageClass
        StoreFolder_OpenItem = StoreLibrary.StoreFolder_OpenItem(Postoffice, Mailbox, Folder, ItemKey, MessageClass, Flags)
    End Function

    Public Function Directory_ClearFilter() As Integer
        Dim result As Integer = StoreLibrary.Directory_ClearFilter()
        Return result
    End Function

    Public Function Directory_SetFilterProperty(ByVal PropName As String, ByVal PropValue As String) As Integer
        Dim result As Integer = StoreLibrary.Directory_SetFilterProperty(PropName, PropValue)
        Return result
    End Function

    Public Function Directory_GetEntry() As Integer
        Dim result As Integer = StoreLibrary.Directory_GetEntry()
        Return result
    End Function

    Public Function DirectoryEntry_Clear() As Integer
        DirectoryEntry_Clear = StoreLibrary.DirectoryEntry_Clear
    End Function
    Public Function DirectoryEntry_Commit() As Integer
        DirectoryEntry_Commit = StoreLibrary.DirectoryEntry_Commit()
    End Function

    Public Function Directory_CreateEntry() As Integer
        Directory_CreateEntry = StoreLibrary.Directory_CreateEntry
    End Function


    Public Function Directory_OpenEntry(ByVal ItemKey As String, Optional ByVal XMLParams As String = "") As Integer
        Directory_OpenEntry = StoreLibrary.Directory_OpenEntry(ItemKey, XMLParams)
    End Function


    Public Function Directory_SelectEntry(ByVal URI As String, Optional ByVal XMLParams As String = "") As Integer
        Directory_SelectEntry = StoreLibrary.Directory_SelectEntry(URI, XMLParams)
    End Function

    Public Function StoreLibrary_Init() As Integer
        StoreLibrary_Init = StoreLibrary.StoreLibrary_Init()
    End Function

    Public Function StoreLibrary_UnInit() As Integer
        StoreLibrary_UnInit = StoreLibrary.StoreLibrary_UnInit()
    End Function

    Public Function StoreLibrary_ThreadInit() As Integer
        StoreLibrary_ThreadInit = StoreLibrary.StoreLibrary_ThreadInit()
    End Function

    Public Function StoreLibrary_ThreadRelease() As Integer
        StoreLibrary_ThreadRelease = StoreLibrary.StoreLibrary_ThreadRelease()
    End Function

    Public Function Directory_FindFirstEntry() As Integer
        Directory_FindFirstEntry = StoreLibrary.Directory_FindFirstEntry()
    End Function

    Public Function Directory_FindNextEntry() As Integer
        Directory_FindNextEntry = StoreLibrary.Directory_FindNextEntry()
    End Function


    Public Function Directory_FindClose() As Integer
        Directory_FindClose = StoreLibrary.Directory_FindClose()
    End Function

    Public Function Directory_DeleteEntry() As Integer
        Directory_DeleteEntry = StoreLibrary.Directory_DeleteEntry()
    End Function

    Public Function StoreItem_FirstMatch() As Integer
        StoreItem_FirstMatch = StoreLibrary.StoreItem_FirstMatch()
    End Function
    Public Function StoreItem_NextMatch() As Integer
        StoreLibrary.StoreItem_NextMatch()
    End Function
    Public Function MsgSearch_FindAll() As Integer
        StoreLibrary.MsgSearch_FindAll()
    End Function
    Public Function MsgSearch_Init() As Integer
        StoreLibrary.MsgSearch_Init()
    End Function
    Public Function MsgSearch_UnInit() As Integer
        StoreLibrary.MsgSearch_UnInit()
    End Function
    ''' <summary>
    ''' PropValue and PropType are forwarded unchanged, so converting the value to the matching type
    ''' is left to the library.
    ''' </summary>
    Public Function MsgSearch_SetParameter(ByVal PropName As String, ByVal PropValue As Object, Optional ByVal PropType As Integer = 0) As Long
        MsgSearch_SetParameter = StoreLibrary.MsgSearch_SetParameter(PropName, PropValue, PropType)
    End Function
    Public Function StoreItem_GetMatchProp(ByVal PropName As String, Optional ByVal PropType As Integer = 0) As Object
        StoreItem_GetMatchProp = StoreLibrary.StoreItem_GetMatchProp(PropName, PropType)
    End Function


End Class

''' <summary>
''' Abstract base for objects that read item properties by key and name. lockThis is a public object
''' that callers can SyncLock on to serialize access to an instance.
''' </summary>
Public MustInherit Class StoreItemBase
    Public lockThis As New Object
    Public MustOverride Function GetProperty(ByVal ItemKey As String, ByVal PropName As String) As Object
End Class
