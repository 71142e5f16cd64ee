' Wraps a native mail store behind an item object and keeps a small case-insensitive string cache
' for each item. StoreItem first opens a folder with OpenFolder, which takes one of two native
' paths. The index path fills StoreHandle and runs every call under lockThis; the plain folder
' path keeps no handle. Find, Select, Save, SetProperty and GetProperty each test StoreHandle to
' pick the matching path, so if a folder is reopened on the plain path while the handle is still
' set, later calls keep using the index path. Property values are converted between .NET types and
' native forms such as quoted-printable text, FILETIME and Unix seconds.
Imports System.IO

''' <summary>
''' Keeps string property values for one item, keyed by lower-cased name; ItemId is stored alongside
''' it but is not read by these methods.
''' </summary>
Public Class StoreItemPropertyCache
  Public Cache As New Dictionary(Of String, String)
  Public ItemId As String

  Public Sub Clear()
    Cache.Clear()
  End Sub

  Public Function TryGetProperty(PropName As String, ByRef PropValue As String) As Boolean
    ' Lowering the name makes lookups case-insensitive and matches the keys written by
    ' SetProperty, so "Subject" and "SUBJECT" find the same entry; a Nothing name throws here.
    PropName = PropName.ToLowerInvariant

    Return Cache.TryGetValue(PropName, PropValue)

  End Function

  ''' <summary>
  ''' The name is lowered before the Try, so a Nothing name throws to the caller instead of
  ''' returning False; False comes only from an exception raised by the dictionary.
  ''' </summary>
  Public Function SetProperty(PropName As String, PropValue As String) As Boolean
    PropName = PropName.ToLowerInvariant

    Try
      Dim bRetVal As Boolean = True

      If (Not Cache.ContainsKey(PropName)) Then
        Cache.Add(PropName, PropValue)
      Else
        ' Removing and then adding means an existing key ends up with the new value, where Add
        ' alone would fail on the duplicate.
        Cache.Remove(PropName)
        Cache.Add(PropName, PropValue)
      End If

      Return bRetVal

    Catch ex As Exception

    End Try

    Return False
  End Function
End Class

Public Class StoreItem : Inherits StoreItemBase

  Public PropertyCache As New StoreItemPropertyCache
  ''' <summary>
  ''' Set to Open only when OpenFolder gets a non-zero result, and set back to Closed by
  ''' CloseFolder; none of the methods shown here read it.
  ''' </summary>
  Dim StoreState As StoreState = StoreState.Closed

  Public Postoffice As String
  Public Mailbox As String
  ''' <summary>
  ''' The parameterless OpenFolder and MarkAsChanged combine this with Postoffice and Mailbox to
  ''' locate the folder.
  ''' </summary>
  Public Folder As String

  ''' <summary>
  ''' DISTRIBUTIONLIST and GROUP both equal 54, and ME_MSG_WHAT_THE equals NOTE, so a Select Case on
  ''' these values cannot tell those pairs apart.
  ''' </summary>
  Enum ItemClass As Long
    ME_MSG_CLASS_MIXED = -1   ' also for attachments, stores index.
    ME_MSG_CLASS_NOTE = 0     ' msg_cl_mail
    ME_MSG_CLASS_CONTACT = 1   ' msg_cl_contact
    ME_MSG_CLASS_CALENDAR = 2   ' msg_cl_appointment
    ME_MSG_CLASS_TASK = 3   ' msg_cl_task,
    ME_MSG_CLASS_FILE = 4
    ME_MSG_CLASS_VCALENDAR = 5
    ME_MSG_CLASS_STICKYNOTE = 23
    ME_MSG_CLASS_DISTRIBUTIONLIST = 54  'Exchange style groups used for distribution lists
    ME_MSG_CLASS_GROUP = 54
    ME_MSG_CLASS_CONTACTGROUPS = 55  'Contact Groups used for categorising only.
    ME_MSG_WHAT_THE = 0
  End Enum

  ''' <summary>
  ''' OpenFolder takes the index path only for AllowThreadConcurrency; any other value, Default
  ''' included, opens the plain folder.
  ''' </summary>
  Enum StoreFlags As Integer
    [Default] = 1
    AllowThreadConcurrency = 255
  End Enum

  ''' <summary>
  ''' Class of the whole folder; MIXED makes GetStoreItemMessageClass work out the class from each
  ''' item key's extension.
  ''' </summary>
  Public MessageClass As Long = ItemClass.ME_MSG_CLASS_NOTE

  ''' <summary>
  ''' Non-Nothing only while an index-path folder is open; every routing test in this class checks
  ''' it.
  ''' </summary>
  Public StoreHandle As IntPtr = Nothing

  Sub New()
    StoreState = StoreState.Closed
  End Sub

  ''' <summary>
  ''' Opens the folder named by the Postoffice, Mailbox, Folder and MessageClass fields; with the
  ''' default flag of 1 this takes the plain folder path.
  ''' </summary>
  Function OpenFolder(Optional Flags As Integer = StoreFlags.Default) As Integer
    OpenFolder = 0

    Return OpenFolder(Postoffice, Mailbox, Folder, MessageClass, Flags)

  End Function

  Function MarkAsChanged() As Boolean
    MarkAsChanged = True

    Dim itemFile As String
    Try
      ' Mailbox and Folder are joined with no separator, so any separator between them has to come
      ' from the field values.
      itemFile = Common.GetMailRoot & "\" & Postoffice & "\MAILROOT\" & Mailbox & Folder & "\_index.xml"

      ' A missing index file is skipped and the method still returns True; False comes only from
      ' an exception, such as one caused by an invalid path.
      If File.Exists(itemFile) Then
        System.IO.File.SetLastWriteTime(itemFile, Now.ToUniversalTime)
      End If

    Catch ex As Exception
      MarkAsChanged = False
    End Try
  End Function

  ''' <summary>
  ''' Returns the native result, where 0 means failure; only the index path keeps a handle and runs
  ''' under lockThis.
  ''' </summary>
  Function OpenFolder(ByVal sPostoffice As String, ByVal sMailbox As String, _
                      ByVal sFolder As String, ByVal sMessageClass As Integer, ByVal iFlags As Integer) As Integer

    OpenFolder = 0 'E_MESSAGE_ID.E_FAILURE

    'Parameter to ensure that the folder is marked as unthread safe
    If iFlags = StoreFlags.AllowThreadConcurrency Then
      SyncLock lockThis

        Dim iRet As Long
        ' The native open takes the handle by reference as a Long, so the current handle is copied
        ' in and the returned one is written back to StoreHandle while the lock is still held.
        iRet = StoreHandle

        OpenFolder = StoreLibrary.FolderIndex_Open(iRet, sPostoffice, sMailbox, sFolder, _
                        sMessageClass, iFlags)

        StoreHandle = iRet

      End SyncLock
    Else
      'Opens a standard non-thraded safe CylaTia folder (an index is not used)
      OpenFolder = StoreLibrary.StoreFolder_Open(sPostoffice, sMailbox, sFolder, sMessageClass, iFlags)
    End If


    ' Any non-zero result counts as success and marks the store Open.
    If OpenFolder = 0 Then 'E_MESSAGE_ID.E_FAILURE
      StoreState = StoreState.Closed
    Else
      StoreState = StoreState.Open
    End If
  End Function

  ''' <summary>
  ''' Routed like the other calls: the index path under lockThis when a handle exists, otherwise the
  ''' plain folder path, which is also used before any OpenFolder.
  ''' </summary>
  Function FindFirstItem() As Integer
    FindFirstItem = 0

    If StoreHandle <> Nothing Then
      SyncLock lockThis
        Return StoreLibrary.FolderIndex_FindFirst(StoreHandle)
      End SyncLock
    End If

    Return StoreLibrary.StoreFolder_FindFirstItem()

  End Function

  Function FindNextItem() As Integer
    FindNextItem = 0 'E_MESSAGE_ID.E_FAILURE

    If StoreHandle <> Nothing Then
      SyncLock lockThis
        Return StoreLibrary.FolderIndex_FindNext(StoreHandle)
      End SyncLock
    End If

    Return StoreLibrary.StoreFolder_FindNextItem()

  End Function

  Function CloseFolder() As Integer
    CloseFolder = 0 'E_MESSAGE_ID.E_FAILURE

    ' Clearing StoreHandle inside the lock sends every later call back to the plain path; the
    ' state becomes Closed whatever the native close returns.
    If StoreHandle <> Nothing Then
      SyncLock lockThis
        CloseFolder = StoreLibrary.FolderIndex_Close(StoreHandle)
        StoreHandle = Nothing
      End SyncLock
    Else
      CloseFolder = StoreLibrary.StoreFolder_Close()
    End If

    StoreState = StoreState.Closed

    Return CloseFolder

  End Function

  ''' <summary>
  ''' Always uses the plain folder API, even when an index handle is open.
  ''' </summary>
  Function CreateItem(ItemID As String) As Integer
    Return StoreLibrary.StoreFolder_CreateItem(ItemID)
  End Function

  ''' <summary>
  ''' Flags are passed unchanged to whichever path is active.
  ''' </summary>
  Function Save(Optional Flags As Integer = StoreFlags.Default) As Integer
    If StoreHandle <> Nothing Then
      SyncLock lockThis
        Return StoreLibrary.FolderIndex_Save(StoreHandle, Flags)
      End SyncLock
    End If

    Return StoreLibrary.StoreFolder_Save(Flags)

  End Function

  ''' <summary>
  ''' Like CreateItem, deletion does not look at StoreHandle.
  ''' </summary>
  Function DeleteItem(ItemID As String) As Integer
    Return StoreLibrary.StoreFolder_DeleteItem(ItemID)

  End Function

  Function SelectItem(ItemID As String) As Integer
    ' Nothing or an empty ID returns 0 without reaching the library.
    If String.IsNullOrEmpty(ItemID) Then
      Return 0 'E_MESSAGE_ID.E_FAILURE
    End If

    If StoreHandle <> Nothing Then
      SyncLock lockThis
        Return StoreLibrary.FolderIndex_SelectItem(StoreHandle, ItemID)
      End SyncLock
    End If

    Return StoreLibrary.StoreFolder_SelectItem(ItemID)
  End Function

  Function SelectItemByField(Field As String, FieldValue As String) As Integer
    'Return value if an error occurs is nil, since this variable is  an integer, nil translates
    'to 0.  0 equals E_MESSAGE_ID.E_FAILURE and that is what we want to return if an error occurs.
    If Not String.IsNullOrEmpty(Field) AndAlso FieldValue IsNot Nothing Then
      ' An empty FieldValue is allowed; the lookup is skipped only for a Nothing value or an empty
      ' Field.
      If StoreHandle <> Nothing Then
        SyncLock lockThis
          Return StoreLibrary.FolderIndex_SelectItemByField(StoreHandle, Field, FieldValue)
        End SyncLock
      Else
        Return StoreLibrary.StoreFolder_SelectItemByField(Field, FieldValue)
      End If

    End If

  End Function

  ''' <summary>
  ''' Always uses the plain folder API; if the extended call throws, it retries without Options. An
  ''' empty Field or a Nothing FieldValue returns 0.
  ''' </summary>
  Function SelectItemByField_Ex(Field As String, _
                             FieldValue As String, _
                             Options As Integer) As Integer
    If Not String.IsNullOrEmpty(Field) AndAlso FieldValue IsNot Nothing Then
      Try
        Return StoreLibrary.StoreFolder_SelectItemByField_Ex(Field, FieldValue, Options)

      Catch ex As Exception
        Return StoreLibrary.StoreFolder_SelectItemByField(Field, FieldValue)
      End Try
    End If

  End Function

  ''' <summary>
  ''' The extension follows MessageClass: a contact folder (1) gives the library GUID followed by
  ''' ".VCF", while MIXED, file and every other class fall back to ".MAI".
  ''' </summary>
  Function GenerateUID() As String
    GenerateUID = ""

    Dim strItemExtension As String = ""

    Select Case MessageClass
      Case ItemClass.ME_MSG_CLASS_NOTE
        strItemExtension = ".MAI"
      Case ItemClass.ME_MSG_CLASS_CONTACT
        strItemExtension = ".VCF"
      Case ItemClass.ME_MSG_CLASS_CALENDAR
        strItemExtension = ".CAL"
      Case ItemClass.ME_MSG_CLASS_TASK
        strItemExtension = ".TSK"
      Case Else
        strItemExtension = ".MAI"
    End Select

    Return StoreLibrary.getGUID() & strItemExtension

  End Function

  ' @PropType to set a specific value, PType_xxxx defines
  Function SetProperty(ItemKey As String, PropName As String, PropValue As Object, Optional PropType As Integer = -1) As Long
    ' Converts PropValue to the native form chosen by PropType, which is looked up from the name
    ' and the item class when the caller passes -1. With an index handle open, only the two string
    ' types and Unix-time values reach a write call.
    SetProperty = 0
    Dim iItemClass As Integer = GetStoreItemMessageClass(MessageClass, ItemKey)


    If PropType = -1 Then
      'Determine the store item message class for DB schema usage
      PropType = StoreLibrary.StoreItemProperty_GetType(PropName, iItemClass)
    End If


    Select Case PropType

      Case StoreLibrary.StoreItemPropertyType.PropType_LONG_STRING
        ' Under Resume Next, a failed string conversion skips the whole write statement and the
        ' method returns 0.
        On Error Resume Next
        If StoreHandle <> Nothing Then
          SyncLock lockThis
            SetProperty = StoreLibrary.FolderIndex_SetProperty_String(StoreHandle, ItemKey, PropName, CType(PropValue, String))
          End SyncLock
        Else
          SetProperty = StoreLibrary.StoreItem_SetProperty_String(ItemKey, PropName, CType(PropValue, String))
        End If

      Case StoreLibrary.StoreItemPropertyType.PropType_QP_STRING
        ' No error handler is enabled on this path, so encoding or conversion failures reach the
        ' caller.
        Dim [cByte]() As Byte = Text.Encoding.GetEncoding("UTF-8").GetBytes(PropValue)
        Dim PropValueQP As String = PriraTo.modQuotedPrintable.QuotedPrintableEncode([cByte], True)

        If StoreHandle = Nothing Then
          SetProperty = StoreLibrary.StoreItem_SetProperty_String(ItemKey, PropName, PropValueQP)
        End If


      Case StoreLibrary.StoreItemPropertyType.PropType_DOUBLE
        On Error Resume Next
        ' If PropValue cannot convert to Double, Resume Next skips this assignment and 0 is
        ' written.
        Dim PropValueDbl As Double = CType(PropValue, Double)
        If StoreHandle = Nothing Then
          SetProperty = StoreLibrary.StoreItem_SetProperty_Dbl(ItemKey, PropName, PropValueDbl)
        Else
          Console.Write("To Do")
        End If

      Case StoreLibrary.StoreItemPropertyType.PropType_STRING
        On Error Resume Next
        If StoreHandle <> Nothing Then
          SyncLock lockThis
            SetProperty = StoreLibrary.FolderIndex_SetProperty_String(StoreHandle, ItemKey, PropName, CType(PropValue, String))
          End SyncLock
        Else
          SetProperty = StoreLibrary.StoreItem_SetProperty_String(ItemKey, PropName, CType(PropValue, String))
        End If

      Case StoreLibrary.StoreItemPropertyType.PropType_BOOL
        On Error Resume Next
        ' The value is written as an Integer, so Visual Basic conversion stores True as -1 and
        ' False as 0.
        Dim bValue As Boolean = CType(PropValue, Boolean)
        If StoreHandle = Nothing Then
          SetProperty = StoreLibrary.StoreItem_SetProperty_Int(ItemKey, PropName, CType(bValue, Integer))
        End If

      Case StoreLibrary.StoreItemPropertyType.PropType_UNIXDATETIME
        On Error Resume Next

        Dim intPropValue As Integer = 0
        If PropValue.GetType Is GetType(DateTime) Then
          Dim UnixEpoch As New DateTime(1970, 1, 1)
          Dim ts As TimeSpan = DateTime.UtcNow - UnixEpoch
          intPropValue = ts.TotalSeconds
        Else
          intPropValue = CType(PropValue, Integer)
        End If

        ' Err.Number still holds the error from the Integer conversion, because Resume Next does
        ' not clear it. For example, the string "True" fails as an Integer and is then stored as
        ' -1 through the Boolean conversion.
        If Err.Number <> 0 Then
          'Try as boolean
          On Error Resume Next
          intPropValue = CType(PropValue, Boolean)
        End If

        If StoreHandle <> Nothing Then
          SyncLock lockThis
            SetProperty = StoreLibrary.FolderIndex_SetProperty_Int(StoreHandle, ItemKey, PropName, intPropValue)
          End SyncLock
        Else
          SetProperty = StoreLibrary.StoreItem_SetProperty_Int(ItemKey, PropName, intPropValue)
        End If


      Case StoreLibrary.StoreItemPropertyType.PropType_FILETIME
        On Error Resume Next
        Dim lngValue As Long = 0
        Dim FILETIMEValue As New System.Runtime.InteropServices.ComTypes.FILETIME
        ' Dates from year 1000 onward are stored as seconds since the Unix epoch. Anything else,
        ' non-dates included, becomes Int32.MaxValue, which GetProperty reads back as a fixed
        ' far-future DateTime.
        If IsDate(PropValue) AndAlso PropValue >= New Date(1000, 1, 1) Then
          lngValue = DateDiff(DateInterval.Second, New Date(1970, 1, 1), PropValue)
        Else
          lngValue = 2147483647
        End If

        ' The library turns the Unix seconds into a FILETIME structure before the store write.
        SetProperty = StoreLibrary.UnixTimeToFileTime(lngValue, FILETIMEValue)


        If StoreHandle = Nothing Then
          SetProperty = StoreLibrary.StoreItem_SetProperty_FT(ItemKey, PropName, FILETIMEValue)
        End If

      Case StoreLibrary.StoreItemPropertyType.PropType_UNICODE
        On Error Resume Next
        Dim [cByte]() As Byte
        Dim oEnc As New System.Text.UTF8Encoding(True)
        ' GetBytes never adds a byte-order mark; the True flag only affects GetPreamble.
        [cByte] = oEnc.GetBytes(PropValue)

        If StoreHandle = Nothing Then
          SetProperty = StoreLibrary.StoreItem_SetProperty_Bytes(ItemKey, PropName, [cByte])
        End If

      Case Else
        ' An unknown type is only echoed to the console, and the method returns 0.
        Console.Write(PropType)
    End Select

    Return SetProperty
  End Function

  ''' <summary>
  ''' The low word is read as unsigned so that a negative Integer does not borrow from the high
  ''' word: high 1 and low -1 give 4294967296 + 4294967295 = 8589934591.
  ''' </summary>
  Public Shared Function FILETIMEToLong(FT As Runtime.InteropServices.ComTypes.FILETIME) As Long
    Dim blrKeep As Byte() = BitConverter.GetBytes(FT.dwLowDateTime)
    Dim ui As UInteger = BitConverter.ToUInt32(blrKeep, 0)
    Return (CType(FT.dwHighDateTime, Long) << 32) + ui
  End Function

  ''' <summary>
  ''' Splits a 64-bit value back into two words: for 4294967301 the high word is 1 and the remainder
  ''' 5 becomes the low word. A remainder above Int32.MaxValue cannot fit the signed low field, so a
  ''' message is printed and the low word is set to Int32.MaxValue.
  ''' </summary>
  Private Function LongToFILETIME(FTLong As Long) As Runtime.InteropServices.ComTypes.FILETIME
    Dim fileTime As New Runtime.InteropServices.ComTypes.FILETIME
    fileTime.dwHighDateTime = FTLong >> 32
    fileTime.dwLowDateTime = 0

    Dim lngFileTimeLong As Long = FILETIMEToLong(fileTime)
    If FTLong - lngFileTimeLong <= 2147483647 Then
      fileTime.dwLowDateTime = FTLong - lngFileTimeLong
    Else
      Console.WriteLine("FILETIME Conversion Error")
      fileTime.dwLowDateTime = Integer.MaxValue
    End If

    Return fileTime
  End Function

  ''' <summary>
  ''' Date.FromFileTime treats the count as UTC and returns local time.
  ''' </summary>
  Function FileTimeToDateTime(FT As System.Runtime.InteropServices.ComTypes.FILETIME) As DateTime
    Return Date.FromFileTime(FILETIMEToLong(FT))
  End Function

  ''' <summary>
  ''' ToFileTime converts the date to UTC before producing the 100-nanosecond count.
  ''' </summary>
  Function DateTimeToFileTime(dt As DateTime) As System.Runtime.InteropServices.ComTypes.FILETIME
    Dim lngFileTimeLong As Long = dt.ToFileTime
    Return LongToFILETIME(lngFileTimeLong)
  End Function


  Function GetStoreItemMessageClass(FolderMessageClass As Integer, ItemKey As String) As Integer
    ' Only a MIXED folder looks at the key: "abc.CAL" lowers to ".cal" and gives CALENDAR (2), and
    ' an unknown extension gives NOTE. With MIXED and an empty key no Return runs, so the Integer
    ' default 0, which is the NOTE value, comes back.
    If FolderMessageClass = ItemClass.ME_MSG_CLASS_MIXED Then
      If Not String.IsNullOrEmpty(ItemKey) Then
        Dim itemFileExtension = Path.GetExtension(ItemKey).ToLowerInvariant
        Select Case itemFileExtension
          Case ".tsk" : Return ItemClass.ME_MSG_CLASS_TASK
          Case ".cal" : Return ItemClass.ME_MSG_CLASS_CALENDAR
          Case ".grp" : Return ItemClass.ME_MSG_CLASS_GROUP
          Case ".vcf" : Return ItemClass.ME_MSG_CLASS_CONTACT
          Case ".mai" : Return ItemClass.ME_MSG_CLASS_NOTE
          Case Else : Return ItemClass.ME_MSG_CLASS_NOTE
        End Select
      End If
    Else
      Return FolderMessageClass
    End If

  End Function

  'Obtain a property
  Overrides Function GetProperty(ItemKey As String, PropName As String) As Object
    ' The native getters take no item key; ItemKey only picks the message class used for the type
    ' lookup. The getter returns a pointer in PropValue together with a slot count. A value is
    ' read only when more than one slot is reported; otherwise the result stays an empty string.
    ' After reading, the native buffer is released through the free call of the current path.
    Dim PropValue As Long
    Dim lngResult As Long
    Dim lngPropSlots As Integer

    GetProperty = ""

    'A call using the open handle and ID
    If StoreHandle <> Nothing Then
      SyncLock lockThis
        lngResult = StoreLibrary.FolderIndexItem_GetProperty(StoreHandle, PropName, PropValue, lngPropSlots)
      End SyncLock
    Else
      lngResult = StoreLibrary.StoreItem_GetProperty(PropName, PropValue, lngPropSlots)
    End If

    If lngResult = 0 Then 'E_MESSAGE_ID.E_FAILURE
      GetProperty = ""
    End If

    Dim storeItemClass As Integer = GetStoreItemMessageClass(MessageClass, ItemKey)

    'Set a blank dummy value
    GetProperty = ""

    If lngPropSlots > 0 Then
      Select Case StoreLibrary.StoreItemProperty_GetType(PropName, storeItemClass)

        ' The Integer behind the pointer is returned unchanged as the property value.
        Case StoreLibrary.StoreItemPropertyType.PropType_UNIXDATETIME
          If lngPropSlots > 1 Then
            Dim ptr As New IntPtr(PropValue)

            'Returns an integer in the long behind the pointer, we need to convert this to date time.
            Dim PropValueU32 As Object = Runtime.InteropServices.Marshal.PtrToStructure(ptr, GetType(Integer))
            GetProperty = PropValueU32

            If StoreHandle <> Nothing Then
              SyncLock lockThis
                lngResult = StoreLibrary.FolderIndexItem_FreeProperty(PropValue)
              End SyncLock
            Else
              lngResult = StoreLibrary.StoreItem_FreeProperty(PropValue)
            End If
          End If

        Case StoreLibrary.StoreItemPropertyType.PropType_FILETIME
          If lngPropSlots > 1 Then
            Dim ptr As New IntPtr(PropValue)
            Dim FILETIMEValue As New Runtime.InteropServices.ComTypes.FILETIME
            FILETIMEValue = Runtime.InteropServices.Marshal.PtrToStructure(ptr, GetType(System.Runtime.InteropServices.ComTypes.FILETIME))

            'Returns an integer in the long behind the pointer, we need to convert this to date time.
            Dim unixTime As Long = StoreLibrary.UnixTimeFromFileTime(FILETIMEValue)

            ' Int32.MaxValue is the value SetProperty stores for missing or too-early dates, so it
            ' maps to a fixed far-future DateTime instead of being added to the epoch.
            If unixTime = 2147483647 Then
              GetProperty = New DateTime(4501, 1, 1, 0, 0, 0)
            Else
              'There should probably be a max/min check here...
              GetProperty = DateAdd(DateInterval.Second, _
                                    unixTime, _
                                    New DateTime(1970, 1, 1))
            End If


            If StoreHandle <> Nothing Then
              SyncLock lockThis
                lngResult = StoreLibrary.FolderIndexItem_FreeProperty(PropValue)
              End SyncLock
            Else
              lngResult = StoreLibrary.StoreItem_FreeProperty(PropValue)
            End If
          End If

        Case StoreLibrary.StoreItemPropertyType.PropType_DOUBLE
          If lngPropSlots > 1 Then
            Dim ptr As New IntPtr(PropValue)
            Dim PropValueDbl As Object = Runtime.InteropServices.Marshal.PtrToStructure(ptr, GetType(Double))
            GetProperty = PropValueDbl

            If StoreHandle <> Nothing Then
              SyncLock lockThis
                lngResult = StoreLibrary.FolderIndexItem_FreeProperty(PropValue)
              End SyncLock
            Else
              lngResult = StoreLibrary.StoreItem_FreeProperty(PropValue)
            End If
          End If

        Case StoreLibrary.StoreItemPropertyType.PropType_BOOL
          If lngPropSlots > 1 Then
            Dim ptr As New IntPtr(PropValue)
            Dim PropValueBool As Object = Runtime.InteropServices.Marshal.PtrToStructure(ptr, GetType(Integer))
            ' Any non-zero Integer becomes True.
            GetProperty = CType(PropValueBool, Boolean)

            If StoreHandle <> Nothing Then
              SyncLock lockThis
                lngResult = StoreLibrary.FolderIndexItem_FreeProperty(PropValue)
              End SyncLock
            Else
              lngResult = StoreLibrary.StoreItem_FreeProperty(PropValue)
            End If
          End If

        Case StoreLibrary.StoreItemPropertyType.PropType_QP_STRING
          If lngPropSlots > 1 Then
            Dim ptr As New IntPtr(PropValue)
            Dim PropValueBool As String = Runtime.InteropServices.Marshal.PtrToStringAnsi(ptr)
            ' The ANSI text is quoted-printable decoded, turned into bytes and rebuilt as UTF-8,
            ' mirroring the UTF-8 and quoted-printable encoding done in SetProperty.
            GetProperty = Common.MakeUTF8ResponseString(PriraTo.modStrings.ConvertStringToByteArrayEx(PriraTo.modQuotedPrintable.QPDecode(PropValueBool, False)), "UTF-8")

            If StoreHandle <> Nothing Then
              SyncLock lockThis
                lngResult = StoreLibrary.FolderIndexItem_FreeProperty(PropValue)
              End SyncLock
            Else
              lngResult = StoreLibrary.StoreItem_FreeProperty(PropValue)
            End If
          End If

        Case StoreLibrary.StoreItemPropertyType.PropType_UNICODE
          If lngPropSlots > 1 Then
            Dim bytePropValue() As Byte
            ' Here the slot count is the byte length: that many bytes are copied one by one and
            ' then decoded as UTF-8.
            ReDim bytePropValue(lngPropSlots - 1)
            Dim ptr As New IntPtr(PropValue)

            For i As Integer = 0 To lngPropSlots - 1
              bytePropValue(i) = Runtime.InteropServices.Marshal.ReadByte(ptr, i)
            Next

            GetProperty = System.Text.Encoding.UTF8.GetString(bytePropValue)
          End If

          ' This free runs whenever any slot was reported, including a single slot that was not
          ' read.
          If StoreHandle <> Nothing Then
            SyncLock lockThis
              lngResult = StoreLibrary.FolderIndexItem_FreeProperty(PropValue)
            End SyncLock
          Else
            lngResult = StoreLibrary.StoreItem_FreeProperty(PropValue)
          End If

        Case Else
          ' Any other type is read as an ANSI string.
          If lngPropSlots > 1 Then
            Dim ptr As New IntPtr(PropValue)
            GetProperty = Runtime.InteropServices.Marshal.PtrToStringAnsi(ptr)

            If StoreHandle <> Nothing Then
              SyncLock lockThis
                lngResult = StoreLibrary.FolderIndexItem_FreeProperty(PropValue)
              End SyncLock
            Else
              lngResult = StoreLibrary.StoreItem_FreeProperty(PropValue)
            End If
          End If

      End Select

    End If

  End Function

End Class
