' Cleans up and renders recipient lists held as delimited strings. GetUniqueAddressList lowercases
' a list and drops repeated entries, keeping the first occurrence and the list's separator.
' HTMLFormatRecipients turns a semicolon-separated list of quoted names and angle-bracketed
' addresses into HTML mailto links. Both split the string with GetFieldCount and GetListItem,
' reading items by 1-based index.
Imports PriraTo.modStrings

Namespace Messages.Message

    Public Class MailRecipients

        '=================================================================================
        ' Method: Parse Mail Recipients
        '   1. Filter Out Duplicates
        '   2. Create links for HTML reply form
        '=================================================================================

        Public UnResolvedRecipients As String
        Public ResolvedRecipients As String

        ''' <summary>
        ''' AddressList is ByRef, so the caller's variable is lowercased as well.
        ''' </summary>
        Public Function GetUniqueAddressList(ByRef AddressList As String) As String

            Dim sList As String
            Dim sRcpt As String
            Dim sSeparator As String
            Dim lFieldCount As Int32
            Dim lIndex As Int32

            sList = ""
            sSeparator = ""
            sRcpt = ""

            ' Can use a “;” or a “,” as the separator
            AddressList = LCase(AddressList)
            ' Only one separator is used. Any ";" wins, so in a list that mixes both separators,
            ' commas stay inside items.
            If InStr(1, AddressList, ";") > 0 Then
                sSeparator = ";"
            Else
                sSeparator = ","
            End If

            lFieldCount = GetFieldCount(AddressList, sSeparator)

            For lIndex = 1 To lFieldCount

                sRcpt = GetListItem(AddressList, sSeparator, lIndex)
                ' Example: "a;b;a" builds sList "a", then "a;b". The third item finds "a;" at
                ' position 1 and is skipped, so the result is "a;b".
                If InStr(1, sList, sSeparator & sRcpt & sSeparator, CompareMethod.Text) >= 1 Or _
                     InStr(1, sList, sRcpt & sSeparator, CompareMethod.Text) >= 1 Or _
                     LCase(sList) = LCase(sRcpt) Or _
                     InStr(1, sList, sRcpt & sSeparator, CompareMethod.Text) = Len(sList) - Len(sRcpt) - 1 Then
                    ' don’t add to list
                Else
                    If Len(sList) <= 0 Then
                        sList = sRcpt
                    Else
                        sList = sList & sSeparator & sRcpt
                    End If

                End If

            Next lIndex

            GetUniqueAddressList = sList

        End Function

        Public Function HTMLFormatRecipients(ByVal RecipientList As String) As String

            Dim lIndex As Int32
            Dim lFields As Int32
            Dim sSeparator As String
            Dim sRcpt As String
            Dim sName As String
            Dim sAddress As String
            Dim sOut As String

            sName = ""
            sAddress = ""
            sRcpt = ""
            sOut = ""
            sSeparator = ";"

            lFields = GetFieldCount(RecipientList, sSeparator)

            For lIndex = 1 To lFields
                sSeparator = ";"
                sRcpt = GetListItem(RecipientList, sSeparator, lIndex)

                ' The display name is the text GetSubString finds between double quotes, and the
                ' address is the text between "<" and ">"; an entry with no quoted name shows its
                ' address as the link text.
                sSeparator = Chr(34)
                sName = GetSubString(sRcpt, sSeparator, Chr(34))

                sSeparator = "<"
                sAddress = GetSubString(sRcpt, sSeparator, ">")

                If Len(sName) <= 0 Then
                    sName = sAddress
                End If

                ' Address and name are HTML-encoded before being placed in the href and the link
                ' text, and every link after the first is joined with ";".
                If Len(sOut) <= 0 Then
                    sOut = "<a href=" & Chr(34) & "mailto:" & System.Net.WebUtility.HtmlEncode(sAddress) & Chr(34) & ">" & System.Net.WebUtility.HtmlEncode(sName) & "</a>"
                Else
                    sOut = sOut & ";<a href=" & Chr(34) & "mailto:" & System.Net.WebUtility.HtmlEncode(sAddress) & Chr(34) & ">" & System.Net.WebUtility.HtmlEncode(sName) & "</a>"
                End If

            Next lIndex


            Return sOut


        End Function
    End Class
End Namespace
