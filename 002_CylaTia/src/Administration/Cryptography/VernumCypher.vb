' Encrypts strings by XORing each character code with entries of a key-shuffled table and writing
' the results as hex text, and decrypts that text with the same table. Setup derives a seed from
' the key through GetSeed and RollNumber, then shuffles the table. Encrypt and Decrypt need a
' table built from the same key, set either by the constructor or by their optional Key argument.
' Encrypt writes a two-digit hex start offset, derived from the character codes, before the data;
' Decrypt reads it back to use the same table positions.
Namespace Administration.Cryptography
Public Class VernumCypher
    Private Const OFFSET_4 As Double = 4294967296.0#
    Private Const MAXINT_4 As Double = 2147483647
    Private Const MININT_4 As Double = -2147483648.0#

    Private Const OFFSET_2 As Integer = 65536
    Private Const MAXINT_2 As Short = 32767

    Private Const ROTORSZ As Short = 256
    Private Const MASK As Short = ROTORSZ - 1

    ''' <summary>
    ''' The upper bound of 256 gives 257 slots, and Setup fills indexes 0 to 255.
    ''' </summary>
    Private t1() As Long = New Long((ROTORSZ)) {}

    Public Sub New(ByVal Key As Integer)
        Setup(Key)
    End Sub

    Public Sub Setup(ByVal Key As Integer)
        Dim Seed As Integer
        Dim KeyByte As Double
        Dim i, j As Integer
        Dim temp1, temp2 As Long
        Dim vTemp As Long
        Dim Crazy() As String = {"R", "U", "G", "N", "C", "M", "#", "$", "A", "O", "D", "S", vbNullChar}

        ' A zero key keeps the current table, so calls that use the default Key reuse the last
        ' setup.
        If Key = 0 Then Exit Sub

        Seed = GetSeed(Key)

        ' Before shuffling, each value from 0 to 127 appears twice.
        For i = 0 To (ROTORSZ - 1)
            If i > 127 Then
                t1(i) = CStr(i - 128)
            Else
                t1(i) = CStr(i)
            End If
        Next

        ' 0 - 255
        For j = 0 To (ROTORSZ - 1)
            ' RollNumber with 5 multiplies the seed by five with 32-bit wraparound, and the last
            ' Crazy entry adds zero.
            Seed = Me.RollNumber(Seed, 5) + Asc(Crazy(j Mod 13))
            KeyByte = OFFSET_4 + (Seed Mod 65521)

            ' Walks from the top slot down and swaps each slot with one at or below it, chosen
            ' from the seed's low byte, so the table keeps the same values in a new order.
            temp2 = ((ROTORSZ - 1) - j)
            temp1 = (Me.And64(KeyByte, (ROTORSZ - 1)) Mod (temp2 + 1))
            vTemp = t1(temp2)
            t1(temp2) = t1(temp1)
            t1(temp1) = vTemp
        Next

    End Sub

    Public Function Encrypt(ByVal Src As String, ByRef Res As String, Optional ByVal Key As Integer = 0) As Boolean
        Dim Retval As Boolean = True
        Dim t2 As Long
        Dim Ch As Double
        Dim i As Short = 0
        Dim nCheck As Integer = 0
        Dim vC As Integer = 0
        Dim nIDX As Integer = 0
        Dim nChk As Integer
        Dim nAsc As Integer

        If Key Then Setup(Key)

        For Each c As Char In Src
            nAsc = Asc(c)
            nChk = vC + nAsc
            ' Wraps the running sum by 256 whenever it would exceed 127. For example, "AB" gives
            ' 65, then 131 - 256 = -125.
            If nChk > 127 Then
                vC = nChk - 256
            Else
                vC = vC + nAsc
            End If
        Next

        If vC > 127 Then
            vC = vC - 128
        End If

        ' Continuing the example, -125 plus 31 five times gives 30, which is written as the prefix
        ' "1e".
        Do While vC < 0
            vC = vC + 31
        Loop

        Res = vC.ToString("x2")

        For Each c2 As Char In Src
            ' Character n uses table slot vC+n, and Decrypt undoes the XOR with that same slot.
            Ch = XOr64(Asc(c2), t1(vC + nIDX))
            t2 = (Ch)

            Res = Res & t2.ToString("x2")
            nIDX = nIDX + 1
        Next

        Return Retval
    End Function

    Public Function Decrypt(ByRef DecodedValue As String, ByVal EncodedValue As String, Optional ByVal Key As Integer = 0) As Boolean
        Try
            If Key Then Setup(Key)

            Dim nStart As Short
            Dim nChk As Integer
            ' The first two hex digits are the start offset, and every later pair is one
            ' character.
            nStart = CInt("&H" & Left(EncodedValue, 2))

            Dim Res As String = ""
            Dim N, nIDX As Integer
            For N = 1 To ((Len(EncodedValue) / 2) - 1)
                nChk = "&H" & Mid(EncodedValue, (N * 2) + 1, 2)
                Res = Res & Chr(nChk Xor t1(nStart + nIDX))
                nIDX = nIDX + 1
            Next

            DecodedValue = Res
            Return True
        Catch ex As Exception
            ' Any failure, such as text that is not hex, returns False and leaves DecodedValue
            ' unassigned.
            Return False
        End Try
    End Function

    Private Function GetSeed(ByRef Key As Integer) As Integer
        Dim vCrazy As String = "RUGNCM#$AODS"
        Dim Seed As Double
        Dim k As Short

        Seed = Key + 123

        ' Each round multiplies the seed by one vCrazy character code, with wraparound, then adds
        ' k-1.
        For k = 1 To 12
            Seed = Me.RollNumber(Seed, Asc(Mid(vCrazy, k, 1))) + (k - 1)
        Next

        Return Seed
    End Function

    Private Function RollNumber(ByRef vIn As Long, ByRef vTimes As Integer) As Long
        Dim vOut As Double = MAXINT_4
        Dim i As Integer
        Dim nOUT As Double = vIn

        ' Yields vIn*vTimes, wrapped into the signed 32-bit range after each addition. A vTimes of
        ' 1 or less returns vIn.
        For i = 1 To (vTimes - 1)
            nOUT = nOUT + vIn

            If nOUT > vOut Then
                nOUT = nOUT - OFFSET_4
            End If

            If nOUT < MININT_4 Then
                nOUT = nOUT + OFFSET_4
            End If
        Next

        Return nOUT
    End Function

    Private Function GetChecksum(ByRef RAW As String) As Integer
        Dim nCheck As Integer = 0
        For i As Integer = 1 To Len(RAW)
            If nCheck + Asc(Mid(RAW, i, 1)) > 128 Then
                nCheck = nCheck + Asc(Mid(RAW, i, 1)) - 256
            Else
                nCheck = nCheck + Asc(Mid(RAW, i, 1))
            End If
        Next
        ' A sum above 128 is raised in steps of 31 to at least 256, then 256 is subtracted.
        If nCheck > 128 Then
            Do Until nCheck >= 256
                nCheck = nCheck + 31
            Loop
            nCheck = nCheck - 256
        End If
        Do While nCheck < 0
            nCheck = nCheck + 31
        Loop
        GetChecksum = nCheck
    End Function

    Private Function XOr64(ByRef x As Double, ByRef y As Double) As Double
        Dim xHi, xLo As Integer
        Dim yHi, yLo As Integer
        Dim rHi, rLo As Integer

        ' Splitting each value at 2^31 lets Xor act on values beyond the Integer range, such as
        ' KeyByte near 2^32.
        xHi = Fix(x / 2147483648.0#)
        xLo = x - 2147483648.0# * xHi

        yHi = Fix(y / 2147483648.0#)
        yLo = y - 2147483648.0# * yHi

        rHi = xHi Xor yHi
        rLo = xLo Xor yLo

        XOr64 = 2147483648.0# * rHi + rLo
    End Function

    Private Function And64(ByRef x As Double, ByRef y As Double) As Double
        Dim xHi, xLo As Integer
        Dim yHi, yLo As Integer
        Dim rHi, rLo As Integer

        ' Uses the same split as XOr64. Setup uses this function to take the low eight bits of
        ' KeyByte.
        xHi = Fix(x / 2147483648.0#)
        xLo = x - 2147483648.0# * xHi

        yHi = Fix(y / 2147483648.0#)
        yLo = y - 2147483648.0# * yHi

        rHi = xHi And yHi
        rLo = xLo And yLo

        And64 = 2147483648.0# * rHi + rLo
    End Function
End Class
End Namespace
