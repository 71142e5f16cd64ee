' Builds and reads an in-memory index over a folder's _index.xml. XMLIndex.Load reads the whole
' file as ASCII text and scans it for ELEMENT blocks. For each block it stores the character
' offsets, UID and RECEIVED date in BinaryIndex.SortIndex, and it can also map lowercase IDs to
' one-based positions. BinaryIndex persists those records to _index.bin as a 24-byte header plus
' 16 bytes per record, reloads and sorts them, and stamps the file with the XML file's write time
' so RequiresUpdate can compare the two. IndexItem slices a record's attributes and child
' properties out of the buffer so single values can be read by name.
Imports System.IO
Imports System.IO.Compression
Imports System
Imports System.Collections.Generic
Imports CylaTia.Messages

Public Class StoreIndex
    Public Class BinaryIndex
        'Records are stored in a file in the form
        '_index.bin, stored in each folder.
        'The start of the file contains information about file format
        'Each record is a fixed length of 16 bytes in the form
        'Ordinal, UID, ItemDate
        'When adding a record, a new record is appended to the end of the file.
        'When deleting a record, the first 4 bytes of that record is modified with the negative of the delete flag
        'When editing a record, the UID for that record is modified.
        Public SortIndex As List(Of Record) = New List(Of Record)
        Public SortField As IndexSortKey = IndexSortKey.DateIndex
        Public SortOrder As IndexSortOrder = IndexSortOrder.Descending
        ''' <summary>
        ''' Set by XMLIndex.Load to the XML file's UTC write time. Save copies it onto _index.bin so
        ''' RequiresUpdate later finds equal times.
        ''' </summary>
        Public LastWriteTime As DateTime = Nothing
        Public XMLIndexLastWriteTime As DateTime = Nothing
        Public BinaryLastWriteTime As DateTime = Nothing
        Public IndexFolderPath As String = ""
        ''' <summary>
        ''' Computed from the file size in Load, or set to SortIndex.Count by XMLIndex.Load.
        ''' </summary>
        Public NumRecords As Integer = 0
        ''' <summary>
        ''' Offset is the character position of "&lt;ELEMENT " in the XML buffer. OffsetEnd is
        ''' either the position just past "&lt;/ELEMENT&gt;" or, after a binary load, the next
        ''' stored Offset. ItemDate is a UTC file time, or 0 when no date was found.
        ''' </summary>
        Public Class Record
            Public Offset As Integer
            Public OffsetEnd As Integer
            Public UID As Integer
            Public ItemDate As Long
            Public ByteBuffer() As Byte


        End Class
        Enum IndexSortKey
            DateIndex
            UIDIndex
            OrdinalIndex
        End Enum
        Enum IndexSortOrder
            [Default]
            Ascending
            Descending
            OffsetAscending
        End Enum
        ''' <summary>
        ''' Each comparer returns -1 or 1 and never 0, so equal keys are reported as greater.
        ''' </summary>
        Public Function RecordOffsetAscendingComparer(ByVal valueA As Record, ByVal valueB As Record) As Integer
            If valueA.Offset < valueB.Offset Then
                Return -1
            Else
                Return 1
            End If
        End Function
        Public Function RecordDateAscendingComparer(ByVal valueA As Record, ByVal valueB As Record) As Integer
            If valueA.ItemDate < valueB.ItemDate Then
                Return -1
            Else
                Return 1
            End If
        End Function
        Public Function RecordDateDescendingComparer(ByVal valueA As Record, ByVal valueB As Record) As Integer
            If valueA.ItemDate > valueB.ItemDate Then
                Return -1
            Else
                Return 1
            End If
        End Function
        ''' <summary>
        ''' Fields are written and read in declaration order as 4+4+8+8 bytes, giving the 24-byte
        ''' prefix Load subtracts.
        ''' </summary>
        Public Structure Header
            Public Version As Integer
            Public Reserved As Integer


            Public ReservedModifiedDate As UInt64
            Public ReservedOtherDate As UInt64
        End Structure
        Public Class IndexSegment
            Public StartOffset As Integer
            Public EndOffset As Integer
        End Class
        ''' <summary>
        ''' Writes SortIndex in its current order. OffsetEnd is not stored; Load rebuilds it from
        ''' the next record, so it matches the element end only when records were saved in offset
        ''' order. Any exception returns False.
        ''' </summary>
        Public Function Save(Optional ByVal Version As Integer = 1) As Boolean
            Try
                Dim strFilePath As String = IndexFolderPath & "\_index.bin"
                Dim Header As New Header
                Header.Version = Version
                ' The old file is deleted first so the write always starts from an empty file.
                If File.Exists(strFilePath) Then
                    File.Delete(strFilePath)
                End If

                ' Create new file. Write binary data to the file.
                Using fs As FileStream = File.Open(strFilePath, FileMode.Create)
                    Using bw As BinaryWriter = New BinaryWriter(fs)
                        bw.Write(Header.Version)
                        bw.Write(Header.Reserved)
                        bw.Write(Header.ReservedModifiedDate)
                        bw.Write(Header.ReservedOtherDate)
                        ' Write each record in byte form to the stream.
                        For Each index As Record In SortIndex
                            ' Each record is 4 bytes Offset, 4 bytes UID and 8 bytes ItemDate, 16
                            ' bytes in all.
                            bw.Write(index.Offset)
                            bw.Write(index.UID)
                            bw.Write(index.ItemDate)
                        Next
                    End Using
                End Using
                ' Stamping is skipped when LastWriteTime was never set, and the file then keeps
                ' its real write time.
                If LastWriteTime > DateTime.MinValue Then
                    File.SetLastWriteTimeUtc(IndexFolderPath & "\_index.bin", LastWriteTime)
                End If
                Save = True
            Catch ex As Exception
                Save = False
            End Try
        End Function
        ''' <summary>
        ''' Position is zero-based here, unlike the one-based positions XMLIndex uses. An
        ''' out-of-range position throws.
        ''' </summary>
        Public Function GetIndexOffset(ByVal Position As Integer, ByVal Segment As IndexSegment) As Boolean
            GetIndexOffset = True
            Dim SortOffset As Integer = Position
            If Segment Is Nothing Then
                Segment = New IndexSegment
            End If
            Segment.StartOffset = SortIndex(SortOffset).Offset
            Segment.EndOffset = SortIndex(SortOffset).OffsetEnd
        End Function
        ''' <summary>
        ''' File.GetLastWriteTimeUtc returns 1601-01-01 UTC for a missing file rather than throwing,
        ''' and RequiresUpdate relies on this.
        ''' </summary>
        Public Function GetXMLIndexLastWriteTime() As DateTime
            GetXMLIndexLastWriteTime = File.GetLastWriteTimeUtc(IndexFolderPath & "\_index.xml")
        End Function
        Public Function GetBinaryIndexLastWriteTime() As DateTime
            GetBinaryIndexLastWriteTime = File.GetLastWriteTimeUtc(IndexFolderPath & "\_index.bin")
        End Function
        ''' <summary>
        ''' True when the XML index is missing or its time differs from _index.bin's in any way. A
        ''' missing binary file gives the 1601 time, so it also counts as stale.
        ''' </summary>
        Public Function RequiresUpdate(Optional ByVal IndexFolderPath As String = Nothing) As Boolean
            If Not IndexFolderPath Is Nothing Then
                Me.IndexFolderPath = IndexFolderPath
            End If
            Try
                XMLIndexLastWriteTime = GetXMLIndexLastWriteTime()
                If XMLIndexLastWriteTime.Year = 1601 Then
                    'Folder does not exist.
                    Return True
                Else
                    BinaryLastWriteTime = GetBinaryIndexLastWriteTime()
                    Return XMLIndexLastWriteTime <> BinaryLastWriteTime
                End If
            Catch
                Return True
            End Try
        End Function
        ''' <summary>
        ''' Default falls through the Select and leaves the order unchanged.
        ''' </summary>
        Public Function DoSort(ByVal SortOrder As IndexSortOrder) As Boolean
            Select Case SortOrder
                Case IndexSortOrder.Ascending
                    SortIndex.Sort(AddressOf RecordDateAscendingComparer)
                Case IndexSortOrder.Descending
                    SortIndex.Sort(AddressOf RecordDateDescendingComparer)
                Case IndexSortOrder.OffsetAscending
                    SortIndex.Sort(AddressOf RecordOffsetAscendingComparer)

            End Select
        End Function
        ''' <summary>
        ''' Records are appended to SortIndex without clearing it, so loading twice duplicates them.
        ''' Any failure opening or reading the file returns False.
        ''' </summary>
        Public Function Load(Optional ByVal IndexFolderPath As String = Nothing, Optional ByVal SortOrder As IndexSortOrder = IndexSortOrder.Default) As Boolean
            Dim idx As Integer
            Dim s As New Stopwatch()
            s.Start()
            Try
                Load = True
                If Not IndexFolderPath Is Nothing Then
                    Me.IndexFolderPath = IndexFolderPath
                End If
                If Not String.IsNullOrEmpty(Me.IndexFolderPath) Then
                    Dim Header As New Header
                    ' Read record file.
                    Dim fi As New FileInfo(Me.IndexFolderPath & "\_index.bin")
                    Dim fbLen As Long
                    fbLen = fi.Length
                    ' Example: a 72-byte file gives (72-24)/16 = 3 records; the division is
                    ' floating point and is rounded into the Integer.
                    NumRecords = ((fbLen - 24) / 16)
                    Using fs As FileStream = File.Open(Me.IndexFolderPath & "\_index.bin", FileMode.Open)
                        Using br As BinaryReader = New BinaryReader(fs)
                            Header.Version = br.ReadInt32()
                            Header.Reserved = br.ReadInt32()
                            Header.ReservedModifiedDate = br.ReadInt64()
                            Header.ReservedOtherDate = br.ReadInt64()
                            If NumRecords > 0 Then
                                ' The first Offset is read ahead, and each later read serves both
                                ' as this record's OffsetEnd and the next record's Offset.
                                idx = br.ReadInt32
                                For i As Integer = 1 To NumRecords
                                    Try
                                        Dim Record As New Record
                                        Record.Offset = idx
                                        Record.UID = br.ReadInt32()
                                        Record.ItemDate = br.ReadInt64()
                                        If i < NumRecords Then
                                            idx = br.ReadInt32
                                            Record.OffsetEnd = idx
                                        Else
                                            ' The last record gets 0, which GetRecordElements
                                            ' treats as "run to the end of the buffer".
                                            Record.OffsetEnd = 0
                                        End If
                                        ' A failure inside one record is swallowed, and the loop
                                        ' goes on from wherever the reader stopped.
                                        SortIndex.Add(Record)


                                    Catch ex As Exception
                                    End Try
                                Next
                            End If
                            br.Close()
                            ' Sorting happens only when a non-default order is asked for, so by
                            ' default the file order is kept.
                            If Not SortOrder = IndexSortOrder.Default Then
                                DoSort(SortOrder)
                            End If

                        End Using
                        fs.Close()
                    End Using
                Else
                    Load = False
                End If
            Catch ex As Exception
                Load = False
            End Try
            Dim t As TimeSpan = s.Elapsed
        End Function
    End Class
    ''' <summary>
    ''' Keys are lowercased on Add and Remove only; lookups through TryGetValue must lowercase the
    ''' key themselves, as the callers below do. Adding a duplicate ID throws.
    ''' </summary>
    Public Class StringIndex
        Inherits Dictionary(Of String, Integer)
        Public Overloads Sub Add(ByVal sKey As String, ByVal iOrdinal As Integer)
            MyBase.Add(sKey.ToLowerInvariant, iOrdinal)
        End Sub
        Public Overloads Sub Remove(ByVal sKey As String)
            MyBase.Remove(sKey.ToLowerInvariant)
        End Sub
    End Class
    Public Class XMLIndex
        Public Buffer As String
        Public ByteBuffer() As Byte
        Public BinaryIndex As New BinaryIndex
        ''' <summary>
        ''' Nine is the length of "&lt;ELEMENT ", so Offset plus 8 lands on the space before the
        ''' first attribute.
        ''' </summary>
        Private Const StartElementLength As Integer = 9
        ' Length of the start element tag
        Private Const BaseElementLength As Integer = 12
        Public LastWriteTime As DateTime = Nothing
        Public IndexFolderPath As String
        Public LastUID As Integer = 0
        Public CurrentRecord As Integer = -1
        ' NOTE THAT EVERYTHING IS INDEXED FROM 1 TO TOTALRECORDS
        Public IdIndex As StringIndex = Nothing
        ''' <summary>
        ''' IdIndex values are one-based, hence the minus one into SortIndex. Returns False when the
        ''' ID is unknown, IdIndex was not built, or parsing throws.
        ''' </summary>
        Public Function GetPropertyById(ByVal sId As String, ByVal PropName As String, ByRef sPropertyValue As String) As Boolean
            Try
                If Not IdIndex Is Nothing Then
                    Dim IdIndexVal As Integer = 0
                    If IdIndex.TryGetValue(sId.ToLowerInvariant, IdIndexVal) Then
                        'item exists.
                        Dim RecOffset As BinaryIndex.Record = BinaryIndex.SortIndex(IdIndexVal - 1)
                        Dim Item As New IndexItem
                        Item.GetRecordElements(Buffer, RecOffset)
                        Return Item.GetProperty(PropName, sPropertyValue)
                    Else
                        Return False
                    End If
                End If
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Position is one-based and is not range checked. Elements is ByRef, so a new IndexItem
        ''' created here reaches the caller.
        ''' </summary>
        Public Function SelectItem(ByVal Position As Integer, ByRef Elements As IndexItem) As Boolean
            Dim RecOffset As BinaryIndex.Record = BinaryIndex.SortIndex(Position - 1)
            If Elements Is Nothing Then
                Elements = New IndexItem
            End If
            SelectItem = Elements.GetRecordElements(Buffer, RecOffset)
        End Function
        ''' <summary>
        ''' Returns False when IdIndex was never built or the lowercased ID is absent; otherwise it
        ''' delegates to the positional overload.
        ''' </summary>
        Public Function SelectItem(ByVal sId As String, ByRef Elements As IndexItem) As Boolean
            Dim IdIndexVal As Integer = 0
            If Not IdIndex Is Nothing Then
                If IdIndex.TryGetValue(sId.ToLowerInvariant, IdIndexVal) Then
                    Return SelectItem(IdIndexVal, Elements)
                Else
                    Return False
                End If
            End If
        End Function
        ''' <summary>
        ''' Fills BinaryIndex.SortIndex and optionally IdIndex from _index.xml. With bCheckIfExists,
        ''' a missing file is first generated by StoreFolders.IndexFolder. Any exception, such as a
        ''' non-numeric UID or an unparsable date, returns False, but the records added before it
        ''' remain.
        ''' </summary>
        Public Function Load(ByVal IndexFolderPath As String, Optional ByVal bLoadIdIndex As Boolean = (False), Optional ByVal bCheckIfExists As Boolean = True) As Boolean
            ' Indexes the xml index by offsetting and indexing to memory
            'DONT WANT TO RE-TRIGGER INDEX IF NOT NEEDED
            Dim idxEnd As Integer
            Me.IndexFolderPath = IndexFolderPath
            Me.BinaryIndex.IndexFolderPath = Me.IndexFolderPath
            Try
                Load = True
                If bCheckIfExists Then
                    If Not File.Exists(IndexFolderPath & "\_index.xml") Then
                        Dim StoreFolder As New StoreFolders
                        StoreFolder.ParentFolderPath = IndexFolderPath
                        StoreFolder.IndexFolder(False)
                    End If
                End If
                Dim s As New Stopwatch()
                s.Start()
                ' The whole file is read as ASCII text, so every offset below is a character index
                ' into Buffer.
                Buffer = File.ReadAllText(IndexFolderPath & "\_index.xml", System.Text.Encoding.ASCII)
                LastWriteTime = File.GetLastWriteTimeUtc(IndexFolderPath & "\_index.xml")
                Me.BinaryIndex.LastWriteTime = LastWriteTime
                ' The constructor throws if the root element or its LASTUID attribute is missing,
                ' and that makes Load return False.
                Dim RootElement As New HeaderElement(Buffer) ' we need to get the UID and the number of records here, otherwise we end up
                'doing a len(buffer) call which is expensive.
                Me.LastUID = RootElement.LastUID
                idxEnd = Buffer.Length
                Dim TotalRecords As Integer = 0
                Dim RecordSegment As New Segment
                RecordSegment.RecordStartPos = 0
                'jump to the start of the first element
                RecordSegment.RecordStartPos = RootElement.BaseElementAttributeEndPos + 1


                ' RECEIVED supplies the sort date; iModified is built here but not read in this
                ' method.
                Dim iModified As New IndexProperty("MODIFIEDDATE")
                Dim iReceived As New IndexProperty("RECEIVED")
                If bLoadIdIndex Then IdIndex = New StringIndex
                ' The loop ends when IndexOf returns -1 for either the next element start or its
                ' "</ELEMENT>" terminator.
                While RecordSegment.RecordEndPos < idxEnd And RecordSegment.RecordEndPos >= 0 And RecordSegment.RecordStartPos >= 0 'Be sure to fall over the end of the string

                    ' RecordEndPos is still 0 on the first pass, so the search begins at the file
                    ' start. "<ELEMENT " cannot match inside "<BASEELEMENT " because an E, not
                    ' "<", comes before ELEMENT there.
                    RecordSegment.RecordStartPos = Buffer.IndexOf("<ELEMENT ", RecordSegment.RecordEndPos)
                    If RecordSegment.RecordStartPos > 0 Then
                        Dim rec As New BinaryIndex.Record
                        rec.Offset = RecordSegment.RecordStartPos
                        With rec
                            'Extract the element type
                            Dim ElementSegment As New Segment
                            ' The attribute text runs from the space after "<ELEMENT" up to the
                            ' first ">"; for an element at 40 it starts at 48.
                            ElementSegment.RecordStartPos = RecordSegment.RecordStartPos + 8
                            ElementSegment.RecordEndPos = Buffer.IndexOf(">", ElementSegment.RecordStartPos)
                            Dim strElementAttributes As String = Buffer.Substring(ElementSegment.RecordStartPos, ElementSegment.RecordEndPos - ElementSegment.RecordStartPos)
                            'Now We need to find the index of the terminator
                            RecordSegment.RecordEndPos = Buffer.IndexOf("</ELEMENT>", RecordSegment.RecordStartPos)
                            If RecordSegment.RecordEndPos > 0 Then
                                ' Ten is the length of "</ELEMENT>". If the terminator is at 120,
                                ' the element ends at 130, exclusive.
                                RecordSegment.RecordEndPos += 10
                            End If

                            Dim strUID As String = String.Empty
                            IndexItem.TryGetAttribute(strElementAttributes, "UID", strUID)

                            ' Records whose UID begins with "-" are neither counted nor added to
                            ' the index.
                            If Not strUID.StartsWith("-") Then
                                TotalRecords += 1
                                .UID = Convert.ToInt32(strUID, 10)
                                If RecordSegment.RecordEndPos > 0 Then
                                    Dim sReceived As String = String.Empty
                                    If IndexItem.GetElementProperty(Buffer, RecordSegment, iReceived, sReceived) Then
                                        ' The date is parsed with the invariant culture, marked
                                        ' UTC and stored as a file time. Without a RECEIVED
                                        ' property, ItemDate stays 0.
                                        Dim d As DateTime = DateTime.SpecifyKind(DateTime.Parse(sReceived, System.Globalization.CultureInfo.InvariantCulture), DateTimeKind.Utc)
                                        .ItemDate = d.ToFileTimeUtc
                                    End If
                                    .OffsetEnd = RecordSegment.RecordEndPos
                                    BinaryIndex.SortIndex.Add(rec)
                                    If bLoadIdIndex Then
                                        Dim strId As String = String.Empty
                                        IndexItem.TryGetAttribute(strElementAttributes, "ID", strId)
                                        ' Each ID maps to the running count of accepted records,
                                        ' which is the one-based position SelectItem and
                                        ' GetPropertyById expect.
                                        IdIndex.Add(strId, TotalRecords)
                                    End If
                                End If
                            End If
                            ' The next search starts just past this element's terminator.
                            RecordSegment.RecordStartPos = RecordSegment.RecordEndPos
                        End With
                    End If 'Eof startpos
                End While
                BinaryIndex.NumRecords = BinaryIndex.SortIndex.Count
                Dim t As TimeSpan = s.Elapsed

                ' Format the TimeSpan value.
                Dim elapsedTime As String = String.Format("{0:00}:{1:00}:{2:00}.{3:00}",
                    t.Hours, t.Minutes, t.Seconds, t.Milliseconds)

            Catch ex As Exception
                Load = False
            End Try
        End Function
        ''' <summary>
        ''' A value type, so passing it to GetElementProperty copies the positions.
        ''' </summary>
        Public Structure Segment
            Public RecordStartPos As Integer
            Public RecordEndPos As Integer
        End Structure
        ''' <summary>
        ''' Parse runs from the Buffer constructor. LASTUID is read from the root element's
        ''' attributes.
        ''' </summary>
        Public Class HeaderElement
            Public RootElementStartPos As Integer
            Public RootAttributesStartPos As Integer
            Public BaseElementAttributeEndPos As Integer
            Public sRootAttributes As String
            Public LastUID As Integer
            Public Function Parse(ByVal Buffer As String) As Boolean
                ' ' STARTS WITH <BASEELEMENT
                RootElementStartPos = Buffer.IndexOf("<BASEELEMENT ")
                RootAttributesStartPos = RootElementStartPos + BaseElementLength
                BaseElementAttributeEndPos = Buffer.IndexOf(">", RootAttributesStartPos)
                sRootAttributes = Buffer.Substring(RootAttributesStartPos, BaseElementAttributeEndPos - RootAttributesStartPos)
                ' ' We need to snag the last UID which is embedded as a property in the root element
                Dim strLastUID As String = String.Empty
                IndexItem.TryGetAttribute(sRootAttributes, "LASTUID", strLastUID)

                ' The first character of the attribute value is dropped and the rest is parsed as
                ' hexadecimal, so "x1A" gives 26. An empty value throws here.
                LastUID = Convert.ToInt32(strLastUID.Remove(0, 1), 16)

            End Function
            Public Sub New()

            End Sub
            Public Sub New(ByVal Buffer As String)
                Parse(Buffer)
            End Sub
        End Class
        ''' <summary>
        ''' The labels are exact, case-sensitive tags, for example "&lt;RECEIVED&gt;" and
        ''' "&lt;/RECEIVED&gt;".
        ''' </summary>
        Public Class IndexProperty
            Public StartLabel As String, EndLabel As String
            Public Sub New(ByVal sPropName As String)
                Me.StartLabel = "<" & sPropName & ">"
                Me.EndLabel = "</" & sPropName & ">"
            End Sub
        End Class
        Public Class IndexItem
            Public Attributes As String, Properties As String
            ''' <summary>
            ''' Looks for the start label only within the segment, then for the end label between
            ''' there and the segment end. The value is decoded with MailMessages.UnEncodeXMLString
            ''' unless bDecode is False. Returns False when either label is missing, and sValue is
            ''' then left untouched.
            ''' </summary>
            Public Shared Function GetElementProperty(ByVal sBuffer As String, ByVal RecordSegment As Segment, ByVal Prop As IndexProperty, ByRef sValue As String, Optional ByVal bDecode As Boolean = True) As Boolean
                Dim searchIndex As Integer = sBuffer.IndexOf(Prop.StartLabel, RecordSegment.RecordStartPos, RecordSegment.RecordEndPos - RecordSegment.RecordStartPos)
                If searchIndex >= 0 Then
                    searchIndex += Prop.StartLabel.Length
                    Dim searchEndIndex As Integer = sBuffer.IndexOf(Prop.EndLabel, searchIndex, RecordSegment.RecordEndPos - searchIndex)
                    If searchEndIndex > 0 Then
                        sValue = sBuffer.Substring(searchIndex, searchEndIndex - searchIndex)
                        If bDecode Then
                            sValue = MailMessages.UnEncodeXMLString(sValue)
                        End If
                        Return True
                    End If
                End If
            End Function
            ''' <summary>
            ''' Walks consecutive "&lt;KEY&gt;value&lt;/KEY&gt;" pairs and stops at the first pair
            ''' that is not closed. Values are kept raw, not decoded, and a repeated key throws in
            ''' Props.Add.
            ''' </summary>
            Public Function GetProperties(ByVal Buffer As String, ByRef Props As Dictionary(Of String, String)) As Boolean
                Dim ptr As Integer = 0
                If Props Is Nothing Then
                    Props = New Dictionary(Of String, String)
                End If
                Dim FIndex As Integer, iKeyWord As String
                Do
                    FIndex = Buffer.IndexOf("<", ptr)
                    If FIndex < 0 Then Exit Do 'EOF
                    'We found a start label!
                    'Now we find the property name.
                    'KEYWORD
                    Dim KeywordEnd As Integer = Buffer.IndexOf(">", FIndex + 1)
                    If KeywordEnd < 0 Then Exit Do
                    iKeyWord = Buffer.Substring(FIndex + 1, KeywordEnd - (FIndex + 1))

                    'VALUE
                    Dim ValueEnd As Integer = Buffer.IndexOf("</" & iKeyWord & ">", KeywordEnd)
                    If ValueEnd < 0 Then Exit Do
                    Dim PropertyValue As String = Buffer.Substring(KeywordEnd + 1, ValueEnd - (KeywordEnd + 1))
                    Props.Add(iKeyWord, PropertyValue)
                    ' Jumps past the closing tag: "</" and ">" add 3. For "<A>1</A><B>2</B>",
                    ' ValueEnd is 4, so ptr becomes 8, the start of "<B>".
                    ptr = ValueEnd + iKeyWord.Length + 3
                Loop While (FIndex >= 0) AndAlso ptr <= Buffer.Length
            End Function

            ''' <summary>
            ''' Splits one record into Attributes, the text after "&lt;ELEMENT", and Properties, the
            ''' body before "&lt;/ELEMENT&gt;". OffsetEnd is updated on the shared Record object, so
            ''' the adjusted value persists in SortIndex.
            ''' </summary>
            Public Function GetRecordElements(ByVal Buffer As String, ByVal IndexRecord As BinaryIndex.Record) As Boolean
                ' An OffsetEnd of 0 from the last binary record becomes the buffer end, or 13
                ' characters short of it when the record is not at offset 0.
                If IndexRecord.Offset = 0 Then
                    If IndexRecord.OffsetEnd = 0 Then
                        IndexRecord.OffsetEnd = Buffer.Length
                    End If
                Else
                    If IndexRecord.OffsetEnd = 0 Then
                        IndexRecord.OffsetEnd = Buffer.Length - 13
                    End If
                End If
                GetRecordElements = True
                If Not String.IsNullOrEmpty(Buffer) Then
                    Dim RecordSegment As New Segment
                    RecordSegment.RecordStartPos = IndexRecord.Offset + StartElementLength - 1
                    RecordSegment.RecordEndPos = Buffer.IndexOf(">", RecordSegment.RecordStartPos)
                    Attributes = Buffer.Substring(RecordSegment.RecordStartPos, RecordSegment.RecordEndPos - RecordSegment.RecordStartPos)
                    If IndexRecord.OffsetEnd = 0 Then
                        IndexRecord.OffsetEnd = Buffer.Length - 13
                    End If
                    ' A following "<ELEMENT ID=" caps the record, overriding any OffsetEnd it
                    ' carried.
                    Dim limiter As Integer = Buffer.IndexOf("<ELEMENT ID=", RecordSegment.RecordEndPos)
                    If limiter > 0 Then
                        IndexRecord.OffsetEnd = limiter
                    End If
                    ' Do the trick that chops the final </ELEMENT
                    Dim Length As Integer = IndexRecord.OffsetEnd - (RecordSegment.RecordEndPos + 11)
                    ' Eleven covers the ">" closing the start tag plus the 10-character
                    ' terminator. With ">" at 50 and OffsetEnd 130, 69 characters from 51 end just
                    ' before "</ELEMENT>" at 120. A non-positive length takes the rest of the
                    ' buffer.
                    If Length > 0 Then
                        Properties = Buffer.Substring(RecordSegment.RecordEndPos + 1, Length)
                    Else
                        Properties = Buffer.Substring(RecordSegment.RecordEndPos + 1)
                    End If
                End If
            End Function
            ''' <summary>
            ''' Ignores IndexRecord and uses the first element in Buffer, so it suits a buffer
            ''' holding a single element.
            ''' </summary>
            Public Function GetRecordElementsEx(ByVal Buffer As String, ByVal IndexRecord As BinaryIndex.Record) As Boolean
                'Identify Element
                'Extract attributes
                'Identify Properties
                If Not String.IsNullOrEmpty(Buffer) Then
                    Dim StartPos As Integer = Buffer.IndexOf("<ELEMENT ID=")
                    Dim EndPos As Integer = Buffer.IndexOf("</ELEMENT>")
                    If StartPos > -1 AndAlso EndPos > StartPos Then
                        Dim elementHeaderEnd As Integer = Buffer.IndexOf(">", StartPos + 9)
                        If elementHeaderEnd > -1 Then
                            Attributes = Buffer.Substring(StartPos + 8, elementHeaderEnd - (StartPos + 8))
                            Properties = Buffer.Substring(elementHeaderEnd + 1, EndPos - (elementHeaderEnd))
                        Else
                            'Shouldnt happen
                        End If
                    End If
                End If
            End Function
            Public Shared Function TryGetAttribute(ByVal sBuffer As String, ByVal Id As String, ByRef sOutput As String) As Boolean
                ' Example, we want the ID property.
                Dim searchIndex As Integer = sBuffer.IndexOf(" " & Id & "=" & """")
                ' The search text starts with a space, so asking for "ID" does not match inside "
                ' UID=". Matching is case-sensitive, and on failure sOutput is left untouched and
                ' False is returned.
                If searchIndex >= 0 Then
                    searchIndex += (" " & Id & "=" & """").Length
                    Dim endIndex As Integer = sBuffer.IndexOf("""", searchIndex)
                    If endIndex > 0 Then
                        sOutput = sBuffer.Substring(searchIndex, endIndex - searchIndex)
                        Return True
                    End If
                End If
            End Function
            ''' <summary>
            ''' ID and UID are read from the element's attributes. Any other name is searched as a
            ''' child tag within Properties and decoded.
            ''' </summary>
            Public Function GetProperty(ByVal PropName As String, ByRef sPropertyValue As String) As Boolean
                ' Returns the value of any property in the indexed record.
                'ID and other root element properties are dealt with specially
                ' All other properties are dealt with generically

                If PropName = "ID" Or PropName = "UID" Then
                    Return TryGetAttribute(Attributes, PropName, sPropertyValue)
                Else

                    Dim Prop As New IndexProperty(PropName)
                    Dim RecordSegment As New Segment
                    RecordSegment.RecordStartPos = 0
                    ' The segment spans Properties alone, so offsets here are relative to that
                    ' substring and not to the file buffer.
                    RecordSegment.RecordEndPos = Properties.Length - 1
                    Return GetElementProperty(Properties, RecordSegment, Prop, sPropertyValue)

                End If

            End Function
        End Class
    End Class
End Class
