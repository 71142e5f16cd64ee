' Reads a mailbox's daily audit logs from the configuration directory and turns them into
' DataTables for display. PopulateData can fill one day's entries, newest first and optionally
' filtered. It can instead build a five-day summary, calling GetDataByDayIndex once per day into a
' scratch table and counting the rows. Postoffice and Mailbox must be set before the first call,
' because GetLogDirectory caches the path built from them.
Option Strict On

Namespace Administration
''' <summary>
''' Summary description for MailboxActivityReport.
''' </summary>

Public Class MailboxActivityReport
    ''' <summary>
    ''' Each of these names one folder level below Audit, and both are checked by IsFolderName
    ''' before any file is opened.
    ''' </summary>
    Public Postoffice, Mailbox As String
    Private gLogDirectory As String = ""

    ''' <summary>
    ''' The path is built once and cached in gLogDirectory, so changing Postoffice or Mailbox
    ''' afterwards does not change the folder read.
    ''' </summary>
    Public Function GetLogDirectory() As String
        If (gLogDirectory = "") Then
            gLogDirectory = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Configuration Directory", "c:\Program files\CylaTia\config", "") + "\Audit\" + Me.Postoffice + "\" + Me.Mailbox
        End If
        Return gLogDirectory
    End Function

    ' Post office and mailbox names each stand for one folder below the audit directory
    Private Shared Function IsFolderName(ByVal sName As String) As Boolean
        ' An empty name is allowed. Otherwise, path separators, other invalid file name
        ' characters, "." and ".." are rejected, so each name stays one folder level deep.
        If String.IsNullOrEmpty(sName) Then
            Return True
        End If
        Return sName.IndexOfAny(IO.Path.GetInvalidFileNameChars()) = -1 AndAlso sName <> "." AndAlso sName <> ".."
    End Function

    ''' <summary>
    ''' Fills dt with one day's entries and returns 1, or 0 if reading throws. A missing log or a
    ''' rejected name also returns 1, with no rows. Instance counts days back from today, so 0 reads
    ''' today's AUDIT-yyMMdd.log. The columns are added outside the Try, so dt must not already have
    ''' them, and Filter must not be Nothing.
    ''' </summary>
    Private Function GetDataByDayIndex(ByRef dt As DataTable, ByVal Filter As String, ByVal Instance As Int64) As Int64
        Dim sMyString As String
        Dim myEntries() As String
        Dim bMyFlag As Boolean
        Dim sFilename As String
        Dim sReturn As Int64 = 1
        Dim DoFilter As Boolean
        Dim dr As DataRow
        Dim sSeparator As Char() = {" "c}

        DoFilter = (Filter.Length > 0) ' Determine whether we are using filter
        dt.Columns.Add("Event")
        dt.Columns.Add("Time")
        dt.Columns.Add("Description")

        Dim dDate As Date
        dDate = Today
        dDate = dDate.Subtract(TimeSpan.FromDays(Instance))
        sFilename = "AUDIT-" + dDate.ToString("yyMMdd") + ".log"

        Try
            If (IsFolderName(Me.Postoffice) AndAlso IsFolderName(Me.Mailbox) AndAlso IO.File.Exists(GetLogDirectory() + "\" + sFilename)) Then

                Dim objMyFile As New IO.StreamReader(GetLogDirectory() + "\" + sFilename)
                sMyString = objMyFile.ReadToEnd()
                bMyFlag = True

                ' Splitting on line feed alone leaves any carriage return at the end of each
                ' entry. The loop walks the array backwards, so the newest lines come first.
                myEntries = sMyString.Split(vbLf.ToCharArray)
                ' Loop through the array.
                Dim i As Integer
                For i = myEntries.Length - 1 To 0 Step -1
                    ' Without a filter, bMyFlag stays True and every line is used. With a filter,
                    ' each line must contain it as a case-sensitive substring.
                    If (DoFilter) Then
                        If (myEntries(i).Contains(Filter)) Then
                            bMyFlag = True
                        Else
                            bMyFlag = False
                        End If
                    End If

                    If (bMyFlag) Then
                        Dim sAuditEntries() As String
                        sAuditEntries = myEntries(i).Split(vbTab.ToCharArray)
                        ' Lines without a tab are skipped, including the empty piece after the
                        ' last line feed. For a line "D 10:15:00<tab>LOGIN user signed in", Time
                        ' becomes "10:15:00". Description becomes "signed in", the text after the
                        ' first two space-separated words.
                        If sAuditEntries.Length >= 2 Then
                            dr = dt.Rows.Add()
                            dr.Item("Event") = myEntries(i)
                            Dim parts() As String
                            parts = sAuditEntries(0).Split(" "c)
                            If parts.Length >= 2 Then
                                dr.Item("Time") = parts(1)
                            Else
                                dr.Item("Time") = parts(0)
                            End If
                            Dim parts2() As String
                            parts2 = sAuditEntries(1).Split(sSeparator, 3)
                            If parts2.Length >= 3 Then
                                dr.Item("Description") = parts2(2)
                            Else
                                dr.Item("Description") = sAuditEntries(1)
                            End If
                        End If
                    End If
                Next i
                objMyFile.Close()    ' Close the file.
            End If
        Catch ex As Exception
            sReturn = 0
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' An Instance of 0 or more returns that day's detail rows. The default of -1 builds a summary
    ''' with Label and Count columns and five rows, for today and the four days before. Each row is
    ''' labelled dd-MM and counts the matching entries for that day. Per-day read failures are not
    ''' passed on, so the summary path always returns 1.
    ''' </summary>
    Public Function PopulateData(ByRef dt As DataTable, ByVal Filter As String, Optional ByVal Instance As Long = -1) As Int64
        Dim sReturn As Int64
        Dim t_dt As DataTable
        Dim dr As DataRow
        Dim dDate As Date
        Dim iCounter As Int64

        sReturn = 1
        If (Instance >= 0) Then
            sReturn = GetDataByDayIndex(dt, Filter, Instance)
        Else
            dt.Columns.Add("Label")
            dt.Columns.Add("Count")

            iCounter = 0
            For iCounter = 0 To 4
                ' A fresh table is needed each day, because GetDataByDayIndex adds its columns to
                ' whatever table it is given.
                t_dt = New DataTable()
                Call GetDataByDayIndex(t_dt, Filter, iCounter)
                dDate = Today.Subtract(TimeSpan.FromDays(iCounter))
                dr = dt.Rows.Add()
                dr.Item("Label") = Format(dDate, "dd-MM")
                dr.Item("Count") = t_dt.Rows.Count
            Next
        End If
        PopulateData = sReturn
    End Function
End Class
End Namespace
