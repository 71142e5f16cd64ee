' Allocates and resolves S-1-5-21 style identifiers for accounts and their mailboxes, keeping the
' numeric parts in XML index files and in stored options. An account gets an id from the shared
' Postoffices\Authority.xml index plus two random sub-authorities, saved together as "a-b-c" under
' the AccountId option. A mailbox gets a resource id from the account's own RID.xml index,
' numbered from 1000. GetMailboxSID reads or creates the account parts, allocates the resource id
' and stores the assembled SID, while GetURIFromSID reverses this by looking both ids up in the
' same indexes; ObjectIndex does the loading, id assignment and saving for both kinds of index.
Imports System.Xml
Imports System.Xml.Serialization

Namespace Administration

    Public Class SecurityIdentifiers
        Private Const SIDLabel As String = "SID"
        Private Const AccountIdLabel As String = "AccountId"

        ''' <summary>
        ''' Draws a uniformly distributed value in lowerbound..upperbound inclusive from the
        ''' cryptographic generator by rejection sampling; any exception makes it return 1.
        ''' </summary>
        Public Shared Function GetRandom(Optional ByVal lowerbound As UInteger = 1, Optional ByVal upperbound As UInteger = 2147483646) As UInteger
            Try
                Dim range As ULong = CULng(upperbound) - CULng(lowerbound) + 1UL
                ' limit is the largest multiple of range not above 2^32, so keeping only values
                ' below it makes value Mod range unbiased. With the defaults range is 2147483646
                ' and limit is 2 * 2147483646 = 4294967292, so only the top four 32-bit values are
                ' redrawn.
                Dim limit As ULong = (4294967296UL \ range) * range
                Dim buffer(3) As Byte
                Dim value As ULong
                Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
                    Do
                        rng.GetBytes(buffer)
                        value = BitConverter.ToUInt32(buffer, 0)
                    Loop While value >= limit
                End Using
                ' Example with the defaults: value 2147483650 gives 2147483650 Mod 2147483646 = 4,
                ' plus lowerbound 1 = 5.
                Return CUInt((value Mod range) + CULng(lowerbound))
            Catch ex As Exception
                Return 1
            End Try
        End Function

        ''' <summary>
        ''' Registers Account in Authority.xml and fills Authority with two random sub-authorities
        ''' and the new index id as SubAuthority3, stored as "a-b-c". Callers should judge success
        ''' by Authority.SubAuthority3, which is left at 0 whenever the parts were not stored; the
        ''' return value is the index id, or 0 if the index cannot be loaded or an exception occurs.
        ''' </summary>
        Public Shared Function AllocateAccountId(ByVal Account As String, ByRef Authority As SIDAuthority) As Integer
            If Authority Is Nothing Then
                Authority = New SIDAuthority
            End If
            ' Cleared first so that every failure path leaves SubAuthority3 at 0.
            Authority.SubAuthority3 = 0
            Try
                Dim sObjectIndexFile As String = GetMailConfigDirectory("") & "\Postoffices\Authority.xml"
                Dim oObjectIndex As ObjectIndex = Nothing

                If ObjectIndex.Load(sObjectIndexFile, oObjectIndex) Then
                    Dim Item As New ObjectIndex.Item With {.Name = Account, .Type = 1}
                    ' AddItem returns False for a name already in the index (compared
                    ' case-insensitively) and then swaps Item for the existing entry, so the
                    ' return below gives the account's existing id while no new sub-authorities
                    ' are generated or stored.
                    If oObjectIndex.AddItem(Item) Then
                        ObjectIndex.Save(sObjectIndexFile, oObjectIndex)
                        Authority.SubAuthority1 = GetRandom()
                        Authority.SubAuthority2 = GetRandom()
                        Authority.SubAuthority3 = Item.Id

                        ' Store the SIDParts against the account
                        If SystemOption.SetSystemOption("1", Account, AccountIdLabel, String.Format("{0}-{1}-{2}", Authority.SubAuthority1, Authority.SubAuthority2, Authority.SubAuthority3), "") <> 1 Then
                            ' A store result other than 1 counts as failure: the index entry stays
                            ' saved, but the account has no stored parts.
                            Authority.SubAuthority3 = 0
                        End If
                    End If
                    Return Item.Id
                End If
            Catch ex As Exception
                Authority.SubAuthority3 = 0
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Holds the numeric parts of a SID after the fixed S-1-5-21 prefix: two sub-authorities,
        ''' the account id (SubAuthority3) and the mailbox resource id.
        ''' </summary>
        Public Class SIDAuthority
            Public SubAuthority1 As Integer
            Public SubAuthority2 As Integer
            Public SubAuthority3 As Integer
            Public ResourceId As Integer

            ''' <summary>
            ''' Reads the parts from the end of the split string so both long and short forms work:
            ''' "S-1-5-21-11-22-7-1001" yields 11, 22, 7 and 1001, while the six-part
            ''' "S-1-5-21-7-1001" sets only SubAuthority3 = 7 and ResourceId = 1001 and leaves the
            ''' first two sub-authorities unchanged. An unparseable number becomes 0 through
            ''' TryParse and the method still returns True; a wrong prefix returns False without
            ''' touching any field.
            ''' </summary>
            Public Function Parse(ByVal SID As String) As Boolean
                Parse = False
                Dim arrParts() As String = SID.Split("-")
                If SIDIsValid(arrParts) Then
                    'S-1-5-21-1126982940-3495831176-3765747185-1004
                    If arrParts.Length > 6 Then
                        Integer.TryParse(arrParts(arrParts.Length - 4), SubAuthority1)
                        Integer.TryParse(arrParts(arrParts.Length - 3), SubAuthority2)
                    End If
                    Integer.TryParse(arrParts(arrParts.Length - 2), SubAuthority3)
                    Integer.TryParse(arrParts(arrParts.Length - 1), ResourceId)
                    Return True
                End If
            End Function
        End Class

        ' generates a new mailbox id and stores against the account
        Public Shared Function AllocateMailboxId(ByVal Account As String, ByVal MailboxName As String) As Integer
            AllocateMailboxId = 0
            Try
                ' Each account has its own RID.xml, so resource ids are unique only within one
                ' account; the BaseValue of 1000 makes the first mailbox in a new index get 1001.
                Dim sObjectIndexFile As String = GetMailConfigDirectory("") & "\Postoffices\" & Account & "\RID.xml"
                Dim oObjectIndex As ObjectIndex = Nothing

                If ObjectIndex.Load(sObjectIndexFile, oObjectIndex, "cylatia:config:itemindex", 1000) Then
                    Dim Item As New ObjectIndex.Item With {.Name = MailboxName, .Type = 1}
                    ' A mailbox name already present, compared case-insensitively, is not saved
                    ' again; AddItem replaces Item with the existing entry, so its id is returned.
                    If oObjectIndex.AddItem(Item) Then
                        ObjectIndex.Save(sObjectIndexFile, oObjectIndex)
                    End If
                    Return Item.Id
                End If
            Catch ex As Exception
                Return 0
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Example: ResourceId 1001, AccountId 7 and sub-authorities 11 and 22 give
        ''' "S-1-5-21-11-22-7-1001"; when the caller passes no sub-authorities, both are 1.
        ''' </summary>
        Public Shared Function GenerateResourceSid(ByVal ResourceId As Integer, ByVal AccountId As Integer, Optional ByVal SubAuthority1 As Integer = 1, Optional ByVal SubAuthority2 As Integer = 1) As String
            ' S-1-5-21-subauth1-subauthority2-subauthority3-RID
            Dim SubAuthority3 As Integer
            SubAuthority3 = AccountId
            GenerateResourceSid = String.Format("S-{0}-{1}-{2}-{3}-{4}-{5}-{6}", 1, 5, 21, SubAuthority1, SubAuthority2, SubAuthority3, ResourceId)
        End Function

        ''' <summary>
        ''' Fills Authority from the AccountId option, allocating new parts through
        ''' AllocateAccountId when none are stored. In that case the result stays True whether or
        ''' not allocation succeeded, so callers check SubAuthority3 &gt; 0. Returns False only for
        ''' an unparsable account id or an exception.
        ''' </summary>
        Public Shared Function GetAccountAuthority(ByVal Account As String, ByRef Authority As SIDAuthority) As Boolean
            GetAccountAuthority = True
            Try
                If Authority Is Nothing Then
                    Authority = New SIDAuthority
                End If
                Authority.SubAuthority3 = 0

                Dim sAccountSidParts As String = SystemOption.GetSystemOption("1", Account, AccountIdLabel, String.Empty, "", Nothing)
                If String.IsNullOrEmpty(sAccountSidParts) Then
                    AllocateAccountId(Account, Authority)
                    Exit Function
                End If

                ' A stored value of "11-22-7" sets all three parts. With any other part count,
                ' only SubAuthority3 is taken, from the last part, and the first two keep whatever
                ' the caller passed in.
                Dim arrParts() As String = sAccountSidParts.Split("-")
                If arrParts.Length = 3 Then
                    Integer.TryParse(arrParts(0), Authority.SubAuthority1)
                    Integer.TryParse(arrParts(1), Authority.SubAuthority2)
                End If
                If Not Integer.TryParse(arrParts(arrParts.Length - 1), Authority.SubAuthority3) Then
                    Authority.SubAuthority3 = 0
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Checks only the fixed S-1-5-21 prefix and a minimum of six parts, not that the remaining
        ''' parts are numeric; a Nothing array raises inside the Try and yields False.
        ''' </summary>
        Private Shared Function SIDIsValid(ByVal arrSidParts() As String) As Boolean
            Try
                Return arrSidParts.Length >= 6 AndAlso arrSidParts(0) = "S" AndAlso arrSidParts(1) = "1" AndAlso arrSidParts(2) = "5" AndAlso arrSidParts(3) = "21"
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Nothing or an empty string falls through to the function's default result, False.
        ''' </summary>
        Public Shared Function SIDIsValid(ByVal SID As String) As Boolean
            Try
                If String.IsNullOrEmpty(SID) = False Then _
                    Return SIDIsValid(SID.Split("-"))
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Maps a SID back to "SF:account/mailbox". It finds the account name from SubAuthority3 in
        ''' Authority.xml and the mailbox name from ResourceId in that account's RID.xml; if any
        ''' step finds nothing, the result stays empty, including for a SID whose ResourceId is 0.
        ''' </summary>
        Public Shared Function GetURIFromSID(ByVal SID As String, Optional bValidate As Boolean = False) As String
            ' Get the user account and check it with the subauthority
            GetURIFromSID = String.Empty
            Try
                Dim Authority As New SIDAuthority
                Authority.Parse(SID)

                If Authority.SubAuthority3 > 0 Then
                    Dim sAccountIndex As String = GetMailConfigDirectory("") & "\Postoffices\Authority.xml"
                    Dim oObjectIndex As ObjectIndex = Nothing

                    If ObjectIndex.Load(sAccountIndex, oObjectIndex) Then
                        Dim oItem As ObjectIndex.Item = Nothing
                        If oObjectIndex.IDIndex.TryGetValue(Authority.SubAuthority3, oItem) Then

                            Dim bSIDValid As Boolean = True
                            ' With bValidate, the random sub-authorities in the SID must equal
                            ' those stored for the account, so a SID with the right ids but other
                            ' sub-authorities resolves to nothing. GetAccountAuthority may
                            ' allocate parts if the account has none stored.
                            If bValidate Then
                                Dim CurrentSIDAuthority As New SIDAuthority
                                bSIDValid = GetAccountAuthority(oItem.Name, CurrentSIDAuthority)

                                If bSIDValid Then
                                    bSIDValid = (Authority.SubAuthority1 = CurrentSIDAuthority.SubAuthority1 AndAlso Authority.SubAuthority2 = CurrentSIDAuthority.SubAuthority2)
                                End If
                            End If
                            If bSIDValid Then
                                If Authority.ResourceId > 0 Then
                                    Dim sMailboxIndex As String = GetMailConfigDirectory("") & "\Postoffices\" & oItem.Name & "\RID.xml"
                                    Dim oMailboxIndex As ObjectIndex = Nothing

                                    If ObjectIndex.Load(sMailboxIndex, oMailboxIndex, "cylatia:config:itemindex", 1000) Then
                                        Dim oMailboxItem As ObjectIndex.Item = Nothing
                                        If oMailboxIndex.IDIndex.TryGetValue(Authority.ResourceId, oMailboxItem) Then
                                            GetURIFromSID = "SF:" & oItem.Name & "/" & oMailboxItem.Name
                                        End If
                                    End If
                                End If
                            Else
                                GetURIFromSID = String.Empty
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                GetURIFromSID = String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Returns the mailbox's stored SID when it passes SIDIsValid. Otherwise it builds one from
        ''' the account's authority and a newly allocated resource id, and returns it only after
        ''' SetSystemOption confirms the store with 1. An empty account or mailbox name gives an
        ''' empty string.
        ''' </summary>
        Public Shared Function GetMailboxSID(ByVal Account As String, ByVal MailboxName As String) As String
            GetMailboxSID = String.Empty
            Try
                If String.IsNullOrEmpty(Account) = False AndAlso String.IsNullOrEmpty(MailboxName) = False Then
                    GetMailboxSID = Options.GetMailboxOption(Account, MailboxName, SIDLabel, String.Empty, False)
                    If SIDIsValid(GetMailboxSID) = False Then
                        Dim AccountSid As SIDAuthority = Nothing
                        If GetAccountAuthority(Account, AccountSid) Then
                            If AccountSid IsNot Nothing Then
                                If AccountSid.SubAuthority3 > 0 Then
                                    Dim ResourceId As Integer = AllocateMailboxId(Account, MailboxName)
                                    If ResourceId > 0 Then
                                        Dim sid As String = GenerateResourceSid(ResourceId, AccountSid.SubAuthority3, AccountSid.SubAuthority1, AccountSid.SubAuthority2)
                                        ' The key here is "account/mailbox" with type 2, whereas
                                        ' the AccountId parts use type "1" keyed by the account
                                        ' alone.
                                        If SystemOption.SetSystemOption(2, Account & "/" & MailboxName, SIDLabel, sid, "") = 1 Then
                                            GetMailboxSID = sid
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            GetMailboxSID = String.Empty
                        End If
                    End If
                End If
            Catch ex As Exception
                GetMailboxSID = String.Empty
            End Try
        End Function
        ''' <summary>
        ''' XML index of named items with numeric ids. LastUID holds the last id issued, and the two
        ''' XmlIgnore dictionaries are rebuilt from Items on every Load and kept in step by AddItem.
        ''' </summary>
        <XmlRoot(Namespace:="cylatia:config:itemindex", ElementName:="Items", DataType:="string", IsNullable:=True)> _
        Public Class ObjectIndex
            <XmlAttribute(AttributeName:="LastUID")> _
            Public LastIndex As Integer
            <XmlElement(ElementName:="Item")> _
            Public Items As New List(Of Item)
            <XmlIgnore()> _
            Public LastModified As Date
            <XmlIgnore()> _
            Public LastLoaded As Date
            <XmlIgnore()> _
            Public ValueIndex As New Dictionary(Of String, Item)
            <XmlIgnore()> _
            Public IdIndex As New Dictionary(Of Integer, Item)

            Public Class Item
                <XmlAttribute(AttributeName:="UID")> _
                Public Id As Integer
                <XmlAttribute(AttributeName:="Type")> _
                Public Type As Integer
                <XmlElement(ElementName:="Name")> _
                Public Name As String
            End Class

            ''' <summary>
            ''' Returns True even if some items could not be indexed, because AppendItemToIndex
            ''' results are not checked; an item with a duplicate name or id is left out of one or
            ''' both dictionaries but stays in Items.
            ''' </summary>
            Public Shared Function PopulateIndexes(ByRef oObjectIndex As ObjectIndex) As Boolean
                PopulateIndexes = True
                If oObjectIndex IsNot Nothing Then
                    For Each X As Item In oObjectIndex.Items
                        AppendItemToIndex(oObjectIndex, X)
                    Next
                Else
                    Return False
                End If
            End Function

            ''' <summary>
            ''' Adds the name key before the id key. A duplicate name fails before IdIndex is
            ''' touched, while a duplicate id fails after the name is already indexed; a Nothing
            ''' Name throws inside the first Try and gives False.
            ''' </summary>
            Public Shared Function AppendItemToIndex(ByRef oObjectIndex As ObjectIndex, ByVal Item As Item) As Boolean
                AppendItemToIndex = True

                Try
                    oObjectIndex.ValueIndex.Add(Item.Name.ToLowerInvariant, Item)
                Catch ex As Exception
                    Return False
                End Try

                Try
                    oObjectIndex.IdIndex.Add(Item.Id, Item)
                Catch ex As Exception
                    Return False
                End Try
            End Function

            ''' <summary>
            ''' A missing file is not an error: it yields a new empty index whose LastIndex is
            ''' BaseValue, so the first id issued is BaseValue + 1, and nothing is written until
            ''' Save. An unreadable or invalid file sets oObjectIndex to Nothing and returns False.
            ''' </summary>
            Public Shared Function Load(ByVal sFilePath As String, ByRef oObjectIndex As ObjectIndex, Optional ByVal sNamespace As String = "cylatia:config:itemindex", Optional ByVal BaseValue As Integer = 0) As Boolean
                Load = True
                If IO.File.Exists(sFilePath) Then
                    Dim XmlFormatter As New System.Xml.Serialization.XmlSerializer(GetType(ObjectIndex), sNamespace)

                    Dim XmlStream As System.IO.TextReader = Nothing
                    Try
                        XmlStream = New System.IO.StreamReader(sFilePath)
                        oObjectIndex = XmlFormatter.Deserialize(XmlStream)

                        If oObjectIndex IsNot Nothing Then
                            PopulateIndexes(oObjectIndex)
                            oObjectIndex.LastLoaded = DateTime.UtcNow
                            oObjectIndex.LastModified = IO.File.GetLastWriteTimeUtc(sFilePath)
                        End If
                        XmlStream.Close()
                    Catch ex As Exception
                        If XmlStream IsNot Nothing Then
                            XmlStream.Close()
                        End If
                        oObjectIndex = Nothing
                        Return False
                    End Try
                Else
                    oObjectIndex = New ObjectIndex
                    oObjectIndex.LastIndex = BaseValue
                    oObjectIndex.LastLoaded = DateTime.UtcNow
                End If
            End Function

            ''' <summary>
            ''' The id actually stored comes from LastIndex + 1 in the overload called below, not
            ''' from the Id argument.
            ''' </summary>
            Public Function AddItem(ByVal Id As Integer, ByVal Name As String, Optional ByVal Type As Integer = 1) As Boolean
                Dim Item As New Item With {.Id = Id, .Name = Name, .Type = Type}
                Return AddItem(Item)
            End Function

            ''' <summary>
            ''' Gives Item the next id and appends it only if both dictionaries accept it; on a name
            ''' clash the caller's Item variable is replaced by the existing entry and False is
            ''' returned. Example: with LastIndex 1000, adding "Inbox" stores id 1001, and adding
            ''' "INBOX" afterwards returns False with Item set to the 1001 entry.
            ''' </summary>
            Public Function AddItem(ByRef Item As Item) As Boolean
                AddItem = True
                Try
                    Item.Id = LastIndex + 1
                    If AppendItemToIndex(Me, Item) Then
                        ' LastIndex advances only on success, so a rejected item uses up no id.
                        LastIndex = Item.Id
                        Me.Items.Add(Item)
                    Else
                        Dim sLowerInvariant As String = Item.Name.ToLowerInvariant
                        ValueIndex.TryGetValue(sLowerInvariant, Item)
                        Return False
                    End If
                Catch ex As Exception
                    Return False
                End Try
            End Function

            ''' <summary>
            ''' Rewrites the whole file from Items and LastIndex, making up to 10 attempts one
            ''' second apart, so a write that keeps failing blocks the caller for about ten seconds
            ''' before False is returned.
            ''' </summary>
            Public Shared Function Save(ByVal sFilePath As String, ByRef oObjectIndex As ObjectIndex, Optional ByVal sNamespace As String = "cylatia:config:itemindex") As Boolean
                Dim bStatus As Boolean = False
                Dim MaxAttempts As Integer = 10
                Dim RetryCount As Integer = 0
                While (bStatus = False And RetryCount < MaxAttempts)
                    Try
                        Dim XmlFormatter As New System.Xml.Serialization.XmlSerializer(GetType(ObjectIndex), sNamespace)

                        Using XmlStream As System.IO.TextWriter = New System.IO.StreamWriter(sFilePath)
                            XmlFormatter.Serialize(XmlStream, oObjectIndex)
                            XmlStream.Close()
                        End Using
                        bStatus = True
                    Catch ex As Exception
                        bStatus = False
                    End Try

                    ' If the save failed, wait one second and then try again
                    If bStatus = False Then
                        System.Threading.Thread.Sleep(1000)
                        RetryCount = RetryCount + 1
                    End If
                End While

                If bStatus = True Then
                    oObjectIndex.LastModified = System.IO.File.GetLastWriteTimeUtc(sFilePath)
                End If
                Return bStatus
            End Function
        End Class
    End Class
End Namespace
