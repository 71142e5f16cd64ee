' Gives the rest of the program one place to reach the postoffice directory: some entry, filter
' and property calls forward to Administration.Directory, while others are Declare imports of
' MEAIDP.DLL that exchange data through the fixed-layout IDIRECTORYENTRYTYPE record or through raw
' buffers. VB_DirectoryEntry_SetProperty and VB_DirectoryEntry_GetProperty sit on top: they ask
' DirectoryEntry_GetPropertyType for a property's value type and then choose the matching typed
' call. Along the way they convert dates to and from FILETIME and decode quoted-printable strings.
' The string constants supply the property and tag names those calls take, and DirSize is a
' separate recursive sum of file sizes under a folder.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices.ComTypes
Imports PriraTo
Imports PriraTo.modQuotedPrintable
Imports CylaTia.COLLABDATALib

Module modDirectory

    ''' <summary>
    ''' These entry calls take no entry argument, so the entry they act on is state held between
    ''' calls; they hand on to Administration.Directory, which keeps it per thread over the
    ''' postoffice's VCFROOT index.
    ''' </summary>
    Public Function DirectoryEntry_Clear() As Integer
        Return Global.CylaTia.Administration.Directory.DirectoryEntry_Clear()
    End Function

    Public Function Directory_CreateEntry() As Integer
        Return Global.CylaTia.Administration.Directory.Directory_CreateEntry()
    End Function
    Public Function Directory_OpenEntry(ByVal ItemKey As String, ByVal XMLParams As String) As Integer
        Return Global.CylaTia.Administration.Directory.Directory_OpenEntry(ItemKey, XMLParams)
    End Function
    ''' <summary>
    ''' Native export with no arguments; unlike the entry calls above, it goes straight to
    ''' MEAIDP.DLL rather than through Administration.Directory.
    ''' </summary>
    Public Declare Function Directory_CloseEntry Lib "MEAIDP.DLL" Alias "Directory_CloseEntry" () As Integer

    ''' <summary>
    ''' Binds kernel32 RtlMoveMemory, which copies Length bytes from Source to Destination even when
    ''' the ranges overlap; both addresses are passed as 32-bit integers, so callers must supply raw
    ''' pointers that fit in Int32.
    ''' </summary>
    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal Destination As Int32, ByVal Source As Int32, ByVal Length As Int32)


    ''' <summary>
    ''' Declare without a charset modifier marshals String arguments, such as the CurrentHost of
    ''' SetCurrentHost, as ANSI.
    ''' </summary>
    Public Declare Function GetLength Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer
    Public Declare Function SetPosition Lib "MEAIDP.DLL" (ByVal CurrentHost As Integer) As Integer
    Public Declare Function SetCurrentHost Lib "MEAIDP.DLL" (ByVal CurrentHost As String) As Integer
    ''' <summary>
    ''' The record is passed ByRef, so the DLL receives a pointer to a marshalled copy, and whatever
    ''' it writes there is copied back into the caller's structure on return.
    ''' </summary>
    Declare Function DirectoryGet Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer
    Declare Function DirectoryFindFirst Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer
    Declare Function DirectoryFindNext Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer

    Declare Function DirectoryAdd Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer
    ''' <summary>
    ''' Takes two records by reference, TargetDirectory and NewDirectory, each marshalled with the
    ''' same fixed layout.
    ''' </summary>
    Declare Function DirectoryEdit Lib "MEAIDP.DLL" (ByRef TargetDirectory As IDIRECTORYENTRYTYPE, ByRef NewDirectory As IDIRECTORYENTRYTYPE) As Integer
    Declare Function DirectoryRemove Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer

    ''' <summary>
    ''' String values go to Administration.Directory, while the FILETIME, Boolean, Integer and
    ''' Double setters below call the native export directly.
    ''' </summary>
    Function DirectoryEntry_SetProperty_String(ByVal ItemKey As String, ByVal PropName As String, ByVal PropValue As String) As Integer
        Return Global.CylaTia.Administration.Directory.DirectoryEntry_SetProperty_String(ItemKey, PropName, PropValue)
    End Function
    ''' <summary>
    ''' The four typed declarations all alias one native export, DirectoryEntry_SetProperty, and
    ''' differ only in how the value is passed: FILETIME, Integer and Double by reference (a
    ''' pointer), Boolean by value, which the marshaller sends as a 4-byte Win32 BOOL.
    ''' </summary>
    Declare Function DirectoryEntry_SetProperty_FT Lib "MEAIDP.DLL" Alias "DirectoryEntry_SetProperty" (ByVal ItemKey As String, ByVal PropName As String, ByRef PropValue As System.Runtime.InteropServices.ComTypes.FILETIME) As Integer
    Declare Function DirectoryEntry_SetProperty_Bool Lib "MEAIDP.DLL" Alias "DirectoryEntry_SetProperty" (ByVal ItemKey As String, ByVal PropName As String, ByVal PropValue As Boolean) As Integer
    Declare Function DirectoryEntry_SetProperty_Int Lib "MEAIDP.DLL" Alias "DirectoryEntry_SetProperty" (ByVal ItemKey As String, ByVal PropName As String, ByRef PropValue As Integer) As Integer
    Declare Function DirectoryEntry_SetProperty_Dbl Lib "MEAIDP.DLL" Alias "DirectoryEntry_SetProperty" (ByVal ItemKey As String, ByVal PropName As String, ByRef PropValue As Double) As Integer
    ''' <summary>
    ''' Result is an address, held in a Long, of a buffer the callee fills, and ResultSize is its
    ''' length in bytes including the terminating zero; VB_DirectoryEntry_GetProperty reads that
    ''' buffer and releases it.
    ''' </summary>
    Public Function DirectoryEntry_GetProperty(ByVal ItemKey As String, ByVal PropName As String, ByRef Result As Long, ByRef ResultSize As Integer) As Integer
        Return Global.CylaTia.Administration.Directory.DirectoryEntry_GetProperty(ItemKey, PropName, Result, ResultSize)
    End Function

    Public Declare Function Generate_DirectoryLocatorID Lib "MEAIDP.DLL" Alias "Generate_DirectoryLocatorID" (ByVal ItemKey As String, ByVal XMLParams As String) As Integer

    Public Function DirectoryEntry_Commit() As Integer
        Return Global.CylaTia.Administration.Directory.DirectoryEntry_Commit()
    End Function
    Public Declare Function Directory_SelectEntry Lib "MEAIDP.DLL" (ByVal URI As String, ByVal XMLParams As String) As Integer
    Public Function Directory_ClearFilter() As Integer
        Return Global.CylaTia.Administration.Directory.Directory_ClearFilter()
    End Function
    Public Function Directory_GetEntry() As Integer
        Return Global.CylaTia.Administration.Directory.Directory_GetEntry()
    End Function
    Public Function Directory_SetFilterProperty(ByVal PropName As String, ByVal PropValue As String) As Integer
        Return Global.CylaTia.Administration.Directory.Directory_SetFilterProperty(PropName, PropValue)
    End Function
    Public Declare Function Directory_DeleteEntry Lib "MEAIDP.DLL" () As Integer
    Public Declare Function Directory_SinkFindFirstEntry Lib "MEAIDP.DLL" () As Integer
    Public Declare Function Directory_SinkFindNextEntry Lib "MEAIDP.DLL" () As Integer
    Public Declare Function Directory_SinkFindClose Lib "MEAIDP.DLL" () As Integer
    ''' <summary>
    ''' These PRS_ names are a separate set of strings from the PR_ names further down:
    ''' gc_PRS_DISPLAY_NAME is PRS_DISPLAYNAME while gc_PROP_DISPLAY_NAME is PR_DISPLAY_NAME, so the
    ''' two are not interchangeable.
    ''' </summary>
    Public Const gc_PRS_DISPLAY_NAME = "PRS_DISPLAYNAME"
    Public Const gc_PRS_EMAIL_ADDRESS = "PRS_EMAIL_ADDRESS"
    Public Const gc_PRS_DLID = "PRS_DLID"

    Public Const gc_MEPROP_POSTOFFICE_TAG = "POSTOFFICE"
    Public Const gc_MEPROP_DIRECTORYID_TAG = "DIRECTORYID"
    Public Const gc_MEPROP_DLID_TAG = "DLID"
    Public Const gc_MEPROP_MAILBOX_TAG = "MAILBOX"
    Public Const gc_MEPROP_FOLDER_TAG = "FOLDER"
    Public Const gc_MEPROP_PROTOCOL_TAG = "PROTOCOL"
    Public Const gc_MEPROP_EMAIL_TAG = "EMAIL"
    Public Const gc_MEPROP_DISPLAYNAME_TAG = "DISPLAYNAME"

    ''' <summary>
    ''' Has the same value as gc_PROP_EMAIL_ADDRESS, so both names select the same property.
    ''' </summary>
    Public Const gc_MEPROP_EMAIL_BNP = "PR_EMAIL_ADDRESS"

    Public Const gc_PROP_ITEMID = "ME_ITEM_ID"
    Public Const gc_PROP_COMPANY_NAME = "PR_COMPANY_NAME"
    Public Const gc_PROP_EMAIL_ADDRESS = "PR_EMAIL_ADDRESS"
    Public Const gc_PROP_BNP_Email1Address = "PR_BNP_Email1Address"

    Public Const gc_PROP_DEPARTMENT_NAME = "PR_DEPARTMENT_NAME"
    Public Const gc_PROP_DISPLAY_NAME = "PR_DISPLAY_NAME"
    Public Const gc_PROP_GIVEN_NAME = "PR_GIVEN_NAME"
    Public Const gc_PROP_MIDDLE_NAME = "PR_MIDDLE_NAME"
    Public Const gc_PROP_NORMALIZED_SUBJECT = "PR_NORMALIZED_SUBJECT"
    Public Const gc_PROP_SUBJECT = "PR_SUBJECT"
    Public Const gc_PROP_SURNAME = "PR_SURNAME"
    Public Const gc_PROP_TITLE = "PR_TITLE"

    Public Const gc_PROP_DISPLAY_NAME_PREFIX = "PR_DISPLAY_NAME_PREFIX"
    Public Const gc_PROP_CELLULAR_TELEPHONE_NUMBER = "PR_CELLULAR_TELEPHONE_NUMBER"
    Public Const gc_PROP_HOME_TELEPHONE_NUMBER = "PR_HOME_TELEPHONE_NUMBER"
    Public Const gc_PROP_OFFICE_TELEPHONE_NUMBER = "PR_OFFICE_TELEPHONE_NUMBER"
    Public Const gc_PROP_STATE_OR_PROVINCE = "PR_STATE_OR_PROVINCE"
    Public Const gc_PROP_COUNTRY = "PR_COUNTRY"
    Public Const gc_PROP_STREET_ADDRESS = "PR_STREET_ADDRESS"
    Public Const gc_PROP_LOCALITY = "PR_LOCALITY"
    Public Const gc_PROP_POSTAL_CODE = "PR_POSTAL_CODE"

    Public Const gc_PROP_HOME_STATE_OR_PROVINCE = "PR_HOME_STATE_OR_PROVINCE"
    Public Const gc_PROP_HOME_COUNTRY = "PR_HOME_COUNTRY"
    Public Const gc_PROP_HOME_STREET_ADDRESS = "PR_HOME_STREET_ADDRESS"
    Public Const gc_PROP_HOME_LOCALITY = "PR_HOME_LOCALITY"
    Public Const gc_PROP_HOME_POSTAL_CODE = "PR_HOME_POSTAL_CODE"

    Public Const gc_PROP_OTHER_STATE_OR_PROVINCE = "PR_OTHER_STATE_OR_PROVINCE"
    Public Const gc_PROP_OTHER_COUNTRY = "PR_OTHER_COUNTRY"
    Public Const gc_PROP_OTHER_STREET_ADDRESS = "PR_OTHER_STREET_ADDRESS"
    Public Const gc_PROP_OTHER_LOCALITY = "PR_OTHER_LOCALITY"
    Public Const gc_PROP_OTHER_POSTAL_CODE = "PR_OTHER_POSTAL_CODE"
    Public Const gc_PROP_NOTE = "PR_NOTE"

    ''' <summary>
    ''' Fixed-size record for the native directory calls. ByValTStr stores each string inline in a
    ''' buffer of SizeConst characters, so with the default ANSI layout the record is 256 + 256 +
    ''' 128 + 4 + 2048 + 1024 = 3716 bytes, and EntryType at offset 640 needs no padding. Longer
    ''' strings are cut to SizeConst minus one characters to leave room for the terminating zero.
    ''' </summary>
    Public Structure IDIRECTORYENTRYTYPE
        <VBFixedString(256), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Public DirectoryEntryID As String
        <VBFixedString(256), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Public DisplayName As String
        <VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public Account As String
        Public EntryType As Integer
        <VBFixedString(2048), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=2048)> Public DirectoryLocatorID As String
        <VBFixedString(1024), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1024)> Public MailAddress As String
    End Structure

    ''' <summary>
    ''' Sums the byte lengths of all files in d and, by recursion, of every folder below it.
    ''' </summary>
    Public Function DirSize(ByVal d As DirectoryInfo) As Long
TryAgain:
        Try
            Dim fis As FileInfo()
            Dim dis As DirectoryInfo()

            Dim size As Long
            Dim fi As FileInfo
            Dim di As DirectoryInfo

            size = 0

            fis = d.GetFiles()

            For Each fi In fis
                size += fi.Length
            Next

            dis = d.GetDirectories()
            For Each di In dis
                ' Each subfolder is handled by its own call, so its retries and failures stay
                ' inside that call.
                size += DirSize(di)
            Next

            Return size
        Catch ex As System.IO.IOException
            ' Waits 50 ms and jumps back before Try; size is declared inside it, so the rescan of
            ' this folder starts again from zero and nothing already counted is added twice. The
            ' retry repeats for as long as the IOException recurs.
            System.Threading.Thread.Sleep(50)
            GoTo TryAgain
        Catch ex As Exception
            ' Any other exception, such as denied access, makes this folder and everything below
            ' it count as 0; a parent still keeps the sizes of its other files and folders.
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Sets one property of the entry named by ItemKey, choosing the call by the type
    ''' DirectoryEntry_GetPropertyType reports for PropName. Returns that call's status, or 0 when
    ''' no call is made: PLACEHOLDER, ENUMERATE, OBJECT or any other type such as QPSTRING, which
    ''' only writes the type to the console.
    ''' </summary>
    Public Function VB_DirectoryEntry_SetProperty(ByVal ItemKey As String, ByVal PropName As String, ByVal PropValue As Object) As Long
        Dim Result As Long
        Dim iType As DIRECTORYENTRY_PROPERTYVALUETYPE

        iType = DirectoryEntry_GetPropertyType(PropName)
        Select Case iType
            Case DIRECTORYENTRY_PROPERTYVALUETYPE.DIRECTORYENTRY_PROPERTYVALUETYPE_STRING
                Result = DirectoryEntry_SetProperty_String(ItemKey, PropName, CStr(PropValue))
            Case DIRECTORYENTRY_PROPERTYVALUETYPE.DIRECTORYENTRY_PROPERTYVALUETYPE_DOUBLE
                ' On Error Resume Next stays in force for the rest of the call: if CDbl cannot
                ' convert PropValue, d1 keeps its default 0 and 0.0 is still sent.
                On Error Resume Next
                Dim d1 As Double
                d1 = CDbl(PropValue)
                Result = DirectoryEntry_SetProperty_Dbl(ItemKey, PropName, d1)
            Case DIRECTORYENTRY_PROPERTYVALUETYPE.DIRECTORYENTRY_PROPERTYVALUETYPE_TEXT
                ' TEXT values are stored exactly as STRING values are.
                Result = DirectoryEntry_SetProperty_String(ItemKey, PropName, CStr(PropValue))


            Case DIRECTORYENTRY_PROPERTYVALUETYPE.DIRECTORYENTRY_PROPERTYVALUETYPE_BOOLEAN

                ' CType throws if PropValue cannot be converted to Boolean, since no On Error
                ' handler is active on this branch.
                Result = DirectoryEntry_SetProperty_Bool(ItemKey, PropName, CType(PropValue, Boolean))

            Case DIRECTORYENTRY_PROPERTYVALUETYPE.DIRECTORYENTRY_PROPERTYVALUETYPE_INT
                Dim i1 As Integer
                ' CInt rounds halves to the nearest even integer (2.5 becomes 2, 3.5 becomes 4)
                ' and throws on text that is not numeric or is out of range.
                i1 = CInt(PropValue)
                Result = DirectoryEntry_SetProperty_Int(ItemKey, PropName, i1)

            Case DIRECTORYENTRY_PROPERTYVALUETYPE.DIRECTORYENTRY_PROPERTYVALUETYPE_FILETIME
                On Error Resume Next
                Dim lUnixTime As Long
                Dim lResult As Long
                Dim ft As System.Runtime.InteropServices.ComTypes.FILETIME

                ' A value that is not a date is stored as Int32.MaxValue seconds, the same value
                ' VB_DirectoryEntry_GetProperty turns back into 1/1/4501, so it acts as a
                ' far-future marker.
                If Not IsDate(PropValue) Then
                    lUnixTime = Int32.MaxValue
                    lResult = UnixTimeToFileTime(lUnixTime, ft)
                Else
                    ' Counts seconds since 1/1/1970 with no time-zone conversion, so the Date's
                    ' clock time is taken as is: 1/2/1970 00:00:10 gives 86410.
                    lUnixTime = DateDiff("s", #1/1/1970#, CType(PropValue, Date))
                    lResult = UnixTimeToFileTime(lUnixTime, ft)
                End If

                Result = DirectoryEntry_SetProperty_FT(ItemKey, PropName, ft)

            Case DIRECTORYENTRY_PROPERTYVALUETYPE.DIRECTORYENTRY_PROPERTYVALUETYPE_PLACEHOLDER
            Case DIRECTORYENTRY_PROPERTYVALUETYPE.DIRECTORYENTRY_PROPERTYVALUETYPE_ENUMERATE
            Case DIRECTORYENTRY_PROPERTYVALUETYPE.DIRECTORYENTRY_PROPERTYVALUETYPE_OBJECT
            Case Else
                Console.Write(iType)
        End Select

        Return Result
    End Function

    ''' <summary>
    ''' Reads one property of the entry named by ItemKey and converts it by its reported type:
    ''' FILETIME to Date, QPSTRING to decoded UTF-8 text, anything else to an ANSI string.
    ''' </summary>
    Public Function VB_DirectoryEntry_GetProperty(ByVal ItemKey As String, ByVal PropName As String) As Object
        Dim lpBuffer As Long
        Dim lResultSize As Integer
        Dim lResult As Long
        Dim ByteArray() As Byte

        lResult = DirectoryEntry_GetProperty(ItemKey, PropName, lpBuffer, lResultSize)
        If lResult = 0 Then
            VB_DirectoryEntry_GetProperty = ("")
        End If
        ' The default result is the empty string whatever lResult holds, so a failed read and an
        ' empty property look the same to the caller.
        VB_DirectoryEntry_GetProperty = ("")


        If lResultSize > 0 Then
            Select Case DirectoryEntry_GetPropertyType(PropName)

                Case DIRECTORYENTRY_PROPERTYVALUETYPE.DIRECTORYENTRY_PROPERTYVALUETYPE_FILETIME
                    Dim ft As System.Runtime.InteropServices.ComTypes.FILETIME
                    ' A size of 1 means only the terminator, so nothing is read here; the generic
                    ' block below also skips it, leaving the empty string.
                    If lResultSize > STRING_TERMINATION Then
                        Dim ip As New IntPtr(lpBuffer)
                        ' PtrToStructure copies the two 32-bit halves of the FILETIME out of the
                        ' native buffer before it is freed.
                        ft = CType(PtrToStructure(ip, GetType(System.Runtime.InteropServices.ComTypes.FILETIME)), System.Runtime.InteropServices.ComTypes.FILETIME)
                        Dim lUnixTime As Long

                        lUnixTime = UnixTimeFromFileTime(ft)

                        ' Int32.MaxValue is the marker the setter writes for non-date values, and
                        ' it maps to 1/1/4501 instead of a date in 2038; otherwise, for example,
                        ' 86410 seconds becomes 1/2/1970 00:00:10.
                        If lUnixTime = Int32.MaxValue Then
                            VB_DirectoryEntry_GetProperty = (#1/1/4501#)
                        Else
                            VB_DirectoryEntry_GetProperty = (DateAdd(DateInterval.Second, lUnixTime, #1/1/1970#))
                        End If
                        ' FILETIME and QPSTRING buffers are released with StoreItem_FreeProperty,
                        ' while the generic path below uses DirectoryEntry_FreeProperty.
                        lResult = StoreItem_FreeProperty(lpBuffer)

                        Exit Function
                    End If

                Case DIRECTORYENTRY_PROPERTYVALUETYPE.DIRECTORYENTRY_PROPERTYVALUETYPE_INT
                    ' An integer value is not read: with more than the terminator it returns the
                    ' empty string at once, and otherwise it falls to the generic block, which
                    ' skips sizes of 1 or less.
                    If lResultSize > STRING_TERMINATION Then
                        Exit Function
                    End If
                Case DIRECTORYENTRY_PROPERTYVALUETYPE.DIRECTORYENTRY_PROPERTYVALUETYPE_QPSTRING
                    If lResultSize > STRING_TERMINATION Then
                        ReDim ByteArray(lResultSize - STRING_TERMINATION - 1)
                        Dim lPtrStr As String

                        ' The buffer holds quoted-printable ANSI text; it is decoded, turned into
                        ' bytes and read back as UTF-8, so a multi-byte sequence such as =C3=A9
                        ' comes out as the single character é.
                        lPtrStr = PtrToStringAnsi(New IntPtr(lpBuffer))
                        VB_DirectoryEntry_GetProperty = (Common.MakeUTF8ResponseString(ConvertStringToByteArrayEx(QPDecode(lPtrStr, False)), "UTF-8"))
                        lResult = StoreItem_FreeProperty(lpBuffer)
                        Exit Function
                    End If
            End Select

            If lResultSize > STRING_TERMINATION Then

                ' For a size of 6, meaning five characters plus the terminating zero, ByteArray
                ' gets indices 0 to 4; PtrToStringAnsi itself stops at the first zero byte rather
                ' than using the size.
                ReDim ByteArray(lResultSize - STRING_TERMINATION - 1)

                VB_DirectoryEntry_GetProperty = (PtrToStringAnsi(New IntPtr(lpBuffer)))

                lResult = DirectoryEntry_FreeProperty(lpBuffer)
            End If

        End If


    End Function

    ''' <summary>Value types of directory entry properties (DirectoryEntry_GetPropertyType).</summary>
    Public Enum DIRECTORYENTRY_PROPERTYVALUETYPE
        ''' <summary>
        ''' PLACEHOLDER, ENUMERATE and OBJECT have empty branches in VB_DirectoryEntry_SetProperty,
        ''' so setting them does nothing and returns 0.
        ''' </summary>
        DIRECTORYENTRY_PROPERTYVALUETYPE_PLACEHOLDER = 0
        DIRECTORYENTRY_PROPERTYVALUETYPE_STRING = 1
        DIRECTORYENTRY_PROPERTYVALUETYPE_TEXT = 2
        ''' <summary>
        ''' QPSTRING has a decoding branch only in the getter; the setter sends it to Case Else.
        ''' </summary>
        DIRECTORYENTRY_PROPERTYVALUETYPE_QPSTRING = 3
        DIRECTORYENTRY_PROPERTYVALUETYPE_INT = 4
        DIRECTORYENTRY_PROPERTYVALUETYPE_DOUBLE = 5
        DIRECTORYENTRY_PROPERTYVALUETYPE_BOOLEAN = 6
        DIRECTORYENTRY_PROPERTYVALUETYPE_FILETIME = 7
        DIRECTORYENTRY_PROPERTYVALUETYPE_ENUMERATE = 8
        DIRECTORYENTRY_PROPERTYVALUETYPE_OBJECT = 9
    End Enum

    ''' <summary>Bytes of the terminating zero at the end of a string property buffer.</summary>
    Public Const STRING_TERMINATION As Integer = 1

End Module
