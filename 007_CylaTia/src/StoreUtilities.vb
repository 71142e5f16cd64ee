Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text
Imports System.Security.Cryptography
Imports CylaTia.Administration
Imports System.Text.RegularExpressions

Public Class StoreUtilities

    Private Const BAD_CHARS As String = "<>"""

    ''' <summary>
    ''' Returns the filename from a fully qualified file path
    ''' </summary>
    ''' <param name="FullPath">Fully qualified file path</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function File_GetFilename(ByRef FullPath As String) As String

        Dim sTmp() As String
        Dim iUBound As Int16
        File_GetFilename = ""

        If Len(FullPath) = 0 Then
            File_GetFilename = ""
            Exit Function
        End If

        'Break the string into components based on the path delimiter
        sTmp = Split(FullPath, "\")

        'Take the last element as the file name
        iUBound = UBound(sTmp)

        File_GetFilename = IIf(iUBound = 0, "", sTmp(iUBound))

    End Function

    Private Shared rng As Random = New Random()
    Private Shared RequiredCharacterSets As List(Of Char()) = New List(Of Char())()
    Private Shared PasswordGenerationLock As Object = New Object()

    Private Shared Function SelectRandomCharacter(ByVal CharacterSet As Char()) As Char
        Return CharacterSet(rng.Next(CharacterSet.Length))
    End Function

    Private Shared Function SelectRandomPasswordCharacter() As Char
        Return SelectRandomCharacter(RequiredCharacterSets(rng.Next(RequiredCharacterSets.Count)))
    End Function

    Public Shared Function RandomPassword() As String
        Return Utilities.RandomPassword("", "", "")
    End Function

    Public Shared Function RandomPassword(ByVal MailboxName As String, ByVal PostofficeName As String, Optional ByVal Host As String = "") As String
        Return Utilities.RandomPassword(MailboxName, PostofficeName, Host)
    End Function


    Public Shared Function EncodeVDataString(ByVal sValue As String, Optional ByVal sCharset As String = "UTF-8") As String

        If (sValue Is Nothing) Then
            Return ("")
        End If

        Return (sValue.Replace(vbCrLf, "\n"))

    End Function

    Public Shared Function GetAccountFromHostName(ByVal sHostName As String) As String

        Dim lInStr As Long, lInStr2 As Long

        Dim lResolutionMode As Long = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail", "Host Resolution Mode", 0, "")

        lInStr = InStr(1, sHostName, ".", CompareMethod.Text)
        If lInStr > 0 Then
            'Look for a following dot
            lInStr2 = InStr(lInStr + 1, sHostName, ".", CompareMethod.Text)
            If lInStr2 > 0 Then
                'Presuming the first part of the name is the actual host name, and that the 
                'next part is the domain...
                sHostName = Mid(sHostName, lInStr + 1)
            End If
        End If

        If (lResolutionMode = 0) Then

            Return (sHostName)

        Else

            Using oDomain As New Domain()
                oDomain.AccountName = ""
                oDomain.DomainName = sHostName
                oDomain.DomainRedirectionStatus = -1
                oDomain.DomainRedirectionHosts = ""
                oDomain.Host = ""
                oDomain.Status = 1

                If oDomain.GetDomain() = 0 Then
                    Return ("")
                End If

                Return (oDomain.AccountName)
            End Using

        End If

    End Function


    ''' <summary>
    ''' Returns the path part of a fully qualified path name.
    ''' </summary>
    ''' <param name="FullPath">Fully qualified path</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function File_GetFilePathOnly(ByRef FullPath As String) As String

        Dim sTmp() As String
        Dim iLBound, iUBound, x As Int16
        File_GetFilePathOnly = ""

        sTmp = Split(FullPath, "\")

        iLBound = LBound(sTmp)
        iUBound = UBound(sTmp) - 1

        'We're only interested in the array elements up un to the array UBound - 1
        If iUBound > LBound(sTmp) Then

            For x = iLBound To iUBound

                File_GetFilePathOnly = File_GetFilePathOnly & sTmp(x) & "\"

            Next

        End If

    End Function

    Public Function Date_GetWeekday(ByVal InDate As Date) As String
        Date_GetWeekday = WeekdayName(Weekday(InDate, vbSunday), True, Microsoft.VisualBasic.FirstDayOfWeek.System)
    End Function

    Public Function Date_GetMonth(ByVal InDate As Date) As String
        Date_GetMonth = MonthName(Month(InDate), True)
    End Function

    Public Function Date_FormatMailTime(ByRef CurrentDateTime As Date) As String
        Date_FormatMailTime = Date_GetWeekday(CurrentDateTime) & ", " & Day(CurrentDateTime) & " " & Date_GetMonth(CurrentDateTime) & " " & Year(CurrentDateTime) & " " & Hour(CurrentDateTime) & ":" & Minute(CurrentDateTime) & ":" & Second(CurrentDateTime) & " +00:00"
    End Function

    Public Function EscapeJS(ByRef InString As String) As String
        EscapeJS = Replace(InString, "'", "\'")
    End Function


    Public Function GetFieldCount(ByRef InString As String, ByRef FieldDelimiter As String) As Integer

        Dim InstrCount As Integer
        Dim InstrResult As Integer

        InstrResult = 0
        InstrCount = 0

        Do
            InstrResult = InStr(InstrResult + 1, InString, FieldDelimiter)
            InstrCount = InstrCount + 1
        Loop While InstrResult > 0 And InstrCount < 50

        Return (InstrCount)

    End Function


    Public Function GetListItem(ByRef ItemList As String, ByRef Delimiter As String, ByRef ItemNumber As Double) As String

        Dim sArray() As String
        Dim sReturn As String

        On Error GoTo ErrorHandler:

        sArray = Split(ItemList, Delimiter)
        sReturn = sArray(ItemNumber - 1)

ErrorHandler:
        GetListItem = sReturn

    End Function


    Public Function SelectListItem(ByVal CurrentItem As Object, ByVal ListItem As Object) As String
        SelectListItem = ""
        'Insert the appropriate tags if the 2 parameters are the same
        If CStr(CurrentItem) = CStr(ListItem) Then SelectListItem = "SELECTED"
    End Function


    Public Function FormatAddressListToHTML(ByRef AddressList As String) As String

        Dim TmpAddress As String
        Dim FormattedAddress As String = ""
        Dim x As Double
        Dim ListItem As String = ""
        Dim Target As String = ""
        Dim Text As String = ""

        'OK find the Accounts and mailgroups, and format them with a mailto link
        AddressList = Replace(AddressList, ">,", ">;")

        For x = 1 To GetFieldCount(AddressList, ";")

            ListItem = GetListItem(AddressList, ";", x)

            If InStr(1, ListItem, """", CompareMethod.Binary) Then
                'This address has a display name
                Text = GetListItem(ListItem, " <", 1)
                Target = GetListItem(ListItem, " <", 2)
                If Len(Target) > 0 Then Target = Left(Target, Len(Target) - 1)
            Else
                'This address part is just the raw address
                Text = Replace(Replace(ListItem, "<", ""), ">", "")
                Target = Replace(Replace(ListItem, "<", ""), ">", "")
            End If

            If Len(FormattedAddress) > 0 Then
                FormattedAddress = FormattedAddress & ", <A TITLE=""" & Target & """>" & Text & "</A>"
            Else
                FormattedAddress = "<A TITLE=""" & Target & """>" & Text & "</A>"
            End If

        Next

        FormatAddressListToHTML = FormattedAddress

    End Function


    Public Shared Function GetSubString(ByVal SourceString As String, ByVal StartString As String, ByVal EndString As String) As String
        'Return the string between the start and end strings
        Dim iStart As Int32
        Dim iFinish As Int32
        iStart = InStr(1, SourceString, StartString, CompareMethod.Text)
        iFinish = InStr(iStart + Len(StartString), SourceString, EndString, CompareMethod.Text)
        If (iStart > 0 And iFinish > iStart) Then
            Return (Mid(SourceString, iStart + Len(StartString), iFinish - (iStart + Len(StartString))))
        Else
            Return ("")
        End If
    End Function


    Public Function GetSubStringEx(ByVal SourceString As String, ByVal StartString As String, ByVal EndString As String) As String
        'Return the string between the start and end strings, unless the end string isn't found, in which case return the rest of the source string
        Dim iStart As Int32
        Dim iFinish As Int32
        iStart = InStr(1, SourceString, StartString, CompareMethod.Text)
        iFinish = InStr(iStart + Len(StartString), SourceString, EndString, CompareMethod.Text)
        If (iStart > 0 And iFinish > iStart) Then
            Return (Mid(SourceString, iStart + Len(StartString), iFinish - (iStart + Len(StartString))))
        ElseIf iFinish = 0 Then 
            Return (Mid(SourceString, iStart + Len(StartString)))
        Else
            Return ("")
        End If
    End Function


    Public Function CloseDialog(ByRef oResponse As HttpResponse) As Integer

        oResponse.Write("<html><body onload='self.close();'></body></html>")
        oResponse.End()
        Return 1

    End Function


    Public Function Control_SetFocus(ByRef oPage As Web.UI.Page, ByVal oControl As Control) As Integer

        Dim cs As ClientScriptManager = oPage.ClientScript
        Dim scriptstring As New System.Text.StringBuilder()

        scriptstring.Append("<script language=""JavaScript"" type=""text/javascript"">" + vbCrLf)
        scriptstring.Append("<!--" + vbCrLf)
        scriptstring.Append("function SetFocus()" + vbCrLf)
        scriptstring.Append("{" + vbCrLf)
        scriptstring.Append(vbTab + "var control = document.getElementById('" + oControl.UniqueID + "');" + vbCrLf)
        scriptstring.Append(vbTab + "if ( control != null )" + vbCrLf)
        scriptstring.Append(vbTab + "{" + vbCrLf)
        scriptstring.Append(vbTab + vbTab + "try {" + vbCrLf)
        scriptstring.Append(vbTab + vbTab + vbTab + "control.focus();" + vbCrLf)
        scriptstring.Append(vbTab + vbTab + "}" + vbCrLf)
        scriptstring.Append(vbTab + vbTab + "catch (e) {}" + vbCrLf)
        scriptstring.Append(vbTab + "}" + vbCrLf)
        scriptstring.Append("}" + vbCrLf)
        scriptstring.Append("setTimeout(SetFocus,500);" + vbCrLf)
        scriptstring.Append("// -->" + vbCrLf)
        scriptstring.Append("</script>")

        cs.RegisterStartupScript(oPage.GetType(), "SetFocus", scriptstring.ToString())

        scriptstring = Nothing

    End Function


    Public Function GetIndentSpaces(ByVal IndentationLevel As Integer) As String

        Dim sTmp As String = ""
        Dim x As Integer

        For x = 1 To IndentationLevel
            sTmp = sTmp & "&nbsp;&nbsp;&nbsp;"
        Next

        Return (HttpUtility.HtmlDecode(sTmp))

    End Function

   
    ''' <summary>
    ''' Validates whether or not a mail address is valid.
    ''' </summary>
    ''' <param name="EMailAddress">A mail address.</param>
    ''' <returns>True if the mail address is valud, else false.</returns>
    ''' <remarks></remarks>
    Public Shared Function ValidMailEmailAddress(ByVal EMailAddress As String) As Boolean

        Dim iLoop As Int64

        'Validate the email address
        If Len(EMailAddress) = 0 Then Return False
        If Len(EMailAddress) > 200 Then Return False

        'Basic rules to check to see if a mail address is valid
        If Len(EMailAddress) > 0 Then

            'Look for an @ in the address.  All addresses should have one
            If InStr(1, EMailAddress, "@", CompareMethod.Binary) = 0 Then Return False

            'Look for illegal characters in the address
            'When generating the account name, also assume that the mailbox part is the same
            'as the account part
            For iLoop = 1 To Len(EMailAddress)
                If InStr(1, "<>"";:[],%/\|{} ", Mid(EMailAddress, iLoop, 1), CompareMethod.Binary) > 0 Then
                    Return False
                End If
            Next iLoop

        End If
        Return True

    End Function

    ''' <summary>
    ''' Validates whether or not a mail display name is valid.
    ''' </summary>
    ''' <param name="AliasName">A display name.</param>
    ''' <returns>True if the display name is valid, else false.</returns>
    ''' <remarks></remarks>
    Public Function ValidMailDisplayName(ByVal AliasName As String) As Boolean

        If Len(AliasName) <= 0 Or Len(AliasName) > 200 Then Return False

        Dim iLoop As Int64
        For iLoop = 1 To Len(AliasName)
            If InStr(1, BAD_CHARS, Mid(AliasName, iLoop, 1), CompareMethod.Binary) > 0 Then
                Return False
            End If
        Next iLoop
        Return True

    End Function

    Public Shared Function StripInvalidDisplayNameCharacters(ByVal DisplayName As String) As String

        Dim sNewDN = Regex.Replace(DisplayName, "[<>""]", String.Empty)

        If (sNewDN.Length > 200) Then
            sNewDN = sNewDN.Substring(0, 200)
        End If

        Return sNewDN

    End Function


    ''' <summary>
    ''' Returns the hour part of a time string.
    ''' Assume a string in the format HH:MM
    ''' </summary>
    ''' <param name="sTime">Time string</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function Time_GetHour(ByVal sTime As String) As String
        Dim sTmp() As String = Split(sTime, ":")
        If sTmp.Length > 1 Then
            Return (sTmp(0))
        Else
            Return ("")
        End If
    End Function

    ''' <summary>
    ''' Returns the minute part of a time string.
    ''' Assume a string in the format HH:MM
    ''' </summary>
    ''' <param name="sTime">Time string</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function Time_GetMinute(ByVal sTime As String) As String
        Dim sTmp() As String = Split(sTime, ":")
        If sTmp.Length > 1 Then
            Return (sTmp(1))
        Else
            Return ("")
        End If
    End Function


    Public Function FileExists(ByVal sFullPath As String) As Boolean

        Dim oInfo As New IO.FileInfo(sFullPath)
        Return (oInfo.Exists)

    End Function


    Public Function InstrCount(ByVal StringToSearch As String, ByVal StringToFind As String) As Long

        'Poorly named function:
        'This should return the number of occurances of StringToFind
        'in StringToSearch

        'Find the number of times a string appears in another string
        'This will be one less than the number of elements when you
        'split the array along the string

        If Len(StringToFind) = 0 Then Return 0

        Return (UBound(Split(StringToSearch, StringToFind)))

    End Function


    ''' <summary>
    ''' Returns the value of a named header, held in a block of headers
    ''' </summary>
    ''' <param name="Headers">The header text</param>
    ''' <param name="HeaderName">The name holding the header value</param>
    ''' <returns>Header value</returns>
    ''' <remarks>Returns the first header value found in the block of headers</remarks>
    Public Function GetHeaderValue(ByVal Headers As String, ByVal HeaderName As String) As String

        Dim sTmpValue As String = ""
        Dim ValueStart As Integer
        Dim ValueEnd As Integer

        ValueStart = InStr(Headers, HeaderName & ":")

        If ValueStart > 0 Then

            ValueStart = ValueStart + Len(HeaderName & ":") + 1

            ValueEnd = InStr(ValueStart, Headers, vbCrLf)
            If ValueEnd <> 0 Then
                sTmpValue = Mid(Headers, ValueStart, ValueEnd - ValueStart)
            Else
                sTmpValue = Mid(Headers, ValueStart)
            End If

        End If

        GetHeaderValue = sTmpValue

    End Function


    ''' <summary>
    ''' Replaces a named header value in a block of headers with the specified value.
    ''' </summary>
    ''' <param name="HeaderBlock">The current header block</param>
    ''' <param name="HeaderTag">The header name</param>
    ''' <param name="HeaderValue">The header value</param>
    ''' <returns>Updated header block</returns>
    ''' <remarks></remarks>
    Public Function ReplaceHeaderValue(ByVal HeaderBlock As String, ByVal HeaderTag As String, ByVal HeaderValue As String) As String

        Dim sOldValue As String = ""
        Dim sNewHeaderBlock As String
        Dim sStoreUtil As New StoreUtilities

        'Return the header block with the given header tag replaced with the value of the
        'HeaderValue parameter

        'Practically, all this does is update the header with the new value, or add the header
        'to the end of the block if it isn't present

        'Get the current value for the header
        If Len(HeaderBlock) > 0 Then
            sOldValue = GetHeaderValue(HeaderBlock, HeaderTag)
            'If the header isn't included in the block...
            If InStr(1, HeaderBlock, HeaderTag & ": ") <= 0 Then
                If HeaderBlock.Length > 0 Then
                    sNewHeaderBlock = HeaderBlock & vbCrLf & HeaderTag & ": " & HeaderValue & vbCrLf
                Else
                    sNewHeaderBlock = HeaderTag & ": " & HeaderValue & vbCrLf
                End If
            Else
                sNewHeaderBlock = Replace(HeaderBlock, HeaderTag & ": " & sOldValue, HeaderTag & ": " & HeaderValue)
            End If
        Else
            sNewHeaderBlock = HeaderTag & ": " & HeaderValue & vbCrLf
        End If

        ReplaceHeaderValue = sNewHeaderBlock

    End Function


End Class
