' Caches opened store folders per session, and supplies helpers for DOS-packed date-times,
' data-row values, item properties and change hashes. OpenFolder builds a key with GetFolderKey
' and looks it up under the shared lock. It reuses the cached StoreItem unless the folder's
' _index.xml write time differs from the one recorded, in which case it reopens that folder.
' CloseIdleFolderReferences later closes and evicts entries not accessed for over two minutes.
' DosDateTimeToDate splits a 32-bit stamp into its date and time halves, then goes through
' DosDateTimeToFileTime and StoreLibrary.FileTimeToDateTime; GetStoreItemModifiedDate uses it to
' turn an item's stored modified stamp into a DateTime.
Imports CylaTia.Framework.MIME
Imports CylaTia.Protocols.EWS

Imports System.IO
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices

Public Class StoreIndexUtility

    Public Class StoreCacheManager
        ''' <summary>
        ''' Guards Cache in the lookup, add and idle-sweep paths. SyncLock is reentrant on one
        ''' thread, so OpenFolder can call TryGetCacheEntry while already holding it.
        ''' </summary>
        Private lockThis As New Object
        Public Cache As New StoreCache

        Public Class StoreCache
            Inherits Dictionary(Of String, StoreCacheEntry)
        End Class

        Public Class StoreCacheEntry
            Public Item As StoreItem
            Public TimeStamp As String
            Public LastLoaded As DateTime
            Public LastAccessed As DateTime
            Public LastModified As DateTime

            Public Function IsIdle() As Boolean
                ' Idle means more than 120 whole seconds since LastAccessed. Only a cache hit in
                ' OpenFolder refreshes LastAccessed, so an entry that is never reopened expires
                ' two minutes after it was created.
                Return DateDiff(DateInterval.Second, LastAccessed, DateTime.UtcNow) > 120
            End Function
        End Class

        Public Function GetCacheUsage() As Long
            ' Counts the entries at the moment of the call without taking lockThis, so the figure
            ' is only a snapshot.
            Return Cache.LongCount()
        End Function

        ''' <summary>
        ''' Returns the last write time of the folder's _index.xml. Any exception yields
        ''' DateTime.MinValue, and OpenFolder then compares that value like any other stamp.
        ''' </summary>
        Public Function GetFolderModifiedDate(ByVal oStoreFolder As StoreItem) As DateTime
            Dim stamp As DateTime = DateTime.MinValue

            Try
                With oStoreFolder
                    Dim _Path As New ItemPathDetailsType(.Folder, .Mailbox, .Postoffice)
                    stamp = File.GetLastWriteTimeUtc(_Path.GetStoreFolderPath + "\_index.xml")
                End With
            Catch ex As Exception

            End Try

            Return stamp
        End Function

        Public Function GetFolderKey(ByRef oStoreFolder As StoreItem, Optional ByVal SessionId As String = "") As String
            GetFolderKey = ""

            With oStoreFolder
                If String.IsNullOrEmpty(SessionId) = False Then
                    GetFolderKey += SessionId + "|"
                End If

                ' Only the store path is lowercased; the session prefix keeps its case. For
                ' example, session "s1" with Postoffice "Main", Mailbox "User", Folder "Inbox"
                ' gives "s1|main|user|inbox".
                GetFolderKey += String.Concat(.Postoffice, "|", .Mailbox, "|", .Folder).ToLowerInvariant

                ' A folder whose MessageClass is 54 gets a key suffix, so it is cached apart from
                ' the same path with any other class.
                If .MessageClass = 54 Then
                    GetFolderKey += "$Groups"
                End If
            End With
        End Function

        Public Function CloseFolder(ByRef oStoreFolder As StoreItem, Optional ByVal sKey As String = "") As Boolean
            CloseFolder = True

            ' The folder is closed even when no key is given; the cache entry is removed only when
            ' sKey is non-empty.
            oStoreFolder.CloseFolder()

            If (String.IsNullOrEmpty(sKey) = False) Then
                Cache.Remove(sKey)
            End If
        End Function

        Public Function CloseIdleFolderReferences() As Boolean
            CloseIdleFolderReferences = True

            SyncLock lockThis
                Try
                    ' The idle entries are gathered first and closed in a second pass, because
                    ' removing from a Dictionary while enumerating it throws.
                    Dim lst As New List(Of KeyValuePair(Of String, StoreCacheEntry))
                    For Each item As KeyValuePair(Of String, StoreCacheEntry) In Cache
                        If item.Value.IsIdle Then
                            lst.Add(item)
                        End If
                    Next

                    For Each item As KeyValuePair(Of String, StoreCacheEntry) In lst
                        EWSConfig.WriteEvent("CloseIdleFolderReferences:: Closing Reference: " + item.Key, 10)
                        CloseFolder(item.Value.Item, item.Key)
                    Next

                Catch ex As Exception

                End Try
            End SyncLock

            Try
                ' Logging runs outside the lock, and its failures are swallowed so the sweep still
                ' reports True.
                EWSSOAPRequest.LogActivity("##### Cached Folder Instances: " + GetCacheUsage().ToString, Nothing, "", Nothing, 7)
            Catch ex As Exception
            End Try
        End Function

        Public Function TryGetCacheEntry(ByVal sKey As String, ByRef CacheEntry As StoreCacheEntry) As Boolean
            SyncLock lockThis
                TryGetCacheEntry = Cache.TryGetValue(sKey, CacheEntry)
            End SyncLock
        End Function

        Public Sub AddCacheEntry(ByVal sKey As String, ByRef CacheEntry As StoreCacheEntry)
            SyncLock lockThis
                ' Dictionary.Add throws when the key already exists, so this is called only after
                ' a lookup has missed.
                Cache.Add(sKey, CacheEntry)
            End SyncLock
        End Sub

        ''' <summary>
        ''' On a cache hit, the caller's oStoreFolder reference is replaced with the cached
        ''' instance. Without a SessionId, the folder is opened with argument 1 and nothing is
        ''' cached.
        ''' </summary>
        Public Function OpenFolder(ByRef oStoreFolder As StoreItem, Optional ByVal SessionId As String = "") As Boolean
            OpenFolder = False
            Dim bCacheCreated As Boolean = False

            If String.IsNullOrEmpty(SessionId) = False Then
                With oStoreFolder
                    Dim sKey As String = GetFolderKey(oStoreFolder, SessionId)
                    Dim oCacheEntry As StoreCacheEntry = Nothing

                    Dim LastModified As DateTime = GetFolderModifiedDate(oStoreFolder)
                    Dim bExists As Boolean = False

                    SyncLock lockThis
                        bExists = TryGetCacheEntry(sKey, oCacheEntry)
                        If bExists = True Then
                            oCacheEntry.LastAccessed = DateTime.UtcNow
                            oStoreFolder = oCacheEntry.Item
                            ' A differing _index.xml timestamp means the folder changed since it
                            ' was cached. The same StoreItem is closed and reopened, and the new
                            ' stamp is recorded so the next call can reuse it.
                            If oCacheEntry.LastModified <> LastModified Then
                                oStoreFolder.CloseFolder()
                                bCacheCreated = oStoreFolder.OpenFolder(255) > 0
                                oCacheEntry.LastModified = LastModified
                            Else
                                bCacheCreated = True
                            End If
                        End If
                    End SyncLock

                    If bCacheCreated = False Then
                        ' On a miss, the caller's folder is opened and stored as a new entry. The
                        ' entry is added whatever OpenFolder returns.
                        bCacheCreated = oStoreFolder.OpenFolder(255) > 0

                        oCacheEntry = New StoreCacheEntry
                        oCacheEntry.LastLoaded = DateTime.UtcNow
                        oCacheEntry.LastAccessed = DateTime.UtcNow
                        oCacheEntry.Item = oStoreFolder
                        oCacheEntry.LastModified = LastModified

                        AddCacheEntry(sKey, oCacheEntry)
                    End If
                End With
            Else
                bCacheCreated = oStoreFolder.OpenFolder(1) > 0
            End If

            Return bCacheCreated
        End Function

    End Class

    ''' <summary>
    ''' A DOS date (day 0-4, month 5-8, year since 1980 9-15) and time (seconds/2 0-4, minutes
    ''' 5-10, hours 11-15) as a FILETIME, unconverted as the Windows call of this name gives it.
    ''' </summary>
    Public Shared Function DosDateTimeToFileTime(ByVal wFatDate As Int32, ByVal wFatTime As Int32, ByRef lpFileTime As System.Runtime.InteropServices.ComTypes.FILETIME) As Int32
        ' Masking to 16 bits undoes sign extension from the Short halves passed by
        ' DosDateTimeToDate. Example: date 10351 gives year 1980+20=2000, month 3, day 15; time
        ' 28079 gives 13:45, seconds 15*2=30.
        Dim iDate As Integer = wFatDate And &HFFFF
        Dim iTime As Integer = wFatTime And &HFFFF
        Dim dt As New DateTime(1980 + (iDate >> 9), (iDate >> 5) And &HF, iDate And &H1F, iTime >> 11, (iTime >> 5) And &H3F, (iTime And &H1F) * 2, DateTimeKind.Utc)
        ' The 64-bit FILETIME is split into its little-endian low and high 32-bit words.
        Dim ft As Byte() = BitConverter.GetBytes(dt.ToFileTimeUtc())
        lpFileTime.dwLowDateTime = BitConverter.ToInt32(ft, 0)
        lpFileTime.dwHighDateTime = BitConverter.ToInt32(ft, 4)
        Return 1
    End Function

    Public Shared Function GetRowString(ByRef oRow As DataRow, ByVal sFieldName As String) As String
        Try
            ' A DBNull value, a missing column or a failed conversion each give "".
            If IsDBNull(oRow(sFieldName)) = False Then
                Try
                    Return oRow(sFieldName)
                Catch ex As Exception
                    Return ""
                End Try
            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function GetRowInteger(ByRef oRow As DataRow, ByVal sFieldName As String) As String
        If IsDBNull(oRow(sFieldName)) = False Then
            Try
                ' The field value is parsed as text; any non-numeric value gives 0, and so does
                ' DBNull.
                Return Integer.Parse(oRow(sFieldName))
            Catch ex As Exception
                Return 0
            End Try
        Else
            Return 0
        End If
    End Function

    Public Shared Function IsNullDate(ByVal testDate As Date) As Boolean
        ' Only exactly midnight on 1 January 4501 matches; any time-of-day part makes this false.
        IsNullDate = testDate = DateSerial(4501, 1, 1)
    End Function

    Public Shared Function HexString(ByVal buf As Byte()) As String
        Dim sb As New System.Text.StringBuilder
        For Each b As Byte In buf
            ' Each byte becomes two lowercase hex digits, so {&H0A, &HFF} gives "0aff" and an
            ' empty array gives "".
            sb.Append(b.ToString("x2"))
        Next
        Return sb.ToString
    End Function

    Public Shared Function GetChangeFlags(ByVal sData As String) As String

        ' The data is parsed as space-separated flags, and \recent is dropped before it is
        ' serialized again.
        Dim flags As CylaTiaUtility.Flags = New CylaTiaUtility.Flags(sData, " "c)
        flags.RemoveFlag("\recent")

        Return flags.Serialize

    End Function

    Public Shared Function DosDateTimeToDate(ByRef oDate As DateTime, ByVal dosDateTime As Integer, Optional ByVal DateKind As DateTimeKind = DateTimeKind.Unspecified) As Boolean
        DosDateTimeToDate = True

        Try
            Dim Win32Time As New System.Runtime.InteropServices.ComTypes.FILETIME

            ' BitConverter is little-endian here, so bytes 0-1 hold the low word (time) and bytes
            ' 2-3 the high word (date). For example, (10351 << 16) Or 28079 splits into date 10351
            ' and time 28079.
            Dim data As Byte() = BitConverter.GetBytes(dosDateTime)
            Dim part1 As Short = BitConverter.ToInt16(data, 0)
            Dim part2 As Short = BitConverter.ToInt16(data, 2)

            DosDateTimeToFileTime(part2, part1, Win32Time)

            If DateKind <> DateTimeKind.Unspecified Then
                oDate = StoreLibrary.FileTimeToDateTime(Win32Time)
            Else
                oDate = DateTime.SpecifyKind(StoreLibrary.FileTimeToDateTime(Win32Time), DateKind)
            End If
        Catch ex As Exception
            DosDateTimeToDate = False
        End Try
    End Function

    Public Shared Function GetStoreItemModifiedStamp(ByVal oStore As StoreItemBase, ByVal ItemId As String, ByVal sDefault As String) As String
        Try
            If oStore IsNot Nothing Then
                Dim _ModifiedDate As String = oStore.GetProperty(ItemId, "ME_ITEM_MODIFIEDDATE")
                If Not String.IsNullOrEmpty(_ModifiedDate) Then
                    ' A value containing "T" is taken as ISO 8601 text and converted to the
                    ' DOS-packed form. Any other non-empty value is returned unchanged, and an
                    ' empty value gives sDefault.
                    If _ModifiedDate.Contains("T") Then
                        Return StoreLibrary.DateTimeToDosDateTime(EWSUtility.ParseISO8601Date(_ModifiedDate))
                    Else
                        Return _ModifiedDate
                    End If
                End If

                Return sDefault
            Else
                Return sDefault
            End If
        Catch ex As Exception
            Return sDefault
        End Try
    End Function

    Public Shared Function GetStoreItemModifiedDate(ByVal oStore As StoreItemBase, ByVal ItemId As String, ByVal dtDefault As DateTime) As DateTime
        Dim itemDateTime As DateTime
        Dim oModifiedValue = Nothing

        Try
            oModifiedValue = oStore.GetProperty(ItemId, "ME_ITEM_MODIFIEDDATE")
            ' The text is parsed as Long and then narrowed to Integer. A value outside Integer
            ' range throws, which is caught and gives dtDefault, as do zero, negative values and
            ' conversion failures.
            Dim itemModifiedDate As Integer = Long.Parse(oModifiedValue)
            If itemModifiedDate > 0 Then
                If Not DosDateTimeToDate(itemDateTime, itemModifiedDate, DateTimeKind.Utc) Then
                    itemDateTime = dtDefault
                End If
            Else
                itemDateTime = dtDefault
            End If
        Catch ex As Exception
            itemDateTime = dtDefault
        End Try

        Return itemDateTime
    End Function

    Public Shared Function GetStoreItemFlags(ByVal oStore As StoreItem, ByVal ItemId As String)
        Dim _Flags = String.Empty

        Try
            ' Any failure reading the property yields an empty string.
            _Flags = oStore.GetProperty(ItemId, "PR_ME_FLAGSTATUS")
        Catch ex As Exception
            _Flags = String.Empty
        End Try

        Return _Flags
    End Function

    Public Shared Function GetStringChangeHash(ByVal sData As String)
        Try
            Dim ChangeBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(sData)
            Dim ChangeBytesHash As Byte()
            Dim sha As New System.Security.Cryptography.SHA256Managed
            ChangeBytesHash = sha.ComputeHash(ChangeBytes)
            ' The SHA-256 of the UTF-8 bytes, Base64-encoded, is always 44 characters. On an
            ' exception, the code falls back to the string's GetHashCode.
            Return Convert.ToBase64String(ChangeBytesHash)
        Catch ex As Exception
            Return sData.GetHashCode
        End Try
    End Function

End Class
