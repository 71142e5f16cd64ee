' Keeps blacklist entries as .LST files, one per value, in a folder chosen from account, user and
' mode below the mail configuration directory. Callers first set Account, User, Mode and Value.
' Add creates the file through modLibrary.MakeFlagFile, Edit renames it, Delete removes it,
' GetItem tests for it and ListItems lists the folder. Each of these resolves the folder with
' GetBlacklistSink, which creates it. When a name is rejected, they answer 0, False or an empty
' table. GetSinkRootPath is a separate shared helper for other named lists.
Imports System.IO

Namespace Administration
'''<summary>
'''Summary of MailboxBlacklist.
'''</summary>
<CLSCompliant(True)> _
Public Class MailboxBlacklist
    ' target mailbox details
    Public Account As String
    ''' <summary>
    ''' User is used only when Account is also set, and both must be single folder names.
    ''' </summary>
    Public User As String
    ' blacklist value
    Public Value As String
    ' mode of blacklist: 1 = connections, otherwise senders
    Public Mode As Integer

    ' local constants
    Private Const Extension As String = ".LST"

    Public Shared Function GetSinkRootPath(ByVal Sink As Int64, ByVal Account As String, Optional ByVal User As String = "", Optional ByVal ListName As String = "Whitelist", Optional ByVal Mode As Integer = 1) As String
        Dim sPath As String

        sPath = String.Empty
        Try
            If (Not (IsFolderName(Account) AndAlso IsFolderName(User) AndAlso IsFolderName(ListName))) Then
                Return String.Empty
            End If
            ' Build path to specified user
            sPath = modConfig.GetMailConfigDirectory("") + "\Postoffices\" + Account
            ' If target is the post office or a user
            If (Sink = 1 Or Sink = 3) Then
                If (Mode = 1) Then
                    sPath = sPath + "\Connections"
                Else
                    sPath = sPath + "\Senders"
                End If
                sPath = sPath + "\" + ListName
            End If
            ' If target is only a user
            If (Sink = 2 Or Sink = 3) Then
                sPath = sPath + "\Mailboxes"
                sPath = sPath + "\" + User
                If (Mode = 1) Then
                    sPath = sPath + "\Connections"
                Else
                    sPath = sPath + "\Senders"
                End If
                sPath = sPath + "\" + ListName
            End If
            IO.Directory.CreateDirectory(sPath)
        Catch ex As Exception
            sPath = String.Empty
        End Try
        Return sPath
    End Function

    ''' <summary>
    ''' An empty Account gives the configuration-level list, an Account alone gives the post
    ''' office's list, and both give the mailbox's list. A User without an Account is ignored. The
    ''' path ends in Connections\Blacklist for Mode 1 and Senders\Blacklist otherwise. Because the
    ''' folder is created here, even read-only callers leave it behind.
    ''' </summary>
    Private Function GetBlacklistSink() As String
        Dim sPath As String

        sPath = String.Empty
        Try
            If (Not (IsFolderName(Me.Account) AndAlso IsFolderName(Me.User))) Then
                Return String.Empty
            End If
            ' Build path to specified user
            sPath = modConfig.GetMailConfigDirectory("")
            If (Not String.IsNullOrEmpty(Me.Account)) Then
                sPath = sPath + "\Postoffices\" + Me.Account

                If (Not String.IsNullOrEmpty(Me.User)) Then
                    sPath = sPath + "\Mailboxes\" + Me.User
                End If
            End If
            If (Me.Mode = 1) Then
                sPath = sPath + "\Connections"
            Else
                sPath = sPath + "\Senders"
            End If
            sPath = sPath + "\Blacklist"
            IO.Directory.CreateDirectory(sPath)
        Catch ex As Exception
            sPath = String.Empty
        End Try
        Return sPath
    End Function

    ' Account, user and list names each stand for one folder below the configuration directory
    Private Shared Function IsFolderName(ByVal sName As String) As Boolean
        If String.IsNullOrEmpty(sName) Then
            Return True
        End If
        Return sName.IndexOfAny(Path.GetInvalidFileNameChars()) = -1 AndAlso sName <> "." AndAlso sName <> ".."
    End Function

    ''' <summary>
    ''' This is the one place where Value becomes a file name, and it is returned unchanged.
    ''' </summary>
    Private Function ParseValue() As String
        Return Me.Value
    End Function

    ''' <summary>
    ''' The invalid-character check covers only Value, since GetBlacklistSink has already checked
    ''' Account and User. Value must not be Nothing. For a valid value, the result is whatever
    ''' MakeFlagFile returns.
    ''' </summary>
    Public Function Add() As Int64
        Dim sPath As String, sBlacklistSink As String

        sBlacklistSink = GetBlacklistSink()
        If (String.IsNullOrEmpty(sBlacklistSink)) Then
            Return 0
        End If
        sPath = sBlacklistSink + "\" + ParseValue() + MailboxBlacklist.Extension
        If (ParseValue().IndexOfAny(Path.GetInvalidFileNameChars()) <> -1) Then
            Return 0          ' cannot have invalid filename chars...
        End If
        Return modLibrary.MakeFlagFile(sPath)
    End Function

    Public Function Edit(ByVal sValue As String) As Int64
        Dim sPath As String, tsPath As String, sBlacklistSink As String

        sBlacklistSink = GetBlacklistSink()
        If (String.IsNullOrEmpty(sBlacklistSink)) Then
            Return 0
        End If
        If (ParseValue().IndexOfAny(Path.GetInvalidFileNameChars()) <> -1 Or _
            sValue.IndexOfAny(Path.GetInvalidFileNameChars()) <> -1) Then
            Return 0 ' cannot have invalid filename chars.
        End If

        sPath = sBlacklistSink + "\" + ParseValue() + MailboxBlacklist.Extension
        tsPath = sBlacklistSink + "\" + sValue + MailboxBlacklist.Extension
        Try
            ' Renames the entry for Value to the entry for sValue. Any exception from the move,
            ' for example when the old entry is missing, gives 0.
            Rename(sPath, tsPath)
        Catch ex As Exception
            Return 0
        End Try
        Return 1
    End Function

    Public Function Delete() As Int64
        Dim sPath As String, sBlacklistSink As String

        sBlacklistSink = GetBlacklistSink()
        If (String.IsNullOrEmpty(sBlacklistSink)) Then
            Return 0
        End If
        sPath = sBlacklistSink + "\" + ParseValue() + MailboxBlacklist.Extension
        If (ParseValue().IndexOfAny(Path.GetInvalidFileNameChars()) <> -1) Then
            Return 0 ' cannot have invalid filename chars
        End If
        Try
            ' File.Delete does not throw for a missing file, so deleting an absent entry still
            ' returns 1.
            File.Delete(sPath)
        Catch ex As Exception
            Return 0
        End Try
        Return 1
    End Function

    Function GetItem() As Boolean
        Dim sPath As String, sBlacklistSink As String

        sBlacklistSink = GetBlacklistSink()
        If (String.IsNullOrEmpty(sBlacklistSink)) Then
            Return False
        End If
        sPath = sBlacklistSink + "\" + ParseValue() + MailboxBlacklist.Extension
        If (ParseValue().IndexOfAny(Path.GetInvalidFileNameChars()) <> -1) Then
            Return False ' cannot have invalid filename chars
        End If
        ' Dir returns an empty string when nothing matches, so the result shows whether this
        ' entry's file exists.
        Return Dir(sPath) <> ""
    End Function

    ''' <summary>
    ''' Returns one row per .LST file with the extension stripped. A rejected Account or User gives
    ''' an empty table that has only the Value column.
    ''' </summary>
    Function ListItems() As DataTable
        Dim oRow As DataRow
        Dim sEl As String
        Dim sPath As String
        Dim oDT As DataTable

        oDT = New DataTable
        oDT.Columns.Add("Value", GetType(String))

        sPath = GetBlacklistSink()
        If (String.IsNullOrEmpty(sPath)) Then
            Return oDT
        End If
        sPath = sPath + "\" + "*.LST"
        ' Dir with a pattern starts a search, and Dir() without arguments continues it, so no
        ' other Dir call may run inside this loop.
        sEl = Dir(sPath)
        Do While sEl <> ""
            oRow = oDT.NewRow()
            ' Replace with CompareMethod.Text removes every ".LST" in any letter case, so a file
            ' named "a.lst.LST" is listed as "a".
            oRow.Item("Value") = Replace(sEl, MailboxBlacklist.Extension, "", , , CompareMethod.Text)
            oDT.Rows.Add(oRow)
            sEl = Dir()
        Loop
        Return oDT
    End Function

End Class
End Namespace
