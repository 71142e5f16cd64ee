' Represents one server entry (address, port, display name and status) and carries out get, find,
' add, edit and remove on it. Each call chooses between a configuration provider object and native
' calls, which are used when the provider platform reports PLATFORM_LINUX. The public properties
' are both the query filter and the result. Each operation reads them, and find, get, add and
' remove write the record back into them. Enumeration is FindFirstServer followed by
' FindNextServer until it stops returning success. Exceptions on the native path become
' RETVAL_ERROR.
Imports System.Runtime.InteropServices
Imports CylaTia.Configuration
Imports CylaTia.Administration.Providers
Namespace Administration
<ClsCompliant(True)> Public Class Server
    Inherits ProviderAdapterBase
    ''' <summary>
    ''' Each native call receives the structure by reference so the library can fill in the found or
    ''' stored record. Its integer result becomes the method's return code unchanged.
    ''' </summary>
    Private Declare Function ServerGet Lib "MEAISV.DLL" (ByRef lpServer As ISERVERTYPE) As Integer
    Private Declare Function ServerFindFirst Lib "MEAISV.DLL" (ByRef lpServer As ISERVERTYPE) As Integer
    Private Declare Function ServerFindNext Lib "MEAISV.DLL" (ByRef lpServer As ISERVERTYPE) As Integer
    Private Declare Function ServerAdd Lib "MEAISV.DLL" (ByRef lpServer As ISERVERTYPE) As Integer
    Private Declare Function ServerEdit Lib "MEAISV.DLL" (ByRef TargetServer As ISERVERTYPE, ByRef NewServer As ISERVERTYPE) As Integer
    Private Declare Function ServerRemove Lib "MEAISV.DLL" (ByRef lpServer As ISERVERTYPE) As Integer
    Private Declare Function SetCurrentHost Lib "MEAISV.DLL" (ByVal CurrentHost As String) As Integer

    ''' <summary>
    ''' Native layout: Address and DisplayName are inline 64-character buffers, so longer values are
    ''' cut when marshalled. Port and Status travel as 32-bit integers, while the matching
    ''' properties are Long.
    ''' </summary>
    Private Structure ISERVERTYPE
        <VBFixedString(64), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Public Address As String
        Public Port As Integer
        <VBFixedString(64), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Public DisplayName As String
        Public Status As Integer
    End Structure

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates the provider lazily, once, for the Host set at that moment; the first constructor
    ''' argument is passed as Nothing.
    ''' </summary>
    Public Overrides Sub ProviderInit()
        If (ProviderObject Is Nothing) = True Then
            ProviderObject = New Configuration.Providers.Server(Nothing, Host)
        End If
    End Sub

    ''' <summary>
    ''' Address and DisplayName become rules only when non-empty, and Status only when it is not -1.
    ''' Port is never part of the filter. With nothing set the result is Nothing. For example,
    ''' Address "mail1", DisplayName "" and Status -1 give a single Address rule.
    ''' </summary>
    Private Function GetMatchingRules() As AdapterBase.ColumnMatchingRules
        Dim Rules As AdapterBase.ColumnMatchingRules

        Rules = New AdapterBase.ColumnMatchingRules
        If (String.IsNullOrEmpty(Address) = False) Then
            Rules.AddRule(Configuration.Providers.Server.ServerProviderColumns.Address, Address, False, True, False)
        End If
        If (String.IsNullOrEmpty(DisplayName) = False) Then
            Rules.AddRule(Configuration.Providers.Server.ServerProviderColumns.DisplayName, DisplayName, False, True, False)
        End If
        If (Status <> -1) Then
            Rules.AddRule(Configuration.Providers.Server.ServerProviderColumns.Status, Status, False, True)
        End If
        If (Rules.Count = 0) Then
            Rules = Nothing
        End If
        Return Rules
    End Function

    ''' <summary>
    ''' Unlike the filter, this always writes all four columns, Port included. If adding a value
    ''' throws, Nothing is returned, and AddServer passes that to the provider.
    ''' </summary>
    Private Function GetColumnValues() As Configuration.AdapterBase.ColumnValues
        Dim vals As AdapterBase.ColumnValues

        Try
            vals = New AdapterBase.ColumnValues
            vals.AddValue(Configuration.Providers.Server.ServerProviderColumns.Address, Address, False, True)
            vals.AddValue(Configuration.Providers.Server.ServerProviderColumns.DisplayName, DisplayName, False, True)
            vals.AddValue(Configuration.Providers.Server.ServerProviderColumns.Status, Status, False, True)
            vals.AddValue(Configuration.Providers.Server.ServerProviderColumns.Port, Port, False, True)
        Catch e As Exception
            Return Nothing
        End Try
        Return vals
    End Function

    ''' <summary>
    ''' Loads the provider's current row, with 8088 as the fallback port. If any read or conversion
    ''' throws, it returns False with the earlier properties already overwritten; the methods below
    ''' do not check the result.
    ''' </summary>
    Private Function GetProperties() As Boolean
        GetProperties = True

        Try
            Address = ProviderObject.GetPropertyAsString(Configuration.Providers.Server.ServerProviderColumns.Address, "")
            DisplayName = ProviderObject.GetPropertyAsString(Configuration.Providers.Server.ServerProviderColumns.DisplayName, "")
            Port = ProviderObject.GetPropertyAsInteger(Configuration.Providers.Server.ServerProviderColumns.Port, 8088)
            Status = ProviderObject.GetPropertyAsString(Configuration.Providers.Server.ServerProviderColumns.Status, "")
        Catch e As Exception
            GetProperties = False
        End Try
    End Function

    ''' <summary>
    ''' The initial RETVAL_ERROR stays as the result if the native call throws. On any platform but
    ''' PLATFORM_LINUX, nothing is done and success is returned.
    ''' </summary>
    Public Function SetHost() As Integer
        SetHost = RETVAL_ERROR
        If (ProviderPlatform.GetValue() <> PLATFORMS.PLATFORM_LINUX) Then Return RETVAL_SUCCESS
        Try
            SetHost = SetCurrentHost(Host)
        Catch e As Exception
            SetHost = RETVAL_ERROR
        End Try
    End Function
    ''' <summary>
    ''' Shallow copy that shares strings and the provider reference with the original.
    ''' </summary>
    Public Function Clone() As Server
        Return CType(Me.MemberwiseClone, Server)
    End Function

    ''' <summary>
    ''' Provider path: match on the current properties and load the first result. Native path: send
    ''' the properties as the filter and copy back whatever the library wrote, whatever the return
    ''' code. An exception, such as the library not being found, returns RETVAL_ERROR.
    ''' </summary>
    Public Function FindFirstServer() As Integer
        If (ProviderPlatform.GetValue() <> PLATFORMS.PLATFORM_LINUX) Then
            ProviderInit()
            If (ProviderObject.FindFirst(GetMatchingRules())) Then
                GetProperties()
                Return RETVAL_SUCCESS
            Else
                Return RETVAL_ERROR
            End If
        Else
            Dim Data As ISERVERTYPE
            Try
                Data.Address = Address
                Data.Port = Port
                Data.Status = Status
                Data.DisplayName = DisplayName
                FindFirstServer = ServerFindFirst(Data)
                Address = Data.Address
                Port = Data.Port
                Status = Data.Status
                DisplayName = Data.DisplayName
            Catch e As Exception
                Return RETVAL_ERROR
            End Try
        End If
    End Function

    ''' <summary>
    ''' Continues from FindFirstServer on the same object; the provider path passes no rules. The
    ''' native path resends the current properties, so whatever the previous step left in them goes
    ''' in as the filter.
    ''' </summary>
    Public Function FindNextServer() As Integer
        If (ProviderPlatform.GetValue() <> PLATFORMS.PLATFORM_LINUX) Then
            ProviderInit()
            If (ProviderObject.FindNext()) Then
                GetProperties()
                Return RETVAL_SUCCESS
            Else
                Return RETVAL_ERROR
            End If
        Else
            Dim Data As ISERVERTYPE
            Try
                Data.Address = Address
                Data.Port = Port
                Data.Status = Status
                Data.DisplayName = DisplayName
                FindNextServer = ServerFindNext(Data)
                Address = Data.Address
                Status = Data.Status
                Port = Data.Port
                DisplayName = Data.DisplayName
            Catch e As Exception
                Return RETVAL_ERROR
            End Try
        End If
    End Function

    ''' <summary>
    ''' The provider receives all four columns from GetColumnValues. The native path sends the
    ''' properties and copies the stored record back.
    ''' </summary>
    Public Function AddServer() As Integer
        If (ProviderPlatform.GetValue <> PLATFORMS.PLATFORM_LINUX) Then
            ProviderInit()
            If (ProviderObject.Add(GetColumnValues(), True)) Then
                Return RETVAL_SUCCESS
            Else
                Return RETVAL_ERROR
            End If
        Else
            Dim Data As ISERVERTYPE
            Try
                Data.Address = Address
                Data.Port = Port
                Data.Status = Status
                Data.DisplayName = DisplayName
                AddServer = ServerAdd(Data)
                Address = Data.Address
                Port = Data.Port
                Status = Data.Status
                DisplayName = Data.DisplayName
            Catch e As Exception
                Return RETVAL_ERROR
            End Try
        End If
    End Function

    ''' <summary>
    ''' Closes the provider's query connection after the lookup, whether or not a row matched; the
    ''' Find methods leave it open.
    ''' </summary>
    Public Function GetServer() As Integer
        If (ProviderPlatform.GetValue() <> PLATFORMS.PLATFORM_LINUX) Then
            ProviderInit()
            If (ProviderObject.GetFirst(GetMatchingRules())) Then
                GetProperties()
                GetServer = RETVAL_SUCCESS
            Else
                GetServer = RETVAL_ERROR
            End If
            ProviderObject.QueryConnectionClose()
        Else
            Dim Data As ISERVERTYPE
            Try
                Data.Address = Address
                Data.Port = Port
                Data.Status = Status
                Data.DisplayName = DisplayName
                GetServer = ServerGet(Data)
                Address = Data.Address
                Status = Data.Status
                Port = Data.Port
                DisplayName = Data.DisplayName
            Catch e As Exception
                Return RETVAL_ERROR
            End Try
        End If
    End Function

    ''' <summary>
    ''' Rows to delete are those matching the current properties; Port plays no part in the match.
    ''' </summary>
    Public Function RemoveServer() As Integer
        If (ProviderPlatform.GetValue <> PLATFORMS.PLATFORM_LINUX) Then
            ProviderInit()
            If (ProviderObject.Delete(GetMatchingRules(), False, True)) Then
                Return RETVAL_SUCCESS
            Else
                Return RETVAL_ERROR
            End If
        Else
            Dim Data As ISERVERTYPE

            Try
                Data.Address = Address
                Data.Port = Port
                Data.Status = Status
                Data.DisplayName = DisplayName
                RemoveServer = ServerRemove(Data)
                Address = Data.Address
                Port = Data.Port
                Status = Data.Status
                DisplayName = Data.DisplayName
            Catch e As Exception
                Return RETVAL_ERROR
            End Try
        End If
    End Function

    ''' <summary>
    ''' On the provider path, an empty address or display name and a status of -1 are left out of
    ''' the update. On the native path, the new values go as a second structure alongside the
    ''' current record. On RETVAL_SUCCESS, all four properties take the passed values as given.
    ''' </summary>
    Public Function EditServer(ByVal NewAddress As String, ByVal NewPort As Long, ByVal NewStatus As Long, ByVal NewDisplayName As String) As Integer
        Dim vals As Configuration.AdapterBase.ColumnValues
        Dim Data As ISERVERTYPE

        If (ProviderPlatform.GetValue() <> PLATFORMS.PLATFORM_LINUX) Then
            ProviderInit()
            vals = New AdapterBase.ColumnValues
            If (String.IsNullOrEmpty(NewAddress) = False) Then
                vals.AddValue(Configuration.Providers.Server.ServerProviderColumns.Address, NewAddress, False, True)
            End If
            If (String.IsNullOrEmpty(NewPort) = False) Then
                vals.AddValue(Configuration.Providers.Server.ServerProviderColumns.Port, NewPort, False, True)
            End If
            If (String.IsNullOrEmpty(NewDisplayName) = False) Then
                vals.AddValue(Configuration.Providers.Server.ServerProviderColumns.DisplayName, NewDisplayName, False, True)
            End If
            If (NewStatus <> -1) Then
                vals.AddValue(Configuration.Providers.Server.ServerProviderColumns.Status, NewStatus, False, True)
            End If
            If (ProviderObject.Edit(GetMatchingRules(), vals, True)) Then
                EditServer = RETVAL_SUCCESS
            Else
                EditServer = RETVAL_ERROR
            End If
        Else
            Try
                Data.Address = Address
                Data.Port = Port
                Data.Status = Status
                Data.DisplayName = DisplayName
                EditServer = ServerEdit(Data, New ISERVERTYPE() With {.Address = NewAddress, .Port = NewPort, .Status = NewStatus, .DisplayName = NewDisplayName})
            Catch e As Exception
                Return RETVAL_ERROR
            End Try
        End If

        ' Local state follows the edit only on success, so after a failure the properties still
        ' describe the record that was targeted.
        If (EditServer = RETVAL_SUCCESS) Then
            Address = NewAddress
            Port = NewPort
            Status = NewStatus
            DisplayName = NewDisplayName
        End If
    End Function

    ''' <summary>
    ''' Reports success without querying anything.
    ''' </summary>
    Public Function GetStatus() As Integer
        GetStatus = RETVAL_SUCCESS
    End Function

    ''' <summary>
    ''' When these properties serve as a filter, an empty string or a Status of -1 means any value.
    ''' Host picks the target for the provider and for SetHost.
    ''' </summary>
    Public Property Address() As String
    Public Property Port() As Long
    Public Property Status() As Long
    Public Property DisplayName() As String
    Public Property Host() As String
End Class
End Namespace
