Option Strict On

Imports PriraTo.modStrings
Imports CylaTia.MIME.MIMEEncoding

Module modUUCode

    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal Destination As Integer, ByVal Source As Integer, ByVal Length As Integer)
    Private Declare Sub RtlMoveMemory Lib "kernel32.dll" (ByRef dst As Long, ByRef src As Long, ByVal cb As Integer)

    Private Const PortionSize As Short = 45
    Private Const BufLen As Short = 1024


    Public Function UUDecode(ByVal InputStr As String) As String

        Dim i As Short
        Dim th, tn, tu, td As Short
        Dim outp(2) As Byte
        Dim outtmp As String
        Dim inp() As Byte
        Dim outbuf() As Byte

        ' The first character holds the decoded byte count plus 32, so "M" (77) sizes the
        ' result at 45 characters. An empty input makes Asc raise an error.
        outtmp = Space(Asc(Left(InputStr, 1)) - 32)
        InputStr = Mid(InputStr, 2)

        ReDim inp(Len(InputStr))
        ReDim outbuf(Len(outtmp))

        inp = System.Text.Encoding.Unicode.GetBytes(InputStr)

        ' Each group of four input characters is decoded into three output bytes.
        For i = 0 To CShort(Len(InputStr) - 1) Step 4
            th = CShort(inp(i) - 32)
            tn = CShort(inp(i + 1) - 32)
            tu = CShort(inp(i + 2) - 32)
            td = CShort(inp(i + 3) - 32)

            ' A character whose value minus 32 is 64 (the backquote) is read as zero.
            If th = 64 Then th = 0 ' if these are 0, they come out as `, which after
            ' subtracting the space (32), are below 0.  But they translate to 0
            ' in real encoder.....

            If tn = 64 Then tn = 0
            If tu = 64 Then tu = 0
            If td = 64 Then td = 0
            If th < 0 Then th = 0 '' just in case th is still below 0
            If tn < 0 Then tn = 0
            If tu < 0 Then tu = 0
            If td < 0 Then td = 0

            ' Six bits come from each value. For example, th=19 and tn=22 give 19*4 + 22\16 =
            ' 76 + 1 = 77.
            outp(0) = CByte(th * 4 + tn \ 16) ' int div done with \ operator in VB
            outp(1) = CByte(tn Mod 16 * 16 + tu \ 4)
            outp(2) = CByte(tu Mod 4 * 64 + td)
            CopyMemory(outbuf(CInt(i / 4.0# * 3.0#)), outp(0), 3)
        Next i

        CopyMemory(CInt(outtmp), outbuf(0), Len(outtmp)) 'Adjust final length of string
        Return outtmp

    End Function

    ''' <summary>
    ''' State is kept in Static locals, so every caller in the process shares one decode. It
    ''' returns False only while outside a portion when no "begin" is found.
    ''' </summary>
    Public Function ProgressiveDecode(ByVal Data As String, Optional ByVal DestDir As String = "") As Boolean

        Dim s As String
        Static Buffer As String = ""
        Static Outp As String = ""
        Static InPortion As Boolean
        Static LineCount As Integer
        Dim FileName As String
        Dim FilePath As String

        ProgressiveDecode = False

        FileName = ""
        FilePath = ""

        If Not InPortion Then

            ' Outside portion
            s = Data

            ' Drops one leading character at a time until "begin" starts the text. It stops
            ' once five or fewer characters remain.
            While LCase(Left(s, 5)) <> "begin" And Len(s) > 5
                s = Right(s, Len(s) - 1)
            End While

            If LCase(Left(s, 5)) <> "begin" Then
                Return False
            End If

            FastSplitter(s, FileName)   ' take off the “begin”

            LineCount = 1

            InPortion = True    ' set flag so subsequent calls get the actual data
        End If

        If InPortion Then

            ' Inside portion
            Buffer = Buffer + Data
            Dim csLine As String

            Dim ThisLineCount As Integer

            ' Only lines ended by a carriage return are consumed. A partial line stays in
            ' Buffer until a later call completes it.
            While InStr(Buffer, vbCr) <> 0
                FastSplitter(Buffer, csLine) ' Read next line from buffer

                ' Is this the end line?
                If LCase(Left(csLine, 3)) = "end" Then

                    ' Resets the state so the next call searches for a new "begin" line.
                    InPortion = False
                    Outp = ""
                    LineCount = 1

                    Return True
                End If

                ' Not the End-of-file line that is the characters after the spaces
                ThisLineCount = Asc(Left(csLine, 1)) - 32
                csLine = Right(csLine, Len(csLine) - 1)
                ' Lines with two or fewer characters after the count are counted, not decoded.
                If Len(csLine) > 2 Then
                    Outp = Outp & UUDecodeString(csLine, ThisLineCount)

                    If (Len(Outp) > 1024) Then
                    End If

                Else
                    LineCount = LineCount + 1

                End If
            End While

        End If

        Return True

    End Function
End Module
