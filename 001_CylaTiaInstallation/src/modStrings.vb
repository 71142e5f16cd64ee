''' <summary>
''' Small string helpers for the installer: picking one item out of a delimited list, counting the
''' fields in a delimited string up to a cap of 50, and building a run of zeros that pads a number
''' out to a fixed width.
''' </summary>
Public Module modStrings

    ''' <summary>
    ''' ItemNumber is 1-based; an item number of 0, below 0 or beyond the count raises an error that
    ''' On Error Resume Next swallows, so the function returns Nothing.
    ''' </summary>
    Public Function GetListItem(ByRef ItemList As String, _
                                ByRef Delimiter As String, _
                                ByRef ItemNumber As Integer) As String
        'syntax:
        '   GetListItem("A,B,C,D", ",", 3)
        '   returns "C"
        On Error Resume Next
        Dim Items() As String
        Items = Split(ItemList, Delimiter)
        GetListItem = Items(ItemNumber - 1)
    End Function

    ''' <summary>
    ''' Counts delimiter hits plus one: "A,B,C" with "," finds 2 and 4, then 0, giving 3; an empty
    ''' string gives 1. The loop stops once fc passes 49, so the result never exceeds 50, and an
    ''' empty delimiter, which InStr always finds, gives exactly 50.
    ''' </summary>
    Public Function GetFieldCount(ByRef InString As String, _
                                  ByRef FieldDelimiter As String) As Integer
        Dim fc As Integer
        Dim pos As Integer

        pos = 0

        Do
            pos = InStr(pos + 1, InString, FieldDelimiter)
            fc = fc + 1
        Loop Until pos <= 0 Or fc > 49

        Return fc

    End Function


    ''' <summary>
    ''' Returns ExpectedLen − ActualLen zeros, e.g. 6 and 4 give "00" and equal lengths give ""; a
    ''' negative difference makes the String constructor throw.
    ''' </summary>
    Public Function LeadingZeros(ByRef ExpectedLen As Short, ByRef ActualLen As Short) As String
        Dim iCount As Short
        LeadingZeros = New String("0"c, ExpectedLen - ActualLen)
    End Function


End Module
