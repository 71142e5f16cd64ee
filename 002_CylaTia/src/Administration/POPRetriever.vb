' Keeps the settings of one POP retrieval record in properties and reads, lists, adds, edits and
' removes such records through one of two back ends, chosen on every call by ProviderPlatform.
' When the platform is not v2, each operation builds a provider object through ProviderInit if it
' does not exist yet, drives it with matching rules or column values made from the properties, and
' loads results back through GetProperties. On v2 the properties are packed into a fixed-layout
' structure and passed by reference to a native library, and whatever it writes back is copied
' into the properties. The properties are therefore both the search key going in and the record
' coming out, so each call sees the values the previous one left, and FindFirstPOPRetreiver must
' run before FindNextPOPRetreiver.
Imports System.Runtime.InteropServices
Imports CylaTia.Administration.Providers

Namespace Administration
    <CLSCompliant(True)> _
    Public Class POPRetriever
        Inherits ProviderAdapterBase

        ' Properties.
        Public Property LocalPostoffice() As String
            Get
                Return LocalPostofficeVal
            End Get
            Set(ByVal Value As String)
                LocalPostofficeVal = Value
            End Set
        End Property
        Public Property LocalMailbox() As String
            Get
                Return LocalMailboxVal
            End Get
            Set(ByVal Value As String)
                LocalMailboxVal = Value
            End Set
        End Property
        Public Property MailServer() As String
            Get
                Return MailServerVal
            End Get
            Set(ByVal Value As String)
                MailServerVal = Value
            End Set
        End Property
        ''' <summary>
        ''' Held as Long, but every v2 call narrows it with CInt. A value outside the Integer range,
        ''' such as 3,000,000,000, throws OverflowException before the native library is reached.
        ''' </summary>
        Public Property Port() As Long
            Get
                Return PortVal
            End Get
            Set(ByVal Value As Long)
                PortVal = Value
            End Set
        End Property
        Public Property Status() As Long
            Get
                Return StatusVal
            End Get
            Set(ByVal Value As Long)
                StatusVal = Value
            End Set
        End Property
        Public Property LeaveOnServer() As Long
            Get
                Return LeaveOnServerVal
            End Get
            Set(ByVal Value As Long)
                LeaveOnServerVal = Value
            End Set
        End Property
        Public Property APOP() As Long
            Get
                Return APOPVal
            End Get
            Set(ByVal Value As Long)
                APOPVal = Value
            End Set
        End Property
        Public Property UserName() As String
            Get
                Return UserNameVal
            End Get
            Set(ByVal Value As String)
                UserNameVal = Value
            End Set
        End Property
        Public Property Password() As String
            Get
                Return PasswordVal
            End Get
            Set(ByVal Value As String)
                PasswordVal = Value
            End Set
        End Property
        Public Property DownloadNewOnly() As Long
            Get
                Return DownloadNewOnlyVal
            End Get
            Set(ByVal Value As Long)
                DownloadNewOnlyVal = Value
            End Set
        End Property
        Public Property CheckEvery() As Long
            Get
                Return CheckEveryVal
            End Get
            Set(ByVal Value As Long)
                CheckEveryVal = Value
            End Set
        End Property
        Public Property LastUsed() As Long
            Get
                Return LastUsedVal
            End Get
            Set(ByVal Value As Long)
                LastUsedVal = Value
            End Set
        End Property
        ''' <summary>
        ''' Reaches the provider only through GetColumnValues on the add path. The v2 calls always
        ''' send an empty string for it and never copy it back, and GetProperties does not load it,
        ''' so after a find it keeps whatever it held before.
        ''' </summary>
        Public Property DownloadedMessagesFile() As String
            Get
                Return DownloadedMessagesFileVal
            End Get
            Set(ByVal Value As String)
                DownloadedMessagesFileVal = Value
            End Set
        End Property
        ''' <summary>
        ''' Used when ProviderInit first creates the provider object, and on v2 handed to
        ''' SetCurrentHost by SetHost.
        ''' </summary>
        Public Property Host() As String
            Get
                Return HostVal
            End Get
            Set(ByVal Value As String)
                HostVal = Value
            End Set
        End Property
        Private LocalPostofficeVal, LocalMailboxVal, MailServerVal As String
        Private PortVal, StatusVal, LeaveOnServerVal, APOPVal As Long
        Private UserNameVal, PasswordVal As String
        Private DownloadNewOnlyVal, CheckEveryVal, LastUsedVal As Long
        Private DownloadedMessagesFileVal As String
        Private HostVal As String
        ''' <summary>
        ''' Creates the provider object once, from the postoffice, mailbox and host values current
        ''' at that moment. Later changes to those properties do not rebuild it, because the object
        ''' is reused while it is not Nothing.
        ''' </summary>
        Public Overrides Sub ProviderInit()
            If ProviderObject Is Nothing Then
                ProviderObject = New CylaTia.Configuration.Providers.POPRetrieval(LocalPostoffice, LocalMailbox, Host)
            End If
        End Sub
        ''' <summary>
        ''' The field order and sizes define the memory layout the native library reads and writes.
        ''' Reordering a field or changing a SizeConst shifts every field after it, and the native
        ''' side then reads the wrong values.
        ''' </summary>
        Private Structure IPOPRETREIVERTYPE
            Dim Status As Integer
            ''' <summary>
            ''' ByValTStr copies the string into a fixed inline buffer that ends with a terminating
            ''' null, so a 130-character postoffice name arrives cut to 127 characters. Text read
            ''' back can likewise be no longer than the buffer allows.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128), VBFixedString(128)> Dim LocalPostoffice As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64), VBFixedString(64)> Dim LocalMailbox As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=512), VBFixedString(512)> Dim MailServer As String
            ''' <summary>
            ''' The numeric settings are 32-bit here, while the class properties are Long, so every
            ''' copy in goes through CInt.
            ''' </summary>
            Dim Port As Integer
            Dim APOP As Integer
            Dim LeaveOnServer As Integer
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128), VBFixedString(128)> Dim UserName As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64), VBFixedString(64)> Dim Password As String
            Dim DownloadNewOnly As Integer
            Dim CheckEvery As Integer
            Dim LastUsed As Integer
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64), VBFixedString(64)> Dim DownloadedMessagesFile As String
        End Structure
        ''' <summary>
        ''' Builds the filter used to find, fetch, edit and delete records on the non-v2 path. Each
        ''' non-empty text key becomes a rule, and the port is added as well.
        ''' </summary>
        Private Function GetMatchingRules() As CylaTia.Configuration.AdapterBase.ColumnMatchingRules
            Dim CMR As New CylaTia.Configuration.AdapterBase.ColumnMatchingRules
            ' Empty or Nothing text values add no rule, so they do not narrow the match.
            If Not String.IsNullOrEmpty(LocalPostoffice) Then CMR.AddRule(CylaTia.Configuration.ColumnType.LocalPostoffice, LocalPostoffice, False, True, False)
            If Not String.IsNullOrEmpty(LocalMailbox) Then CMR.AddRule(CylaTia.Configuration.ColumnType.LocalMailbox, LocalMailbox, False, True, False)
            If Not String.IsNullOrEmpty(MailServer) Then CMR.AddRule(CylaTia.Configuration.ColumnType.MailServer, MailServer, False, True, False)
            If Not String.IsNullOrEmpty(CStr(Port)) Then CMR.AddRule(CylaTia.Configuration.ColumnType.PopPort, Port, False, True)
            If CMR.Count = 0 Then CMR = Nothing
            Return CMR
        End Function
        ''' <summary>
        ''' Packs every property into column values for a new record on the non-v2 add path. Any
        ''' exception while building them makes the method return Nothing instead of a partial set.
        ''' </summary>
        Private Function GetColumnValues() As CylaTia.Configuration.AdapterBase.ColumnValues
            Try
                Dim CV As New CylaTia.Configuration.AdapterBase.ColumnValues
                CV.AddValue(CylaTia.Configuration.ColumnType.LocalPostoffice, LocalPostoffice, False, True)
                CV.AddValue(CylaTia.Configuration.ColumnType.LocalMailbox, LocalMailbox, False, True)
                CV.AddValue(CylaTia.Configuration.ColumnType.MailServer, MailServer, False, True)
                CV.AddValue(CylaTia.Configuration.ColumnType.UserName, UserName, False, True)
                CV.AddValue(CylaTia.Configuration.ColumnType.Password, Password, False, True)
                CV.AddValue(CylaTia.Configuration.ColumnType.Status, Status, False, True)
                CV.AddValue(CylaTia.Configuration.ColumnType.PopPort, Port, False, True)
                CV.AddValue(CylaTia.Configuration.ColumnType.LeaveOnServer, LeaveOnServer, False, True)
                CV.AddValue(CylaTia.Configuration.ColumnType.PopAPOP, APOP, False, True)
                CV.AddValue(CylaTia.Configuration.ColumnType.PopDownloadNewOnly, DownloadNewOnly, False, True)
                CV.AddValue(CylaTia.Configuration.ColumnType.PopCheckEvery, CheckEvery, False, True)
                CV.AddValue(CylaTia.Configuration.ColumnType.PopLastUsed, LastUsed, False, True)
                ' NothingToEmpty is applied only to this value. It is also the only value added
                ' with True as the third argument.
                CV.AddValue(CylaTia.Configuration.ColumnType.PopDownloadedMessageFile, NothingToEmpty(DownloadedMessagesFile), True, True)
                Return CV
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Copies the provider object's current record into the properties and returns False if any
        ''' step throws.
        ''' </summary>
        Private Function GetProperties() As Boolean
            Dim ReturnValue As Boolean = True
            Try
                ' The text properties are assigned first, so a failure on a later numeric column
                ' leaves them already updated while the numeric properties keep their old values.
                LocalPostoffice = ProviderObject.GetPropertyAsString(CylaTia.Configuration.ColumnType.LocalPostoffice, "")
                LocalMailbox = ProviderObject.GetPropertyAsString(CylaTia.Configuration.ColumnType.LocalMailbox, "")
                MailServer = ProviderObject.GetPropertyAsString(CylaTia.Configuration.ColumnType.MailServer, "")
                UserName = ProviderObject.GetPropertyAsString(CylaTia.Configuration.ColumnType.UserName, "")
                Password = ProviderObject.GetPropertyAsString(CylaTia.Configuration.ColumnType.Password, "")
                ' GetPropertyAsString falls back to an empty string here, and CLng of an empty or
                ' non-numeric string throws. That exception lands in the Catch below, and every
                ' property after this one keeps its previous value.
                Status = CLng(ProviderObject.GetPropertyAsString(CylaTia.Configuration.ColumnType.Status, ""))
                Port = CLng(ProviderObject.GetPropertyAsString(CylaTia.Configuration.ColumnType.PopPort, ""))
                LeaveOnServer = CLng(ProviderObject.GetPropertyAsString(CylaTia.Configuration.ColumnType.LeaveOnServer, ""))
                APOP = CLng(ProviderObject.GetPropertyAsString(CylaTia.Configuration.ColumnType.PopAPOP, ""))
                DownloadNewOnly = CLng(ProviderObject.GetPropertyAsString(CylaTia.Configuration.ColumnType.PopDownloadNewOnly, ""))
                CheckEvery = CLng(ProviderObject.GetPropertyAsString(CylaTia.Configuration.ColumnType.PopCheckEvery, ""))
                LastUsed = CLng(ProviderObject.GetPropertyAsString(CylaTia.Configuration.ColumnType.PopLastUsed, ""))
            Catch ex As Exception
                ReturnValue = False
            End Try
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Returns 1 without doing anything off v2. On v2 it returns whatever the native
        ''' SetCurrentHost returns.
        ''' </summary>
        Public Function SetHost() As Integer
            If ProviderPlatform.GetValue() <> Providers.Providers.v2 Then Return 1
            ' Host is a property passed ByRef, so VB copies any value the native side writes back
            ' into Host after the call.
            Return SetCurrentHost(Host)
        End Function

        ' Service Management functions.
        Public Function Clone() As POPRetriever
            ' MemberwiseClone makes a shallow copy. Fields of reference type, including any held
            ' by the base class, are shared between the copy and the original rather than
            ' duplicated.
            Return DirectCast(MemberwiseClone(), POPRetriever)
        End Function
        ''' <summary>
        ''' Starts an enumeration of records that match the current properties and loads the first
        ''' match into them. It returns 1 or 0 off v2 and the native return code on v2.
        ''' </summary>
        Public Function FindFirstPOPRetreiver() As Integer
            If ProviderPlatform.GetValue() <> Providers.Providers.v2 Then
                ProviderInit()
                ' The provider object keeps the position of this search, and FindNextPOPRetreiver
                ' continues from that same object, so the two must be called in this order on one
                ' instance.
                If ProviderObject.FindFirst(GetMatchingRules()) Then
                    GetProperties()
                    Return 1
                Else
                    Return 0
                End If
            End If
            ' The v2 path sends the current properties as the search key. The native side
            ' overwrites the structure with the found record, which is then copied back below.
            Dim IPOPRT As IPOPRETREIVERTYPE
            With IPOPRT
                .DownloadedMessagesFile = ""
                .LastUsed = -1    ' Use -1 for compatibility purposes.
                .LocalMailbox = LocalMailbox
                .LocalPostoffice = LocalPostoffice
                .MailServer = MailServer
                .Port = CInt(Port)
                .Status = CInt(Status)
                .LeaveOnServer = CInt(LeaveOnServer)
                .APOP = CInt(APOP)
                .UserName = UserName
                .Password = Password
                .DownloadNewOnly = CInt(DownloadNewOnly)
                .CheckEvery = CInt(CheckEvery)
                .LastUsed = CInt(LastUsed)
            End With
            Dim RetVal As Integer = POPRetreiverFindFirst(IPOPRT)
            With IPOPRT
                ' DownloadedMessagesFile is not copied back, so that property is left as it was.
                LocalMailbox = .LocalMailbox
                LocalPostoffice = .LocalPostoffice
                MailServer = .MailServer
                Port = .Port
                Status = .Status
                LeaveOnServer = .LeaveOnServer
                APOP = .APOP
                UserName = .UserName
                Password = .Password
                DownloadNewOnly = .DownloadNewOnly
                CheckEvery = .CheckEvery
                LastUsed = .LastUsed
            End With
            Return RetVal
        End Function
        ''' <summary>
        ''' Moves to the next record of the enumeration opened by FindFirstPOPRetreiver. The v2 path
        ''' passes the properties left by the previous find, so changing them between calls changes
        ''' what the native side receives.
        ''' </summary>
        Public Function FindNextPOPRetreiver() As Integer
            If ProviderPlatform.GetValue() <> Providers.Providers.v2 Then
                ProviderInit()
                ' Uses the provider object's existing search, so it depends on ProviderInit having
                ' already run and FindFirst having set the rules.
                If ProviderObject.FindNext() Then
                    GetProperties()
                    Return 1
                Else
                    Return 0
                End If
            End If
            Dim IPOPRT As IPOPRETREIVERTYPE
            With IPOPRT
                .DownloadedMessagesFile = ""
                .LastUsed = -1    ' Use -1 for compatibility purposes.
                .LocalMailbox = LocalMailbox
                .LocalPostoffice = LocalPostoffice
                .MailServer = MailServer
                .Port = CInt(Port)
                .Status = CInt(Status)
                .LeaveOnServer = CInt(LeaveOnServer)
                .APOP = CInt(APOP)
                .UserName = UserName
                .Password = Password
                .DownloadNewOnly = CInt(DownloadNewOnly)
                .CheckEvery = CInt(CheckEvery)
                .LastUsed = CInt(LastUsed)
            End With
            Dim RetVal As Integer = POPRetreiverFindNext(IPOPRT)
            With IPOPRT
                LocalMailbox = .LocalMailbox
                LocalPostoffice = .LocalPostoffice
                MailServer = .MailServer
                Port = .Port
                Status = .Status
                LeaveOnServer = .LeaveOnServer
                APOP = .APOP
                UserName = .UserName
                Password = .Password
                DownloadNewOnly = .DownloadNewOnly
                CheckEvery = .CheckEvery
                LastUsed = .LastUsed
            End With
            Return RetVal
        End Function
        ''' <summary>
        ''' Adds a record built from the current properties. Off v2 it sends the full column set
        ''' from GetColumnValues, and on v2 it sends the packed structure and copies back whatever
        ''' the native side returns in it.
        ''' </summary>
        Public Function AddPOPRetreiver() As Integer
            If ProviderPlatform.GetValue() <> Providers.Providers.v2 Then
                ProviderInit()
                ' If GetColumnValues caught an exception it returns Nothing, and that Nothing is
                ' what Add receives here.
                If ProviderObject.Add(GetColumnValues(), True) Then
                    Return 1
                Else
                    Return 0
                End If
            End If
            Dim IPOPRT As IPOPRETREIVERTYPE
            With IPOPRT
                .DownloadedMessagesFile = ""
                .LastUsed = 0
                .LocalMailbox = LocalMailbox
                .LocalPostoffice = LocalPostoffice
                .MailServer = MailServer
                .Port = CInt(Port)
                .Status = CInt(Status)
                .LeaveOnServer = CInt(LeaveOnServer)
                .APOP = CInt(APOP)
                .UserName = UserName
                .Password = Password
                .DownloadNewOnly = CInt(DownloadNewOnly)
                .CheckEvery = CInt(CheckEvery)
                .LastUsed = CInt(LastUsed)
            End With
            Dim RetVal As Integer = POPRetreiverAdd(IPOPRT)
            With IPOPRT
                LocalMailbox = .LocalMailbox
                LocalPostoffice = .LocalPostoffice
                MailServer = .MailServer
                Port = .Port
                Status = .Status
                LeaveOnServer = .LeaveOnServer
                APOP = .APOP
                UserName = .UserName
                Password = .Password
                DownloadNewOnly = .DownloadNewOnly
                CheckEvery = .CheckEvery
                LastUsed = .LastUsed
            End With
            Return RetVal
        End Function
        ''' <summary>
        ''' Fetches a single record matching the current properties into them, without keeping an
        ''' enumeration open.
        ''' </summary>
        Public Function GetPOPRetreiver() As Integer
            If ProviderPlatform.GetValue() <> Providers.Providers.v2 Then
                ProviderInit()
                Dim Found As Integer
                If ProviderObject.GetFirst(GetMatchingRules()) Then
                    GetProperties()
                    Found = 1
                Else
                    Found = 0
                End If
                ' The connection is closed whether or not a record was found, unlike FindFirst,
                ' which leaves it open for FindNext. This is why GetPOPRetreiver cannot be
                ' followed by FindNextPOPRetreiver.
                ProviderObject.QueryConnectionClose()
                Return Found
            End If
            Dim IPOPRT As IPOPRETREIVERTYPE
            With IPOPRT
                .DownloadedMessagesFile = ""
                .LastUsed = -1    ' Use -1 for compatibility purposes.
                .LocalMailbox = LocalMailbox
                .LocalPostoffice = LocalPostoffice
                .MailServer = MailServer
                .Port = CInt(Port)
                .Status = CInt(Status)
                .LeaveOnServer = CInt(LeaveOnServer)
                .APOP = CInt(APOP)
                .UserName = UserName
                .Password = Password
                .DownloadNewOnly = CInt(DownloadNewOnly)
                .CheckEvery = CInt(CheckEvery)
                .LastUsed = CInt(LastUsed)
            End With
            Dim RetVal As Integer = POPRetreiverGet(IPOPRT)
            With IPOPRT
                LocalMailbox = .LocalMailbox
                LocalPostoffice = .LocalPostoffice
                MailServer = .MailServer
                Port = .Port
                Status = .Status
                LeaveOnServer = .LeaveOnServer
                APOP = .APOP
                UserName = .UserName
                Password = .Password
                DownloadNewOnly = .DownloadNewOnly
                CheckEvery = .CheckEvery
                LastUsed = .LastUsed
            End With
            Return RetVal
        End Function
        ''' <summary>
        ''' Deletes the records matching the current properties. Off v2 the result is reduced to 1
        ''' or 0, and on v2 the native return code is passed back unchanged.
        ''' </summary>
        Public Function RemovePOPRetreiver() As Integer
            If ProviderPlatform.GetValue() <> Providers.Providers.v2 Then
                ProviderInit()
                ' The filter comes from GetMatchingRules, so the postoffice, mailbox, server and
                ' port currently held decide what is deleted.
                If ProviderObject.Delete(GetMatchingRules(), False, True) Then
                    Return 1
                Else
                    Return 0
                End If
            End If
            Dim IPOPRT As IPOPRETREIVERTYPE
            With IPOPRT
                .DownloadedMessagesFile = ""
                .LastUsed = -1    ' Use -1 for compatibility purposes.
                .LocalMailbox = LocalMailbox
                .LocalPostoffice = LocalPostoffice
                .MailServer = MailServer
                .Port = CInt(Port)
                .Status = CInt(Status)
                .LeaveOnServer = CInt(LeaveOnServer)
                .APOP = CInt(APOP)
                .UserName = UserName
                .Password = Password
                .DownloadNewOnly = CInt(DownloadNewOnly)
                .CheckEvery = CInt(CheckEvery)
                .LastUsed = CInt(LastUsed)
            End With
            Dim RetVal As Integer = POPRetreiverRemove(IPOPRT)
            With IPOPRT
                LocalMailbox = .LocalMailbox
                LocalPostoffice = .LocalPostoffice
                MailServer = .MailServer
                Port = .Port
                Status = .Status
                LeaveOnServer = .LeaveOnServer
                APOP = .APOP
                UserName = .UserName
                Password = .Password
                DownloadNewOnly = .DownloadNewOnly
                CheckEvery = .CheckEvery
                LastUsed = .LastUsed
            End With
            Return RetVal
        End Function

        ''' <summary>
        ''' Replaces the record identified by the current properties with the values given as
        ''' arguments. On success the properties become those arguments, so later calls match the
        ''' edited record.
        ''' </summary>
        Public Function EditPOPRetreiver( _
                    ByVal NewLocalPostoffice As String, _
                    ByVal NewLocalMailbox As String, _
                    ByVal NewMailServer As String, _
                    ByVal NewPort As Long, _
                    ByVal NewStatus As Long, _
                    ByVal NewLeaveOnServer As Long, _
                    ByVal NewAPOP As Long, _
                    ByVal NewUserName As String, _
                    ByVal NewPassword As String, _
                    ByVal NewDownloadNewOnly As Long, _
                    ByVal NewCheckEvery As Long, _
                    ByVal NewLastUsed As Long) As Integer

            Dim RetVal As Integer

            If ProviderPlatform.GetValue() <> Providers.Providers.v2 Then
                ProviderInit()

                ' Off v2 only the changed columns are sent. An empty string or -1 means leave that
                ' column alone, so passing 995 as NewPort with -1 and empty strings for everything
                ' else updates only the port.
                Dim CV As New CylaTia.Configuration.AdapterBase.ColumnValues
                If Not String.IsNullOrEmpty(NewLocalPostoffice) Then CV.AddValue(CylaTia.Configuration.ColumnType.LocalPostoffice, NewLocalPostoffice, False, True)
                If Not String.IsNullOrEmpty(NewLocalMailbox) Then CV.AddValue(CylaTia.Configuration.ColumnType.LocalMailbox, NewLocalMailbox, False, True)
                If Not String.IsNullOrEmpty(NewMailServer) Then CV.AddValue(CylaTia.Configuration.ColumnType.MailServer, NewMailServer, False, True)
                If Not String.IsNullOrEmpty(NewUserName) Then CV.AddValue(CylaTia.Configuration.ColumnType.UserName, NewUserName, False, True)
                If Not String.IsNullOrEmpty(NewPassword) Then CV.AddValue(CylaTia.Configuration.ColumnType.Password, NewPassword, False, True)
                ' -1L is the marker for "unchanged", so -1 can never be written as a real value
                ' for these settings on this path.
                If Not NewStatus = -1L Then CV.AddValue(CylaTia.Configuration.ColumnType.Status, NewStatus, False, True)
                If Not NewPort = -1L Then CV.AddValue(CylaTia.Configuration.ColumnType.PopPort, NewPort, False, True)
                If Not NewLeaveOnServer = -1L Then CV.AddValue(CylaTia.Configuration.ColumnType.LeaveOnServer, NewLeaveOnServer, False, True)
                If Not NewAPOP = -1L Then CV.AddValue(CylaTia.Configuration.ColumnType.PopAPOP, NewAPOP, False, True)
                If Not NewDownloadNewOnly = -1L Then CV.AddValue(CylaTia.Configuration.ColumnType.PopDownloadNewOnly, NewDownloadNewOnly, False, True)
                If Not NewCheckEvery = -1L Then CV.AddValue(CylaTia.Configuration.ColumnType.PopCheckEvery, NewCheckEvery, False, True)
                If Not NewLastUsed = -1L Then CV.AddValue(CylaTia.Configuration.ColumnType.PopLastUsed, NewLastUsed, False, True)

                ' The matching rules are built before the properties are updated, so the record is
                ' found by its old key.
                If ProviderObject.Edit(GetMatchingRules(), CV, True) Then
                    RetVal = 1
                Else
                    RetVal = 0
                End If

            Else

                ' On v2 the native edit takes two structures: this one identifies the target by
                ' the current properties, and the second carries the replacement values.
                Dim IPOPRT As IPOPRETREIVERTYPE
                ' Copy the original information into target type.
                With IPOPRT
                    .DownloadedMessagesFile = ""
                    .LastUsed = -1    ' Use -1 for compatibility purposes.
                    .LocalMailbox = LocalMailbox
                    .LocalPostoffice = LocalPostoffice
                    .MailServer = MailServer
                    .Port = CInt(Port)
                    .Status = CInt(Status)
                    .LeaveOnServer = CInt(LeaveOnServer)
                    .APOP = CInt(APOP)
                    .UserName = UserName
                    .Password = Password
                    .DownloadNewOnly = CInt(DownloadNewOnly)
                    .CheckEvery = CInt(CheckEvery)
                    .LastUsed = CInt(LastUsed)
                End With
                ' The new values are copied without the empty/-1 filtering used on the other path,
                ' and CInt throws OverflowException for any new numeric value outside the Integer
                ' range.
                Dim IPOPRT2 As IPOPRETREIVERTYPE
                ' Copy the new information into target type.
                With IPOPRT2
                    .DownloadedMessagesFile = ""
                    .LastUsed = 0 ' Use no value for compatibility purposes.
                    .LocalMailbox = NewLocalMailbox
                    .LocalPostoffice = NewLocalPostoffice
                    .MailServer = NewMailServer
                    .Port = CInt(NewPort)
                    .Status = CInt(NewStatus)
                    .LeaveOnServer = CInt(NewLeaveOnServer)
                    .APOP = CInt(NewAPOP)
                    .UserName = NewUserName
                    .Password = NewPassword
                    .DownloadNewOnly = CInt(NewDownloadNewOnly)
                    .CheckEvery = CInt(NewCheckEvery)
                    .LastUsed = CInt(NewLastUsed)
                End With
                ' The native edit's return code decides the property update below, and only a code
                ' of exactly 1 counts as success.
                RetVal = POPRetreiverEdit(IPOPRT, IPOPRT2)

            End If

            ' Both paths meet here. Off v2, RetVal is 1 only when Edit succeeded.
            If RetVal = 1 Then
                ' Set object information if successful edit.
                LocalMailbox = NewLocalMailbox
                LocalPostoffice = NewLocalPostoffice
                MailServer = NewMailServer
                Port = NewPort
                Status = NewStatus
                LeaveOnServer = NewLeaveOnServer
                APOP = NewAPOP
                UserName = NewUserName
                Password = NewPassword
                DownloadNewOnly = NewDownloadNewOnly
                CheckEvery = NewCheckEvery
                LastUsed = NewLastUsed
            End If
            Return RetVal
        End Function

        ' Service Management Functions.
        <DllImport("MEAIPC.DLL", CharSet:=CharSet.Ansi, EntryPoint:="POPRetreiverGet", ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function POPRetreiverGet(ByRef lpPOPRetreiver As IPOPRETREIVERTYPE) As Integer
        End Function
        ''' <summary>
        ''' Each native entry point takes the structure by reference and can overwrite its fields.
        ''' Its integer result goes straight back to the caller, and SetLastError lets
        ''' Marshal.GetLastWin32Error read the native error after a call.
        ''' </summary>
        <DllImport("MEAIPC.DLL", CharSet:=CharSet.Ansi, EntryPoint:="POPRetreiverFindFirst", ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function POPRetreiverFindFirst(ByRef lpPOPRetreiver As IPOPRETREIVERTYPE) As Integer
        End Function
        <DllImport("MEAIPC.DLL", CharSet:=CharSet.Ansi, EntryPoint:="POPRetreiverFindNext", ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function POPRetreiverFindNext(ByRef lpPOPRetreiver As IPOPRETREIVERTYPE) As Integer
        End Function
        <DllImport("MEAIPC.DLL", CharSet:=CharSet.Ansi, EntryPoint:="POPRetreiverAdd", ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function POPRetreiverAdd(ByRef lpPOPRetreiver As IPOPRETREIVERTYPE) As Integer
        End Function
        <DllImport("MEAIPC.DLL", CharSet:=CharSet.Ansi, EntryPoint:="POPRetreiverEdit", ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function POPRetreiverEdit(ByRef TargetPOPRetreiver As IPOPRETREIVERTYPE, ByRef NewPOPRetreiver As IPOPRETREIVERTYPE) As Integer
        End Function
        <DllImport("MEAIPC.DLL", CharSet:=CharSet.Ansi, EntryPoint:="POPRetreiverRemove", ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function POPRetreiverRemove(ByRef lpPOPRetreiver As IPOPRETREIVERTYPE) As Integer
        End Function
        ''' <summary>
        ''' VBByRefStr passes the string as a modifiable buffer, so any text the native side writes
        ''' is returned through the ByRef argument.
        ''' </summary>
        <DllImport("MEAIPC.DLL", CharSet:=CharSet.Ansi, EntryPoint:="SetCurrentHost", ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function SetCurrentHost(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef CurrentHost As String) As Integer
        End Function
    End Class

End Namespace
