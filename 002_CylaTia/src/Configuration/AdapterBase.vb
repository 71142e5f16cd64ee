' Defines the abstract data adapter that concrete storage backends derive from, along with the
' row, criteria and journal types the adapters exchange. Callers get an adapter from GetAdapter,
' which picks a backend from the table, the host and the provider name kept in the registry; the
' constructor then loads the table's schema through SetTable. Rows travel as ColumnValues lists
' keyed by column index, filters as ColumnMatchingRules, and multi-row results as a ValueTable
' built by walking FindFirst, GetColumnValues and FindNext. Each of these types can serialise
' itself to a JSON-like or an XML text form, and an optional ActivityWriter writes timestamped
' journal lines under its own mutex.
Imports CylaTia.Administration

Namespace Configuration
<CLSCompliant(True)>
Public MustInherit Class AdapterBase

    ''' <summary>
    ''' Backend kinds chosen by GetAdapter; Services and Unspecified have no case in its final
    ''' Select, so asking for them there returns Nothing.
    ''' </summary>
    Public Enum AdapterType
        TabDelimited
        MySQL
        SQLServer
        Remote
        Services
        Unspecified
    End Enum

    Public Enum ColumnDataType
        [String]
        [Integer]
        [Date]
    End Enum

    ''' <summary>
    ''' Describes one schema column: its logical index and name, type and size, whether it is a key,
    ''' and where its value sits in a tab-delimited row.
    ''' </summary>
    Public Class AdapterColumnData

        ''' <summary>
        ''' Negative marker values for TabProviderIndex; RowMatches treats any TabProviderIndex of 0
        ''' or more as a real tab column, so every marker here means "no tab column".
        ''' </summary>
        Public Enum IndexDefaults
            UseEnumOrdering = -1
            UseAsKey = -2
            MissingDelimitedItem = -4
            NoTabField = -5
            OrderSequence = -6
        End Enum

        ''' <summary>
        ''' Holds a ColumnDataType value stored as a plain Integer.
        ''' </summary>
        Public DataType As Integer
        Public MaxDataSize As Integer
        Public ColumnName As String
        Public ColumnIndex As Integer

        Public Sub New()

        End Sub

        Public IsKey As Boolean
        Public TabProviderIndex As Integer
        Public DefaultValue As String

        ''' <summary>
        ''' TabProviderIndex defaults to UseEnumOrdering, which maps the column to the tab position
        ''' equal to its ColumnIndex.
        ''' </summary>
        Public Sub New(ByVal ColumnIndex As Integer, _
                       ByVal ColumnName As String, _
                       Optional ByVal DataType As ColumnDataType = ColumnDataType.String, _
                       Optional ByVal DataSize As Integer = 0, _
                       Optional ByVal TabProviderIndex As Integer = IndexDefaults.UseEnumOrdering, _
                       Optional ByVal DefaultValue As String = "")


            Me.ColumnIndex = ColumnIndex
            Me.ColumnName = ColumnName
            Me.DataType = DataType
            Me.MaxDataSize = DataSize
            ' This is overwritten by the Select below, which decides the final tab position.
            Me.TabProviderIndex = ColumnIndex
            Me.DefaultValue = DefaultValue

            ' Allow for explicit pos
            Select Case TabProviderIndex
                ' Example: ColumnIndex 3 with the default -1 gives TabProviderIndex 3; an explicit
                ' 7 gives 7; -2 or -4 are kept as markers.
                Case IndexDefaults.UseEnumOrdering
                    Me.TabProviderIndex = ColumnIndex
                Case IndexDefaults.UseAsKey
                    Me.TabProviderIndex = IndexDefaults.UseAsKey
                Case IndexDefaults.MissingDelimitedItem
                    Me.TabProviderIndex = IndexDefaults.MissingDelimitedItem
                ' NoTabField, OrderSequence and any explicit position fall through to here and are
                ' stored unchanged.
                Case Else
                    Me.TabProviderIndex = TabProviderIndex
            End Select
        End Sub
    End Class

    ''' <summary>
    ''' Maps a free-form provider name onto an AdapterType by substring, ignoring case; the name
    ''' must not be Nothing because it is lowercased first.
    ''' </summary>
    Public Shared Function GetAdapterTypeByName(ByVal sAdapterName As String) As AdapterType
        Dim Type As AdapterType = Nothing
        Dim sName As String

        sName = sAdapterName.ToLowerInvariant()

        ' The first matching Case wins, so order matters: "MySQL Server" contains "my" and becomes
        ' MySQL, never SQLServer.
        Select Case True
            Case sName.Contains("my")
                Type = AdapterBase.AdapterType.MySQL
            Case sName.Contains("delimited")
                Type = AdapterBase.AdapterType.TabDelimited
            Case sName.Contains("server")
                Type = AdapterBase.AdapterType.SQLServer
            Case Else
                Type = AdapterBase.AdapterType.Unspecified
        End Select

        Return Type
    End Function

    ''' <summary>
    ''' Tests one tab-separated row against every rule; all rules must pass. With no Criteria the
    ''' result is True whatever the row holds.
    ''' </summary>
    Public Shared Function RowMatches(ByVal DelimitedRow As String, ByVal Schema As Schemas.TableSchema, Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
        Dim bMatch As Boolean = True
        Dim bResult As Boolean

        ' Case-insensitive rule values are lowercased in place, which changes the caller's rule
        ' objects as well as this test.
        If Not (Criteria Is Nothing) Then
            For Each Rule As ColumnMatchingRule In Criteria
                If Rule.CaseSensitive = False Then
                    ' Adapter should have provided the value as lower, let's be safe
                    Rule.Value = Rule.Value.ToLowerInvariant()
                End If
            Next

            ' With criteria present, an empty or Nothing row never matches, even if the rule list
            ' is empty.
            If Not (String.IsNullOrEmpty(DelimitedRow)) Then
                ' Rule.Index is used directly as the position in the split row, not the column's
                ' TabProviderIndex.
                Dim Columns As String() = DelimitedRow.Split(vbTab)

                For Each Rule As ColumnMatchingRule In Criteria
                    ' The rule points past the end of this row, e.g. Index 4 on a three-field row.
                    If Rule.Index > (Columns.Length - 1) Then
                        ' See if we explicitly do not have column mapping
                        If Rule.Index < Schema.Columns.Length Then
                            ' A column mapped to a real tab field but absent from the row is a
                            ' mismatch; columns with a negative marker are skipped. The loop
                            ' continues rather than exiting, so later rules are still checked.
                            If Schema.Columns(Rule.Index).TabProviderIndex >= 0 Then
                                bMatch = False
                            End If
                        End If
                        ' An index beyond both the row and the schema is skipped and counts as a
                        ' match.
                        Continue For
                    End If

                    bResult = False
                    ' Wildcard rules use the VB Like operator, so "po*" matches "po1"; the
                    ' non-wildcard branch needs exact string equality.
                    If Rule.IsWildcardPattern Then
                        If Rule.CaseSensitive Then
                            bResult = Columns(Rule.Index) Like Rule.Value
                        Else
                            bResult = Columns(Rule.Index).ToLowerInvariant Like Rule.Value
                        End If
                    Else
                        If Rule.CaseSensitive Then
                            bResult = (Columns(Rule.Index) = Rule.Value)
                        Else
                            bResult = (Columns(Rule.Index).ToLowerInvariant = Rule.Value)
                        End If
                    End If

                    ' The first failing rule ends the loop, since one failure already decides the
                    ' result.
                    If bResult = False Then
                        bMatch = False
                        Exit For
                    End If
                Next
            Else
                bMatch = False
            End If
        End If

        Return bMatch
    End Function

#Region "Class Activity Writer"

    ''' <summary>
    ''' Journal sink that forwards each entry to an optional status callback and, when a stream is
    ''' set, appends a timestamped line to it.
    ''' </summary>
    Public Class ActivityWriter
        Public Delegate Sub StatusUpdaterDelegate(ByVal MsgString As String)

        ''' <summary>
        ''' Writer is replaced, closed and written only while the mutex is held.
        ''' </summary>
        Public Writer As System.IO.StreamWriter = Nothing
        Public ActivityUpdater As StatusUpdaterDelegate = Nothing
        ''' <summary>
        ''' Serialises writes from several threads so lines never interleave on the stream.
        ''' </summary>
        Private mutex As New System.Threading.Mutex()

        Public Sub New()

        End Sub

        Public Sub New(ByVal OutputStream As IO.Stream)
            SetWriter(OutputStream)
        End Sub

        ''' <summary>
        ''' Wraps the stream in a new StreamWriter; returns False if construction throws, for
        ''' example on a stream that cannot be written.
        ''' </summary>
        Public Function SetWriter(ByVal Stream As System.IO.Stream) As Boolean
            mutex.WaitOne()
            Dim bResult As Boolean = True

            Try
                Writer = New IO.StreamWriter(Stream)
            Catch Ex As Exception
                bResult = False
            End Try

            mutex.ReleaseMutex()

            Return bResult
        End Function

        ''' <summary>
        ''' Flushes and closes the writer, which also closes the wrapped stream, then clears it so
        ''' later writes only reach the callback. Always returns True, even when the close throws.
        ''' </summary>
        Public Function CloseWriter() As Boolean
            Dim bResult As Boolean = True

            If Not (Writer Is Nothing) Then
                mutex.WaitOne()

                Try
                    Writer.Flush()
                    Writer.Close()
                    Writer = Nothing
                Catch Ex As Exception
                Finally
                    mutex.ReleaseMutex()
                End Try
            End If

            Return bResult
        End Function

        ''' <summary>
        ''' Shared so callers can pass a journal that may be Nothing without checking first; Nothing
        ''' is ignored.
        ''' </summary>
        Public Shared Sub Write(ByVal Journal As ActivityWriter, ByVal sActivity As String, Optional ByVal RecordTime As Boolean = True)
            If (Journal Is Nothing) Then Exit Sub

            ' The callback runs outside the mutex and receives the text without a timestamp.
            If Not (Journal.ActivityUpdater Is Nothing) Then
                Journal.ActivityUpdater(sActivity)
            End If

            If Not (Journal.Writer Is Nothing) Then
                Try
                    Journal.mutex.WaitOne()
                    ' Each line is the UTC time then a tab then the text, e.g.
                    ' "14:03:07.125<TAB>Opened table"; the flush after each line means entries are
                    ' on the stream as soon as Write returns.
                    Journal.Writer.WriteLine(DateTime.UtcNow.ToString("HH:mm:ss.fff") & vbTab & sActivity)
                    Journal.Writer.Flush()
                Catch Ex As Exception
                Finally
                    Journal.mutex.ReleaseMutex()
                End Try
            End If
        End Sub

        Public Sub Write(ByVal sActivity As String, Optional ByVal RecordTime As Boolean = True)
            Write(Me, sActivity, RecordTime)
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' A single filter on one column: exact or Like-pattern matching, optionally case sensitive.
    ''' </summary>
    Public Class ColumnMatchingRule
        Public Index As Integer
        Public Value As String
        Public CaseSensitive As Boolean = False
        Public IsWildcardPattern As Boolean = False

        ''' <summary>
        ''' Reads the "id" attribute as Index and the element text as Value; CaseSensitive and
        ''' IsWildcardPattern keep their current values. A missing or non-numeric id throws inside
        ''' the Try and returns False; a Nothing node returns True with nothing changed.
        ''' </summary>
        Public Function Deserialize(ByVal xNode As Xml.XmlNode) As Boolean
            Dim bResult As Boolean = True

            Try
                If Not (xNode Is Nothing) Then
                    Index = xNode.Attributes.GetNamedItem("id").Value
                    Value = xNode.InnerText
                End If
            Catch Ex As Exception
                bResult = False
            End Try

            Return bResult
        End Function

        Public Sub New()
        End Sub

        Public Sub New(ByVal Index As Integer, _
                       ByVal Value As String, _
                       Optional ByVal bCaseSensitive As Boolean = False, _
                       Optional ByVal bIsWildcardPattern As Boolean = False)
            Me.Index = Index
            Me.Value = Value
            Me.CaseSensitive = bCaseSensitive
            Me.IsWildcardPattern = bIsWildcardPattern
        End Sub

        ''' <summary>
        ''' Example: Index 3, Value "abc" gives "3"="abc" for JSON, and the XML form that
        ''' Deserialize reads back; the case and wildcard flags are not written in either form.
        ''' </summary>
        Public Function Serialise(Optional ByVal Format As SerialisationFormat = SerialisationFormat.JSON) As String
            If (Format = SerialisationFormat.JSON) Then
                Return """" & Me.Index & """=""" & Me.Value & """"
            Else
                Return "<ColumnMatchingRule id=""" & Me.Index & """>" & Me.Value & _
                    "</ColumnMatchingRule>"
            End If
        End Function
    End Class

    ''' <summary>
    ''' One column value of a row, keyed by the column's logical index.
    ''' </summary>
    Public Class ColumnValue
        Public Index As Integer
        Public Value As String

        Public Sub New()

        End Sub

        Public Sub New(ByVal Index As Integer, _
                       ByVal Value As String)

            Me.Index = Index
            Me.Value = Value
        End Sub

        ''' <summary>
        ''' XML output is a td element whose id holds the index and whose content is the value after
        ''' passing through CDATA.
        ''' </summary>
        Public Function Serialise(Optional ByVal Format As SerialisationFormat = SerialisationFormat.JSON) As String
            If (Format = SerialisationFormat.JSON) Then
                Return """" & Me.Index & """=""" & Me.Value & """"
            Else
                Return "<td id=""" & Me.Index & """>" & CDATA(Me.Value) & "</td>"
            End If
        End Function
    End Class

    Public Enum SerialisationFormat
        JSON
        XML
    End Enum

    ''' <summary>
    ''' Ordered list of rules that must all match; most lookups here act on the first rule with a
    ''' given Index.
    ''' </summary>
    Public Class ColumnMatchingRules
        Inherits List(Of ColumnMatchingRule)

        ''' <summary>
        ''' Adds one rule for each child node whatever its name, appending to the rules already
        ''' present; a child that fails to deserialise is still added with default fields.
        ''' </summary>
        Public Function DeSerialize(ByVal xCriteriaNode As Xml.XmlNode, ByVal nm As Xml.XmlNamespaceManager) As Boolean

            ' xCriteriaNode must not be Nothing, as its ChildNodes are read directly.
            For Each xNode As Xml.XmlNode In xCriteriaNode.ChildNodes
                Dim Rule As New ColumnMatchingRule()
                Rule.Deserialize(xNode)
                Me.Add(Rule)
            Next
        End Function

        ''' <summary>
        ''' Only the XML form produces text; for JSON, and for an empty list, the result is the
        ''' empty string.
        ''' </summary>
        Public Function Serialise(Optional ByVal Format As SerialisationFormat = SerialisationFormat.JSON) As String
            Dim Rules As ColumnMatchingRules = Me
            Dim sResult As String = ""

            If (Format <> AdapterBase.SerialisationFormat.JSON) Then
                If Me.Count > 0 Then
                    sResult = "<ColumnMatchingRules>"

                    For Each Rule As ColumnMatchingRule In Rules
                        sResult += Rule.Serialise(Format)
                    Next

                    sResult += "</ColumnMatchingRules>"
                End If
            End If

            Return sResult
        End Function

        ''' <summary>
        ''' Replaces every rule with one exact, case-insensitive rule on the given column.
        ''' </summary>
        Public Sub SetCriteria(ByVal CriteriaIndex As Integer, ByVal Criteria As String)
            Me.Clear()
            Me.Add(New ColumnMatchingRule(CriteriaIndex, Criteria, False, False))
        End Sub

        ''' <summary>
        ''' Returns the value of the first rule for that column, or String.Empty when there is none.
        ''' </summary>
        Public Function GetRuleValueById(ByVal Index As Integer) As String
            Dim Rules As ColumnMatchingRules = Me
            Dim sResult As String = String.Empty

            For Each Rule As ColumnMatchingRule In Rules
                If Rule.Index = Index Then
                    sResult = Rule.Value
                    Exit For
                End If
            Next

            Return sResult
        End Function

        ''' <summary>
        ''' Removes only the first rule with that Index; returns False when none is found.
        ''' </summary>
        Public Function RemoveRule(ByVal Index As Integer) As Boolean
            Dim Rules As ColumnMatchingRules = Me
            Dim bReuslt As Boolean = False

            For Each Rule As ColumnMatchingRule In Rules
                If Rule.Index = Index Then
                    ' Leaving the loop right after Remove matters because changing a List during
                    ' For Each makes the next iteration throw.
                    bReuslt = Remove(Rule)
                    Exit For
                End If
            Next

            Return bReuslt
        End Function

        ''' <summary>
        ''' Numeric overloads treat -1 as "no value" and add nothing; other numbers are added as
        ''' their decimal text through the String overload.
        ''' </summary>
        Public Function AddRule(ByVal FieldIdIndex As Integer, ByVal iValue As Integer, Optional ByVal bCaseSensitive As Boolean = False, Optional ByVal bReplace As Boolean = True) As Boolean
            If iValue = -1 Then Exit Function
            AddRule(FieldIdIndex:=FieldIdIndex, sValue:=iValue.ToString, bCaseSensitive:=bCaseSensitive, bReplace:=bReplace, bIsWildcardPattern:=False)
        End Function

        Public Function AddRule(ByVal FieldIdIndex As Integer, ByVal iValue As Long, Optional ByVal bCaseSensitive As Boolean = False, Optional ByVal bReplace As Boolean = True) As Boolean
            If iValue = -1 Then Exit Function
            AddRule(FieldIdIndex:=FieldIdIndex, sValue:=iValue.ToString, bCaseSensitive:=bCaseSensitive, bReplace:=bReplace, bIsWildcardPattern:=False)
        End Function

        ''' <summary>
        ''' Empty or Nothing values add nothing and still return True. bReplace is not read: any
        ''' existing rule for the column is always removed first.
        ''' </summary>
        Public Function AddRule(ByVal FieldIdIndex As Integer, ByVal sValue As String, Optional ByVal bCaseSensitive As Boolean = False, Optional ByVal bReplace As Boolean = True, Optional ByVal bIsWildcardPattern As Boolean = False) As Boolean
            Dim bResult As Boolean = True

            Dim Rules As ColumnMatchingRules = Me


            Try
                If Not String.IsNullOrEmpty(sValue) Then
                    ' Check if they are overriding something that already exists
                    RemoveRule(FieldIdIndex) ' remove any existing rules that may have been overridden
                    ' The new rule goes to the end of the list, so replacing a rule changes the
                    ' rule order.
                    Rules.Add(New ColumnMatchingRule(FieldIdIndex, sValue, bCaseSensitive, bIsWildcardPattern))
                End If
            Catch Ex As Exception
                bResult = False
            End Try

            Return bResult
        End Function
    End Class

    ''' <summary>
    ''' A multi-row result; each item is one row's ColumnValues.
    ''' </summary>
    Public Class ValueTable
        Inherits List(Of ColumnValues)

        ''' <summary>
        ''' Example JSON for two rows: [{"0"="a","1"="b"},{"0"="c"}]. The XML form is a table
        ''' element, named when TableName is given, wrapping one tr per row.
        ''' </summary>
        Public Function Serialise(Optional ByVal Format As SerialisationFormat = SerialisationFormat.JSON, _
                                  Optional ByVal TableName As String = "") As String
            Dim Table As ValueTable = Me

            Dim sResult As String = ""
            Dim sValues As New System.Text.StringBuilder
            Dim ValueList As ColumnValues
            Dim Values As ColumnValues
            Dim bFirst As Boolean = True

            If (Format = AdapterBase.SerialisationFormat.JSON) Then

                For Each ValueList In Table
                    ' Writes the separator before every row except the first, so no trailing comma
                    ' appears.
                    If Not bFirst Then sValues.Append(",")
                    bFirst = False

                    sValues.Append("{")

                    Dim sRow As String = String.Empty

                    sValues.Append(ValueList.Serialise(AdapterBase.SerialisationFormat.JSON))
                    sValues.Append("}")
                Next

                sResult = "[" & sValues.ToString & "]"
            Else
                ' XML table
                For Each Values In Table
                    sValues.Append(Values.Serialise(Format))
                Next

                sResult = "<table"

                If Not String.IsNullOrEmpty(TableName) Then
                    sResult &= " name =""" & TableName & """"
                End If

                sResult &= ">"

                sResult &= sValues.ToString
                sResult &= "</table>"
            End If


            Return sResult
        End Function

        ''' <summary>
        ''' Rebuilds the table from XML: every tr becomes one row of td values keyed by their id. nm
        ''' must map the prefix "m" or SelectNodes throws.
        ''' </summary>
        Public Function DeSerialize(ByVal xCriteriaNode As Xml.XmlNode, ByVal nm As Xml.XmlNamespaceManager) As Boolean
            Dim bResult As Boolean = True

            Try
                ' The table is cleared first, so a failure part way through leaves only the rows
                ' read so far.
                Me.Clear()

                ' "//m:tr" searches from the document root, so every tr in the whole document is
                ' read, not just those under xCriteriaNode.
                For Each xRowNode As Xml.XmlNode In xCriteriaNode.SelectNodes("//m:tr", nm)
                    Dim ColumnValues As New ColumnValues

                    For Each xColNode As Xml.XmlNode In xRowNode.SelectNodes("m:td", nm)
                        ' Empty cells are kept, and a repeated id within one row keeps only the
                        ' last cell; a missing or non-numeric id throws and returns False.
                        ColumnValues.AddValue(CInt(xColNode.Attributes.GetNamedItem("id").Value), xColNode.InnerText, True, True)
                    Next

                    Me.Add(ColumnValues)
                Next

            Catch Ex As Exception
                bResult = False
            End Try

            Return bResult
        End Function
    End Class

    ''' <summary>
    ''' One row: a list of values looked up by column index; at most one value per index when
    ''' AddValue is used with replacement on.
    ''' </summary>
    Public Class ColumnValues
        Inherits List(Of ColumnValue)

        ''' <summary>
        ''' Returns the first value with that index, or Nothing.
        ''' </summary>
        Public Function GetByIndex(ByVal Index As Integer) As ColumnValue
            Dim Values As ColumnValues = Me

            For Each Val As ColumnValue In Values
                If Val.Index = Index Then
                    Return Val
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns Nothing, not an empty string, when the column is absent.
        ''' </summary>
        Public Function GetPropertyAsString(ByVal Index As Integer) As String
            Dim Values As ColumnValues = Me

            For Each Val As ColumnValue In Values
                If Val.Index = Index Then
                    Return Val.Value
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Converts the stored text implicitly: "42" gives 42, while "abc" throws inside the Try
        ''' and gives iDefault, as does a missing column.
        ''' </summary>
        Public Function GetPropertyAsInteger(ByVal Index As Integer, Optional ByVal iDefault As Integer = 0) As Integer
            Dim Values As ColumnValues = Me
            Dim iReturn As Integer = iDefault

            Try
                For Each Val As ColumnValue In Values
                    If Val.Index = Index Then
                        iReturn = Val.Value
                        Exit For
                    End If
                Next
            Catch Ex As Exception
                iReturn = iDefault
            End Try

            Return iReturn
        End Function

        ''' <summary>
        ''' Shallow copy: a new list holding the same ColumnValue objects, so changing a Value
        ''' through the copy also changes the original.
        ''' </summary>
        Public Function Clone() As ColumnValues
            Dim Values As ColumnValues = Me
            Dim Result As New ColumnValues

            For Each Val As ColumnValue In Values
                Result.Add(Val)
            Next

            Return Result
        End Function

        ''' <summary>
        ''' Like ValueTable.DeSerialize but flattens every tr in the document into this single row;
        ''' a later td with the same id replaces an earlier one.
        ''' </summary>
        Public Function DeSerialize(ByVal xCriteriaNode As Xml.XmlNode, ByVal nm As Xml.XmlNamespaceManager) As Boolean
            Me.Clear()

            For Each xRowNode As Xml.XmlNode In xCriteriaNode.SelectNodes("//m:tr", nm)
                Dim ColumnValues As New ColumnValue

                For Each xColNode As Xml.XmlNode In xRowNode.SelectNodes("m:td", nm)

                    Me.AddValue(CInt(xColNode.Attributes.GetNamedItem("id").Value), xColNode.InnerText, AllowEmptyValues:=True)

                Next
            Next
        End Function

        ''' <summary>
        ''' -1 means "no value" and is skipped unless AllowEmptyValues is set, in which case "-1" is
        ''' stored as text.
        ''' </summary>
        Public Function AddValue(ByVal FieldIdIndex As Integer, _
                                 ByVal iValue As Long, _
                                 Optional ByVal AllowEmptyValues As Boolean = False, _
                                 Optional ByVal bCheckAndReplaceExisting As Boolean = True) As Boolean

            If (AllowEmptyValues = True) Or (Not (iValue = -1)) Then
                AddValue(FieldIdIndex, iValue.ToString, AllowEmptyValues, bCheckAndReplaceExisting)
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Adds a value for a column, by default replacing the existing one; empty or Nothing text
        ''' is ignored unless AllowEmptyValues is True.
        ''' </summary>
        Public Function AddValue(ByVal FieldIdIndex As Integer,
                                 ByVal sValue As String,
                                 Optional ByVal AllowEmptyValues As Boolean = False,
                                 Optional ByVal bCheckAndReplaceExisting As Boolean = True) As Boolean
            Dim Values As ColumnValues = Me
            Dim bResult As Boolean = True

            Try
                If AllowEmptyValues Or Not String.IsNullOrEmpty(sValue) Then

                    If (bCheckAndReplaceExisting = True) Then
                        ' Check if they are overriding something that already exists
                        For Each Val As ColumnValue In Values
                            If (Val.Index = FieldIdIndex) Then
                                ' Only the first existing value for the index is removed, and the
                                ' loop exits at once because the list cannot change during For
                                ' Each.
                                Values.Remove(Val)
                                Exit For
                            End If
                        Next
                    End If

                    ' Always add new value
                    Values.Add(New ColumnValue(FieldIdIndex, sValue))
                End If
            Catch Ex As Exception
                bResult = False
            End Try

            Return bResult
        End Function

        Public Function Serialise(Optional ByVal Format As SerialisationFormat = SerialisationFormat.JSON) As String
            Dim Values As ColumnValues = Me
            Dim sResult As String = String.Empty

            ' An empty row serialises to the empty string in both formats, with no empty tr
            ' element.
            If Me.Count > 0 Then
                If (Format = AdapterBase.SerialisationFormat.JSON) Then
                    For Each Val As ColumnValue In Values
                        If Not String.IsNullOrEmpty(sResult) Then sResult += ","
                        sResult += Val.Serialise(Format)
                    Next
                Else
                    sResult += "<tr>"

                    For Each Val As ColumnValue In Values
                        ' XML output leaves out values that are Nothing, while JSON output writes
                        ' them all.
                        If Not (Val.Value Is Nothing) Then
                            sResult += Val.Serialise(Format)
                        End If
                    Next

                    sResult += "</tr>"
                End If
            End If

            Return sResult
        End Function
    End Class

#Region "Enums and Class Members"

    Public Enum AdapterAccess
        Read            ' Read only
        ReadWrite       ' Read and Write Access
    End Enum

    ''' <summary>
    ''' Compared against EventLogDetail in AddJournalEntry: an entry is written only when its
    ''' severity is at most that level.
    ''' </summary>
    Public Enum EventSeverity
        Lowest = 0
        Low = 3
        Normal = 5
        High = 7
        Highest = 10
    End Enum
#End Region

    ''' <summary>
    ''' Active table; SetTable replaces it and reloads Schema to match.
    ''' </summary>
    Public Table As Schemas.Tables = Schemas.Tables.AddressMap
    Public Access As AdapterAccess = AdapterAccess.ReadWrite
    Public TableName As String
    Public Extension As String = ".tab"
    ''' <summary>
    ''' Loaded by SetTable; GetKeyCriteria, GetKeyColumnValuesFromRules and
    ''' GetColumnDefinitonByIndex rely on it.
    ''' </summary>
    Public Schema As Schemas.TableSchema = Nothing
    ''' <summary>
    ''' Default filter supplied at construction; GetNamedPropertyAsString reads rule values from it,
    ''' so it must not be Nothing there.
    ''' </summary>
    Public Scope As ColumnMatchingRules = Nothing
    Public Journal As ActivityWriter
    Public Options As Dictionary(Of String, String)
    Public Type As AdapterType
    Public LastError As Exception = Nothing

    ''' <summary>
    ''' With the default Normal (5), Lowest, Low and Normal entries are written and High and Highest
    ''' are dropped.
    ''' </summary>
    Public EventLogDetail As Integer = EventSeverity.Normal

    ''' <summary>
    ''' Operations each backend supplies; the shared helpers below combine them, e.g. GetTableView
    ''' walks FindFirst, GetColumnValues and FindNext.
    ''' </summary>
    Public MustOverride Function Commit() As Boolean
    Public MustOverride Sub QueryConnectionClose()
    Public MustOverride Function GetFirst(Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
    Public MustOverride Function Edit(Optional ByVal Criteria As ColumnMatchingRules = Nothing, Optional ByVal Values As ColumnValues = Nothing, Optional ByVal bCommit As Boolean = True) As Boolean
    Public MustOverride Function FindFirst(Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
    Public MustOverride Function FindNext(Optional ByVal Criteria As ColumnMatchingRules = Nothing) As Boolean
    Public MustOverride Function Delete(Optional ByVal Criteria As ColumnMatchingRules = Nothing, Optional ByVal bDeleteFirstOnly As Boolean = False, Optional ByVal bCommit As Boolean = True) As Boolean
    Public MustOverride Function Add(ByVal Values As ColumnValues, Optional ByVal bCommit As Boolean = True) As Boolean
    Public MustOverride Function Initialise() As Boolean
    Public MustOverride Function SetActiveTable(ByVal Table As Schemas.Tables, ByVal Scope As ColumnMatchingRules, Optional sHost As String = Nothing) As Boolean
    Public MustOverride Function GetColumnValues(Optional ScopeCriteria As ColumnMatchingRules = Nothing) As ColumnValues
    Public MustOverride Function Open(ByVal bCacheTable As Boolean) As Boolean
    Public MustOverride Function Close() As Boolean
    Public MustOverride Function IsOpen() As Boolean
    Public MustOverride Function Purge() As Boolean

    ''' <summary>
    ''' Geta a multi row record set for the specified criteria
    ''' </summary>
    ''' <param name="Criteria">Matching criteria to obtain the required values</param>
    Public Function GetTableView(Optional ByVal Criteria As ColumnMatchingRules = Nothing) As ValueTable
        ' Rows are collected while FindNext keeps returning True; no match gives an empty table,
        ' and any exception discards the partial result and returns Nothing.
        Dim Result As ValueTable

        Try
            Result = New ValueTable

            If (FindFirst(Criteria) = True) Then

                Do
                    Dim Values As ColumnValues

                    Values = GetColumnValues(Criteria)
                    ' Cloning gives each stored row its own list, separate from the list
                    ' GetColumnValues returned.
                    Result.Add(Values.Clone())

                Loop While (FindNext(Criteria) = True)
            End If

        Catch Ex As Exception
            Result = Nothing
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Indicates that we do not implement any specific processing for the multithreading request
    ''' </summary>
    Public Overridable Function BeginLock() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Indicates that we do not implement any specific processing for the multithreading request
    ''' </summary>
    Public Overridable Function EndLock() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Used to extract meta data about the rows and tables we are going to return or affect
    ''' </summary>
    Public Overridable Function GetRowMetaData() As RowData
        ' The base version always returns Nothing, so callers must handle Nothing unless a
        ' subclass overrides it.
        Dim Result As RowData = Nothing

        Return Result
    End Function

    ''' <summary>
    ''' Resolves the backend for the default AddressMap table.
    ''' </summary>
    Public Shared Function GetActiveAdapterType() As AdapterType
        Return GetActiveAdapterTypeByTable(Table:=Schemas.Tables.AddressMap)
    End Function

    ''' <summary>
    ''' Some tables always use a fixed backend; the rest follow the "Current Provider" value read
    ''' from the registry.
    ''' </summary>
    Public Shared Function GetActiveAdapterTypeByTable(ByVal Table As Schemas.Tables) As AdapterType
        Dim AdapterType As AdapterType
        ' These tables return before the registry is read, so the provider setting never affects
        ' them.
        Select Case Table
            Case Schemas.Tables.Service
                Return AdapterType.Services
            Case Schemas.Tables.Server
                Return AdapterType.TabDelimited
            Case Schemas.Tables.Filters, Schemas.Tables.FilterAction, Schemas.Tables.FilterCriteria, Schemas.Tables.FilterTask
                Return AdapterType.TabDelimited
        End Select

        Dim sKey As String
        Dim sProvider As String

        sKey = "Software\CylaTia\CylaTia"

        Select Case Table
            Case Schemas.Tables.AddressMap
                sKey &= "\Providers\Address Map"
            Case Schemas.Tables.Options
                sKey &= "\Providers\System"
            Case Else
                sKey &= "\Providers\Address Map"
        End Select

        ' Options reads the System provider key; AddressMap and every other table read the Address
        ' Map key.
        sProvider = RegistryAccess.GetRegistryString(sKey, "Current Provider", "", "")

        If String.IsNullOrEmpty(sProvider) Then
            ' Default to delimited settings
            AdapterType = AdapterType.TabDelimited
        Else
            ' Matching ignores case, so "MySQL" selects MySQL; an empty or unknown provider falls
            ' back to TabDelimited.
            Select Case sProvider.ToLower
                Case "tab delimited files"
                    AdapterType = AdapterType.TabDelimited
                Case "mysql"
                    AdapterType = AdapterType.MySQL
                Case "sql server"
                    AdapterType = AdapterType.SQLServer
                Case Else
                    ' Default to tabbed
                    AdapterType = AdapterType.TabDelimited
            End Select
        End If

        Return AdapterType
    End Function

    ''' <summary>
    ''' Returns the first value for the column, or Nothing; Values must not be Nothing.
    ''' </summary>
    Public Function GetColumnValueByIndex(ByVal ColumnIndex As Integer, _
                                          ByVal Values As ColumnValues) As ColumnValue
        Dim Value As ColumnValue = Nothing

        For Each ColumnValue As ColumnValue In Values
            If (ColumnIndex = ColumnValue.Index) Then
                Value = ColumnValue
                Exit For
            End If
        Next

        Return Value
    End Function

    ''' <summary>
    ''' Returns the first rule for the column, or Nothing; Criteria must not be Nothing.
    ''' </summary>
    Public Function GetColumnCriteria(ByVal ColumnIndex As Integer, _
                                      ByVal Criteria As ColumnMatchingRules) As ColumnMatchingRule
        Dim ColumnCriteria As ColumnMatchingRule = Nothing

        For Each CriteriaItem As ColumnMatchingRule In Criteria
            If (ColumnIndex = CriteriaItem.Index) Then
                ColumnCriteria = CriteriaItem
                Exit For
            End If
        Next

        Return ColumnCriteria
    End Function

    ''' <summary>
    ''' Builds exact, case-insensitive rules from the row's values on every key column listed in
    ''' Schema.Constraint, giving criteria that find the stored row.
    ''' </summary>
    Public Function GetKeyCriteria(Optional ByVal Values As ColumnValues = Nothing) As ColumnMatchingRules
        Dim KeyCriteria As ColumnMatchingRules = Nothing
        Dim bKeysPresent As Boolean = True

        ' With no constraint list, KeyCriteria stays Nothing.
        If Schema.Constraint IsNot Nothing Then
            For Each Constraint As Integer In Schema.Constraint
                Dim Value As ColumnValue = Me.GetColumnValueByIndex(Constraint, Values)
                If Value IsNot Nothing Then
                    If KeyCriteria Is Nothing Then
                        KeyCriteria = New ColumnMatchingRules
                    End If

                    ' An empty key value cannot be matched by a pattern, so it makes the whole key
                    ' unusable.
                    If Not String.IsNullOrEmpty(Value.Value) Then
                        KeyCriteria.Add(New ColumnMatchingRule(Value.Index, Value.Value))
                    Else
                        ' Value exists as empty, wildcards are not supported by adapters
                        bKeysPresent = False
                    End If
                Else
                    ' Somehow we are not providing the keys for constraint check
                    bKeysPresent = False
                End If
            Next
        End If

        ' Partial keys are never returned: e.g. constraints {0, 5} with column 5 empty gives
        ' Nothing, not a rule on column 0 alone.
        If bKeysPresent = False Then KeyCriteria = Nothing

        Return KeyCriteria
    End Function

    Public Shared Function IsLocalHost(ByVal sHost As String) As Boolean
        Dim bIsLocalHost As Boolean

        If String.IsNullOrEmpty(sHost) Then
            bIsLocalHost = True
        ElseIf (sHost = "127.0.0.1") Or _
               (sHost.ToLowerInvariant = "localhost") Then
            bIsLocalHost = True
        Else
            bIsLocalHost = False
        End If

        Return bIsLocalHost
    End Function

    Public Shared Function GetAdapter(ByVal Table As Schemas.Tables, _
                                      ByVal Scope As ColumnMatchingRules, _
                                      Optional ByVal Access As AdapterAccess = AdapterAccess.ReadWrite, _
                                      Optional ByVal sHost As String = Nothing, _
                                      Optional ByVal Journal As ActivityWriter = Nothing) As AdapterBase

        Dim Adapter As AdapterBase

        ' Local requests use the backend configured for the table; anything else goes to a
        ' RemoteAdapter, the only case where sHost is passed on.
        If IsLocalHost(sHost) Then
            Adapter = AdapterBase.GetAdapter(AdapterBase.GetActiveAdapterTypeByTable(Table), Table, Scope, Access, Journal)
        Else
            Adapter = AdapterBase.GetAdapter(AdapterType.Remote, Table, Scope, Access, Journal, sHost)
        End If

        Return Adapter
    End Function


    ''' <summary>
    ''' Builds the adapter for an explicit backend; Settings, Service and AdminAccess get fixed
    ''' adapter classes unless the source is Remote.
    ''' </summary>
    Public Shared Function GetAdapter(ByVal Source As AdapterType, ByVal Table As Schemas.Tables, ByVal Scope As ColumnMatchingRules, Optional ByVal Access As AdapterAccess = AdapterAccess.ReadWrite, _
                                      Optional ByVal Journal As ActivityWriter = Nothing, _
                                      Optional ByVal sHost As String = Nothing) As AdapterBase

        Dim Adapter As AdapterBase

        If (Table = Schemas.Tables.Settings) AndAlso Not (Source = AdapterType.Remote) Then
            Adapter = New RegistryAdapter(Table, Scope, Access, Source, Journal)
        ElseIf (Table = Schemas.Tables.Service) AndAlso Not (Source = AdapterType.Remote) Then
            Adapter = New ServicesAdapter(Table, Scope, Access, Source, Journal)
        ElseIf (Table = Schemas.Tables.AdminAccess) AndAlso Not (Source = AdapterType.Remote) Then

            Adapter = New DelimitedAdapter(Table, Scope, Access, Source, Journal)
        Else

            Select Case Source
                Case AdapterType.TabDelimited
                    ' The Options table is stored through INIFileAdapter instead of
                    ' DelimitedAdapter.
                    If (Table <> Schemas.Tables.Options) Then
                        Adapter = New DelimitedAdapter(Table, Scope, Access, Source, Journal)
                    Else
                        Adapter = New INIFileAdapter(Table, Scope, Access, Source, Journal)
                    End If
                ' MySQL and SQL Server share DatabaseAdapter, which receives Source as its type.
                Case AdapterType.MySQL
                    Adapter = New DatabaseAdapter(Table, Scope, Access, Source, Journal)
                Case AdapterType.SQLServer
                    Adapter = New DatabaseAdapter(Table, Scope, Access, Source, Journal)
                Case AdapterType.Remote
                    Adapter = New RemoteAdapter(Table, Scope, Access, Source, sHost, Journal)
                ' Services and Unspecified reach this case and give Nothing.
                Case Else
                    Return Nothing
            End Select

        End If

        ' The journal is assigned again after construction, so the returned adapter holds the
        ' caller's writer whatever the constructor did with it.
        If Not (Adapter Is Nothing) Then
            Adapter.Journal = Journal
        End If

        Return Adapter
    End Function

    ''' <summary>
    ''' Replaces the journal; passing Nothing turns journalling off. Returns True.
    ''' </summary>
    Public Function SetActivityWriter(ByVal Journal As ActivityWriter) As Boolean
        Dim bResult As Boolean = True

        Try
            Me.Journal = Journal ' set it...
        Catch Ex As Exception
            bResult = False
        End Try

        Return bResult
    End Function

    Public Function HasJournal() As Boolean
        Return Not (Me.Journal Is Nothing)
    End Function

    ''' <summary>
    ''' Filters by severity before writing; see EventLogDetail.
    ''' </summary>
    Public Sub AddJournalEntry(ByVal sEntry As String, Optional ByVal Severity As EventSeverity = EventSeverity.Normal)
        If (Me.HasJournal) AndAlso (Severity <= Me.EventLogDetail) Then
            Journal.Write(sEntry)
        End If
    End Sub

    ''' <summary>
    ''' "None" when no error is recorded; otherwise the exception's full text, including its stack
    ''' trace.
    ''' </summary>
    Public Function GetLastErrorString() As String
        Dim sResult As String

        Try
            If Me.LastError Is Nothing Then
                Return "None"
            Else
                sResult = Me.LastError.ToString()
            End If
        Catch Ex As Exception
            sResult = "None"
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Returns DefaultValue when Parameters is Nothing or lacks the key.
    ''' </summary>
    Public Function GetNamedItem(ByVal Parameters As Dictionary(Of String, String), _
                                 ByVal Name As String, _
                                 ByVal DefaultValue As String) As String

        Dim sResult As String = DefaultValue

        If Not (Parameters Is Nothing) Then
            ' A failed TryGetValue sets sResult to Nothing, so the default has to be restored.
            If Not (Parameters.TryGetValue(Name, sResult)) Then
                sResult = DefaultValue
            End If
        End If

        Return sResult
    End Function

    ''' <summary>
    ''' Looks up the value as text, then converts it implicitly: "12" gives 12, and a missing key
    ''' goes through the default's own text.
    ''' </summary>
    Public Function GetNamedItem(ByVal Parameters As Dictionary(Of String, String), _
                                 ByVal Name As String, _
                                 ByVal DefaultValue As Integer) As Integer

        Dim iResult As Integer
        Dim sDefault As String = DefaultValue.ToString

        Try
            ' Non-numeric text throws during conversion and is replaced by DefaultValue.
            iResult = GetNamedItem(Parameters, Name, sDefault)
        Catch Ex As Exception
            iResult = DefaultValue
        End Try

        Return iResult
    End Function


    ''' <summary>
    ''' Works out computed properties by name; returns "" when Parameters is Nothing, and
    ''' String.Empty for names it does not handle.
    ''' </summary>
    Public Overridable Function GetNamedPropertyAsString(ByVal PropertyName As String, _
                                                         Optional ByVal DefaultValue As String = "", _
                                                         Optional ByVal Parameters As Dictionary(Of String, String) = Nothing) As String
        Dim Value As String = ""

        If Parameters Is Nothing Then Return ""

        Select Case PropertyName
            Case "MailboxSize"
                ' Determine the mailbox size
                Dim CalulcationMode As Providers.Mailbox.SizeCalcMode
                Dim iLimit As Integer
                Dim lSize As Long
                Dim sPO As String
                Dim sMailBox As String

                ' Rule ids 5 and 0 in Scope are read first; Scope must not be Nothing here.
                sPO = Scope.GetRuleValueById(5)
                sMailBox = Scope.GetRuleValueById(0)


                ' Falls back to the "Postoffice" and "Mailbox" entries when the scope has no such
                ' rule.
                If String.IsNullOrEmpty(sPO) Then
                    ' Scope for fields wasnt right or not desgined to allow scopabe access i.e. AdminAccess table
                    sPO = GetNamedItem(Parameters, "Postoffice", "")
                End If

                If String.IsNullOrEmpty(sMailBox) Then
                    ' Scope for fields wasnt right or not desgined to allow scopabe access i.e. AdminAccess table
                    sMailBox = GetNamedItem(Parameters, "Mailbox", "")
                End If

                ' CalcMode and Limit default to -1 when missing or not numeric.
                CalulcationMode = GetNamedItem(Parameters, "CalcMode", -1)
                iLimit = GetNamedItem(Parameters, "Limit", -1)
                lSize = 0

                Try
                    ' A failure in the size lookup is reported as "0" rather than passed on.
                    lSize = Providers.Mailbox.GetSize(sPO, sMailBox, CalulcationMode, iLimit)
                Catch Ex As Exception
                    lSize = 0
                End Try

                Value = lSize.ToString
            Case Else
                Value = String.Empty
        End Select

        Return Value
    End Function

    ''' <summary>
    ''' Insert-or-update: tries Add first and, if that fails, edits the row located by its key
    ''' columns. Both calls commit at once, whatever bCommit says.
    ''' </summary>
    Public Function SetValues(ByVal Values As ColumnValues, Optional ByVal bCommit As Boolean = True) As Boolean
        Dim bResult As Boolean = Add(Values, True)

        If bResult = False Then
            ' Try edit based on key
            Dim Criteria As ColumnMatchingRules = GetKeyCriteria(Values:=Values)

            ' Without a full key (see GetKeyCriteria) no edit is attempted and the result stays
            ' False.
            If Not Criteria Is Nothing Then
                bResult = Edit(Criteria, Values, True)
            End If
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Picks the rule values on key columns into a row, in Schema.Constraint order; rules on other
    ''' columns are ignored and Nothing gives an empty row.
    ''' </summary>
    Public Function GetKeyColumnValuesFromRules(ByVal MatchingRules As ColumnMatchingRules) As ColumnValues
        Dim Values As New ColumnValues()

        If Not MatchingRules Is Nothing Then
            For Each iIndex As Integer In Schema.Constraint
                For Each Rules As ColumnMatchingRule In MatchingRules
                    If Rules.Index = iIndex Then
                        ' Empty rule values are dropped, since AddValue ignores empty text by
                        ' default.
                        Values.AddValue(Rules.Index, Rules.Value)
                    End If
                Next
            Next
        End If

        Return Values
    End Function


    ''' <summary>
    ''' Loads the whole current row through GetColumnValues and picks one column; returns Nothing
    ''' when that column is absent.
    ''' </summary>
    Public Function GetColumnValue(ByVal ColumnIndex As Integer, _
                                   Optional ScopeCriteria As ColumnMatchingRules = Nothing) As ColumnValue
        Dim Values As ColumnValues
        Dim Value As ColumnValue

        Values = GetColumnValues(ScopeCriteria)
        Value = Values.GetByIndex(ColumnIndex)

        Return Value
    End Function

    ''' <summary>
    ''' Returns "" when the column is absent.
    ''' </summary>
    Public Function GetColumnValueAsString(ByVal ColumnIndex As Integer, _
                                   Optional ScopeCriteria As ColumnMatchingRules = Nothing) As String
        Dim Value As ColumnValue = GetColumnValue(ColumnIndex, ScopeCriteria)

        If Not Value Is Nothing Then Return Value.Value

        Return ""
    End Function

    Public Sub SetTable(ByVal Table As Schemas.Tables, _
                        ByVal Access As AdapterAccess)

        ' Loading the table's schema here keeps Schema consistent with Table.
        Me.Table = Table
        Me.Access = Access

        ' This is set by routines which we need to know how to write records
        Schema = Schemas.GetTableSchema(Table)
    End Sub

    ''' <summary>
    ''' Leaves Schema and Scope as Nothing, so key and schema helpers need SetTable to run before
    ''' use.
    ''' </summary>
    Public Sub New()
        Me.Table = Schemas.Tables.AddressMap
    End Sub

    Public Sub New(ByVal Table As Schemas.Tables, _
                   ByVal Scope As ColumnMatchingRules, _
                   Optional ByVal Access As AdapterAccess = AdapterAccess.ReadWrite, _
                   Optional ByVal Type As AdapterType = AdapterType.Unspecified, _
                   Optional ByVal JournalWriter As ActivityWriter = Nothing)

        ' SetTable runs last and replaces this with the requested table.
        Me.Table = Schemas.Tables.AddressMap
        Me.Type = Type
        Me.Scope = Scope

        If Not JournalWriter Is Nothing Then Me.Journal = JournalWriter

        SetTable(Table, Access)
    End Sub

    ''' <summary>
    ''' Matches on each column's ColumnIndex field, not its position in Schema.Columns; returns
    ''' Nothing when there is no schema or no match.
    ''' </summary>
    Public Function GetColumnDefinitonByIndex(ByVal Index As Integer) As AdapterColumnData
        Dim Result As AdapterColumnData = Nothing
        Dim Item As AdapterColumnData

        If Not (Me.Schema Is Nothing) Then
            For Each Item In Me.Schema.Columns
                If Item.ColumnIndex = Index Then
                    Result = Item
                    Exit For
                End If
            Next
        End If

        Return Result
    End Function
End Class
End Namespace
