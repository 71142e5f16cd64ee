' Represents one service by short name, display name and numeric status, and starts, stops,
' queries or enumerates services through one of two back ends. UseManagedProviders picks the
' managed Services provider, reached through ProviderAdapterBase's ProviderObject, only when the
' platform setting is not Unmanaged and Host is non-empty. Otherwise calls go to the native
' MEAISO.DLL functions, which read and write a fixed-size interop structure. Each native call
' first copies the properties into that structure, and the status and find calls copy the results
' back. Enumeration starts with FindFirstService and continues with FindNextService on the same
' instance.
Imports System.ServiceProcess
Imports CylaTia.Configuration.Providers
Imports CylaTia.Administration.Providers

Namespace Administration
    <System.CLSCompliant(True)> _
    Public Class Service : Inherits ProviderAdapterBase

        ''' <summary>
        ''' Layout passed by reference to the native functions; each name is marshalled as a fixed
        ''' 256-character buffer.
        ''' </summary>
        Private Structure ISERVICETYPE
            <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> _
            Public ShortName As String
            <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> _
            Public DisplayName As String
            Public Status As Integer
        End Structure

        Private Declare Function SetCurrentHost Lib "MEAISO.DLL" (ByVal CurrentHost As String) As Integer
        Private Declare Function MEServiceStart Lib "MEAISO.DLL" (ByRef Service As ISERVICETYPE) As Integer
        Private Declare Function MEServiceStop Lib "MEAISO.DLL" (ByRef Service As ISERVICETYPE) As Integer
        Private Declare Function MEServiceGetStatus Lib "MEAISO.DLL" (ByRef Service As ISERVICETYPE) As Integer
        Private Declare Function MEServiceFindFirst Lib "MEAISO.DLL" (ByRef Service As ISERVICETYPE) As Integer
        Private Declare Function MEServiceFindNext Lib "MEAISO.DLL" (ByRef Service As ISERVICETYPE) As Integer

        Private _ShortName As String = ""
        Private _DisplayName As String = ""
        Private _Host As String = ""
        ''' <summary>
        ''' -1 means no status has been read or set yet.
        ''' </summary>
        Private _Status As Integer = -1
        Private InteropStruct As ISERVICETYPE

        Public Property ShortName() As String
            Get
                Return _ShortName
            End Get
            Set(ByVal Value As String)
                ' A value of 256 characters or more becomes an empty string, because the
                ' 256-character interop field holds at most 255 characters plus the terminator.
                If (Value.Length >= 256) Then Value = ""
                _ShortName = Value
            End Set
        End Property
        Public Property DisplayName() As String
            Get
                Return _DisplayName
            End Get
            Set(ByVal Value As String)
                If (Value.Length >= 256) Then Value = ""
                _DisplayName = Value
            End Set
        End Property

        ''' <summary>
        ''' Under the Unmanaged platform the host is pushed into the native library at once. On the
        ''' managed path it is read only when ProviderInit first creates the provider, so a later
        ''' change does not reach an existing ProviderObject.
        ''' </summary>
        Public Property Host() As String
            Get
                Return _Host
            End Get
            Set(ByVal Value As String)
                _Host = Value
                If ProviderPlatform.GetValue = ProviderPlatform.ProviderTypes.Unmanaged Then
                    SetCurrentHost(_Host)
                End If
            End Set
        End Property
        Public Property Status() As Integer
            Get
                Return _Status
            End Get
            Set(ByVal Value As Integer)
                _Status = Value
            End Set
        End Property

        ''' <summary>
        ''' 4 is the value both start paths set after a successful start; 0 is set after a stop.
        ''' </summary>
        Public ReadOnly Property Running() As Boolean
            Get
                Return Status = 4
            End Get
        End Property
#Region " Shared Methods "
        ''' <summary>
        ''' Returns Nothing instead of throwing when the service does not exist or the name is
        ''' blank, so callers test for Nothing before use.
        ''' </summary>
        Public Shared Function GetServiceControllerIfExists(ByVal ServiceName As String) As ServiceController
            GetServiceControllerIfExists = Nothing
            Try

                GetServiceControllerIfExists = New System.ServiceProcess.ServiceController(ServiceName)

                ' If an invalid service name is specified, the above line will succeed but the service name won't match
                If GetServiceControllerIfExists.ServiceName <> ServiceName Then
                    GetServiceControllerIfExists = Nothing
                End If
            Catch ex As System.InvalidOperationException
                ' No such service
                GetServiceControllerIfExists = Nothing
            Catch ex As ArgumentException
                ' Occurs if the service name is null or if the service name consists only of white spaces.
                GetServiceControllerIfExists = Nothing
            End Try
        End Function
#End Region
#Region " Service Control Database Implementation "

        ''' <summary>
        ''' Creates the provider once, bound to Host at that moment; each managed method calls this
        ''' before using ProviderObject.
        ''' </summary>
        Public Overrides Sub ProviderInit()
            If (ProviderObject Is Nothing) Then
                ProviderObject = New CylaTia.Configuration.Providers.Services(Nothing, Host)
            End If
        End Sub

        ''' <summary>
        ''' Filters by ShortName only, and returns Nothing rather than an empty rule set when no
        ''' short name is set.
        ''' </summary>
        Private Function GetMatchingRules() As Configuration.AdapterBase.ColumnMatchingRules
            Dim Rules As New Configuration.AdapterBase.ColumnMatchingRules
            If Not String.IsNullOrEmpty(ShortName) Then Rules.AddRule(Configuration.Providers.Services.Columns.ShortName, ShortName, False, True, False)
            If Rules.Count = 0 Then Rules = Nothing
            Return Rules
        End Function
        Private Function GetColumnValues() As Configuration.AdapterBase.ColumnValues
            Try
                Dim Values As New Configuration.AdapterBase.ColumnValues
                Values.AddValue(Configuration.Providers.Services.Columns.ShortName, ShortName, False, True)
                Values.AddValue(Configuration.Providers.Services.Columns.DisplayName, DisplayName, False, True)
                Values.AddValue(Configuration.Providers.Services.Columns.Status, Status, False, True)
                Return Values
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Status is assigned from a string, so a non-numeric value throws and yields False after
        ''' both names have already been overwritten.
        ''' </summary>
        Private Function GetProperties() As Boolean
            GetProperties = True
            Try
                ShortName = ProviderObject.GetPropertyAsString(Configuration.Providers.Services.Columns.ShortName, "")
                DisplayName = ProviderObject.GetPropertyAsString(Configuration.Providers.Services.Columns.DisplayName, "")
                Status = ProviderObject.GetPropertyAsString(Configuration.Providers.Services.Columns.Status, "")
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Shallow copy: reference-typed fields are shared with the original, while the interop
        ''' structure, a value type, is copied.
        ''' </summary>
        Public Function Clone() As Service
            Return CType(Me.MemberwiseClone, Service)
        End Function
        ''' <summary>
        ''' Changes state by editing the Status column of the row whose short name matches, rather
        ''' than by calling a start or stop operation directly.
        ''' </summary>
        Private Function SetState(ByVal sServiceName As String, ByVal NewState As Configuration.Providers.Services.ServiceStates) As Boolean
            Try
                Dim Rules As New Configuration.AdapterBase.ColumnMatchingRules
                Dim Rule As New Configuration.AdapterBase.ColumnMatchingRule(Configuration.Providers.Services.Columns.ShortName, sServiceName, False, False)

                Dim Values As New Configuration.AdapterBase.ColumnValues
                Dim Value As New Configuration.AdapterBase.ColumnValue(Configuration.Providers.Services.Columns.Status, NewState)
                Values.Add(Value)

                Rules.Add(Rule)
                Return ProviderObject.Edit(Rules, Values, True)
            Catch ex As Exception
                Return False
            End Try
        End Function
#End Region
#Region " Service Control Interop Implementation "

        ''' <summary>
        ''' The native call returns 1 on success, which also sets Status to 4; any other return
        ''' value leaves Status unchanged.
        ''' </summary>
        Public Function StartService_UnManaged() As Long
            SetValuesInInteropStruct()
            StartService_UnManaged = MEServiceStart(InteropStruct)
            If StartService_UnManaged = 1 Then Status = 4
        End Function
        ''' <summary>
        ''' Returns 1 on success on either path. On the managed path any failure gives 0, while the
        ''' native path passes its return value through.
        ''' </summary>
        Public Function StartService() As Long
            StartService = 0
            If UseManagedProviders() Then
                ProviderInit()
                If SetState(ShortName, Configuration.Providers.Services.ServiceStates.Running) Then StartService = 1
                If StartService = 1 Then Status = 4
            Else
                StartService = StartService_UnManaged()
            End If

        End Function

        Public Function StopService_UnManaged() As Long
            SetValuesInInteropStruct()
            StopService_UnManaged = MEServiceStop(InteropStruct)
            If StopService_UnManaged = 1 Then Status = 0
        End Function
        ''' <summary>
        ''' A blank Host forces the native path even on a managed platform.
        ''' </summary>
        Private Function UseManagedProviders() As Boolean
            UseManagedProviders = (ProviderPlatform.GetValue() <> ProviderPlatform.ProviderTypes.Unmanaged)
            If UseManagedProviders AndAlso String.IsNullOrEmpty(Me.Host) Then UseManagedProviders = False

        End Function
        Public Function StopService() As Long
            StopService = 0
            If UseManagedProviders() Then
                ProviderInit()
                If SetState(ShortName, Configuration.Providers.Services.ServiceStates.Stopped) Then StopService = 1
                If StopService = 1 Then Status = 0
            Else
                StopService = StopService_UnManaged()
            End If
        End Function
        ''' <summary>
        ''' Unlike start and stop, copies the names and status back from the structure, so the
        ''' properties show what the native call wrote.
        ''' </summary>
        Public Function GetServiceStatus_UnManaged() As Long
            SetValuesInInteropStruct()
            GetServiceStatus_UnManaged = MEServiceGetStatus(InteropStruct)
            GetValuesFromInteropStruct()
        End Function
        ''' <summary>
        ''' On the managed path, returns 1 and loads the first matching row, or 0 if none matches,
        ''' and closes the query connection afterwards.
        ''' </summary>
        Public Function GetServiceStatus() As Long
            If UseManagedProviders() Then
                ProviderInit()
                If ProviderObject.GetFirst(GetMatchingRules) Then
                    GetProperties()
                    GetServiceStatus = 1
                Else
                    GetServiceStatus = 0
                End If
                ProviderObject.QueryConnectionClose()
            Else
                GetServiceStatus = GetServiceStatus_UnManaged()
            End If
        End Function
        Public Function FindFirstService_UnManaged() As Long
            SetValuesInInteropStruct()
            FindFirstService_UnManaged = MEServiceFindFirst(InteropStruct)
            GetValuesFromInteropStruct()
        End Function
        ''' <summary>
        ''' Leaves the provider query open, unlike GetServiceStatus, so FindNextService can continue
        ''' from it; ProviderInit keeps the same ProviderObject between the calls.
        ''' </summary>
        Public Function FindFirstService() As Long
            If UseManagedProviders() Then
                ProviderInit()
                If ProviderObject.FindFirst(GetMatchingRules) Then
                    GetProperties()
                    FindFirstService = 1
                Else
                    FindFirstService = 0
                End If
            Else
                FindFirstService = FindFirstService_UnManaged()
            End If
        End Function

        Public Function FindNextService_UnManaged() As Long
            SetValuesInInteropStruct()
            FindNextService_UnManaged = MEServiceFindNext(InteropStruct)
            GetValuesFromInteropStruct()
        End Function
        ''' <summary>
        ''' Returns 1 and loads the next service's properties, or 0 when the provider has no next
        ''' row.
        ''' </summary>
        Public Function FindNextService() As Long
            If UseManagedProviders() Then
                ProviderInit()
                If ProviderObject.FindNext() Then
                    GetProperties()
                    FindNextService = 1
                Else
                    FindNextService = 0
                End If
            Else
                FindNextService = FindNextService_UnManaged()
            End If
        End Function

        ''' <summary>
        ''' Runs before every native call so the library sees the current property values.
        ''' </summary>
        Private Sub SetValuesInInteropStruct()
            InteropStruct.ShortName = modLibrary.CString(ShortName)
            InteropStruct.DisplayName = modLibrary.CString(DisplayName)
            InteropStruct.Status = Status
        End Sub
        Private Sub GetValuesFromInteropStruct()
            ShortName = modLibrary.NonCString(InteropStruct.ShortName)
            DisplayName = modLibrary.NonCString(InteropStruct.DisplayName)
            Status = InteropStruct.Status
        End Sub
#End Region
    End Class
End Namespace
