' Exposes two views of system services. ListServices steps a Service object through
' FindFirstService and FindNextService, copying each service's names and status into a table.
' ListServiceActivity maps a service or instance name to a .TXT log in the logging directory and
' checks that the path stays inside that directory. It then sends a status message through
' NotifyRemote and turns the tab-separated log into a table whose first line supplies the column
' names. SMSConnectorIsConfigured reports from a registry value under the SMS connector's device
' key.
Imports System.IO
Imports System.Data

Namespace Administration

    ''' <summary>
    ''' Class providing access to the system services and their activity logs.
    ''' </summary>
    ''' <remarks></remarks>
    <CLSCompliantAttribute(True)> _
    Public Class Services

        Public Shared Function ListServices(Optional ByVal HostAddress As String = "") As DataTable
            ' since all methods are static the class is effectively static.

            Dim dtServices As New DataTable
            Using ServiceObj As New Service
                dtServices.Columns.Add("ShortName", Type.GetType("System.String"))
                dtServices.Columns.Add("DisplayName", Type.GetType("System.String"))
                dtServices.Columns.Add("Status", Type.GetType("System.Int32"))

                ' An empty Host is passed through unchanged to the Service object.
                ServiceObj.Host = HostAddress
                ServiceObj.ShortName = ""
                ServiceObj.DisplayName = ""
                ServiceObj.Status = -1

                Try
                    ' The Find calls signal a found service by returning 1. Any other value ends
                    ' the enumeration.
                    If (ServiceObj.FindFirstService() = 1) Then

                        Do
                            Try
                                Dim NewRow As DataRow
                                NewRow = dtServices.NewRow()

                                NewRow.Item("ShortName") = ServiceObj.ShortName
                                NewRow.Item("DisplayName") = ServiceObj.DisplayName
                                NewRow.Item("Status") = ServiceObj.Status

                                ' A failure on one row is swallowed, so that service is left out
                                ' and the loop moves on.
                                dtServices.Rows.Add(NewRow)
                            Catch ex As Exception

                            End Try

                            ' Fields are reset before the next Find, so any field the next call
                            ' does not fill reads as empty or -1 instead of carrying over the
                            ' previous service's value.
                            ServiceObj.ShortName = ""
                            ServiceObj.DisplayName = ""
                            ServiceObj.Status = -1
                        Loop While (ServiceObj.FindNextService = 1)

                    End If

                    ' FindClose sits inside the Try, so an exception raised while enumerating
                    ' skips it. The rows gathered so far are still returned.
                    ServiceObj.FindClose()

                Catch ex As Exception

                End Try

            End Using

            Return dtServices

        End Function

        ''' <summary>
        ''' Returns the activity log associated with the given service name or instance.
        ''' </summary>
        ''' <param name="ServiceName">The name of the service.  Empty returns an empty table.</param>
        ''' <param name="Instance">The log instance; empty uses the service name.</param>
        ''' <param name="sPostofficeFilter">Postoffice or system (empty)</param>
        ''' <remarks></remarks>
        Public Shared Function ListServiceActivity(ByVal ServiceName As String, Optional ByVal Instance As String = "", Optional ByVal sPostofficeFilter As String = "") As DataTable
            Dim dtActivity As DataTable = New DataTable()

            ' Names containing ".", "/", "\", "|" or ":" are refused with an empty table, which
            ' keeps ServiceName a bare file stem. Instance is not checked here, only by the
            ' containment test below.
            If (String.IsNullOrEmpty(ServiceName)) OrElse (ServiceName.Contains(".") Or ServiceName.Contains("/") Or ServiceName.Contains("\") Or ServiceName.Contains("|") Or ServiceName.Contains(":")) Then
                Return dtActivity
            End If

            Dim bHasPostofficeFilter As Boolean = (Not String.IsNullOrEmpty(sPostofficeFilter))
            Dim PostofficeFilterUC As String = ""

            If bHasPostofficeFilter Then
                PostofficeFilterUC = sPostofficeFilter.ToUpper
            End If

            ' Handle general service logging
            Dim sFilename As String
            Dim sLoggingDirectory As String = modConfig.GetLoggingDirectory()

            If Instance.Length > 0 Then
                ' A non-empty Instance chooses the log file. ServiceName is then used only for the
                ' NotifyRemote call.
                sFilename = Path.Combine(sLoggingDirectory, Instance & ".TXT")
            Else
                sFilename = Path.Combine(sLoggingDirectory, ServiceName & ".TXT")
            End If

            ' This test covers both name sources after Path.Combine, rejecting, for example, an
            ' Instance of "..\x", which resolves outside the logging directory.
            If Not IsWithinDirectory(sLoggingDirectory, sFilename) Then
                Return dtActivity
            End If

            Try
                Dim sIdent As String = ""
                ' The message is the tag, a tab, and the instance, which may be empty. It is sent
                ' before the log is read.
                Dim Msg As String = "[ME_STATUS]" & vbTab & Instance

                modConfig.NotifyRemote(sIdent, ServiceName, Msg)

                If File.Exists(sFilename) Then
                    Dim Lines() As String = File.ReadAllLines(sFilename)

                    ' If no header equals "Postoffice" exactly, the index stays 0 and the filter
                    ' compares against the first column.
                    Dim postOfficeColumnIndex As Integer = 0
                    Dim IsHeader As Boolean = True
                    Dim headerColumnCount As Integer = 0

                    For Each Line As String In Lines
                        If IsHeader Then
                            Dim s As String() = Line.Split(vbTab)
                            headerColumnCount = s.Length

                            'Just need to read in the header text
                            Dim ColNum As Integer = 0
                            For Each HeaderText As String In s
                                If (HeaderText = "Postoffice") Then
                                    postOfficeColumnIndex = ColNum
                                End If
                                ColNum = ColNum + 1
                                ' A repeated header name makes Columns.Add throw. The Catch then
                                ' returns the table with no rows.
                                dtActivity.Columns.Add(HeaderText)
                            Next

                        Else
                            Dim s As String() = Line.Split(vbTab)
                            ' Extra fields beyond the header count are cut off. A shorter row
                            ' leaves the remaining columns empty.
                            If s.Length > headerColumnCount Then
                                Array.Resize(s, headerColumnCount)
                            End If

                            If bHasPostofficeFilter Then
                                ' Comparison uses upper-cased strings, so it ignores case. For
                                ' example, with headers "Date<tab>Postoffice<tab>Text", index 1 is
                                ' used and "MAIN" matches filter "main". A row too short to reach
                                ' the index throws, and the Catch stops reading there.
                                If s(postOfficeColumnIndex).ToUpper = PostofficeFilterUC Then               ' hmm, this could be slow.
                                    dtActivity.Rows.Add(s)
                                End If
                            Else
                                dtActivity.Rows.Add(s)
                            End If
                        End If

                        IsHeader = False
                    Next
                End If


            Catch ex As Exception
                ' silence errors for now.
            End Try

            Return dtActivity

        End Function

        Private Shared Function IsWithinDirectory(ByVal BaseDirectory As String, ByVal FilePath As String) As Boolean
            ' An empty base means the current directory. A trailing separator is added so that
            ' "C:\Logs" does not accept "C:\LogsOld\a.TXT".
            Dim sBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(BaseDirectory), ".", BaseDirectory))
            If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                sBase &= Path.DirectorySeparatorChar
            End If
            ' Both paths are fully resolved before the case-insensitive prefix test. For example,
            ' "C:\Logs\..\a.TXT" becomes "C:\a.TXT", which fails.
            Return Path.GetFullPath(FilePath).StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Whether or not the SMS connector is configured.
        ''' </summary>
        ''' <returns>True if the service is available.</returns>
        ''' <remarks></remarks>
        Public Shared Function SMSConnectorIsConfigured() As Boolean
            Dim bResult As Boolean = False
            ' The registry value is read with 0 as its default and implicitly converted to String
            ' before the emptiness test below.
            Dim strDefaultDevice As String = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\CONNECTORS\SMS\Devices", "Default Device", 0, "")
            bResult = Not String.IsNullOrEmpty(strDefaultDevice)
            Return bResult
        End Function

    End Class

End Namespace
