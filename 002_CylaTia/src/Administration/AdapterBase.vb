' Manages the members of a mailing list, and holds the result of a login attempt in a separate
' class. Each ListMember operation picks its path from ProviderPlatform. On the XP option it fills
' an Ansi struct and calls a native library. Otherwise it lazily builds a provider object and
' passes it matching rules built from the current properties and column values. Results come back
' as 1 on success, with found values copied back into the properties, so callers set the criteria
' first, then call find, get, add, edit or remove.
Imports System.Data.SqlClient
Imports CylaTia.Configuration
Imports CylaTia.Configuration.Schemas

Imports System.Web.UI
Imports System.Runtime.InteropServices
Imports System.Web

Namespace Administration

    ''' <summary>
    ''' Wraps one list member record. The properties act both as search criteria before a call and
    ''' as the returned record after a successful find or get.
    ''' </summary>
    <CLSCompliant(True)> Public Class ListMember
        Inherits CylaTia.Administration.Providers.ProviderAdapterBase

        ''' <summary>
        ''' Sequential Ansi layout must match the native record exactly. Reordering fields or
        ''' changing sizes would shift every later field when marshalled.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> _
        Private Structure ILISTMEMBERTYPE
            ''' <summary>
            ''' ByValTStr reserves one of the 256 characters for the terminator, so longer addresses
            ''' are cut to 255 characters.
            ''' </summary>
            <VBFixedString(256), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Public Address As String
            <VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public AccountName As String
            <VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public ListName As String ' Mailbox (list)
            Public Role As Int32
            Public Status As Int32
        End Structure

        ''' <summary>
        ''' Every native entry point fills or reads the struct in place through ByRef. The Int32
        ''' result is passed straight back to callers, who treat 1 as success.
        ''' </summary>
        Private Declare Function ListMemberGet Lib "MEAILS.DLL" (ByRef lpListMember As ILISTMEMBERTYPE) As Int32
        Private Declare Function ListMemberFindFirst Lib "MEAILS.DLL" (ByRef lpListMember As ILISTMEMBERTYPE) As Int32
        Private Declare Function ListMemberFindNext Lib "MEAILS.DLL" (ByRef lpListMember As ILISTMEMBERTYPE) As Int32
        Private Declare Function ListMemberAdd Lib "MEAILS.DLL" (ByRef lpListMember As ILISTMEMBERTYPE) As Int32
        Private Declare Function ListMemberEdit Lib "MEAILS.DLL" (ByRef TargetListMember As ILISTMEMBERTYPE, ByRef NewListMember As ILISTMEMBERTYPE) As Int32
        Private Declare Function ListMemberRemove Lib "MEAILS.DLL" (ByRef lpListMember As ILISTMEMBERTYPE) As Int32
        Private Declare Function SetCurrentHost Lib "MEAILS.DLL" (ByVal CurrentHost As String) As Int32

        ' properties
        Private AddressVal As String
        Private AccountNameVal As String
        Private ListNameVal As String
        ''' <summary>
        ''' Long fields start at 0, not -1. A new instance therefore filters on Role 0 and Status 0
        ''' unless a caller sets these to -1.
        ''' </summary>
        Private ListMemberTypeVal As Long
        Private StatusVal As Long
        Private HostVal As String

        ''' <summary>
        ''' The provider object is created once, from AccountName, ListName and Host as they stand
        ''' at the first call. Changing those properties later does not rebuild it.
        ''' </summary>
        Public Overrides Sub ProviderInit()
            If Me.ProviderObject Is Nothing Then
                Me.ProviderObject = New CylaTia.Configuration.Providers.ListMember(Me.AccountName, Me.ListName, Me.Host)
            End If
        End Sub


        ''' <summary>
        ''' Turns each set property into an equality rule; -1 means the numeric fields are unset.
        ''' For example, Address "", AccountName "po", ListName "sales", type -1 and status -1 give
        ''' two rules, Postoffice and Mailbox. With no rules at all it returns Nothing rather than
        ''' an empty set.
        ''' </summary>
        Private Function GetMatchingRules() As AdapterBase.ColumnMatchingRules
            Dim Rules As New AdapterBase.ColumnMatchingRules

            If Not String.IsNullOrEmpty(Me.Address) Then
                Rules.AddRule(ListMemberColumns.Address, Me.Address, False, True, False)
            End If

            If Not String.IsNullOrEmpty(Me.AccountName) Then
                Rules.AddRule(ListMemberColumns.Postoffice, Me.AccountName, False, True, False)
            End If

            If Not String.IsNullOrEmpty(Me.ListName) Then
                Rules.AddRule(ListMemberColumns.Mailbox, Me.ListName, False, True, False)
            End If

            If Me.ListMemberType <> -1 Then
                Rules.AddRule(ListMemberColumns.Role, Me.ListMemberType, False, True)
            End If

            If Me.Status <> -1 Then
                Rules.AddRule(ListMemberColumns.Status, Me.Status, False, True)
            End If

            If Rules.Count = 0 Then
                Rules = Nothing
            End If


            Return Rules
        End Function

        ''' <summary>
        ''' Unlike the matching rules, this always adds all five columns, empty strings included, so
        ''' an add writes every field.
        ''' </summary>
        Private Function GetColumnValues() As AdapterBase.ColumnValues
            Dim ColVals As AdapterBase.ColumnValues

            Try
                ColVals = New AdapterBase.ColumnValues
                ColVals.AddValue(ListMemberColumns.Postoffice, Me.AccountName, False, True)
                ColVals.AddValue(ListMemberColumns.Mailbox, Me.ListName, False, True)
                ColVals.AddValue(ListMemberColumns.Address, Me.Address, False, True)
                ColVals.AddValue(ListMemberColumns.Role, Me.ListMemberType, False, True)
                ColVals.AddValue(ListMemberColumns.Status, Me.Status, False, True)
            Catch Ex As Exception
                ' Any failure while building the values gives Nothing, which AddListMember then
                ' passes on to the provider's Add.
                ColVals = Nothing
            End Try

            Return ColVals
        End Function

        ''' <summary>
        ''' Copies the provider's current row into the properties. Role and Status are read as
        ''' strings and converted implicitly to Long, so a value that does not convert throws. The
        ''' fields assigned before the throw keep their new values, and the method returns False. No
        ''' caller checks the result.
        ''' </summary>
        Private Function GetProperties() As Boolean
            Dim ProvResult As Boolean = True

            Try
                Me.AccountName = Me.ProviderObject.GetPropertyAsString(ListMemberColumns.Postoffice, "")
                Me.ListName = Me.ProviderObject.GetPropertyAsString(ListMemberColumns.Mailbox, "")
                Me.Address = Me.ProviderObject.GetPropertyAsString(ListMemberColumns.Address, "")
                Me.ListMemberType = Me.ProviderObject.GetPropertyAsString(ListMemberColumns.Role, "")
                Me.Status = Me.ProviderObject.GetPropertyAsString(ListMemberColumns.Status, "")
            Catch Ex As Exception
                ProvResult = False
            End Try

            Return ProvResult
        End Function

        ''' <summary>
        ''' Only the XP option has a native current host. Other platforms report success without
        ''' doing anything, since Host already went to the provider in ProviderInit.
        ''' </summary>
        Public Function SetHost() As Int32
            If ProviderPlatform.GetValue <> PlatformOptions.XP Then
                Return 1
            Else
                Return SetCurrentHost(Me.Host)
            End If
        End Function

        ''' <summary>
        ''' MemberwiseClone is shallow, so every clone shares the inherited provider object
        ''' reference with the original.
        ''' </summary>
        Public Function Clone() As ListMember
            Return Me.MemberwiseClone
        End Function


        Public Function FindFirstListMember() As Int32
            Dim MeListMember As New ILISTMEMBERTYPE
            Dim ProvResult As Int32

            ' Provider path: the search cursor stays open for FindNextListMember, and ListMembers
            ' ends it with FindClose.
            If ProviderPlatform.GetValue() <> PlatformOptions.XP Then

                ProviderInit()

                If Me.ProviderObject.FindFirst(GetMatchingRules()) Then
                    Call GetProperties()
                    ProvResult = 1
                Else
                    ProvResult = 0
                End If

            Else

                ' Only the three string fields go to the native call and come back from it. Role
                ' and Status are neither sent nor returned on this path.
                MeListMember.Address = Me.Address
                MeListMember.AccountName = Me.AccountName
                MeListMember.ListName = Me.ListName
                ProvResult = ListMemberFindFirst(MeListMember)

                Me.Address = MeListMember.Address
                Me.AccountName = MeListMember.AccountName
                Me.ListName = MeListMember.ListName

            End If

            Return ProvResult

        End Function

        Public Function FindNextListMember() As Int32
            Dim MeListMember As New ILISTMEMBERTYPE
            Dim ProvResult As Int32

            If ProviderPlatform.GetValue() <> PlatformOptions.XP Then
                ProviderInit()

                ' FindNext takes no rules; it continues the search that FindFirstListMember
                ' opened.
                If Me.ProviderObject.FindNext Then
                    Call GetProperties()
                    ProvResult = 1
                Else
                    ProvResult = 0
                End If

            Else

                MeListMember.Address = Me.Address
                MeListMember.AccountName = Me.AccountName
                MeListMember.ListName = Me.ListName
                ProvResult = ListMemberFindNext(MeListMember)

                Me.Address = MeListMember.Address
                Me.AccountName = MeListMember.AccountName
                Me.ListName = MeListMember.ListName

            End If

            Return ProvResult

        End Function

        Public Function AddListMember() As Int32
            Dim MeListMember As New ILISTMEMBERTYPE
            Dim ProvResult As Int32

            If ProviderPlatform.GetValue() <> PlatformOptions.XP Then
                ProviderInit()

                If Me.ProviderObject.Add(GetColumnValues, True) Then
                    ProvResult = 1
                Else
                    ProvResult = 0
                End If

            Else

                MeListMember.Address = Me.Address
                MeListMember.AccountName = Me.AccountName
                MeListMember.ListName = Me.ListName
                ProvResult = ListMemberAdd(MeListMember)

                Me.Address = MeListMember.Address
                Me.AccountName = MeListMember.AccountName
                Me.ListName = MeListMember.ListName

            End If

            Return ProvResult

        End Function

        Public Function GetListMember() As Int32
            Dim MeListMember As New ILISTMEMBERTYPE
            Dim ProvResult As Int32

            If ProviderPlatform.GetValue() <> PlatformOptions.XP Then
                ProviderInit()

                ' Unlike the find methods, this closes the query connection itself, so it stands
                ' alone and needs no FindClose.
                If Me.ProviderObject.GetFirst(GetMatchingRules) Then
                    Call GetProperties()
                    ProvResult = 1
                Else
                    ProvResult = 0
                End If
                Me.ProviderObject.QueryConnectionClose()
            Else

                MeListMember.Address = Me.Address
                MeListMember.AccountName = Me.AccountName
                MeListMember.ListName = Me.ListName
                ProvResult = ListMemberGet(MeListMember)

                Me.Address = MeListMember.Address
                Me.AccountName = MeListMember.AccountName
                Me.ListName = MeListMember.ListName

            End If

            Return ProvResult

        End Function


        Public Function RemoveListMember() As Int32
            Dim MeListMember As New ILISTMEMBERTYPE
            Dim ProvResult As Int32

            If ProviderPlatform.GetValue() <> PlatformOptions.XP Then
                ProviderInit()

                ' Deletes whatever matches the current properties. If none are set,
                ' GetMatchingRules passes Nothing as the rules.
                If Me.ProviderObject.Delete(GetMatchingRules, False, True) Then
                    ProvResult = 1
                Else
                    ProvResult = 0
                End If


            Else

                MeListMember.Address = Me.Address
                MeListMember.AccountName = Me.AccountName
                MeListMember.ListName = Me.ListName
                ProvResult = ListMemberRemove(MeListMember)

                Me.Address = MeListMember.Address
                Me.AccountName = MeListMember.AccountName
                Me.ListName = MeListMember.ListName

            End If

            Return ProvResult

        End Function

        ''' <summary>
        ''' The parameters are untyped, so they arrive as Object. The matching rules come from the
        ''' current, old properties, while only the non-empty or non -1 new values are written.
        ''' </summary>
        Public Function EditListMember(ByVal NewAddress, ByVal NewAccountName, ByVal NewListName, ByVal NewListMemberType, ByVal NewStatus) As Int32
            Dim MeListMember As ILISTMEMBERTYPE
            Dim NewMeListMember As ILISTMEMBERTYPE
            Dim ProvResult As Int32
            Dim ColVals As CylaTia.Configuration.AdapterBase.ColumnValues

            If ProviderPlatform.GetValue() <> PlatformOptions.XP Then
                ProviderInit()

                ColVals = New AdapterBase.ColumnValues

                If Not String.IsNullOrEmpty(NewAddress) Then
                    ColVals.AddValue(ListMemberColumns.Address, NewAddress)
                End If

                If Not String.IsNullOrEmpty(NewAccountName) Then
                    ColVals.AddValue(ListMemberColumns.Postoffice, NewAccountName)
                End If

                If Not String.IsNullOrEmpty(NewListName) Then
                    ColVals.AddValue(ListMemberColumns.Mailbox, NewListName)
                End If

                ' Comparing Object to -1 relies on late-bound conversion, so a type or status that
                ' cannot convert to a number throws here.
                If Not NewListMemberType = -1 Then
                    ColVals.AddValue(ListMemberColumns.Role, NewListMemberType)
                End If
                If Not NewStatus = -1 Then
                    ColVals.AddValue(ListMemberColumns.Status, NewStatus)
                End If


                ' GetMatchingRules is evaluated now, before the properties are overwritten below,
                ' so the edit targets the old record.
                If Me.ProviderObject.Edit(GetMatchingRules, ColVals, True) Then
                    ProvResult = 1
                Else
                    ProvResult = 0
                End If
            Else

                ' The native edit gets the old and new string fields only; the new type and status
                ' are not passed on this path.
                MeListMember.Address = Me.Address
                MeListMember.AccountName = Me.AccountName
                MeListMember.ListName = Me.ListName

                NewMeListMember.Address = NewAddress
                NewMeListMember.AccountName = NewAccountName
                NewMeListMember.ListName = NewListName

                ProvResult = ListMemberEdit(MeListMember, NewMeListMember)

            End If

            ' On success the three string properties take the passed values as given, including
            ' empty ones that were left out of the provider edit.
            If ProvResult = 1 Then
                Me.Address = NewAddress
                Me.AccountName = NewAccountName
                Me.ListName = NewListName

            End If

            Return ProvResult

        End Function

        Public Sub New()
        End Sub

        Public Property Address() As String
            Get
                Return AddressVal
            End Get
            Set(ByVal value As String)
                AddressVal = value
            End Set
        End Property

        Public Property AccountName() As String
            Get
                Return AccountNameVal
            End Get
            Set(ByVal value As String)
                AccountNameVal = value
            End Set
        End Property

        Public Property ListName() As String
            Get
                Return ListNameVal
            End Get
            Set(ByVal value As String)
                ListNameVal = value
            End Set
        End Property

        Public Property ListMemberType() As Long
            Get
                Return ListMemberTypeVal
            End Get
            Set(ByVal value As Long)
                ListMemberTypeVal = value
            End Set
        End Property

        Public Property Status() As Long
            Get
                Return StatusVal
            End Get
            Set(ByVal value As Long)
                StatusVal = value
            End Set
        End Property

        Public Property Host() As String
            Get
                Return HostVal
            End Get
            Set(ByVal value As String)
                HostVal = value
            End Set
        End Property


        ''' <summary>
        ''' Lists every member of one list. It uses a single working instance, stores a clone of
        ''' each hit and resets the criteria between steps. The Using block disposes the instance,
        ''' and FindClose runs whether or not anything was found.
        ''' </summary>
        Public Shared Function ListMembers(ByVal Postoffice As String, ByVal ListName As String) As List(Of ListMember)

            Dim oList As New List(Of ListMember)

            Using ListMember As New CylaTia.Administration.ListMember()

                ListMember.Address = ""
                ListMember.AccountName = Postoffice
                ListMember.ListName = ListName
                ' An empty Host is what ProviderInit receives on the first find, since the
                ' provider object does not exist yet.
                ListMember.Host = ""

                If ListMember.FindFirstListMember() = 1 Then
                    Do
                        ' The clone is taken before the criteria are reset below, so each stored
                        ' member keeps the values found for it.
                        oList.Add(ListMember.Clone())

                        ' On the native path the struct is rebuilt from these properties, so
                        ' Address goes back to empty and each FindNext searches by post office and
                        ' list only.
                        ListMember.Address = ""
                        ListMember.AccountName = Postoffice
                        ListMember.ListName = ListName

                    Loop While ListMember.FindNextListMember() = 1

                End If

                ListMember.FindClose()

                ListMembers = oList

            End Using

        End Function


    End Class


    ''' <summary>
    ''' Carries the outcome of one login attempt. Every field starts at a neutral default until the
    ''' login code fills it.
    ''' </summary>
    <CLSCompliant(True)> Public Class LoginResult

        Public bReportLoginFailure As Boolean = False

        Public KeyProvider As String = ""

        Public bKeyRequiresReset As Boolean = False

        Public bPromptForKey As Boolean = False

        ''' <summary>
        ''' Not initialised, so it holds the enum's zero value until it is set.
        ''' </summary>
        Public FailureCode As LoginResultCodes

        ''' <summary>
        ''' The 0 default is the value until a result is stored.
        ''' </summary>
        Public AuthenticationResult As Long = 0

        Public SystemDescription As String = ""

        ''' <summary>
        ''' Empty until set; nothing here builds it, and callers should treat empty as no value.
        ''' </summary>
        Public QRCodeURL As String = ""

        Public TOTPCode As String = ""

    End Class

End Namespace
