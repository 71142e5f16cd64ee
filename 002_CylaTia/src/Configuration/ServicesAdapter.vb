' Adapter that presents the host's services as table rows, taking a snapshot at Open either
' through ServiceController or through the unmanaged Service enumeration, as bUseManagedAPI
' selects. Each row is serialised as short name, numeric status and display name separated by
' tabs, and GetColumnValues numbers those parts as columns 0 to 2. FindFirst and FindNext move a
' shared CurrentIndex cursor over the active array, and GetColumnValues reads the row at that
' cursor. Edit starts or stops a service found by short name. Open must run before searching or
' editing, since both arrays are Nothing until then.
Imports System.Collections.Generic
Imports CylaTia.Administration

Namespace Configuration
    Public Class ServicesAdapter
        Inherits AdapterBase
        ''' <summary>
        ''' Only one of the two arrays is filled at a time; Open sets the other to Nothing according
        ''' to bUseManagedAPI.
        ''' </summary>
        Private Services() As System.ServiceProcess.ServiceController
        Private Services_Unmanaged() As CylaTia.Administration.Service
        ''' <summary>
        ''' Shared cursor of FindFirst, FindNext and GetColumnValues. A value of -1 means no search
        ''' has run, and GetColumnValues returns Nothing in that state.
        ''' </summary>
        Private CurrentIndex As Integer = -1
        ''' <summary>
        ''' IsCylaTiaService upper-cases the name it is given and then compares exactly, so every
        ''' entry here must be upper case.
        ''' </summary>
        Private ServiceScope() As String = New String() {"MEXMPPS", "MEDMS", "MEHTTPS", "MEIMAPS", "MELCS", "MELDAPS", "MEMIS", "MEMTAS", "MEPOCS", "MEPOPCS", "MEPOPS", "MERADMS", "MESMSCS", "MESMTPCS"}
        ''' <summary>
        ''' Selects the managed ServiceController path in Open, FindNext, Edit, GetColumnValues and
        ''' Close; when False, the unmanaged Service path is used.
        ''' </summary>
        Private bUseManagedAPI As Boolean = False

        Public Sub New(ByVal Table As CylaTia.Configuration.Schemas.Tables, ByVal Scope As AdapterBase.ColumnMatchingRules, Optional ByVal Access As AdapterBase.AdapterAccess = AdapterBase.AdapterAccess.ReadWrite, Optional ByVal AdapterType As AdapterBase.AdapterType = AdapterBase.AdapterType.Unspecified, Optional ByVal JournalWriter As AdapterBase.ActivityWriter = Nothing)
            MyBase.New(Table, Scope, Access, AdapterType, JournalWriter)
        End Sub
        ''' <summary>
        ''' Status is concatenated as its number, so a running service MEIMAPS becomes "MEIMAPS", a
        ''' tab, "4", a tab, then its display name.
        ''' </summary>
        Private Function SerialiseRow(ByVal Service As System.ServiceProcess.ServiceController) As String
            Return Service.ServiceName & vbTab & Service.Status & vbTab & Service.DisplayName
        End Function
        ''' <summary>
        ''' Same layout for the unmanaged record, using whatever number its Status field holds.
        ''' </summary>
        Private Function SerialiseRow(ByVal Service As CylaTia.Administration.Service) As String
            Return Service.ShortName & vbTab & Service.Status & vbTab & Service.DisplayName
        End Function

        ''' <summary>
        ''' Identical to FindFirst for this adapter.
        ''' </summary>
        Public Overrides Function GetFirst(Optional ByVal Criteria As AdapterBase.ColumnMatchingRules = Nothing) As Boolean
            Return FindFirst(Criteria)
        End Function

        ''' <summary>
        ''' Needs Criteria with a ShortName rule and Values with a RunningState value. The service
        ''' is looked up in the snapshot taken by Open, and if it isn't found the result is False. A
        ''' RunningState of 4 starts the service only when it is stopped, and 1 stops it only when
        ''' it is running. Any other or unparsable value changes nothing, and all three cases still
        ''' return True. Errors are written to the journal instead of being thrown.
        ''' </summary>
        Public Overrides Function Edit(Optional ByVal Criteria As ColumnMatchingRules = Nothing, Optional ByVal Values As ColumnValues = Nothing, Optional ByVal bCommit As Boolean = True) As Boolean
            Dim bResult As Boolean = False
            Try
                If (Not Criteria Is Nothing) Then
                    Dim sServiceId As String = Criteria.GetRuleValueById(Schemas.ServiceColumns.ShortName)

                    If (bUseManagedAPI) Then
                        Dim FindService As System.ServiceProcess.ServiceController = Nothing
                        If Not (String.IsNullOrEmpty(sServiceId)) Then
                            For Each Service As System.ServiceProcess.ServiceController In Services
                                If (Service.ServiceName = sServiceId) Then
                                    FindService = Service
                                    Exit For
                                End If
                            Next
                        End If

                        ' Exit Try skips the state change and leaves bResult False.
                        If (FindService Is Nothing) Then Exit Try

                        Dim iState As Integer = 0
                        If Not Int32.TryParse(Values.GetPropertyAsString(Schemas.ServiceColumns.RunningState), iState) Then
                            iState = 0
                        End If

                        ' Start and Stop return after issuing the request, so True means the
                        ' request was sent, not that the service has reached the new state.
                        Try

                            Select Case iState
                                Case Providers.Services.ServiceStates.Running
                                    If (FindService.Status = ServiceProcess.ServiceControllerStatus.Stopped) Then
                                        FindService.Start()
                                    End If

                                Case Providers.Services.ServiceStates.Stopped
                                    If (FindService.Status = ServiceProcess.ServiceControllerStatus.Running) Then
                                        FindService.Stop()
                                    End If
                            End Select

                            bResult = True
                        Catch ex As Exception
                            bResult = False
                        End Try
                    Else
                        Dim FindService As CylaTia.Administration.Service = Nothing
                        If Not (String.IsNullOrEmpty(sServiceId)) Then
                            For Each Service As CylaTia.Administration.Service In Services_Unmanaged
                                If (Service.ShortName = sServiceId) Then
                                    FindService = Service
                                    Exit For
                                End If
                            Next
                        End If

                        If Not (FindService Is Nothing) Then
                            Dim iState As Integer = 0
                            If Not Int32.TryParse(Values.GetPropertyAsString(Schemas.ServiceColumns.RunningState), iState) Then
                                iState = 0
                            End If

                            Try

                                Select Case iState
                                    Case Providers.Services.ServiceStates.Running
                                        ' Here the unmanaged Status field is compared directly
                                        ' with the ServiceStates numbers 1 and 4.
                                        If (FindService.Status = Providers.Services.ServiceStates.Stopped) Then
                                            FindService.StartService_UnManaged()
                                        End If

                                    Case Providers.Services.ServiceStates.Stopped
                                        If (FindService.Status = Providers.Services.ServiceStates.Running) Then
                                            FindService.StopService_UnManaged()
                                        End If

                                End Select

                                bResult = True
                            Catch ex As Exception
                                bResult = False
                            End Try
                        End If
                    End If
                Else
                    bResult = False
                    Me.AddJournalEntry("Service::Edit: Bad Parameter", AdapterBase.EventSeverity.Normal)
                End If
            Catch ex As Exception
                Me.AddJournalEntry("Service::Edit: " & ex.ToString, AdapterBase.EventSeverity.Normal)
            End Try

            Return bResult
        End Function

        ''' <summary>
        ''' Resets the cursor and leaves the scan to FindNext with the same criteria.
        ''' </summary>
        Public Overrides Function FindFirst(Optional ByVal Criteria As AdapterBase.ColumnMatchingRules = Nothing) As Boolean
            CurrentIndex = 0
            Return FindNext(Criteria)
        End Function

        ''' <summary>
        ''' Advances the cursor one row at a time and stops on the first row that RowMatches accepts
        ''' for Criteria, returning True. When the end is reached, the cursor stays on the last row
        ''' and the result is False. Exceptions, including an array that is still Nothing before
        ''' Open, are journaled and give False.
        ''' </summary>
        Public Overrides Function FindNext(Optional ByVal Criteria As AdapterBase.ColumnMatchingRules = Nothing) As Boolean
            Dim bResult As Boolean
            Try
                bResult = False
                If (bUseManagedAPI) Then

                    While CurrentIndex < Services.Length - 1
                        CurrentIndex += 1
                        If (RowMatches(SerialiseRow(Services(CurrentIndex)), Me.Schema, Criteria)) Then
                            bResult = True
                            Exit While
                        End If
                    End While

                    ' Exit Try keeps the unmanaged loop below from running on the managed path.
                    Exit Try
                End If

                While CurrentIndex < Services_Unmanaged.Length - 1
                    CurrentIndex += 1

                    If (RowMatches(SerialiseRow(Services_Unmanaged(CurrentIndex)), Me.Schema, Criteria)) Then
                        bResult = True
                        Exit While
                    End If
                End While

            Catch ex As Exception
                Me.AddJournalEntry("Service::FindNext: " & ex.ToString, AdapterBase.EventSeverity.Normal)
            End Try

            Return bResult
        End Function

        Public Overrides Function Delete(Optional ByVal Criteria As AdapterBase.ColumnMatchingRules = Nothing, Optional ByVal bDeleteFirstOnly As Boolean = False, Optional ByVal bCommit As Boolean = True) As Boolean
            Throw New NotImplementedException
        End Function

        Public Overrides Function Add(ByVal Values As AdapterBase.ColumnValues, Optional ByVal bCommit As Boolean = True) As Boolean
            Throw New NotImplementedException
        End Function

        Public Overrides Function Initialise() As Boolean
            Throw New NotImplementedException
        End Function

        ''' <summary>
        ''' Accepts any table and scope and changes nothing; rows always come from the service
        ''' snapshot.
        ''' </summary>
        Public Overrides Function SetActiveTable(ByVal Table As Schemas.Tables, ByVal Scope As AdapterBase.ColumnMatchingRules, Optional ByVal sHost As String = Nothing) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Splits the current row back into its three parts and numbers them as columns 0, 1 and 2.
        ''' Returns Nothing when the active array is Nothing or no search has moved the cursor.
        ''' </summary>
        Public Overrides Function GetColumnValues(Optional ByVal ScopeCriteria As AdapterBase.ColumnMatchingRules = Nothing) As AdapterBase.ColumnValues
            Dim bHasData As Boolean = True
            If (bUseManagedAPI) Then
                bHasData = (Not Services Is Nothing)
            Else
                bHasData = (Not Services_Unmanaged Is Nothing)
            End If

            If (bHasData) AndAlso (CurrentIndex >= 0) Then
                Dim Parts() As String
                If (bUseManagedAPI) Then
                    Parts = SerialiseRow(Services(CurrentIndex)).Split(vbTab)

                Else
                    Parts = SerialiseRow(Services_Unmanaged(CurrentIndex)).Split(vbTab)
                End If
                Dim Values As New CylaTia.Configuration.AdapterBase.ColumnValues()
                Dim Count As Integer = 0
                For Each Part As String In Parts
                    Values.Add(New AdapterBase.ColumnValue(Count, Part))
                    Count += 1
                Next

                'Pad out the scope values - The request may include a FROM that selected a specific client,domain or user.
                ' the 'Parts' that make up the return serialized row do not include these values - so we automatically add them
                If (Values.Count < Schema.Columns.Length) Then
                    ' Example: the three parts plus a scope rule with index 3 and value X give
                    ' values for columns 0 to 3.
                    If (Not ScopeCriteria Is Nothing) AndAlso (ScopeCriteria.Count > 0) Then
                        For I As Integer = 0 To ScopeCriteria.Count - 1
                            Values.Add(New AdapterBase.ColumnValue(ScopeCriteria.Item(I).Index, ScopeCriteria.Item(I).Value))
                        Next
                    End If
                End If

                Return Values
            Else
                Return Nothing
            End If
        End Function

        Private Function IsCylaTiaService(ByVal sShortName As String) As Boolean
            Dim bResult As Boolean = False
            sShortName = sShortName.ToUpperInvariant

            For Each ServiceName As String In ServiceScope
                If (ServiceName = sShortName) Then
                    bResult = True
                    Exit For
                End If
            Next
            Return bResult
        End Function

        ''' <summary>
        ''' Enumerates services through the unmanaged calls, which report a found service by
        ''' returning 1. Unlike GetServices, it applies no ServiceScope filter here.
        ''' </summary>
        Private Function GetServices_Unmanaged() As CylaTia.Administration.Service()
            Dim lServices As New List(Of CylaTia.Administration.Service)

            ' One Service instance is cleared and passed to every enumeration call. What goes into
            ' the list is its Clone, taken before the fields are cleared for the next call.
            Dim Service As New CylaTia.Administration.Service
            Service.Host = ""
            Service.ShortName = ""
            Service.DisplayName = ""
            Service.Status = -1

            If (Service.FindFirstService_UnManaged() = 1) Then
                Do
                    lServices.Add(Service.Clone)
                    Service.Host = ""
                    Service.ShortName = ""
                    Service.DisplayName = ""
                    Service.Status = -1
                Loop While (Service.FindNextService_UnManaged() = 1)
            End If
            Return lServices.ToArray
        End Function
        ''' <summary>
        ''' Lists the local computer's services (device drivers excluded) through
        ''' ServiceController.GetServices, journals the total count and keeps those that
        ''' IsCylaTiaService accepts. On failure it journals, stores the exception in LastError and
        ''' rethrows, and Open turns that into a False result.
        ''' </summary>
        Private Function GetServices() As System.ServiceProcess.ServiceController()
            Dim Services As List(Of System.ServiceProcess.ServiceController) = New List(Of System.ServiceProcess.ServiceController)
            Try
                Dim WindowsServices() As System.ServiceProcess.ServiceController
                WindowsServices = System.ServiceProcess.ServiceController.GetServices()
                Me.AddJournalEntry("GetServices Returned: " & WindowsServices.Length & " entries", AdapterBase.EventSeverity.Normal)
                For Each Service As System.ServiceProcess.ServiceController In WindowsServices
                    If (IsCylaTiaService(Service.ServiceName)) Then
                        Services.Add(Service)
                    End If
                Next
            Catch ex As Exception
                Me.AddJournalEntry("Exception [GetServices]: " & ex.ToString, AdapterBase.EventSeverity.Normal)
                Me.LastError = ex
                Throw ex
            End Try

            Return Services.ToArray()
        End Function

        ''' <summary>
        ''' Takes the snapshot once. Calling it while Services is still set raises "Not Closed",
        ''' which the catch turns into a journal entry, LastError and False.
        ''' </summary>
        Public Overrides Function Open(ByVal bCacheTable As Boolean) As Boolean
            Try
                If (Services Is Nothing) Then
                    If (bUseManagedAPI) Then
                        Services = GetServices()
                        Services_Unmanaged = Nothing
                    Else
                        Services_Unmanaged = GetServices_Unmanaged()
                        Services = Nothing
                    End If

                    Return True
                Else
                    Throw New Exception("Not Closed")
                End If
            Catch ex As Exception
                Me.AddJournalEntry("Exception: " & ex.ToString, AdapterBase.EventSeverity.Normal)
                Me.LastError = ex
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Drops only the array of the active path and leaves CurrentIndex as it was;
        ''' GetColumnValues then returns Nothing because that array is Nothing.
        ''' </summary>
        Public Overrides Function Close() As Boolean
            If (bUseManagedAPI) Then
                Services = Nothing
            Else
                Services_Unmanaged = Nothing
            End If
            Return True
        End Function

        Public Overrides Function IsOpen() As Boolean
            Return (Not Services Is Nothing)
        End Function

        Public Overrides Function Purge() As Boolean
            Throw New NotImplementedException
        End Function

        Public Overrides Function Commit() As Boolean

        End Function

        Public Overrides Sub QueryConnectionClose()

        End Sub
    End Class
End Namespace
