' Generates and checks six-digit time-based one-time passwords. A time becomes Unix seconds and
' then a 30-second interval number, which GetAuthenticationCode hashes with HMAC-SHA1 under the
' key and truncates to six digits. ValidateOneTimePassword decodes a Base32 key and accepts a code
' for the interval before, at or after the given time, while CheckCode tests only the current
' interval. Other helpers make random Base32 secrets and QR-code URLs for enrolling them.
Imports System.Text
Imports System.Security.Cryptography

Public Class TOTPClient
    Private Const hMask As Long = &HFFFF
    Private Const secretKeyLength As Integer = 16
    Private Const allowedCharacters As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"
    Private Const hOffsetMask As Integer = &HF
    Private Const futureIntervals As Integer = 1 'Increase this variable to test l-o-n-g-e-r time intervals (seconds = this*30)
    Private Const pastIntervals As Integer = 1 'Increase this variable to test l-o-n-g-e-r time intervals (seconds = this*30)
    Private Const validityPeriodSeconds As Integer = 30

    Private Secret As Byte() = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}

    Private Shared Function GetUnixTimestamp(ByVal dt As DateTime) As Long
        ' Seconds since the Unix epoch for the UTC form of the time are rounded, so 12.6 seconds
        ' counts as 13.
        Dim tsx As TimeSpan = dt.ToUniversalTime() - New DateTime(1970, 1, 1, 0, 0, 0)
        Return Convert.ToInt64(Math.Round(tsx.TotalSeconds))
    End Function

    Public Shared Function GetInterval(ByVal dtInterval As DateTime) As Long
        ' The / operator gives a Double, and converting it to Long rounds to nearest with ties to
        ' even: timestamp 44 gives interval 1, and 45 gives 2.
        Return GetUnixTimestamp(dtInterval) / validityPeriodSeconds
    End Function

    Public Shared Function GetQRCodeUTL(sQRCodeDescription As String, sKey As String, Optional iSize As Integer = 115, Optional sURLBaseFormat As String = Nothing) As String
        If (String.IsNullOrEmpty(sURLBaseFormat)) Then
            sURLBaseFormat = "../../../Plugins/QRCode?Description={0}&Key={1}&Size={2}"
        End If
        Return String.Format(sURLBaseFormat, sQRCodeDescription, sKey, iSize)
    End Function

    Public Shared Function GetAuthenticationCode(ByVal secretKeyBytes As Byte(), ByVal TimeInterval As Long) As String
        Dim discoverOtherEndianit As Byte()
        ' The counter is hashed as eight big-endian bytes, so little-endian BitConverter output is
        ' reversed.
        If BitConverter.IsLittleEndian Then
            discoverOtherEndianit = BitConverter.GetBytes(TimeInterval)
            Array.Reverse(discoverOtherEndianit)
        Else
            discoverOtherEndianit = BitConverter.GetBytes(TimeInterval)
        End If

        Dim HMACSHA1 As HMACSHA1 = New HMACSHA1(secretKeyBytes)

        Dim HMACSHA1Hash As Byte() = HMACSHA1.ComputeHash(discoverOtherEndianit)

        ' In dynamic truncation, the low four bits of the last hash byte pick an offset from 0 to
        ' 15 (0x5A gives 10), and the four bytes there form a 31-bit number. That number mod
        ' 1,000,000 is zero-padded to six digits.
        Dim offset As Byte = HMACSHA1Hash(HMACSHA1Hash.Length - 1) And hOffsetMask
        Return (((HMACSHA1Hash(offset + 0) And &H7F) << 24 Or (HMACSHA1Hash(offset + 1) And &HFF) << 16 Or (HMACSHA1Hash(offset + 2) And &HFF) << 8 Or (HMACSHA1Hash(offset + 3) And &HFF)) Mod 1000000).ToString("000000")

    End Function

    Public Shared Function CheckCode(ByVal secretKeyBytes As Byte(), ByVal code As String, ByVal dtWhen As DateTime) As Boolean
        ' Tests only the interval of the current clock, with no neighbouring windows.
        Dim currentInterval As Long = GetInterval(Now)
        Dim code2Compare As String = GetAuthenticationCode(secretKeyBytes, currentInterval)
        Return code IsNot Nothing AndAlso AuthenticationCodeMatches(code2Compare, code)
    End Function

    Private Shared Function AuthenticationCodeMatches(ByVal a As String, ByVal b As String) As Boolean
        Return (a.Length = b.Length) And (a.Equals(b))
    End Function

    Public Shared Function ValidateOneTimePassword(secretKey As String, sAutenticatorCode As String, Optional dtWhen As DateTime = Nothing) As Boolean
        ' An omitted date arrives as DateTime.MinValue, which equals Nothing, so the current time
        ' is used.
        If dtWhen = Nothing Then
            dtWhen = Now
        End If
        Dim validatesuccess As Boolean = False
        Dim secretKeyBytes As Byte() = Base32.FromBase32String(secretKey)
        Dim currentInterval As Long = GetInterval(dtWhen)
        Dim itr As UInt64 = 0
        Dim code2Compare As String

        'Sequence: Past..................................Current............................Future
        '----------9876543210------------------------(0)----------------------------0123456789----------
        For itr = currentInterval - pastIntervals To currentInterval + futureIntervals
            ' The window covers one past and one future interval: for interval 100 the codes for
            ' 99, 100 and 101 are tried, stopping at the first match.
            code2Compare = GetAuthenticationCode(secretKeyBytes, itr)

            If AuthenticationCodeMatches(code2Compare, sAutenticatorCode) Then
                validatesuccess = True
                Exit For
            End If
        Next
        Return validatesuccess
    End Function
    'Scan the QR code with the Google Authenticator and follow the steps there.
    Public Function GetQRLink(ByVal Identity As String, ByVal secretKey As String, Optional ByVal width As Integer = 200, Optional ByVal height As Integer = 200) As String
        Dim qrLink As String = ""
        ' Embeds an otpauth TOTP URI in a Google Chart API QR request, with the values inserted
        ' without encoding.
        qrLink = String.Format("https://chart.googleapis.com/chart?chs={0}x{1}&chld=M%7C0&cht=qr&chl=otpauth://totp/{2}?secret={3}", width, height, Identity, secretKey)
        Return qrLink
    End Function

    Public Shared Function GenerateSecretKey() As String
        Dim rng As RandomNumberGenerator = RandomNumberGenerator.Create()
        Dim randomByte(0) As Byte

        Dim generatedKey As String = ""

        Dim ch As Integer = 0

        For x As Integer = 1 To secretKeyLength

            rng.GetBytes(randomByte)
            ' Because 256 is a multiple of 32, each Base32 character is equally likely, and 16
            ' characters carry 80 bits.
            ch = randomByte(0) Mod allowedCharacters.Length

            If (ch < 0) Or (ch >= allowedCharacters.Length) Then
                ch = allowedCharacters.Length - 1
            End If

            generatedKey &= allowedCharacters(ch)

        Next

        Return generatedKey

    End Function
End Class
