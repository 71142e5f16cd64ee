' Keeps each whitelist entry as a file named after the entry value plus ".LST" inside a directory
' chosen by the Account, User and Mode fields. Callers set those fields and Value first, then call
' one operation. Add creates the file through modLibrary.MakeFlagFile, Edit renames it, Delete
' removes it, GetItem tests whether it exists, and ListItems lists the directory's entries. Every
' operation finds the directory through GetWhitelistSink, which also creates it.
Imports System.IO
Imports System.Data

Namespace Administration
<CLSCompliant(True)> _
Public Class MailboxWhitelist
	Public Account As String
	Public User As String
	Public Value As String
	Public Mode As Integer

	Const Extension As String = ".LST"

	''' <summary>
	''' Starts at the mail config root and appends \Postoffices\Account, then \Mailboxes\User (the
	''' user part only when Account is set), then \Connections for Mode 1 or \Senders for any other
	''' Mode, then \Whitelist. Example: Account "a", User "", Mode 0 gives
	''' root\Postoffices\a\Senders\Whitelist. Any exception yields an empty string.
	''' </summary>
	Private Function GetWhitelistSink() As String
		Dim sMailRoot As String
		Dim sRet As String = String.Empty

		Try
			sMailRoot = modConfig.GetMailConfigDirectory("")

			sRet = sMailRoot

			If String.IsNullOrEmpty(Account) = False Then
				sRet = sRet & "\Postoffices\" & Account

				If String.IsNullOrEmpty(User) = False Then
					sRet = sRet & "\Mailboxes\" & User
				End If
			End If

			If Mode = 1 Then
				sRet = sRet & "\Connections"
			Else
				sRet = sRet & "\Senders"

			End If
			sRet = sRet & "\Whitelist"
			System.IO.Directory.CreateDirectory(sRet)

		Catch ex As Exception
			sRet = String.Empty

		End Try
		Return sRet

	End Function 'GetWhitelistSink

	Private Function ParseValue() As String
		Return Value
	End Function 'ParseValue

	Public Function Add() As System.Int64
		Dim sWhitelist As String

		sWhitelist = GetWhitelistSink()

		' Rejects values with characters that are invalid in a file name, so the value stays a
		' single name inside the whitelist directory. 0 signals failure.
		If Me.ParseValue.IndexOfAny(System.IO.Path.GetInvalidFileNameChars) <> -1 Then
			Return 0

		End If

		Return modLibrary.MakeFlagFile(sWhitelist & "\" & Me.ParseValue & MailboxWhitelist.Extension)

	End Function 'Add
	Public Function Edit(ByVal sValue As String) As System.Int64
		Dim sWhitelist As String

		sWhitelist = GetWhitelistSink()

        ' Both the current and the new value must be valid file names before anything is renamed.
        If Me.ParseValue.IndexOfAny(System.IO.Path.GetInvalidFileNameChars) <> -1 Or _
		  sValue.IndexOfAny(System.IO.Path.GetInvalidFileNameChars) <> -1 Then
            Return 0

        End If

		Dim oldValue As String = sWhitelist & "\" & Me.ParseValue & MailboxWhitelist.Extension
		Dim newValue As String = sWhitelist & "\" & sValue & MailboxWhitelist.Extension

		Try
			' Any exception, such as a missing source file, makes Edit return 0.
			FileSystem.Rename(oldValue, newValue)
		Catch ex As Exception
			Return 0
		End Try

		Return 1

	End Function 'Edit

    Public Function Delete() As System.Int64
        Dim SValue As String
        SValue = GetWhitelistSink() & "\" & Me.ParseValue & MailboxWhitelist.Extension

        ' The path is built before this check but is used only after it passes.
        If Me.ParseValue.IndexOfAny(System.IO.Path.GetInvalidFileNameChars) <> -1 Then
            Return 0

        End If

        Try
            ' File.Delete does not throw for a file that does not exist, so deleting an absent
            ' entry still returns 1.
            File.Delete(SValue)
        Catch ex As Exception
            Return 0
        End Try

		Return 1

	End Function 'Delete

    Public Function GetItem() As Boolean
        Dim sWhitelist As String
        Dim sFile As String

        sWhitelist = GetWhitelistSink() & "\" & Me.ParseValue & MailboxWhitelist.Extension

        If Me.ParseValue.IndexOfAny(System.IO.Path.GetInvalidFileNameChars) <> -1 Then
            Return False

        End If

        ' Dir returns an empty string when nothing matches the path.
        sFile = FileSystem.Dir(sWhitelist, FileAttribute.Normal)

        Return (sFile <> vbNullString)

    End Function 'GetItem

	Public Function ListItems() As DataTable
		Dim oTable As New DataTable
		Dim sSearch As String
		Dim oRow As System.Data.DataRow
		Dim sFile As String

		oTable.Columns.Add("Value", GetType(String))

		' The wildcard repeats the Extension constant's text.
		sSearch = GetWhitelistSink() & "\*.LST"

		sFile = FileSystem.Dir(sSearch, FileAttribute.Normal)
		While sFile <> vbNullString
			oRow = oTable.NewRow

			' Case-insensitive Replace with count -1 removes every ".LST" from the name, e.g.
			' "a.lst" becomes "a".
			oRow("Value") = Microsoft.VisualBasic.Replace(sFile, MailboxWhitelist.Extension, String.Empty, 1, -1, CompareMethod.Text)
			oTable.Rows.Add(oRow)

			' Dir with no arguments continues the previous search, so any other Dir call inside
			' this loop would disturb the enumeration.
			sFile = FileSystem.Dir()

		End While

		Return oTable

	End Function 'ListItems

End Class

End Namespace
