Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports CylaTia.Administration.Providers
Imports System.Diagnostics.CodeAnalysis
Imports System.IO

Namespace Administration
''' <summary>
''' SMTPAccess class
''' </summary>
<CLSCompliant(True)> _
Public Class SMTPAccess
    Inherits CylaTia.Administration.Providers.ProviderAdapterBase

#Region "API calls"
    ''' <summary>
    ''' API call for SMTPAccessAdd
    ''' </summary>
    ''' <param name="SMTPAccess">SMTP Access entry</param>
    ''' <returns>integer</returns>
    ''' <remarks>0 - error, 1 - native success, 2 - Exchange Success </remarks>
    Private Declare Function SMTPAccessAdd Lib "MEAISM.DLL" (ByRef SMTPAccess As ISMTPACCESSTYPE) As Integer

    ''' <summary>
    ''' API call for SMTPAccessGet
    ''' </summary>
    ''' <param name="SMTPAccessCriteria">SMTPAccess record to get (only AddressMask is used in matching)</param>
    ''' <returns>integer</returns>
    ''' <remarks>0 - error, 1 - native success, 2 - Exchange Success </remarks>
    Private Declare Function SMTPAccessGet Lib "MEAISM.DLL" (ByRef SMTPAccessCriteria As ISMTPACCESSTYPE) As Integer

    ''' <summary>
    ''' API call for SMTPAccessEdit
    ''' </summary>
    ''' <param name="SMTPAccessCriteria">Criteria for matching entry to modify</param>
    ''' <param name="SMTPAccessData">New values for matched records</param>
    ''' <returns>integer</returns>
    ''' <remarks>0 - error, 1 - native success, 2 - Exchange Success </remarks>
    Private Declare Function SMTPAccessEdit Lib "MEAISM.DLL" (ByRef SMTPAccessCriteria As ISMTPACCESSTYPE, ByRef SMTPAccessData As ISMTPACCESSTYPE) As Integer

    ''' <summary>
    ''' API call for SMTPAccessRemove
    ''' </summary>
    ''' <param name="SMTPAccess">record to remove</param>
    ''' <returns>integer</returns>
    ''' <remarks>0 - error, 1 - native success, 2 - Exchange Success </remarks>
    Private Declare Function SMTPAccessRemove Lib "MEAISM.DLL" (ByRef SMTPAccess As ISMTPACCESSTYPE) As Integer

    ''' <summary>
    ''' API call for SMTPAccessFindFirst
    ''' </summary>
    ''' <param name="SMTPAccess">Mask to match records against</param>
    ''' <returns>integer</returns>
    ''' <remarks>0 - error, 1 - native success, 2 - Exchange Success </remarks>
    Private Declare Function SMTPAccessFindFirst Lib "MEAISM.DLL" (ByRef SMTPAccess As ISMTPACCESSTYPE) As Integer

    ''' <summary>
    ''' API call for SMTPAccessFindNext
    ''' </summary>
    ''' <param name="SMTPAccess">Record information</param>
    ''' <returns>integer</returns>
    ''' <remarks>0 - error, 1 - native success, 2 - Exchange Success </remarks>
    Private Declare Function SMTPAccessFindNext Lib "MEAISM.DLL" (ByRef SMTPAccess As ISMTPACCESSTYPE) As Integer

    ''' <summary>
    ''' Sets the current host in native code.  
    ''' </summary>
    ''' <param name="CurrentHost">Host name</param>
    ''' <returns>0 - error, 1 - success, 2 - success in Exchange directory</returns>
    Private Declare Function SetCurrentHost Lib "MEAISM.DLL" (ByRef CurrentHost As String) As Integer

#End Region

#Region "API structures"
    ''' <summary>
    ''' Field order, types and sizes must match the native structure. The ByValTStr fields are fixed
    ''' ANSI buffers of 512, 128 and 64 characters, and longer strings are cut off when marshalled.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> _
    Private Structure ISMTPACCESSTYPE
        ''' <summary>
        ''' Mode and Status are Integer here but Long on the class, so copying a Long outside the
        ''' Integer range into them throws OverflowException.
        ''' </summary>
        Public Mode As Integer
        <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=512), VBFixedString(512)> Public AddressMask As String
        Public Status As Integer
        <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=128), VBFixedString(128)> Public Account As String
        <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=64), VBFixedString(64)> Public Right As String
    End Structure

#End Region

#Region "Private member variables"

    ''' <summary>
    ''' access mode
    ''' </summary>
    Private ModeVal As Long

    ''' <summary>
    ''' Address mask
    ''' </summary>
    Private AddressMaskVal As String

    ''' <summary>
    ''' Access status
    ''' </summary>
    Private StatusVal As Long

    ''' <summary>
    ''' Account
    ''' </summary>
    Private AccountVal As String

    ''' <summary>
    ''' Right
    ''' </summary>
    Private RightVal As String

    ''' <summary>
    ''' Host
    ''' </summary>
    Private HostVal As String

#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The provider is built once with the Mode and Host current at that moment. Changing either
    ''' later does not reach an existing provider object.
    ''' </summary>
    Public Overrides Sub ProviderInit()
        If Me.ProviderObject Is Nothing Then
            Me.ProviderObject = New CylaTia.Configuration.Providers.SMTPAccess(Me.ModeVal, Me.Host)
        End If
    End Sub

    ''' <summary>
    ''' Empty strings and -1 mean any value, so only fields that are set become rules. With no rules
    ''' at all, Nothing is returned instead of an empty collection.
    ''' </summary>
    Private Function GetMatchingRules() As CylaTia.Configuration.AdapterBase.ColumnMatchingRules
        Dim matchingRules As New CylaTia.Configuration.AdapterBase.ColumnMatchingRules
        If Not String.IsNullOrEmpty(Me.Account) Then
            matchingRules.AddRule(CylaTia.Configuration.Providers.SMTPAccess.ColumnNames.Account, Me.Account, False, True, False)
        End If

        If Not String.IsNullOrEmpty(Me.Right) Then
            matchingRules.AddRule(CylaTia.Configuration.Providers.SMTPAccess.ColumnNames.Right, Me.Right, False, True, False)
        End If


        If Not String.IsNullOrEmpty(Me.AddressMask) Then
            matchingRules.AddRule(CylaTia.Configuration.Providers.SMTPAccess.ColumnNames.AddressMask, Me.AddressMask, False, True, False)
        End If

        If Me.Mode <> -1 Then
            matchingRules.AddRule(CylaTia.Configuration.Providers.SMTPAccess.ColumnNames.Mode, Me.Mode, False, True)
        End If

        If Me.Status <> -1 Then
            matchingRules.AddRule(CylaTia.Configuration.Providers.SMTPAccess.ColumnNames.Status, Me.Status, False, True)
        End If

        If matchingRules.Count = 0 Then
            matchingRules = Nothing
        End If

        Return matchingRules
    End Function

    ''' <summary>
    ''' Unlike the matching rules, every column is written here, including empty strings and -1.
    ''' </summary>
    Private Function GetColumnValues() As CylaTia.Configuration.AdapterBase.ColumnValues
        Dim colvals As CylaTia.Configuration.AdapterBase.ColumnValues
        Try
            colvals = New CylaTia.Configuration.AdapterBase.ColumnValues
            colvals.AddValue(CylaTia.Configuration.Providers.SMTPAccess.ColumnNames.Account, Me.Account, False, True)
            colvals.AddValue(CylaTia.Configuration.Providers.SMTPAccess.ColumnNames.AddressMask, Me.AddressMask, False, True)
            colvals.AddValue(CylaTia.Configuration.Providers.SMTPAccess.ColumnNames.Right, Me.Right, False, True)
            colvals.AddValue(CylaTia.Configuration.Providers.SMTPAccess.ColumnNames.Mode, Me.Mode, False, True)
            colvals.AddValue(CylaTia.Configuration.Providers.SMTPAccess.ColumnNames.Status, Me.Status, False, True)

        Catch ex As Exception
            colvals = Nothing           'any errors result in return value of nothing
        End Try
        Return colvals

    End Function

    ''' <summary>
    ''' Mode and Status are converted implicitly from the returned string, so an empty value throws
    ''' and the result is False. Fields assigned before the failing one keep their new values.
    ''' </summary>
    Private Function GetProperties() As Boolean
        GetProperties = True            'true until an error
        Try
            Me.Account = Me.ProviderObject.GetPropertyAsString(CylaTia.Configuration.Providers.SMTPAccess.ColumnNames.Account, "")
            Me.AddressMask = Me.ProviderObject.GetPropertyAsString(CylaTia.Configuration.Providers.SMTPAccess.ColumnNames.AddressMask, "")
            Me.Right = Me.ProviderObject.GetPropertyAsString(CylaTia.Configuration.Providers.SMTPAccess.ColumnNames.Right, "")
            Me.Mode = Me.ProviderObject.GetPropertyAsString(CylaTia.Configuration.Providers.SMTPAccess.ColumnNames.Mode, "")
            Me.Status = Me.ProviderObject.GetPropertyAsString(CylaTia.Configuration.Providers.SMTPAccess.ColumnNames.Status, "")

        Catch ex As Exception
            GetProperties = False       'any errors result in false
        End Try
    End Function

    ''' <summary>
    ''' API call; sets the host in native code (Currently only supports native code)
    ''' </summary>
    ''' <returns>0 - error, 1 - success, 2 - success in Exchange directory</returns>
    Public Function SetHost() As Integer
        ' Outside native mode the host reaches the provider through its constructor in
        ' ProviderInit, so nothing is sent here.
        If (ProviderPlatform.GetValue() <> Configuration.ProviderBase.ProviderMode.Native) Then
            Return CylaTia.Administration.Providers.ProviderAdapterBase.Result_Success
        Else
            Return SetCurrentHost(Me.Host)
        End If
    End Function

    ''' <summary>
    ''' MemberwiseClone is shallow: reference fields, including any provider object already created,
    ''' are shared with the original.
    ''' </summary>
    Public Function Clone() As SMTPAccess
        Return DirectCast(MemberwiseClone(), SMTPAccess)
    End Function

    ''' <summary>
    ''' API call to add an access entry
    ''' </summary>
    ''' <returns>0 - error, 1 - success, 2 - success in Exchange directory</returns>
    Public Function AddAccess() As Integer
        ' Each operation checks ProviderPlatform. Native mode passes the structure to MEAISM.DLL
        ' and returns its code unchanged; any other mode goes through the provider object and
        ' returns only Result_Success or Result_Failure.
        If (ProviderPlatform.GetValue() <> Configuration.ProviderBase.ProviderMode.Native) Then
            Me.ProviderInit()
            If (Me.ProviderObject.Add(Me.GetColumnValues(), True)) Then
                Return Result_Success
            End If
            Return Result_Failure
        End If

        Dim SMTPAccess As New ISMTPACCESSTYPE
        SMTPAccess.Account = Me.Account
        SMTPAccess.AddressMask = Me.AddressMask
        SMTPAccess.Right = Me.Right
        SMTPAccess.Mode = Me.Mode
        SMTPAccess.Status = Me.Status

        ' The DLL takes the structure by reference and may rewrite it, so the properties are
        ' refreshed from it after the call.
        AddAccess = SMTPAccessAdd(SMTPAccess)
        Me.Account = SMTPAccess.Account
        Me.AddressMask = SMTPAccess.AddressMask
        Me.Right = SMTPAccess.Right
        Me.Mode = SMTPAccess.Mode
        Me.Status = SMTPAccess.Status

    End Function

    ''' <summary>
    ''' API call to get an access entry based on current values
    ''' </summary>
    ''' <returns>0 - error, 1 - success, 2 - success in Exchange directory</returns>
    Public Function GetAccess() As Integer
        'Get the Access with mType, mMode
        If (ProviderPlatform.GetValue() <> Configuration.ProviderBase.ProviderMode.Native) Then
            Me.ProviderInit()
            If (Me.ProviderObject.GetFirst(Me.GetMatchingRules)) Then
                Me.GetProperties()
                GetAccess = Result_Success
            Else
                GetAccess = Result_Failure
            End If
            ' Only one record is read, so the query connection is closed here. FindFirstAccess
            ' instead leaves it open for FindNextAccess.
            Me.ProviderObject.QueryConnectionClose()
            Exit Function
        End If

        Dim SMTPAccess As New ISMTPACCESSTYPE
        SMTPAccess.Account = Me.Account
        SMTPAccess.AddressMask = Me.AddressMask
        SMTPAccess.Right = Me.Right
        SMTPAccess.Mode = Me.Mode
        SMTPAccess.Status = Me.Status

        GetAccess = SMTPAccessGet(SMTPAccess)
        Me.Account = SMTPAccess.Account
        Me.AddressMask = SMTPAccess.AddressMask
        Me.Right = SMTPAccess.Right
        Me.Mode = SMTPAccess.Mode
        Me.Status = SMTPAccess.Status
    End Function

    ''' <summary>
    ''' API call to edit an access entry.  
    ''' </summary>
    ''' <returns>0 - error, 1 - success, 2 - success in Exchange directory</returns>
    Public Function EditAccess(ByVal NewMode As Long, ByVal NewAddressMask As String, ByVal NewStatus As Long, _
                                ByVal NewAccount As String, ByVal NewRight As String) As Integer
        ' Rename an access
        If (ProviderPlatform.GetValue() <> Configuration.ProviderBase.ProviderMode.Native) Then
            Me.ProviderInit()

            Dim colValues As New CylaTia.Configuration.AdapterBase.ColumnValues

            ' In provider mode an empty string or -1 leaves that column unchanged.
            If Not String.IsNullOrEmpty(NewAccount) Then
                colValues.AddValue(CylaTia.Configuration.Providers.SMTPAccess.ColumnNames.Account, NewAccount, False, True)
            End If

            If NewMode <> -1 Then
                colValues.AddValue(CylaTia.Configuration.Providers.SMTPAccess.ColumnNames.Mode, NewMode, False, True)
            End If

            If Not String.IsNullOrEmpty(NewAddressMask) Then
                colValues.AddValue(CylaTia.Configuration.Providers.SMTPAccess.ColumnNames.AddressMask, NewAddressMask, False, True)
            End If

            If Not String.IsNullOrEmpty(NewRight) Then
                colValues.AddValue(CylaTia.Configuration.Providers.SMTPAccess.ColumnNames.Right, NewRight, False, True)
            End If

            If NewStatus <> -1 Then
                colValues.AddValue(CylaTia.Configuration.Providers.SMTPAccess.ColumnNames.Status, NewStatus, False, True)
            End If

            If (Me.ProviderObject.Edit(Me.GetMatchingRules(), colValues, True)) Then
                EditAccess = Result_Success
            Else
                EditAccess = Result_Failure
            End If
        Else
            Dim SMTPAccessCriteria As New ISMTPACCESSTYPE
            SMTPAccessCriteria.Account = Me.Account
            SMTPAccessCriteria.AddressMask = Me.AddressMask
            SMTPAccessCriteria.Right = Me.Right
            SMTPAccessCriteria.Mode = Me.Mode
            SMTPAccessCriteria.Status = Me.Status

            Dim SMTPAccess As New ISMTPACCESSTYPE
            ' Native mode passes every new value as given, including empty strings and -1.
            SMTPAccess.Account = NewAccount
            SMTPAccess.AddressMask = NewAddressMask
            SMTPAccess.Right = NewRight
            SMTPAccess.Mode = NewMode
            SMTPAccess.Status = NewStatus

            EditAccess = SMTPAccessEdit(SMTPAccessCriteria, SMTPAccess)
        End If

        ' The properties take the arguments as given. After a provider edit that skipped a column,
        ' the property holds the empty or -1 argument, not the stored value. Any other result
        ' leaves the properties unchanged.
        If EditAccess = Result_Success Then
            Me.Account = NewAccount
            Me.AddressMask = NewAddressMask
            Me.Right = NewRight
            Me.Mode = NewMode
            Me.Status = NewStatus
        End If
    End Function

    ''' <summary>
    ''' API to remove the access number
    ''' </summary>
    ''' <returns>0 - error, 1 - success, 2 - success in Exchange directory</returns>
    Public Function RemoveAccess() As Integer
        ' Removes a specified address
        If (ProviderPlatform.GetValue() <> Configuration.ProviderBase.ProviderMode.Native) Then
            Me.ProviderInit()

            ' Only the properties that are set select the entries to delete, through
            ' GetMatchingRules.
            If (Me.ProviderObject.Delete(Me.GetMatchingRules(), False, True)) Then
                Return Result_Success
            End If
            Return Result_Failure
        End If


        Dim SMTPAccess As New ISMTPACCESSTYPE
        SMTPAccess.Account = Me.Account
        SMTPAccess.AddressMask = Me.AddressMask
        SMTPAccess.Right = Me.Right
        SMTPAccess.Mode = Me.Mode
        SMTPAccess.Status = Me.Status
        RemoveAccess = SMTPAccessRemove(SMTPAccess)
        Me.Account = SMTPAccess.Account
        Me.AddressMask = SMTPAccess.AddressMask
        Me.Right = SMTPAccess.Right
        Me.Mode = SMTPAccess.Mode
        Me.Status = SMTPAccess.Status

    End Function

    ''' <summary>
    ''' API call to find the first access entry
    ''' </summary>
    ''' <returns>0 - error, 1 - success, 2 - success in Exchange directory</returns>
    Public Function FindFirstAccess() As Integer
        ' Finds the first address associated with the present settings
        If (ProviderPlatform.GetValue() <> Configuration.ProviderBase.ProviderMode.Native) Then
            Me.ProviderInit()
            ' The provider search stays open so FindNextAccess can continue it, and GetAccessList
            ' ends it with FindClose.
            If (Me.ProviderObject.FindFirst(Me.GetMatchingRules)) Then
                Me.GetProperties()
                FindFirstAccess = Result_Success
            Else
                FindFirstAccess = Result_Failure
            End If
            Exit Function
        End If


        Dim SMTPAccess As New ISMTPACCESSTYPE
        SMTPAccess.Account = Me.Account
        SMTPAccess.AddressMask = Me.AddressMask
        SMTPAccess.Right = Me.Right
        SMTPAccess.Mode = Me.Mode
        SMTPAccess.Status = Me.Status
        FindFirstAccess = SMTPAccessFindFirst(SMTPAccess)
        Me.Account = SMTPAccess.Account
        Me.AddressMask = SMTPAccess.AddressMask
        Me.Right = SMTPAccess.Right
        Me.Mode = SMTPAccess.Mode
        Me.Status = SMTPAccess.Status

    End Function

    ''' <summary>
    ''' API call to find the next access entry
    ''' </summary>
    ''' <returns>0 - error, 1 - success, 2 - success in Exchange directory</returns>
    Public Function FindNextAccess() As Integer
        ' Finds the next address associated with the present settings
        If (ProviderPlatform.GetValue() <> Configuration.ProviderBase.ProviderMode.Native) Then
            Me.ProviderInit()
            ' In provider mode the next record comes from the open search, and the current
            ' properties are not used as criteria.
            If (Me.ProviderObject.FindNext()) Then
                Me.GetProperties()
                FindNextAccess = Result_Success
            Else
                FindNextAccess = Result_Failure
            End If
            Exit Function
        End If

        Dim SMTPAccess As New ISMTPACCESSTYPE
        SMTPAccess.Account = Me.Account
        SMTPAccess.AddressMask = Me.AddressMask
        SMTPAccess.Right = Me.Right
        SMTPAccess.Mode = Me.Mode
        SMTPAccess.Status = Me.Status
        ' Native mode sends the current properties as criteria on every call, so they must still
        ' hold the search values rather than the last record found.
        FindNextAccess = SMTPAccessFindNext(SMTPAccess)
        Me.Account = SMTPAccess.Account
        Me.AddressMask = SMTPAccess.AddressMask
        Me.Right = SMTPAccess.Right
        Me.Mode = SMTPAccess.Mode
        Me.Status = SMTPAccess.Status

    End Function

    ''' <summary>
    ''' Mode of connection
    ''' </summary>
    Public Property Mode() As Long
        Get
            Return (ModeVal)
        End Get
        Set(ByVal Value As Long)
            ModeVal = Value
        End Set
    End Property

    ''' <summary>
    ''' address mask
    ''' </summary>
    Public Property AddressMask() As String
        Get
            Return (AddressMaskVal)
        End Get
        Set(ByVal Value As String)
            AddressMaskVal = Value
        End Set
    End Property

    ''' <summary>
    ''' Access status
    ''' </summary>
    Public Property Status() As Long
        Get
            Return (StatusVal)
        End Get
        Set(ByVal Value As Long)
            StatusVal = Value
        End Set
    End Property

    ''' <summary>
    ''' Account
    ''' </summary>
    Public Property Account() As String
        Get
            Return (AccountVal)
        End Get
        Set(ByVal Value As String)
            AccountVal = Value
        End Set
    End Property

    ''' <summary>
    ''' Right
    ''' </summary>
    Public Property Right() As String
        Get
            Return (RightVal)
        End Get
        Set(ByVal Value As String)
            RightVal = Value
        End Set
    End Property

    ''' <summary>
    ''' Host
    ''' </summary>
    Public Property Host() As String
        Get
            Return (HostVal)
        End Get
        Set(ByVal Value As String)
            HostVal = Value
        End Set
    End Property

    ''' <summary>
    ''' Listing of all connection entries
    ''' </summary>
    ''' <returns>List of the address masks of matching access entries</returns>
    Public Shared Function GetAccessList(ByVal msType As String, ByVal defaultAccess As Integer, Optional ByVal msHost As String = "") As List(Of String)
        Dim list As New List(Of String)
        list.Clear()
        Using sAccess As New CylaTia.Administration.SMTPAccess
            With sAccess
                .Host = msHost
                ' SetHost only has an effect in native mode.
                .SetHost()
                .Account = ""
                .AddressMask = ""
                ' The requested mode and the right from msType are the criteria. Empty Account and
                ' AddressMask, with Status -1, match any value.
                .Mode = defaultAccess
                .Right = GetRight(msType)
                .Status = -1
                If (.FindFirstAccess() = Result_Success) Then
                    Do
                        list.Add(.AddressMask)
                        ' In native mode each find writes the found record into the properties, so
                        ' the criteria are restored before the next FindNextAccess.
                        .Account = ""
                        .AddressMask = ""
                        .Mode = defaultAccess
                        .Right = GetRight(msType)
                        .Status = -1
                    Loop While (.FindNextAccess() = Result_Success)
                End If
                .FindClose()
            End With
        End Using

        Return list
    End Function

    ''' <summary>
    ''' Adding an access entry
    ''' </summary>
    ''' <param name="sIPs">IP to add</param>
    ''' <param name="sRight">type of access</param>
    ''' <param name="DefaultAccess">default value for access</param>
    ''' <returns>true is successful</returns>
    Public Shared Function AddAccessList(ByRef sIPs As String(), ByVal sRight As String, ByVal DefaultAccess As Integer, Optional ByVal msHost As String = "") As Boolean
        AddAccessList = True

        Try
            Using sAccess As New CylaTia.Administration.SMTPAccess
                With sAccess
                    .Host = msHost
                    .SetHost()
                    Dim sIP As String
                    For Each sIP In sIPs
                        ' Every entry is added owned by SYSTEM with Status 1.
                        .Account = "SYSTEM"
                        .AddressMask = sIP
                        .Mode = DefaultAccess
                        .Right = sRight
                        .Status = 1
                        ' A failed add is ignored and the loop carries on. False is returned only
                        ' when an exception is thrown, such as for a Nothing array.
                        If (sAccess.AddAccess() = Result_Failure) Then
                        End If

                    Next
                End With
            End Using
        Catch ex As Exception
            AddAccessList = False
        End Try
    End Function

    ''' <summary>
    ''' Removing an access entry
    ''' </summary>
    ''' <param name="sIPs">IP to remove</param>
    ''' <param name="sRight">Access level</param>
    ''' <param name="DefaultAccess">Default ACC level</param>
    ''' <returns>True if sucessful</returns>
    Public Shared Function RemoveAccessList(ByRef sIPs As String(), ByVal sRight As String, ByVal DefaultAccess As Integer, Optional ByVal msHost As String = "") As Boolean
        Using sAccess As New CylaTia.Administration.SMTPAccess
            With sAccess
                .Host = msHost
                .SetHost()
                Dim sIP As String
                ' An empty Account matches entries of any owner, and Status -1 below matches any
                ' status.
                .Account = ""
                .Mode = DefaultAccess
                For Each sIP In sIPs
                    .AddressMask = sIP
                    .Mode = DefaultAccess
                    .Right = sRight
                    .Status = -1
                    ' Failed removals are ignored and the function always returns True. An
                    ' exception here is not caught.
                    If (sAccess.RemoveAccess() = Result_Failure) Then
                    End If
                Next
            End With
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Get the list of blocked SMTP addresses
    ''' </summary>
    ''' <param name="msHost">Host name</param>
    ''' <returns>list of blocked addresses</returns>
    <SuppressMessage("Microsoft.Reliability", "CA2000:Dispose objects before losing scope")> _
    Public Shared Function GetSMTPBlockedAddressList(ByRef msHost As String) As List(Of String)

        Dim listBlocked As New List(Of String)                             ' the list we are going to return
        Using sMapEntry As New CylaTia.Administration.AddressMap
            With sMapEntry
                ' set the entry and set the details to match all blocked entries
                If msHost.Equals("LOCALHOST", StringComparison.CurrentCultureIgnoreCase) Then
                    .Host = msHost
                    .SetHost()
                End If
                .Account = ""
                .DestinationAddress = ""
                .Scope = ""
                .SourceAddress = ""
                ' Status 2 with all other fields empty matches the entries written by
                ' AddSMTPBlockedAddress.
                .Status = 2
                Dim sResult As Integer = .FindFirstAddressMap()                    'is there at least one entry?
                If sResult = Result_Success Then                    'there is at least one record in the file
                    Do
                        listBlocked.Add(GetSMTPAddress(sMapEntry.SourceAddress))
                        ' we are looping through all of the entries in the file - loop until we have reached the end of file

                        .Account = ""
                        ' The search criteria are set again before each FindNextAddressMap, as
                        ' GetAccessList does for access entries.
                        .DestinationAddress = ""
                        .Scope = ""
                        .SourceAddress = ""
                        .Status = 2


                    Loop While (.FindNextAddressMap() = Result_Success)

                End If
                .FindClose()
                ' issue a close to release file
            End With

        End Using
        Return (listBlocked)
    End Function

    ''' <summary>
    ''' Add an address entry to the blocked list
    ''' </summary>
    ''' <param name="sTemp">Address to add to list as string</param>
    ''' <returns>True if successful</returns>
    Public Shared Function AddSMTPBlockedAddress(ByRef sTemp As String, Optional ByVal sHost As String = "", Optional ByVal extErr As ExtendedStatusResult = Nothing) As Boolean


        ' Adds a specified address
        Dim bSuccess As Boolean = True
        ' An empty or Nothing address adds nothing and still returns True.
        If Not String.IsNullOrEmpty(sTemp) Then
            ' Checks run in order: address format, local domain, then no existing mapping. The
            ' first failure stops the add and fills extErr when one is given.
            If Not IsValidEmail(sTemp) Then
                bSuccess = False
                If extErr IsNot Nothing Then
                    extErr.ErrorTitle = "Warning"
                    extErr.Description = "You need to enter a valid email address."
                    extErr.IconType = DialogIcon.IconExclamation
                End If
            Else

                Dim postOfficeName As String = String.Empty
                ' The domain taken from sTemp with GetListItem must be a local domain on sHost.
                ' postOfficeName is filled by the call but not used afterwards.
                If Not Domain.DomainExists(GetListItem(sTemp, "@", 2), postOfficeName, sHost) Then
                    If extErr IsNot Nothing Then
                        extErr.ErrorTitle = "Warning"
                        extErr.Description = "You can only add blocked addresses for local domains."
                        extErr.IconType = DialogIcon.IconExclamation
                    End If
                    bSuccess = False
                Else
                    'Check if the name already exists 
                    Dim postoffice As String = String.Empty
                    Dim internalAddress As String = String.Empty
                    ' An address already mapped to a mailbox is not blocked. The message names the
                    ' postoffice and internal address returned by this check.
                    If (AddressMap.SMTPMappingExists(sTemp, postoffice, internalAddress, sHost)) Then
                        bSuccess = False
                        If extErr IsNot Nothing Then
                            extErr.ErrorTitle = "Error"
                            extErr.Description = "The email address you wish to add is already being used in postoffice " + postoffice + " (mapped to: " + internalAddress + "). If you wish to block this address please remove the address from the postoffice first."
                            extErr.IconType = DialogIcon.IconExclamation
                        End If
                    Else
                        Using addressMapObject As New AddressMap

                            With addressMapObject

                                ' The default sHost of "" is not LOCALHOST, so Host is set to an
                                ' empty string. A Nothing sHost throws here.
                                If sHost.ToUpperInvariant <> "LOCALHOST" Then
                                    .Host = sHost
                                    .SetHost()
                                End If

                                .Account = "SYSTEM"
                                .DestinationAddress = "[SF:SYSTEM/BLOCKED]"
                                .Scope = ""
                                .SourceAddress = "[SMTP:" & sTemp & "]"
                                .Status = 2
                            End With
                            ' Only Result_Success counts as added.
                            If addressMapObject.AddAddressMap() <> Result_Success Then
                                If extErr IsNot Nothing Then
                                    extErr.ErrorTitle = "Error"
                                    extErr.Description = "Failed to add blocked address"
                                    extErr.IconType = DialogIcon.IconExclamation
                                End If
                                bSuccess = False
                            End If
                        End Using
                    End If
                End If

            End If
        End If

        AddSMTPBlockedAddress = bSuccess
    End Function

    ''' <summary>
    ''' Remove a blocked entry
    ''' </summary>
    ''' <param name="sSource">Source address to remove</param>
    Public Shared Function DeleteSMTPBlockedAddress(ByRef sSource As String, Optional ByVal sHost As String = "") As Boolean
        Dim iResult As Integer = 0
        Using sAddress As New CylaTia.Administration.AddressMap

            ' Unlike AddSMTPBlockedAddress, an empty address returns False here.
            If String.IsNullOrEmpty(sSource) Then
                Return (False)
            End If

            With sAddress
                ' The host is always set here, even when sHost is empty or LOCALHOST.
                .Host = sHost
                .SetHost()
                .Account = ""
                .DestinationAddress = ""
                .Scope = ""
                ' The source must be built exactly as AddSMTPBlockedAddress stored it, or no entry
                ' matches.
                .SourceAddress = "[SMTP:" + sSource + "]"
                .Status = 2
                ' don't want to delete mail
                iResult = .RemoveAddressMap(False)
            End With
        End Using

        ' Any return code other than Result_Success gives False.
        Return (iResult = Result_Success)
    End Function

    ''' <summary>
    ''' Note: This one does not do a 'check' first, it just removes it
    ''' </summary>
    Public Shared Function RemoveIPFromGreylistExceptions(ByVal IPAddress As String) As Int16
        Try
            Dim ExceptionPath As String = Path.Combine(GetMailConfigDirectory(""), "Connections\Greylist\Exceptions")
            Dim ExceptionFile As String = ""
            ' Colons are not allowed in Windows file names, so IPv6 colons become underscores. For
            ' example, "fe80::1" maps to "fe80__1.tab".
            If IPAddress.Contains(":") Then
                ExceptionFile = Path.Combine(ExceptionPath, IPAddress.Replace(":", "_") & ".tab")
            Else
                ExceptionFile = Path.Combine(ExceptionPath, IPAddress & ".tab")
            End If
            ' A name that resolves outside the exceptions folder, such as one containing "..\", is
            ' rejected before any file is touched.
            If Not IsInsideFolder(ExceptionPath, ExceptionFile) Then
                Return Result_Failure
            End If
            If File.Exists(ExceptionFile) Then
                File.Delete(ExceptionFile)
                Return Result_Success
            Else
                Return Result_Failure     'No file to delete.
            End If
        Catch ex As Exception
            ' IO errors and a Nothing address both end here as Result_Failure.
            Return Result_Failure
        End Try
    End Function

    ''' <summary>
    ''' Add IP address to exceptions
    ''' </summary>
    <SuppressMessage("Microsoft.Naming", "CA1718")> _
    Public Shared Function AddIPToGreylistExceptions(ByVal IPAddress As String) As Int16
        Try
            Dim ExceptionPath = Path.Combine(GetMailConfigDirectory(""), "Connections\Greylist\Exceptions")
            Dim ExceptionFile = Path.Combine(ExceptionPath, IPAddress.Replace(":", "_") & ".tab")
            ' Same folder check as the remove method, applied before the folder is created.
            If Not IsInsideFolder(ExceptionPath, ExceptionFile) Then
                Return Result_Failure
            End If
            ' CreateDirectory does nothing when the folder already exists.
            System.IO.Directory.CreateDirectory(ExceptionPath)
            ' An existing flag file is left as it is and still counts as success.
            If File.Exists(ExceptionFile) = False Then
                'Create a blank file so the entry 'exists'
                Using sw As New StreamWriter(ExceptionFile)
                    sw.WriteLine("This entry added through administration program on " & DateTime.Now.ToString)
                    sw.Close()
                End Using

            End If
            Return Result_Success
        Catch ex As Exception
            Return Result_Failure
        End Try

    End Function

    ''' <summary>
    ''' Remove a specified IP address from the blocked list 
    ''' by deleting the flag file that corresponds 
    ''' to the address
    ''' </summary>
    ''' <param name="IPAddress">IP Address to remove</param>
    ''' <returns>Result_Success or Result_Failure</returns>
    Public Shared Function RemoveIPFromBlockList(ByVal IPAddress As String) As Int16
        ' This method has no Try block, so errors from GetMailConfigDirectory or a failed delete
        ' reach the caller instead of becoming Result_Failure.
        Dim SpamPath As String = Path.Combine(GetMailConfigDirectory(""), "Connections\Spam")
        Dim FlagFileName As String = Path.Combine(SpamPath, IPAddress & ".tab")

        If Not IsInsideFolder(SpamPath, FlagFileName) Then
            Return Result_Failure
        End If

        If File.Exists(FlagFileName) Then
            File.Delete(FlagFileName)
            Return Result_Success
        End If

        ' A missing flag file also returns Result_Failure.
        Return Result_Failure
    End Function

    ''' <summary>
    ''' Remove a specified IP from the whitelist by deleting the 
    ''' corresponding flag file
    ''' </summary>
    ''' <param name="IPAddress">IP Address to remove</param>
    ''' <returns>Result_Success or Result_Failure</returns>
    Public Shared Function RemoveIPFromOutboundWhitelist(ByVal IPAddress As String) As Int16
        Try
            Dim WhitelistPath As String = Path.Combine(GetMailConfigDirectory(""), "Connections\Whitelist")
            Dim FlagFileName = Path.Combine(WhitelistPath, IPAddress & ".tab")
            If Not IsInsideFolder(WhitelistPath, FlagFileName) Then
                Return Result_Failure
            End If
            If File.Exists(FlagFileName) Then
                File.Delete(FlagFileName)
                Return Result_Success
            Else
                Return Result_Failure     'No file to delete.
            End If
        Catch ex As Exception
            Return Result_Failure
        End Try

    End Function

    ''' <summary>
    ''' Add a specified IP address to the whitelist by creating a 
    ''' corresponding flag file
    ''' </summary>
    ''' <param name="IPAddress">IP Address to add</param>
    ''' <returns>Result_Success or Result_Failure</returns>
    <SuppressMessage("Microsoft.Naming", "CA1718")> _
    Public Shared Function AddIPToOutboundWhitelist(ByVal IPAddress As String) As Int16
        Try
            Dim WhitelistPath As String = Path.Combine(GetMailConfigDirectory(""), "Connections\Whitelist")

            Dim FlagFileName As String = Path.Combine(WhitelistPath, IPAddress & ".tab")

            If Not IsInsideFolder(WhitelistPath, FlagFileName) Then
                Return Result_Failure
            End If

            System.IO.Directory.CreateDirectory(WhitelistPath)

            ' An existing flag file is left as it is and still counts as success.
            If File.Exists(FlagFileName) = False Then
                ' Create a blank file so the entry "exists"
                Using sw As New StreamWriter(FlagFileName)
                    sw.WriteLine("This is a flag file for CylaTia")

                    sw.Close()
                End Using
            End If
            Return Result_Success
        Catch ex As Exception
            Return Result_Failure
        End Try

    End Function

    ''' <summary>
    ''' Keeps the flag-file methods from reaching names that resolve outside their folder, such as
    ''' an address containing "..\".
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal FolderPath As String, ByVal FileName As String) As Boolean
        Try
            ' The folder is made to end in exactly one separator, so "C:\x\Spam" does not accept
            ' "C:\x\SpamOld\a.tab".
            Dim fullFolder As String = Path.GetFullPath(FolderPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim fullFile As String = Path.GetFullPath(FileName)
            ' Windows paths ignore case, so the prefix test does too.
            Return fullFile.StartsWith(fullFolder, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' Paths that GetFullPath rejects, such as ones with invalid characters, count as
            ' outside.
            Return False
        End Try
    End Function

End Class
End Namespace
