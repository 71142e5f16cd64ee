' Reads and maintains SMTP domain blacklist entries. Each entry has an account, a banned domain, a
' target domain and a status. ProviderPlatform picks the backend on every call. On Windows, the
' properties are copied into a fixed-layout structure, passed to native functions in MEAISM.DLL,
' and copied back. On other platforms, an SMTPBlackList provider is created lazily and driven
' through column matching rules and column values. The same properties serve as search criteria
' before a call and as the result after it, so callers set them, call an operation, then read them
' back.
Option Explicit On
Option Strict On
Imports CylaTia.Configuration
Imports System.Runtime.InteropServices
Imports CylaTia.Administration.Providers

Namespace Administration
    ''' <summary>
    ''' On the provider path every operation returns 1 for success and 0 for failure, while on the
    ''' Windows path the native return value is passed through unchanged.
    ''' </summary>
    <CLSCompliant(True)> _
    Public Class DomainBlacklist
        Inherits ProviderAdapterBase

        '+++
        ' description: Initialise
        '---

        Public Overrides Sub ProviderInit()
            ' The provider is built once per instance with the Host value current at that moment,
            ' so changing Host after the first provider call does not reach the existing provider
            ' object.
            If (Me.ProviderObject Is Nothing) Then
                ProviderObject = New CylaTia.Configuration.Providers.SMTPBlackList(Nothing, Host)
            End If
        End Sub

        ''' <summary>
        ''' Only non-empty strings and a Status other than -1 become rules, so empty values act as
        ''' wildcards; for example Account "", BannedDomainName "spam.example", TargetDomainName ""
        ''' and Status -1 yield a single rule on the banned domain column.
        ''' </summary>
        Private Function GetMatchingRules() As CylaTia.Configuration.AdapterBase.ColumnMatchingRules
            Dim oMatchingRules As New CylaTia.Configuration.AdapterBase.ColumnMatchingRules

            If (String.IsNullOrEmpty(Account) = False) Then
                oMatchingRules.AddRule(CylaTia.Configuration.Providers.SMTPBlackList.ColumnNames.SMTPBlackListAccount, Account, False, True, False)
            End If

            If (String.IsNullOrEmpty(BannedDomainName) = False) Then
                oMatchingRules.AddRule(CylaTia.Configuration.Providers.SMTPBlackList.ColumnNames.SMTPBlackListBannedDomain, BannedDomainName, False, True, False)
            End If

            If (String.IsNullOrEmpty(TargetDomainName) = False) Then
                oMatchingRules.AddRule(CylaTia.Configuration.Providers.SMTPBlackList.ColumnNames.SMTPBlackListTargetDomain, TargetDomainName, False, True, False)
            End If

            ' A new instance has Status 0, which is a real filter value here, so callers must set
            ' Status to -1 to match any status.
            If (Status <> -1) Then
                oMatchingRules.AddRule(CylaTia.Configuration.Providers.SMTPBlackList.ColumnNames.SMTPBlackListStatus, Status, False, True)
            End If

            ' An empty rule set is returned as Nothing rather than as an empty collection, so when
            ' every property is a wildcard the provider calls receive Nothing as their rules.
            If (oMatchingRules.Count = 0) Then
                oMatchingRules = Nothing
            End If

            Return oMatchingRules
        End Function

        ''' <summary>
        ''' Unlike GetMatchingRules, all four columns are always written, including empty strings
        ''' and a Status of -1; if building the collection throws, Nothing is returned and handed on
        ''' to Add.
        ''' </summary>
        Private Function GetColumnValues() As CylaTia.Configuration.AdapterBase.ColumnValues
            Dim oColumnValues As CylaTia.Configuration.AdapterBase.ColumnValues

            Try
                oColumnValues = New CylaTia.Configuration.AdapterBase.ColumnValues

                oColumnValues.AddValue(CylaTia.Configuration.Providers.SMTPBlackList.ColumnNames.SMTPBlackListAccount, Account, False, True)
                oColumnValues.AddValue(CylaTia.Configuration.Providers.SMTPBlackList.ColumnNames.SMTPBlackListBannedDomain, BannedDomainName, False, True)
                oColumnValues.AddValue(CylaTia.Configuration.Providers.SMTPBlackList.ColumnNames.SMTPBlackListTargetDomain, TargetDomainName, False, True)
                ' Status is widened to Long for the stored column value, as EditBlacklist also
                ' does, whereas the matching rule passes it as Integer.
                oColumnValues.AddValue(CylaTia.Configuration.Providers.SMTPBlackList.ColumnNames.SMTPBlackListStatus, CType(Status, Long), False, True)
            Catch ex As Exception
                oColumnValues = Nothing
            End Try

            Return oColumnValues
        End Function

        ''' <summary>
        ''' Copies the provider's current row into the properties in order. A failure partway leaves
        ''' the earlier properties already overwritten and only reports False.
        ''' </summary>
        Private Function GetProperties() As Boolean
            Dim bReturn As Boolean = True

            Try
                Account = ProviderObject.GetPropertyAsString(CylaTia.Configuration.Providers.SMTPBlackList.ColumnNames.SMTPBlackListAccount, "")
                BannedDomainName = ProviderObject.GetPropertyAsString(CylaTia.Configuration.Providers.SMTPBlackList.ColumnNames.SMTPBlackListBannedDomain, "")
                TargetDomainName = ProviderObject.GetPropertyAsString(CylaTia.Configuration.Providers.SMTPBlackList.ColumnNames.SMTPBlackListTargetDomain, "")
                ' Status is read as a string and converted with CType, so "2" becomes 2, while an
                ' empty or non-numeric value throws and makes the function return False with
                ' Status unchanged.
                Status = CType(ProviderObject.GetPropertyAsString(CylaTia.Configuration.Providers.SMTPBlackList.ColumnNames.SMTPBlackListStatus, ""), Integer)
            Catch ex As Exception
                bReturn = False
            End Try

            Return bReturn
        End Function

        '+++
        ' description: Sets the current host
        ' returns: Integer as determined by the ME_RETURN_CODES enumerated type
        '---
        Public Function SetHost() As Integer
            ' On other platforms nothing is sent and 1 is reported, because the provider receives
            ' Host through its constructor instead.
            If (ProviderPlatform.GetValue() <> ProviderPlatform.Values.mePlatformWindows) Then
                Return 1
            End If
            Return SetCurrentHost(Host)
        End Function

        ' ===========================================================================
        ' description: Creates a copy of the current DomainBlacklist object and returns it
        ' return: A DomainBlacklist object
        ' ===========================================================================
        Public Function Clone() As DomainBlacklist
            ' MemberwiseClone is a shallow copy, so the clone gets the same strings and Status but
            ' shares any provider object already created by the original.
            Return DirectCast(Me.MemberwiseClone(), DomainBlacklist)
        End Function

        ' ===========================================================================
        ' description: Adds the blacklist definition
        ' =========================================================================== 
        Public Function AddBlacklist() As Integer
            ' The provider branch returns directly, so the native code below runs only on Windows.
            If (ProviderPlatform.GetValue() <> ProviderPlatform.Values.mePlatformWindows) Then
                ProviderInit()
                ' Add always receives the full set of columns from GetColumnValues, blanks
                ' included.
                If (ProviderObject.Add(GetColumnValues(), True) = True) Then
                    Return 1
                Else
                    Return 0
                End If
            End If

            ' The structure is a local value type filled from the properties and passed ByRef, so
            ' the native function can write into it. The strings are marshalled as fixed ANSI
            ' buffers, and values longer than the buffers are cut to fit.
            Dim TEST_SHARED_INFO As ISMTPBLACKLISTTYPE
            TEST_SHARED_INFO.TargetDomainName = TargetDomainName
            TEST_SHARED_INFO.BannedDomainName = BannedDomainName
            TEST_SHARED_INFO.Status = Status
            TEST_SHARED_INFO.Account = Account

            Dim i As Integer
            i = SMTPBlacklistAdd(TEST_SHARED_INFO)

            ' Copying back makes whatever the native call left in the structure the object's new
            ' state, even when the call reports failure.
            TargetDomainName = TEST_SHARED_INFO.TargetDomainName
            BannedDomainName = TEST_SHARED_INFO.BannedDomainName
            Status = TEST_SHARED_INFO.Status
            Account = TEST_SHARED_INFO.Account

            Return i

        End Function

        ' ===========================================================================
        ' description: Gets the blacklist object.
        ' =========================================================================== 
        Public Function GetBlacklist() As Integer
            If (ProviderPlatform.GetValue() <> ProviderPlatform.Values.mePlatformWindows) Then
                ProviderInit()

                Dim iResult As Integer
                ' On a match GetProperties loads the row into the properties, and its own success
                ' flag is not checked here.
                If (ProviderObject.GetFirst(GetMatchingRules())) Then
                    GetProperties()
                    iResult = 1
                Else
                    iResult = 0
                End If

                ' The query connection is closed whether or not a row was found;
                ' FindFirstBlacklist and FindNextBlacklist make no such call.
                ProviderObject.QueryConnectionClose()
                Return iResult
            End If

            Dim TEST_SHARED_INFO As ISMTPBLACKLISTTYPE
            TEST_SHARED_INFO.TargetDomainName = TargetDomainName
            TEST_SHARED_INFO.BannedDomainName = BannedDomainName
            TEST_SHARED_INFO.Status = Status
            TEST_SHARED_INFO.Account = Account

            Dim i As Integer
            i = SMTPBlacklistGet(TEST_SHARED_INFO)

            TargetDomainName = TEST_SHARED_INFO.TargetDomainName
            BannedDomainName = TEST_SHARED_INFO.BannedDomainName
            Status = TEST_SHARED_INFO.Status
            Account = TEST_SHARED_INFO.Account

            Return i

        End Function

        ' ===========================================================================
        ' description: Changes the blacklist object.
        ' =========================================================================== 
        Public Function EditBlacklist(ByVal NewTargetDomainName As String, ByVal NewBannedDomainName As String, ByVal NewStatus As Integer, ByVal NewAccount As String) As Integer
            ' The current properties identify the entry to change and the New arguments supply its
            ' replacement values.
            Dim i As Integer

            If (ProviderPlatform.GetValue() <> ProviderPlatform.Values.mePlatformWindows) Then
                ProviderInit()

                ' On the provider path only non-empty New strings and a NewStatus other than -1
                ' become column values, so blank arguments leave those stored columns untouched.
                Dim oColumnValues As New CylaTia.Configuration.AdapterBase.ColumnValues()

                If (String.IsNullOrEmpty(NewTargetDomainName) = False) Then
                    oColumnValues.AddValue(CylaTia.Configuration.Providers.SMTPBlackList.ColumnNames.SMTPBlackListTargetDomain, NewTargetDomainName, False, True)
                End If

                If (String.IsNullOrEmpty(NewBannedDomainName) = False) Then
                    oColumnValues.AddValue(CylaTia.Configuration.Providers.SMTPBlackList.ColumnNames.SMTPBlackListBannedDomain, NewBannedDomainName, False, True)
                End If

                If (String.IsNullOrEmpty(NewAccount) = False) Then
                    oColumnValues.AddValue(CylaTia.Configuration.Providers.SMTPBlackList.ColumnNames.SMTPBlackListAccount, NewAccount, False, True)
                End If

                If (NewStatus <> -1) Then
                    oColumnValues.AddValue(CylaTia.Configuration.Providers.SMTPBlackList.ColumnNames.SMTPBlackListStatus, CType(NewStatus, Long), False, True)
                End If

                ' The match uses GetMatchingRules, which reads the properties as they were before
                ' this call, since they are only updated after success.
                If (ProviderObject.Edit(GetMatchingRules(), oColumnValues, True) = True) Then
                    i = 1
                Else
                    i = 0
                End If

            Else
                ' On Windows both the old criteria and the New values are passed as given, blanks
                ' and -1 included, with no filtering.
                Dim TEST_SHARED_INFO As ISMTPBLACKLISTTYPE
                TEST_SHARED_INFO.TargetDomainName = TargetDomainName
                TEST_SHARED_INFO.BannedDomainName = BannedDomainName
                TEST_SHARED_INFO.Status = Status
                TEST_SHARED_INFO.Account = Account

                Dim TEST_SHARED_INFONEW As ISMTPBLACKLISTTYPE
                TEST_SHARED_INFONEW.TargetDomainName = NewTargetDomainName
                TEST_SHARED_INFONEW.BannedDomainName = NewBannedDomainName
                TEST_SHARED_INFONEW.Status = NewStatus
                TEST_SHARED_INFONEW.Account = NewAccount

                i = SMTPBlacklistEdit(TEST_SHARED_INFO, TEST_SHARED_INFONEW)
            End If

            ' On success every property takes its New argument, even blank ones. For example,
            ' EditBlacklist("", "bad.example", -1, "") on the provider path leaves
            ' TargetDomainName "" and Status -1 on the object, although the stored target domain
            ' and status were not changed.
            If i = 1 Then
                TargetDomainName = NewTargetDomainName
                BannedDomainName = NewBannedDomainName
                Status = NewStatus
                Account = NewAccount
            End If

            Return i

        End Function

        ' ===========================================================================
        ' description: Deletes the blacklist object
        ' =========================================================================== 
        Public Function RemoveBlacklist() As Integer
            If (ProviderPlatform.GetValue() <> ProviderPlatform.Values.mePlatformWindows) Then
                ProviderInit()

                ' Rows matching the non-empty properties are deleted, and when all properties are
                ' wildcards the rules passed are Nothing.
                If (ProviderObject.Delete(GetMatchingRules(), False, True)) Then
                    Return 1
                Else
                    Return 0
                End If

            End If

            ' The Windows removal sends the same four fields as criteria and copies the structure
            ' back afterwards, as the other native calls do.
            Dim TEST_SHARED_INFO As ISMTPBLACKLISTTYPE
            TEST_SHARED_INFO.TargetDomainName = TargetDomainName
            TEST_SHARED_INFO.BannedDomainName = BannedDomainName
            TEST_SHARED_INFO.Status = Status
            TEST_SHARED_INFO.Account = Account

            Dim i As Integer
            i = SMTPBlacklistRemove(TEST_SHARED_INFO)

            TargetDomainName = TEST_SHARED_INFO.TargetDomainName
            BannedDomainName = TEST_SHARED_INFO.BannedDomainName
            Status = TEST_SHARED_INFO.Status
            Account = TEST_SHARED_INFO.Account

            Return i

        End Function

        ' ===========================================================================
        ' description: FindFirst.
        ' =========================================================================== 
        Public Function FindFirstBlacklist() As Integer
            If (ProviderPlatform.GetValue() <> ProviderPlatform.Values.mePlatformWindows) Then
                ProviderInit()

                ' FindFirst takes the matching rules, and a hit loads the first matching row into
                ' the properties.
                If (ProviderObject.FindFirst(GetMatchingRules())) Then
                    GetProperties()
                    Return 1
                Else
                    Return 0
                End If

            End If

            Dim TEST_SHARED_INFO As ISMTPBLACKLISTTYPE
            TEST_SHARED_INFO.TargetDomainName = TargetDomainName
            TEST_SHARED_INFO.BannedDomainName = BannedDomainName
            TEST_SHARED_INFO.Status = Status
            TEST_SHARED_INFO.Account = Account

            Dim i As Integer
            i = SMTPBlacklistFindFirst(TEST_SHARED_INFO)

            TargetDomainName = TEST_SHARED_INFO.TargetDomainName
            BannedDomainName = TEST_SHARED_INFO.BannedDomainName
            Status = TEST_SHARED_INFO.Status
            Account = TEST_SHARED_INFO.Account

            Return i

        End Function

        ' ===========================================================================
        ' description: FindNext.
        ' =========================================================================== 
        Public Function FindNextBlacklist() As Integer
            If (ProviderPlatform.GetValue() <> ProviderPlatform.Values.mePlatformWindows) Then
                ProviderInit()

                ' FindNext is given no rules of its own on the provider path, so the search it
                ' continues depends on state held by the provider object.
                If (ProviderObject.FindNext()) Then
                    GetProperties()
                    Return 1
                Else
                    Return 0
                End If

            End If

            ' On Windows the current properties, usually the previous result, are passed back to
            ' the native function for the next lookup.
            Dim TEST_SHARED_INFO As ISMTPBLACKLISTTYPE
            TEST_SHARED_INFO.TargetDomainName = TargetDomainName
            TEST_SHARED_INFO.BannedDomainName = BannedDomainName
            TEST_SHARED_INFO.Status = Status
            TEST_SHARED_INFO.Account = Account

            Dim i As Integer
            i = SMTPBlacklistFindNext(TEST_SHARED_INFO)

            TargetDomainName = TEST_SHARED_INFO.TargetDomainName
            BannedDomainName = TEST_SHARED_INFO.BannedDomainName
            Status = TEST_SHARED_INFO.Status
            Account = TEST_SHARED_INFO.Account

            Return i

        End Function

        ' ===========================================================================
        ' description: Gets or sets the target domain name
        ' =========================================================================== 
        Public Property TargetDomainName() As String
            Get
                Return TargetDomainNameVal
            End Get
            Set(ByVal Value As String)
                TargetDomainNameVal = Value
            End Set
        End Property

        ' ===========================================================================
        ' description: Gets or sets the banned domain name
        ' =========================================================================== 
        Public Property BannedDomainName() As String
            Get
                Return BannedDomainNameVal
            End Get
            Set(ByVal Value As String)
                BannedDomainNameVal = Value
            End Set
        End Property

        ' ===========================================================================
        ' description: Gets or sets blacklist Status
        ' =========================================================================== 
        Public Property Status() As Integer
            Get
                Return StatusVal
            End Get
            Set(ByVal Value As Integer)
                StatusVal = Value
            End Set
        End Property

        ' ===========================================================================
        ' description: Gets or sets blacklist account
        ' =========================================================================== 
        Public Property Account() As String
            Get
                Return AccountVal
            End Get
            Set(ByVal Value As String)
                AccountVal = Value
            End Set
        End Property

        ' ===========================================================================
        ' description: Gets or sets server name containing the rule
        ' =========================================================================== 
        Public Property Host() As String
            Get
                Return HostVal
            End Get
            Set(ByVal Value As String)
                HostVal = Value
            End Set
        End Property

        ''' <summary>
        ''' Backing fields start as Nothing for the strings and 0 for Status until set by a caller
        ''' or by a lookup.
        ''' </summary>
        Private TargetDomainNameVal As String
        Private BannedDomainNameVal As String
        Private StatusVal As Integer
        Private AccountVal As String
        Private HostVal As String

#Region "DLLImports"
        ''' <summary>
        ''' The field order, the fixed sizes of 512, 512 and 128 characters and the 4-byte Integer
        ''' for Status define the unmanaged layout, so changing any of them changes what the native
        ''' functions read.
        ''' </summary>
        Private Structure ISMTPBLACKLISTTYPE
            <VBFixedString(512), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=512)> Public TargetDomainName As String
            <VBFixedString(512), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=512)> Public BannedDomainName As String
            Public Status As Integer
            <VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=128)> Public Account As String
        End Structure

        ''' <summary>
        ''' Each native function takes the structure ByRef, letting the call both read the criteria
        ''' and write results into the caller's copy, and Ansi marshals all strings as ANSI.
        ''' </summary>
        Private Declare Ansi Function SMTPBlacklistAdd Lib "MEAISM.DLL" (ByRef SMTPBlacklist As ISMTPBLACKLISTTYPE) As Integer
        Private Declare Ansi Function SMTPBlacklistGet Lib "MEAISM.DLL" (ByRef SMTPBlacklistCriteria As ISMTPBLACKLISTTYPE) As Integer
        ''' <summary>
        ''' The first structure carries the existing entry's fields and the second carries the
        ''' replacement values.
        ''' </summary>
        Private Declare Ansi Function SMTPBlacklistEdit Lib "MEAISM.DLL" (ByRef SMTPBlacklistCriteria As ISMTPBLACKLISTTYPE, ByRef SMTPBlacklistData As ISMTPBLACKLISTTYPE) As Integer
        Private Declare Ansi Function SMTPBlacklistRemove Lib "MEAISM.DLL" (ByRef SMTPBlacklist As ISMTPBLACKLISTTYPE) As Integer
        Private Declare Ansi Function SMTPBlacklistFindFirst Lib "MEAISM.DLL" (ByRef SMTPBlacklist As ISMTPBLACKLISTTYPE) As Integer
        Private Declare Ansi Function SMTPBlacklistFindNext Lib "MEAISM.DLL" (ByRef SMTPBlacklist As ISMTPBLACKLISTTYPE) As Integer
        ''' <summary>
        ''' The host name is passed ByVal as an ANSI string, and the returned Integer is handed
        ''' straight back by SetHost.
        ''' </summary>
        Private Declare Ansi Function SetCurrentHost Lib "MEAISM.DLL" (ByVal CurrentHost As String) As Integer
#End Region

    End Class
End Namespace
