' Manages POP access rules (account, address mask, right, mode, status) through one of two back
' ends, chosen on every call by ProviderPlatform.GetValue(). When it is nonzero, a lazily built
' provider object is driven with matching rules and column values. When it is zero, native
' MEAIPS.DLL entry points are called with a fixed-layout structure. The public properties serve
' both as the search criteria and as the place where found rows are written back, so lookups
' change the object's own state. FindFirstAccess must come before FindNextAccess, and the shared
' list helpers reset the criteria between those steps.
Imports System.Runtime.InteropServices


Namespace Administration
''' <summary>
''' IPOP access type as defined in IPOPDB.h
''' </summary>
<CLSCompliant(True)>
Public Class POPAccess
    Inherits CylaTia.Administration.Providers.ProviderAdapterBase

    ''' <summary>
    ''' Backing fields for the public properties. For Mode and Status the value -1 means unset, so
    ''' GetMatchingRules and the provider path of EditAccess leave that column out.
    ''' </summary>
    Private ModeVal As Long
    Private AddressMaskVal As String
    Private StatusVal As Long
    Private AccountVal As String
    Private RightVal As String
    Private HostVal As String

    ''' <summary>
    ''' These are called only when ProviderPlatform.GetValue() returns 0. Each takes the structure
    ''' ByRef, so the lookup calls can write the found record into it. Their Integer result is
    ''' returned to the caller unchanged.
    ''' </summary>
    Private Declare Function POPAccessAdd Lib "MEAIPS.DLL" (ByRef POPAccess As IPOPACCESSTYPE) As Integer
    Private Declare Function POPAccessGet Lib "MEAIPS.DLL" (ByRef POPAccessCriteria As IPOPACCESSTYPE) As Integer
    Private Declare Function POPAccessEdit Lib "MEAIPS.DLL" (ByRef POPAccessCriteria As IPOPACCESSTYPE, ByRef POPAccessData As IPOPACCESSTYPE) As Integer
    Private Declare Function POPAccessRemove Lib "MEAIPS.DLL" (ByRef POPAccess As IPOPACCESSTYPE) As Integer
    Private Declare Function POPAccessFindFirst Lib "MEAIPS.DLL" (ByRef POPAccess As IPOPACCESSTYPE) As Integer
    Private Declare Function POPAccessFindNext Lib "MEAIPS.DLL" (ByRef POPAccess As IPOPACCESSTYPE) As Integer
    ''' <summary>
    ''' Called only by SetHost, which sends Host to the native side ahead of the other native calls.
    ''' </summary>
    Private Declare Function SetCurrentHost Lib "MEAIPS.DLL" (ByVal CurrentHost As String) As Integer
    ''' <summary>
    ''' Produce the provider object. Abstract implementaiton of the ProviderObject field to facilitate typesafety
    ''' </summary>
    Public Overrides Sub ProviderInit()
        ' The provider object is built once per instance and reused afterwards, so FindFirst and
        ' FindNext run on the same object. ModeVal and Host are read only at creation; changing
        ' them later does not reach the existing provider object.
        If (ProviderObject Is Nothing) Then
            ProviderObject = New Configuration.Providers.POPAccess(ModeVal, Host)
        End If
    End Sub

    ''' <summary>
    ''' Builds the filter from the current properties. Strings count only when non-empty, and Mode
    ''' and Status only when not -1. Example: Account "", Right "x", Mode 0, Status -1 gives two
    ''' rules, Right and Mode. With nothing set, it returns Nothing instead of an empty rule set.
    ''' </summary>
    Private Function GetMatchingRules() As Configuration.AdapterBase.ColumnMatchingRules
        Dim MatchingRules As New Configuration.AdapterBase.ColumnMatchingRules

        If (Not String.IsNullOrEmpty(Account)) Then
            MatchingRules.AddRule(Configuration.Providers.POPAccess.Column.Account, Account)
        End If

        If (Not String.IsNullOrEmpty(Right)) Then
            MatchingRules.AddRule(Configuration.Providers.POPAccess.Column.Right, Right)
        End If

        If (Not String.IsNullOrEmpty(AddressMask)) Then
            MatchingRules.AddRule(Configuration.Providers.POPAccess.Column.AddressMask, AddressMask)
        End If

        If (Not Mode = -1) Then
            MatchingRules.AddRule(Configuration.Providers.POPAccess.Column.Mode, Mode)
        End If

        If (Not Status = -1) Then
            MatchingRules.AddRule(Configuration.Providers.POPAccess.Column.Status, Status)
        End If

        If (MatchingRules.Count = 0) Then
            MatchingRules = Nothing
        End If

        Return MatchingRules
    End Function

    ''' <summary>
    ''' Unlike GetMatchingRules, this adds all five columns, including empty strings and -1 values,
    ''' so AddAccess stores the properties exactly as set. An exception while building leaves the
    ''' result Nothing, and that is what ProviderObject.Add receives.
    ''' </summary>
    Private Function GetColumnValues() As CylaTia.Configuration.AdapterBase.ColumnValues
        Dim columnValues As Configuration.AdapterBase.ColumnValues
        Try
            columnValues = New Configuration.AdapterBase.ColumnValues
            columnValues.AddValue(Configuration.Providers.POPAccess.Column.Account, Account)
            columnValues.AddValue(Configuration.Providers.POPAccess.Column.AddressMask, AddressMask)
            columnValues.AddValue(Configuration.Providers.POPAccess.Column.Right, Right)
            columnValues.AddValue(Configuration.Providers.POPAccess.Column.Mode, Mode)
            columnValues.AddValue(Configuration.Providers.POPAccess.Column.Status, Status)

        Catch ex As Exception
            columnValues = Nothing
        End Try
        Return columnValues
    End Function


    ''' <summary>
    ''' Copies the provider's current row back into the properties. Mode and Status arrive as
    ''' strings and are converted with CLng. If a read or conversion throws, properties assigned
    ''' before the failure keep their new values, later ones keep their old values, and False is
    ''' returned, though callers here ignore it.
    ''' </summary>
    Private Function GetProperties() As Boolean
        Dim Success As Boolean = True
        Try
            Account = ProviderObject.GetPropertyAsString(Configuration.Providers.POPAccess.Column.Account)
            AddressMask = ProviderObject.GetPropertyAsString(Configuration.Providers.POPAccess.Column.AddressMask)
            Right = ProviderObject.GetPropertyAsString(Configuration.Providers.POPAccess.Column.Right)
            Mode = CLng(ProviderObject.GetPropertyAsString(Configuration.Providers.POPAccess.Column.Mode))
            Status = CLng(ProviderObject.GetPropertyAsString(Configuration.Providers.POPAccess.Column.Status))
        Catch ex As Exception
            Success = False
        End Try
        Return Success
    End Function


    Public Function SetHost() As Integer

        ' On the provider path, Host reaches the provider through ProviderInit instead, so this
        ' returns 1 without calling the DLL.
        If ProviderPlatform.GetValue() <> 0 Then
            SetHost = 1
        Else
            SetHost = SetCurrentHost(Host)
        End If

    End Function

    Public Function Clone() As POPAccess
        ' MemberwiseClone gives a shallow copy, so reference-type state held by the instance is
        ' shared with the copy instead of duplicated.
        Return CType(Me.MemberwiseClone, POPAccess)
    End Function
    '**********************************************************
    '
    'FUNCTION: AddAccess
    '
    'DESCRIPTION: Add new entry to POP Access
    '
    'INPUT PARAMETERS:	1.) Account
    '                   2.) Address Mask
    '                   3.) Mode 
    '                   4.) Status 
    '                   5.) Right					

    'RETURN VALUE:		Intiger		
    '					= 1 if successful
    '					= 0 if not successful 
    '					<> 0 user defined error values.
    Public Function AddAccess() As Integer

        Dim IPOPACCESS As IPOPACCESSTYPE

        ' The provider path returns 1 or 0. The native path returns whatever POPAccessAdd returns,
        ' so callers compare against 0 or 1 instead of treating the result as a Boolean.
        If (ProviderPlatform.GetValue() <> 0) Then
            ProviderInit()
            If (ProviderObject.Add(GetColumnValues, True)) Then
                Return 1
            Else
                Return 0
            End If
        End If

        ' The strings are marshalled into fixed-length buffers sized in IPOPACCESSTYPE, so values
        ' longer than those sizes do not reach the DLL in full.
        IPOPACCESS.Account = Account
        IPOPACCESS.AddressMask = AddressMask
        IPOPACCESS.Right = Right
        ' Mode and Status are Long here but Integer in the structure, so this assignment narrows
        ' them. A value outside the Integer range raises an overflow error instead of being cut.
        IPOPACCESS.Mode = Mode
        IPOPACCESS.Status = Status

        AddAccess = POPAccessAdd(IPOPACCESS)

    End Function

    Public Function GetAccess() As Integer

        Dim IPOPACCESS As IPOPACCESSTYPE

        If (ProviderPlatform.GetValue() <> 0) Then
            ProviderInit()
            ' GetFirst reads a single match, and the query connection is closed on both outcomes
            ' before the function exits.
            If (ProviderObject.GetFirst(GetMatchingRules)) Then
                GetProperties()
                GetAccess = 1
            Else
                GetAccess = 0
            End If
            ProviderObject.QueryConnectionClose()
            Exit Function
        End If

        IPOPACCESS.Account = Account
        IPOPACCESS.AddressMask = AddressMask
        IPOPACCESS.Right = Right
        IPOPACCESS.Mode = Mode
        IPOPACCESS.Status = Status

        ' The native call fills the structure it was given. Its fields are copied back below
        ' whatever the result, so after a failure the properties hold whatever the structure
        ' contains.
        GetAccess = POPAccessGet(IPOPACCESS)

        Account = IPOPACCESS.Account
        AddressMask = IPOPACCESS.AddressMask
        Right = IPOPACCESS.Right
        Mode = IPOPACCESS.Mode
        Status = IPOPACCESS.Status

    End Function

    ''' <summary>
    ''' The current properties identify the rule to change, and the parameters carry the new values.
    ''' On the provider path, an empty string or -1 means the column is left unchanged. On the
    ''' native path, all five new values are sent as given.
    ''' </summary>
    Public Function EditAccess(ByVal _
                               NewMode As Long, _
                               ByVal NewAddressMask As String, _
                               ByVal NewStatus As Long, _
                               ByVal NewAccount As String, _
                               ByVal NewRight As String _
                               ) As Integer


        Dim USRCRITERIA As IPOPACCESSTYPE
        Dim USRDATA As IPOPACCESSTYPE

        If (ProviderPlatform.GetValue() <> 0) Then
            ProviderInit()
            Dim columnValues As New Configuration.AdapterBase.ColumnValues

            If (Not String.IsNullOrEmpty(NewAccount)) Then
                columnValues.AddValue(Configuration.Providers.POPAccess.Column.Account, NewAccount)
            End If
            If (Not NewMode = -1) Then
                columnValues.AddValue(Configuration.Providers.POPAccess.Column.Mode, NewMode)
            End If
            If (Not String.IsNullOrEmpty(NewAddressMask)) Then
                columnValues.AddValue(Configuration.Providers.POPAccess.Column.AddressMask, NewAddressMask)
            End If
            If (Not String.IsNullOrEmpty(NewRight)) Then
                columnValues.AddValue(Configuration.Providers.POPAccess.Column.Right, NewRight)
            End If
            If (NewStatus <> -1) Then
                columnValues.AddValue(Configuration.Providers.POPAccess.Column.Status, NewStatus)
            End If

            If (ProviderObject.Edit(GetMatchingRules(), columnValues, True)) Then
                EditAccess = 1
            Else
                EditAccess = 0
            End If

        Else

            USRCRITERIA.Account = Account
            USRCRITERIA.AddressMask = AddressMask
            USRCRITERIA.Right = Right
            USRCRITERIA.Mode = Mode
            USRCRITERIA.Status = Status

            USRDATA.Account = NewAccount
            USRDATA.AddressMask = NewAddressMask
            USRDATA.Right = NewRight
            USRDATA.Mode = NewMode
            USRDATA.Status = NewStatus

            EditAccess = POPAccessEdit(USRCRITERIA, USRDATA)

        End If

        'place back into class
        If (EditAccess = 1) Then
            Account = NewAccount
            AddressMask = NewAddressMask
            Right = NewRight
            Mode = NewMode
            Status = NewStatus
        End If

    End Function

    Public Function RemoveAccess() As Integer

        Dim IPOPACCESS As IPOPACCESSTYPE

        ' Removal uses the same criteria as lookup. On the provider path, clearing a property or
        ' setting Mode or Status to -1 drops that column from the match and widens what is
        ' deleted.
        If (ProviderPlatform.GetValue() <> 0) Then
            ProviderInit()
            If (ProviderObject.Delete(GetMatchingRules(), False, True)) Then
                Return 1
            Else
                Return 0
            End If
        End If

        IPOPACCESS.Account = Account
        IPOPACCESS.AddressMask = AddressMask
        IPOPACCESS.Right = Right
        IPOPACCESS.Mode = Mode
        IPOPACCESS.Status = Status

        Return POPAccessRemove(IPOPACCESS)

    End Function

    Public Function FindFirstAccess() As Integer

        Dim IPOPACCESS As IPOPACCESSTYPE

        If (ProviderPlatform.GetValue() <> 0) Then
            ProviderInit()

            ' Starts an enumeration, and on success loads the first match into the properties.
            ' FindNextAccess then advances the same ProviderObject, which works because
            ' ProviderInit keeps the existing instance.
            If (ProviderObject.FindFirst(GetMatchingRules)) Then
                GetProperties()
                Return 1
            Else
                Return 0
            End If

        End If


        IPOPACCESS.Account = Account
        IPOPACCESS.AddressMask = AddressMask
        IPOPACCESS.Right = Right
        IPOPACCESS.Mode = Mode
        IPOPACCESS.Status = Status

        FindFirstAccess = POPAccessFindFirst(IPOPACCESS)

        Account = IPOPACCESS.Account
        AddressMask = IPOPACCESS.AddressMask
        Right = IPOPACCESS.Right
        Mode = IPOPACCESS.Mode
        Status = IPOPACCESS.Status
    End Function

    Public Function FindNextAccess() As Integer

        Dim IPOPACCESS As IPOPACCESSTYPE

        If (ProviderPlatform.GetValue() <> 0) Then
            ProviderInit()

            ' FindNext takes no criteria, so on this path the filter stays as set by the preceding
            ' FindFirstAccess, and properties changed in between have no effect.
            If (ProviderObject.FindNext()) Then
                GetProperties()
                Return 1
            Else
                Return 0
            End If

        End If

        ' The native path sends the criteria again on every step, which is why callers reset the
        ' properties after each match overwrites them.
        IPOPACCESS.Account = Account
        IPOPACCESS.AddressMask = AddressMask
        IPOPACCESS.Right = Right
        IPOPACCESS.Mode = Mode
        IPOPACCESS.Status = Status

        FindNextAccess = POPAccessFindNext(IPOPACCESS)

        Account = IPOPACCESS.Account
        AddressMask = IPOPACCESS.AddressMask
        Right = IPOPACCESS.Right
        Mode = IPOPACCESS.Mode
        Status = IPOPACCESS.Status
    End Function

    ''' <summary>
    '''the boolean type determining if the access
    ''' is to be granted or denied
    ''' </summary>
    Public Property Mode() As Long
        Get
            Return ModeVal
        End Get
        Set(ByVal Value As Long)
            ModeVal = Value
        End Set
        ' ".*.*.*" to "111.222.255.555" or
        ' "*" or "FE80::AAAA:7B00:2F7C:C444:12AC-FE80::AAAA:7B00:2F7C:C444:301C".
    End Property

    Public Property AddressMask() As String
        Get
            Return AddressMaskVal
        End Get
        Set(ByVal Value As String)
            AddressMaskVal = Value
        End Set
    End Property


    ''' <summary>
    ''' Account Status to determine if Account is enabled or not , 1 for enabled, 0 for Disabled
    ''' </summary>
    Public Property Status() As Long
        Get
            Return StatusVal
        End Get
        Set(ByVal Value As Long)
            StatusVal = Value
        End Set
    End Property

    ''' <summary>
    ''' full email address of target account
    ''' </summary>
    Public Property Account() As String
        Get
            Return AccountVal
        End Get
        Set(ByVal Value As String)
            AccountVal = Value
        End Set
    End Property

    ''' <summary>
    ''' xxxxxx is the group to which the access rule applies.
    ''' </summary>
    Public Property Right() As String
        Get
            Return RightVal
        End Get
        Set(ByVal Value As String)
            RightVal = Value
        End Set
    End Property
    ''' <summary>
    ''' The Machine that this memory is being accessed though
    ''' </summary>
    Public Property Host() As String
        Get
            ' Read by SetHost for the native path and by ProviderInit for the provider path, so
            ' set it before the first call of either.
            Return HostVal
        End Get
        Set(ByVal Value As String)
            HostVal = Value
        End Set
    End Property

    '       DESCRIPTION:		Lists either the CylaTia lan based login restirictions or IP Validity	

    'INPUT PARAMETERS:	sType			- xxxxxx is the group to which the access rule applies.
    '					lDefaultAccess	- The Access to be denied or Allowed, without = 0 with <> 0
    '					msHost          - Defaults to current machine but can be a valid hostname or ipaddress

    'RETURN VALUE:		List of address masks
    '---------------------------------------------------------------------------------------------
    Public Shared Function GetAccessList(ByVal msType As String, ByVal defaultAccess As Integer, Optional ByVal msHost As String = "") As List(Of String)
        ' Collects the address mask of every rule with the given right and mode, for any account
        ' and status. Each match overwrites the properties with the found row. The criteria are
        ' therefore reset inside the loop; without that, the next native step would search with
        ' that row's account, mask and status.
        Dim muTempArray As New List(Of String)


        muTempArray.Clear()

        Using muTempAccess As New POPAccess()

            muTempAccess.Host = msHost
            muTempAccess.SetHost()
            muTempAccess.Account = ""
            muTempAccess.AddressMask = ""

            'Get only the restrictions that apply to this Email Account
            muTempAccess.Mode = defaultAccess
            ' defaultAccess is widened to Long for Mode. Status -1 keeps status out of the
            ' provider filter.
            muTempAccess.Right = modConfig.GetRight(msType)
            muTempAccess.Status = -1


            If muTempAccess.FindFirstAccess = 1 Then
                Do
                    muTempArray.Add(muTempAccess.AddressMask)

                    muTempAccess.Account = ""
                    muTempAccess.AddressMask = ""
                    'Only select the modes that are not the same as the default access
                    muTempAccess.Mode = defaultAccess
                    muTempAccess.Right = modConfig.GetRight(msType)
                    muTempAccess.Status = -1

                Loop While muTempAccess.FindNextAccess = 1
            End If

            ' Reached whether or not any match was found, while the instance is still inside the
            ' Using block.
            muTempAccess.FindClose()
        End Using

        Return muTempArray
    End Function

    '---------------------------------------------------------------------------------------------
    '       FUNCTION:			AddAccessList
    '
    '       DESCRIPTION:		Adds either the CylaTia lan based login restirictions or IP Validity	

    'INPUT PARAMETERS:	ByVal String - sIPs - IP of the target machine
    '	                strRight - xxxxxx is the group to which the access rule applies.

    '	                lDefaultAccess - The Access to be denied or Allowed, without = 0 with <> 0

    'RETURN VALUE:		True if successful
    '---------------------------------------------------------------------------------------------
    Public Shared Function AddAccessList(ByRef sIPs() As String,
                   ByVal sRight As String,
                   ByVal DefaultAccess As Integer, Optional ByVal msHost As String = "") As Boolean

        Try

            ' Adds one rule per address, all under account SYSTEM with status 1 and the same right
            ' and mode. Each AddAccess result goes unchecked, so True only means no exception was
            ' thrown. An exception stops the loop, and rules already added stay in place.
            Using muAccess As New POPAccess()

                muAccess.Host = msHost
                muAccess.SetHost()

                ' If sIPs is Nothing, For Each throws, and the Catch turns that into False.
                For Each sIP In sIPs

                    muAccess.Account = "SYSTEM"
                    muAccess.AddressMask = sIP
                    muAccess.Mode = DefaultAccess
                    muAccess.Right = sRight
                    muAccess.Status = 1
                    If muAccess.AddAccess = 0 Then
                    End If
                Next sIP

            End Using

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    '---------------------------------------------------------------------------------------------
    '       FUNCTION:			RemoveAccessList

    '       DESCRIPTION:		Removes either the CylaTia lan based login restirictions or IP Validity	

    'INPUT PARAMETERS:  String - sIPs - IP of target machine
    '	                Right - xxxxxx is the group to which the access rule applies.

    '	                AccessMode - The Access to be denied or Allowed, without = 0 with <> 0

    'RETURN VALUE:		True if successful
    '---------------------------------------------------------------------------------------------
    Public Shared Function RemoveAccessList(ByRef sIPs() As String,
                   ByVal sRight As String,
                   ByVal DefaultAccess As Integer, Optional ByVal msHost As String = "") As Boolean

        ' This has no Try, so exceptions reach the caller; otherwise it returns True whatever each
        ' RemoveAccess returns. Account stays empty and Status is -1, so on the provider path each
        ' removal matches by mask, right and mode across all accounts and statuses.
        Using muAccess As New POPAccess()

            With muAccess
                .Host = msHost
                .SetHost()

                .Mode = DefaultAccess
                .Account = ""


                For Each sIP In sIPs

                    .AddressMask = sIP
                    .Mode = DefaultAccess
                    .Right = sRight
                    .Status = -1

                    If muAccess.RemoveAccess() = 0 Then
                    End If
                Next sIP

            End With

        End Using

        RemoveAccessList = True
    End Function

    ''' <summary>
    ''' Passed by reference to the native calls. Field order and the fixed string sizes of 512, 128
    ''' and 64 define the memory layout the DLL reads, so changing either changes what the DLL
    ''' receives.
    ''' </summary>
    Private Structure IPOPACCESSTYPE

        Dim Mode As Integer
        <VBFixedString(512), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=512)> Dim AddressMask As String
        Dim Status As Integer 'Determines if Account is enabled or not , 1 enabled, 0 disabled
        <VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Dim Account As String
        <VBFixedString(64), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Dim Right As String

    End Structure


End Class
End Namespace
