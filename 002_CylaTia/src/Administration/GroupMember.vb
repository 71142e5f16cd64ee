' Manages one mail group member, named by address, post office and mailbox, through one of two
' back ends chosen on every call. When ProviderPlatform.GetValue() is non-zero, the methods work
' through a lazily created provider object, turning the properties into column matching rules or
' column values and reading result rows back into the properties. Otherwise they copy the
' properties into a fixed-size structure, pass it by reference to the native library, and copy the
' possibly rewritten fields back. Enumeration follows a FindFirst, then FindNext, then FindClose
' order, which ListGroupMembers drives, cloning the instance once per member found.
Imports CylaTia.Administration.Providers

Namespace Administration

    ''' <summary>
    ''' Defines a member of a mail group.
    ''' </summary>
    <CLSCompliant(True)> _
    Public Class GroupMember
        Inherits ProviderAdapterBase

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Every native entry takes the structure ByRef so the library can write a found or changed
        ''' member back into it, and its Integer result goes straight back to the caller.
        ''' </summary>
        Private Declare Function GroupMemberGet Lib "MEAIPO.DLL" ( _
            ByRef lpGroupMember As IGROUPMEMBERTYPE _
        ) As Integer

        Private Declare Function GroupMemberFindFirst Lib "MEAIPO.DLL" ( _
            ByRef lpGroupMember As IGROUPMEMBERTYPE _
        ) As Integer

        Private Declare Function GroupMemberFindNext Lib "MEAIPO.DLL" ( _
            ByRef lpGroupMember As IGROUPMEMBERTYPE _
        ) As Integer

        Private Declare Function GroupMemberAdd Lib "MEAIPO.DLL" ( _
            ByRef lpGroupMember As IGROUPMEMBERTYPE _
        ) As Integer

        Private Declare Function GroupMemberEdit Lib "MEAIPO.DLL" ( _
            ByRef TargetGroupMember As IGROUPMEMBERTYPE, _
            ByRef NewGroupMember As IGROUPMEMBERTYPE _
        ) As Integer

        Private Declare Function GroupMemberRemove Lib "MEAIPO.DLL" ( _
            ByRef lpGroupMember As IGROUPMEMBERTYPE _
        ) As Integer

        Private Declare Function SetCurrentHost Lib "MEAIPO.DLL" ( _
            ByVal CurrentHost As String _
        ) As Integer

        ''' <summary>
        ''' Creates the provider object only when none exists yet, so the Postoffice, Mailbox and
        ''' Host values it is given are the ones set before the first provider-path call on this
        ''' instance.
        ''' </summary>
        Public Overrides Sub ProviderInit()
            If (ProviderObject Is Nothing) Then
                ProviderObject = New CylaTia.Configuration.Providers.GroupMember(Me.Postoffice, Me.Mailbox, Host)
            End If
        End Sub

        ''' <summary>
        ''' Gets the matching rules for GroupMember
        ''' </summary>
        ''' <returns></returns>
        Private Function GetMatchingRules() As Configuration.AdapterBase.ColumnMatchingRules
            ' Column 0 is Address, 1 is Postoffice and 2 is Mailbox, the same mapping
            ' GetColumnValues, GetProperties and EditGroupMember use. Only non-empty properties
            ' become rules: with Postoffice "PO1", Mailbox "Sales" and Address "", the result
            ' holds two rules, for columns 1 and 2.
            Dim ColumnMatchingRules As New Configuration.AdapterBase.ColumnMatchingRules
            If Not String.IsNullOrEmpty(Address) Then
                ColumnMatchingRules.AddRule(0, Address, False, True, False)
            End If

            If Not String.IsNullOrEmpty(Postoffice) Then
                ColumnMatchingRules.AddRule(1, Postoffice, False, True, False)
            End If

            If Not String.IsNullOrEmpty(Mailbox) Then
                ColumnMatchingRules.AddRule(2, Mailbox, False, True, False)
            End If

            ' When no property is set, Nothing is returned instead of an empty rule set.
            If ColumnMatchingRules.Count = 0 Then
                ColumnMatchingRules = Nothing
            End If

            Return ColumnMatchingRules
        End Function

        ''' <summary>
        ''' Gets column values for a group member
        ''' </summary>
        ''' <returns></returns>
        Private Function GetColumnValues() As Configuration.AdapterBase.ColumnValues
            Dim ColumnValues As Configuration.AdapterBase.ColumnValues
            Try

                ' Unlike the matching rules, all three columns are added here, empty values
                ' included, so an add writes every column.
                ColumnValues = New Configuration.AdapterBase.ColumnValues
                ColumnValues.AddValue(1, Postoffice, False, True)
                ColumnValues.AddValue(2, Mailbox, False, True)
                ColumnValues.AddValue(0, Address, False, True)
            Catch ex As Exception
                ' Any failure while building the values yields Nothing rather than a partial set.
                ColumnValues = Nothing
            End Try
            Return ColumnValues
        End Function

        ''' <summary>
        ''' Gets all properties for the current group member
        ''' </summary>
        Private Function GetProperties() As Boolean
            Dim Result As Boolean = True
            Try
                ' Empty string is the default passed for each read; if one read throws, properties
                ' read before it keep their new values and the method returns False.
                Postoffice = ProviderObject.GetPropertyAsString(1, "")
                Mailbox = ProviderObject.GetPropertyAsString(2, "")
                Address = ProviderObject.GetPropertyAsString(0, "")
            Catch ex As Exception
                Result = False
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Sets the IPO host to connect to
        ''' </summary>
        ''' <returns></returns>
        Public Function SetHost() As Integer
            ' The provider platform has no host switch here, so it reports 1 without calling the
            ' library.
            If (ProviderPlatform.GetValue() <> 0) Then
                Return (1)
            Else
                Return (SetCurrentHost(Host))
            End If
        End Function

        ''' <summary>
        ''' Returns a clone of this instance
        ''' </summary>
        ''' <returns></returns>
        Public Function Clone() As GroupMember
            ' MemberwiseClone gives a shallow copy carrying the same property values, which lets
            ' ListGroupMembers keep one result per member while it keeps reusing the same search
            ' instance.
            Return Me.MemberwiseClone
        End Function


        Public Function FindFirstGroupMember() As Integer
            ' On the provider path, only a true result maps to 1; the matched row is then copied
            ' into the properties.
            If (ProviderPlatform.GetValue() <> 0) Then
                ProviderInit()
                If ProviderObject.FindFirst(GetMatchingRules) Then
                    GetProperties()
                    Return 1
                Else
                    Return 0
                End If
            Else
                ' The structure is a value type, so declaring it is enough to marshal it. The
                ' function returns the library's code unchanged, which need not be 0 or 1.
                Dim GroupMember As IGROUPMEMBERTYPE
                GroupMember.Address = Address
                GroupMember.Postoffice = Postoffice
                GroupMember.Mailbox = Mailbox
                FindFirstGroupMember = GroupMemberFindFirst(GroupMember)
                Address = GroupMember.Address
                Postoffice = GroupMember.Postoffice
                Mailbox = GroupMember.Mailbox
            End If
        End Function


        Public Function FindNextGroupMember() As Integer
            If (ProviderPlatform.GetValue() <> 0) Then
                ProviderInit()
                ' Continues the query that FindFirstGroupMember opened on the provider object, so
                ' it must follow a successful FindFirstGroupMember.
                If ProviderObject.FindNext Then
                    GetProperties()
                    Return 1
                Else
                    Return 0
                End If
            Else
                Dim GroupMember As IGROUPMEMBERTYPE
                GroupMember.Address = Address
                GroupMember.Postoffice = Postoffice
                GroupMember.Mailbox = Mailbox
                FindNextGroupMember = GroupMemberFindNext(GroupMember)
                Address = GroupMember.Address
                Postoffice = GroupMember.Postoffice
                Mailbox = GroupMember.Mailbox
            End If
        End Function


        Public Function AddGroupMember() As Integer
            If (ProviderPlatform.GetValue() <> 0) Then
                ProviderInit()
                ' Passes GetColumnValues, so every column is written, including empty ones.
                If ProviderObject.Add(GetColumnValues(), True) Then
                    Return 1
                Else
                    Return 0
                End If
            Else

                Dim GroupMember As IGROUPMEMBERTYPE
                GroupMember.Address = Address
                GroupMember.Postoffice = Postoffice
                GroupMember.Mailbox = Mailbox
                AddGroupMember = GroupMemberAdd(GroupMember)
                Address = GroupMember.Address
                Postoffice = GroupMember.Postoffice
                Mailbox = GroupMember.Mailbox
            End If
        End Function

        Public Function GetGroupMember() As Integer
            If (ProviderPlatform.GetValue() <> 0) Then
                ProviderInit()
                ' A single lookup rather than an enumeration, so the query connection is closed
                ' right after it, whether or not a row matched.
                If ProviderObject.GetFirst(GetMatchingRules()) Then
                    GetProperties()
                    GetGroupMember = 1
                Else
                    GetGroupMember = 0
                End If
                ProviderObject.QueryConnectionClose()
            Else
                Dim GroupMember As IGROUPMEMBERTYPE
                GroupMember.Address = Address
                GroupMember.Postoffice = Postoffice
                GroupMember.Mailbox = Mailbox
                GetGroupMember = GroupMemberGet(GroupMember)
                Address = GroupMember.Address
                Postoffice = GroupMember.Postoffice
                Mailbox = GroupMember.Mailbox
            End If
        End Function

        Public Function RemoveGroupMember() As Integer
            If ProviderPlatform.GetValue() <> 0 Then
                ProviderInit()
                ' Matches the rows to delete with the same rules a lookup would use, built from
                ' whichever properties are non-empty.
                If ProviderObject.Delete(GetMatchingRules, False, True) Then
                    Return 1
                Else
                    Return 0
                End If
            Else
                Dim GroupMember As IGROUPMEMBERTYPE
                GroupMember.Address = Address
                GroupMember.Postoffice = Postoffice
                GroupMember.Mailbox = Mailbox
                RemoveGroupMember = GroupMemberRemove(GroupMember)
                Address = GroupMember.Address
                Postoffice = GroupMember.Postoffice
                Mailbox = GroupMember.Mailbox
            End If
        End Function

        Public Function EditGroupMember(ByVal NewAddress As String, ByVal NewPostoffice As String, ByVal NewMailbox As String) As Integer
            If (ProviderPlatform.GetValue() <> 0) Then
                ProviderInit()

                ' Only non-empty new values become column updates on the provider path, while the
                ' current properties supply the matching rules for the row being changed.
                Dim ColumnValues As New Configuration.AdapterBase.ColumnValues

                If Not String.IsNullOrEmpty(NewAddress) Then
                    ColumnValues.AddValue(0, NewAddress, False, True)
                End If

                If Not String.IsNullOrEmpty(NewPostoffice) Then
                    ColumnValues.AddValue(1, NewPostoffice, False, True)
                End If

                If Not String.IsNullOrEmpty(NewMailbox) Then
                    ColumnValues.AddValue(2, NewMailbox, False, True)
                End If

                If ProviderObject.Edit(Me.GetMatchingRules, ColumnValues, True) Then
                    EditGroupMember = 1
                Else
                    EditGroupMember = 0
                End If

            Else
                ' The first structure names the existing member and the second carries the
                ' replacement values, passed as given.
                Dim GroupMember As IGROUPMEMBERTYPE
                GroupMember.Address = Address
                GroupMember.Postoffice = Postoffice
                GroupMember.Mailbox = Mailbox
                Dim NewMailboxStruct As IGROUPMEMBERTYPE
                NewMailboxStruct.Address = NewAddress
                NewMailboxStruct.Postoffice = NewPostoffice
                NewMailboxStruct.Mailbox = NewMailbox
                EditGroupMember = GroupMemberEdit(GroupMember, NewMailboxStruct)
            End If
            ' The properties move to the new arguments only on a result of 1, so after a failed
            ' edit they still name the original member.
            If EditGroupMember = 1 Then
                Address = NewAddress
                Postoffice = NewPostoffice
                Mailbox = NewMailbox
            End If
        End Function

        Public Property Address() As String
            Get
                Return (AddressVal)
            End Get
            Set(ByVal Value As String)
                AddressVal = Value
            End Set
        End Property

        Public Property Postoffice() As String
            Get
                Return (PostofficeVal)
            End Get
            Set(ByVal Value As String)
                PostofficeVal = Value
            End Set
        End Property

        Public Property Mailbox() As String
            Get
                Return (MailboxVal)
            End Get
            Set(ByVal Value As String)
                MailboxVal = Value
            End Set
        End Property

        Public Property Host() As String
            Get
                Return (HostVal)
            End Get
            Set(ByVal Value As String)
                HostVal = Value
            End Set
        End Property

        ''' <summary>
        ''' Lists group members
        ''' </summary>
        ''' <param name="Postoffice"></param>
        ''' <param name="GroupName"></param>
        ''' <returns></returns>
        Public Shared Function ListGroupMembers(ByVal Postoffice As String, ByVal GroupName As String) As List(Of GroupMember)
            ' The search instance is disposed at the end of the Using block, after FindClose, even
            ' if enumeration throws.
            Dim GroupMembers As New List(Of GroupMember)
            Using Posto As New GroupMember
                ' An empty Address leaves only the post office and group name as search keys.
                Posto.Address = ""
                Posto.Postoffice = Postoffice
                Posto.Mailbox = GroupName
                Posto.Host = ""
                If (Posto.FindFirstGroupMember = 1) Then

                    Do
                        GroupMembers.Add(Posto.Clone)
                        ' Each find call overwrites the properties with the member it found, so
                        ' the search keys are restored before FindNextGroupMember. Otherwise the
                        ' next call would search from the previous member's values. Only a result
                        ' of 1 continues the loop.
                        Posto.Address = ""
                        Posto.Postoffice = Postoffice
                        Posto.Mailbox = GroupName
                    Loop While (Posto.FindNextGroupMember = 1)
                End If
                ' Runs whether or not FindFirstGroupMember found anything.
                Posto.FindClose()
            End Using
            Return GroupMembers
        End Function


        ''' <summary>
        ''' Layout shared with the native library: fixed inline text buffers of 256, 128 and 128
        ''' characters. Longer strings are cut by the marshaler to fit.
        ''' </summary>
        Private Structure IGROUPMEMBERTYPE
            <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> _
            Public Address As String
            <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> _
            Public Postoffice As String
            <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> _
            Public Mailbox As String
        End Structure

        ''' <summary>
        ''' Backing stores for the four properties; Host is only passed to the provider object and
        ''' to SetCurrentHost.
        ''' </summary>
        Dim AddressVal As String
        Dim PostofficeVal As String
        Dim MailboxVal As String
        Dim HostVal As String
    End Class

End Namespace
