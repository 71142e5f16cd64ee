' Manages mail accounts of a postoffice. Each instance holds one mailbox record in its properties.
' The Find, Get, Add, Edit and Remove methods send that record either to a lazily created provider
' object, when ProviderPlatform.GetValue is nonzero, or to native functions through the
' IMAILBOXTYPE structure, and load the results back into the same properties. Around that core,
' per-mailbox settings are read and written at option scope 2 under a postoffice/mailbox query,
' auto-responder drafts and signatures are kept as files, login lockouts are judged from stored
' failure counts, and the webmail option set is collected in an OptionList and serialized as XML
' or JSON. Before a lookup, callers set Postoffice and MailboxName and put -1 or empty
' placeholders in fields that should not filter; an enumeration runs FindFirstMailbox, then
' FindNextMailbox with the fields reset to the template, then FindClose.
Imports CylaTia.Configuration
Imports CylaTia.Configuration.AdapterBase
Imports CylaTia.Administration.Providers
Imports CylaTia.Configuration.Providers
Imports System.IO
Imports System.Data
Imports System.DirectoryServices
Imports System.Security.Cryptography
Imports System.Text
Namespace Administration
    ''' <summary>
    ''' Deals with SMTP mailboxes. This can be used to add/edit/remove mailboxes, or redirect mailboxes.
    ''' </summary>
    <CLSCompliant(True)> _
    Public Class Mailbox
        Inherits ProviderAdapterBase

        ''' <summary>
        ''' Layout passed by reference to the native mailbox functions, which read it and may write
        ''' results back into it. The three strings are marshalled as fixed-length inline character
        ''' buffers of 128, 64 and 512, and the four numbers as 32-bit integers, so field order,
        ''' sizes and types must stay in step with the native side. The class keeps these numbers as
        ''' Long, so a property value outside the 32-bit range raises an overflow when it is copied
        ''' into this structure.
        ''' </summary>
        Private Structure IMAILBOXTYPE
            <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Public Postoffice As String
            <VBFixedString(64), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=64)> Public Mailbox As String
            <VBFixedString(512), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=512)> Public RedirectAddress As String
            Public RedirectStatus As Integer
            Public Status As Integer
            Public Limit As Integer
            Public Size As Integer
        End Structure

        ''' <summary>
        ''' Outcome codes for removing an account; Failure and Success take 0 and 1, the same pair
        ''' of values RemoveMailbox returns, and the other members name specific reasons.
        ''' </summary>
        Public Enum RemoveResult
            Failure = 0
            Success = 1
            CouldNotFindAccount = 2
            TheSessionHasTimedOut = 3
            UnableToRemoveAddressMap = 4
            UnableToRemoveAddressMapEx = 5
            CouldNotRemoveTheSpecifiedAccount = 6
        End Enum

        ''' <summary>
        ''' One option entry: the key, its value as text and an optional type tag. An empty
        ''' ValueType means untyped, and both serializers in OptionList then leave the type element
        ''' out.
        ''' </summary>
        Public Class OptionItem
            Public Value As String
            Public ValueType As String
            Public ValueKey As String

            ''' <summary>
            ''' Untyped form used by OptionList.Add; ValueType is set to an empty string, which the
            ''' IsNullOrEmpty checks in both serializers treat as no type.
            ''' </summary>
            Public Sub New(ByVal sValueKey As String, ByVal sValue As String)
                Me.Value = sValue
                Me.ValueKey = sValueKey
                Me.ValueType = ""
            End Sub

            Public Sub New(ByVal sValueKey As String, ByVal sValue As String, ByVal sValueType As String)
                Me.Value = sValue
                Me.ValueType = sValueType
                Me.ValueKey = sValueKey
            End Sub
        End Class

        ''' <summary>
        ''' Ordered collection of options that PopulateOptionList fills and GetMailboxOptionsValues
        ''' serializes. A List of pairs rather than a dictionary keeps insertion order and allows
        ''' the same key twice. Every Add method stores the key both as the pair's Key and as the
        ''' item's ValueKey, and the serializers read the pair's Key.
        ''' </summary>
        Public Class OptionList
            Private Data As List(Of KeyValuePair(Of String, OptionItem))

            Public Sub New()
                Data = New List(Of KeyValuePair(Of String, OptionItem))
            End Sub

            ''' <summary>
            ''' Emits the members of a JSON object without the surrounding braces, one member per
            ''' entry whose value is not empty, separated by commas. Each member becomes
            ''' "key":{"Type":..,"Value":..}, with Type left out when untyped. Example: key
            ''' WebMail-InterfaceOpacity, type string and value 0.9 give
            ''' "WebMail-InterfaceOpacity":{"Type":"string","Value":0.9}, while the value left
            ''' bottom gives "Value":"left bottom".
            ''' </summary>
            Public Function GetJSONNodes() As String
                Dim Builder As StringBuilder = New StringBuilder

                For Each Item As KeyValuePair(Of String, OptionItem) In Data

                    ' Empty and Nothing values produce no member at all, so a bool option
                    ' defaulted to an empty string is missing from the JSON, whereas GetXMLNodes
                    ' still writes it as 0.
                    If String.IsNullOrEmpty(Item.Value.Value) = False Then

                        ' A comma goes before every member except the first one written, so
                        ' skipped entries never leave a stray separator.
                        If Builder.Length > 0 Then
                            Builder.Append(",")
                        End If

                        Builder.Append("""" & Item.Key & """:{")

                        If String.IsNullOrEmpty(Item.Value.ValueType) = False Then
                            Builder.Append("""Type"":""" & Item.Value.ValueType & """,")
                        End If

                        ' IsNumeric decides whether the value is written bare or as a string; text
                        ' such as True is not numeric and is quoted. The escaped and quoted text
                        ' is assigned back into the OptionItem, which is a shared reference
                        ' object, so the list holds the JSON-quoted form afterwards.
                        If IsNumeric(Item.Value.Value) = False Then
                            ' Double quotes are escaped as backslash-quote before wrapping, so a"b
                            ' becomes "a\"b".
                            Item.Value.Value = Replace(Item.Value.Value, """", "\""")
                            Item.Value.Value = """" & Item.Value.Value & """"
                        End If

                        Builder.Append("""Value"":" & Item.Value.Value & "}")
                    End If
                Next

                Return Builder.ToString()
            End Function

            ''' <summary>
            ''' Emits one OPTION element per entry, including entries with empty values, in the same
            ''' PROP, TYPE, VALUE shape that BuildMailboxOptionNode produces. The key and type are
            ''' concatenated as given, and only the value passes through CDATA. Options typed bool
            ''' have their value normalised to 1 or 0 first, and that normalised value is written
            ''' back into the shared OptionItem.
            ''' </summary>
            Public Function GetXMLNodes() As String
                Dim Builder As StringBuilder = New StringBuilder

                For Each Item As KeyValuePair(Of String, OptionItem) In Data

                    Builder.Append("<OPTION><PROP>" & Item.Key & "</PROP>")

                    If String.IsNullOrEmpty(Item.Value.ValueType) = False Then

                        ' Normalisation of bool values: 1 and 0 stay as they are, and empty
                        ' becomes 0. Text that Boolean.TryParse reads as true, such as True or
                        ' true, becomes 1; anything else, for example False or yes, becomes 0. The
                        ' Catch also falls back to 0.
                        If Item.Value.ValueType = "bool" Then
                            Try
                                If String.IsNullOrEmpty(Item.Value.Value) = False Then
                                    If Item.Value.Value <> "1" And Item.Value.Value <> "0" Then
                                        Dim bValue As Boolean = False

                                        If Boolean.TryParse(Item.Value.Value, bValue) = False Then
                                            bValue = False
                                        End If

                                        If bValue Then
                                            Item.Value.Value = "1"
                                        Else
                                            Item.Value.Value = "0"
                                        End If
                                    End If
                                Else
                                    Item.Value.Value = "0"
                                End If
                            Catch e As Exception
                                Item.Value.Value = "0"
                            End Try
                        End If

                        ' TYPE is written only for typed entries, so untyped ones go straight from
                        ' PROP to VALUE.
                        Builder.Append("<TYPE>" & Item.Value.ValueType & "</TYPE>")
                    End If


                    Builder.Append("<VALUE>" & CDATA(Item.Value.Value) & "</VALUE></OPTION>")
                Next

                Return Builder.ToString()
            End Function

            ''' <summary>
            ''' Adds an untyped entry whose value the caller has already looked up.
            ''' </summary>
            Public Sub Add(ByVal sKeyName As String, ByVal sValue As String)
                Data.Add(New KeyValuePair(Of String, OptionItem)(sKeyName, New OptionItem(sKeyName, sValue)))
            End Sub

            ''' <summary>
            ''' Adds a typed entry from a value the caller computed, such as the charset or culture
            ''' from the mailbox's own getters.
            ''' </summary>
            Public Sub AddMailboxOptionValue(ByVal sKeyName As String, ByVal sKeyValueType As String, ByVal sValue As String)
                Data.Add(New KeyValuePair(Of String, OptionItem)(sKeyName, New OptionItem(sKeyName, sValue, sKeyValueType)))
            End Sub

            ''' <summary>
            ''' Adds a typed entry by reading the option at mailbox scope 2 with the query
            ''' postoffice/mailbox, passing sDefault as the default argument. GetMailboxOptionNode
            ''' and GetDefaultAddress use the same lookup.
            ''' </summary>
            Public Sub AddMailboxOption(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sKeyName As String, ByVal sKeyValueType As String, Optional ByVal sDefault As String = "")
                Data.Add(New KeyValuePair(Of String, OptionItem)(sKeyName, New OptionItem(sKeyName, SystemOption.GetSystemOption(2, sPostoffice + "/" + sMailbox, sKeyName, sDefault, "", Nothing), sKeyValueType)))
            End Sub

        End Class

        ''' <summary>
        ''' Backing fields for the properties below. The record methods read the mailbox from these
        ''' fields and write the result back into them, so one instance describes one mailbox at a
        ''' time.
        ''' </summary>
        Private PostofficeVal As String = String.Empty
        Private MailboxNameVal As String = String.Empty
        Private RedirectAddressVal As String = String.Empty
        ''' <summary>
        ''' Numeric fields are Long although IMAILBOXTYPE carries 32-bit integers. Callers use -1 to
        ''' mean unspecified, and Size also uses negative values to request a size calculation in
        ''' GetProperties.
        ''' </summary>
        Private RedirectStatusVal As Long = 0
        Private StatusVal As Long = 0
        Private LimitVal As Long = 0
        Private SizeVal As Long = 0
        Private HostVal As String = String.Empty
        Private Parameters As Dictionary(Of String, String)

        ''' <summary>
        ''' Characters that ValidMailboxName rejects anywhere in a mailbox name, including the space
        ''' and the at sign.
        ''' </summary>
        Private Const ADDRESS_BAD_MAILBOX_CHARS As String = "<>*?&#[]'=""% @"

        ''' <summary>
        ''' Native mailbox functions, each taking IMAILBOXTYPE by reference. After the call,
        ''' FindFirstMailbox, FindNextMailbox, AddMailbox, GetMailbox and RemoveMailbox copy all
        ''' seven fields back into the properties.
        ''' </summary>
        Private Declare Function MailboxGet Lib "MEAIPO.DLL" (ByRef lpMailbox As IMAILBOXTYPE) As Integer
        Private Declare Function MailboxGetLength Lib "MEAIPO.DLL" (ByRef lpMailbox As IMAILBOXTYPE) As Integer
        Private Declare Function MailboxFindFirst Lib "MEAIPO.DLL" (ByRef lpMailbox As IMAILBOXTYPE) As Integer
        Private Declare Function MailboxFindNext Lib "MEAIPO.DLL" (ByRef lpMailbox As IMAILBOXTYPE) As Integer
        Private Declare Function MailboxAdd Lib "MEAIPO.DLL" (ByRef lpMailbox As IMAILBOXTYPE) As Integer
        Private Declare Function MailboxEdit Lib "MEAIPO.DLL" (ByRef TargetMailbox As IMAILBOXTYPE, ByRef NewMailbox As IMAILBOXTYPE) As Integer
        Private Declare Function MailboxRemove Lib "MEAIPO.DLL" (ByRef lpMailbox As IMAILBOXTYPE) As Integer
        ''' <summary>
        ''' Receives Host from SetHost; the string is marshalled as a by-reference VB string.
        ''' </summary>
        Private Declare Function SetCurrentHost Lib "MEAIPO.DLL" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef CurrentHost As String) As Integer


        ''' <summary>
        ''' Creates the provider object on first use only, bound to the Postoffice and Host current
        ''' at that moment. Later changes to those properties on the same instance do not reach an
        ''' existing provider object, so set them before the first provider call.
        ''' </summary>
        Public Overrides Sub ProviderInit()
            If ProviderObject Is Nothing Then
                ProviderObject = New CylaTia.Configuration.Providers.Mailbox(Postoffice, Me.Host)
            End If
        End Sub

        ''' <summary>
        ''' Builds the filter for provider lookups from whichever fields are set: column 5 for
        ''' Postoffice, 0 for MailboxName, 4 for RedirectAddress and 1 for Status, the same indexes
        ''' GetProperties reads back. Example: Postoffice p, an empty MailboxName and
        ''' RedirectAddress, and Status -1 give one rule on column 5, so FindFirst lists every
        ''' mailbox in p.
        ''' </summary>
        Private Function GetMatchingRules() As ColumnMatchingRules
            Dim Response As ColumnMatchingRules
            Response = New ColumnMatchingRules()

            If String.IsNullOrEmpty(Postoffice) = False Then Response.AddRule(5, Postoffice, False, True, False)
            If String.IsNullOrEmpty(MailboxName) = False Then Response.AddRule(0, MailboxName, False, True, False)
            If String.IsNullOrEmpty(RedirectAddress) = False Then Response.AddRule(4, RedirectAddress, False, True, False)
            ' Status takes part only when positive, so the -1 and 0 that callers leave there mean
            ' no status filter.
            If Status > 0 Then Response.AddRule(1, Status, False, True)
            ' With nothing to match on, Nothing is returned instead of an empty rule set and is
            ' passed unchanged to FindFirst, GetFirst, Delete or Edit.
            If Response.Count = 0 Then Response = Nothing : Return Response

            Return Response
        End Function

        ''' <summary>
        ''' Builds the full record for ProviderObject.Add, including every column even when it is
        ''' empty, using the same indexes as GetMatchingRules. Limit on column 2 is the only value
        ''' added with True as the third argument, as EditMailbox also does. If building the set
        ''' throws, Nothing is returned and passed to Add.
        ''' </summary>
        Private Function GetColumnValues() As ColumnValues
            Dim Response As ColumnValues
            Try
                Response = New ColumnValues()
                Response.AddValue(5, Postoffice, False, True)
                Response.AddValue(0, MailboxName, False, True)
                Response.AddValue(1, Status, False, True)
                Response.AddValue(4, RedirectAddress, False, True)
                Response.AddValue(3, RedirectStatus, False, True)
                Response.AddValue(2, Limit, True, True)
            Catch e As Exception
                'Don't throw
                Response = Nothing
            End Try
            Return Response
        End Function

        ''' <summary>
        ''' Copies the provider's current record into the properties through the same column
        ''' indexes, then computes Size when the caller asked for it. Returns False when any step
        ''' throws; fields assigned before the failure keep their new values and the rest keep their
        ''' old ones. CLng on an empty or non-numeric column text is one such failure.
        ''' </summary>
        Private Function GetProperties() As Boolean
            Dim Response As Boolean
            Response = True

            Try

                Postoffice = ProviderObject.GetPropertyAsString(5, "")
                MailboxName = ProviderObject.GetPropertyAsString(0, "")
                Status = CLng(ProviderObject.GetPropertyAsString(1, ""))
                RedirectAddress = ProviderObject.GetPropertyAsString(4, "")
                RedirectStatus = CLng(ProviderObject.GetPropertyAsString(3, ""))
                Limit = CLng(ProviderObject.GetPropertyAsString(2, ""))

                ' A negative Size set by the caller before the lookup is a request, not a size:
                ' its value selects the calculation mode. ListMailboxes and
                ' GetFilteredListDataView pass -2, while GetQuota and MailboxExists pass -1. A
                ' Size of zero or more is left as the caller set it, since no column is read into
                ' Size here.
                If Size < 0 Then
                    'Deal with the size calculation, if the user has supplied a special mode for size calculations.

                    'First, create the parameters
                    Dim Params As New Dictionary(Of String, String)
                    Params.Add("Mailbox", MailboxName)
                    Params.Add("Postoffice", Postoffice)

                    Dim CalcMode As CylaTia.Configuration.Providers.Mailbox.SizeCalcMode
                    Try
                        ' CType from a number to an enum does not check that the value names a
                        ' defined member, so -2 becomes mode -2 as it is. The Catch only covers
                        ' conversion failures and falls back to mode 0.
                        CalcMode = CType(Size, CylaTia.Configuration.Providers.Mailbox.SizeCalcMode)
                    Catch e As Exception
                        CalcMode = CType(0, CylaTia.Configuration.Providers.Mailbox.SizeCalcMode)
                    End Try

                    ' The mode travels as its integer text, together with the mailbox, the
                    ' postoffice and a Limit of 0, in the parameter set for the MailboxSize named
                    ' property.
                    Params.Add("CalcMode", CInt(CalcMode).ToString())
                    Params.Add("Limit", "0")
                    Try
                        ' A failing or non-numeric size result becomes 0 rather than failing the
                        ' whole property copy.
                        Size = CLng(ProviderObject.GetNamedPropertyAsString("MailboxSize", "0", Params))
                    Catch e As Exception
                        Size = 0
                    End Try
                End If

            Catch e As Exception
                Response = False
            End Try

            Return Response

        End Function

        ''' <summary>
        ''' On the provider platform no native call is made and 1 is returned; otherwise the result
        ''' of the native call with the current Host is returned. MailboxExists calls this before
        ''' its lookup.
        ''' </summary>
        Public Function SetHost() As Integer
            'this is  now deprecated, but we'll leave it in to drop back to the service if, for some reason, the requests are still coming in.
            If ProviderPlatform.GetValue <> 0 Then
                Return 1
            End If
            Return SetCurrentHost(Host)
        End Function

        '''<summary>
        ''' Returns the validity of a mailbox name. This rule set considers the SPACE and AT sign
        ''' as special characters.
        '''</summary>
        '''<remarks>
        ''' Names that are empty, longer than 200 characters, equal to "." or containing "..",
        ''' or that contain any character of ADDRESS_BAD_MAILBOX_CHARS are rejected.
        '''</remarks>
        Public Shared Function ValidMailboxName(ByVal sMailboxName As String) As Boolean
            Dim iLoop As Integer

            ' Starts from True and switches to False on the first rule broken. Examples:
            ' john.smith passes, while john smith fails at the space, j@x at the at sign and a..b
            ' on the double dot. A 200-character name is accepted and a 201-character one is
            ' rejected, and so are Nothing and an empty string.
            ValidMailboxName = True
            If String.IsNullOrEmpty(sMailboxName) = False Then
                ' First, check the length.
                If Len(sMailboxName) > 200 Then
                    ValidMailboxName = False
                ElseIf sMailboxName = "." Or sMailboxName.Contains("..") Then
                    ' Special case, you can't use "." and it breaks shell 
                    ' extensions in win2k
                    ValidMailboxName = False
                Else
                    ' Ok, ensure the mailbox name is valid
                    For iLoop = 1 To Len(sMailboxName)
                        ' Mid takes the one character at 1-based position iLoop, and InStr reports
                        ' its position in the forbidden set, or 0 when it is absent; the loop
                        ' returns at the first forbidden character found.
                        If InStr(1, ADDRESS_BAD_MAILBOX_CHARS, Mid(sMailboxName, iLoop, 1)) > 0 Then
                            ValidMailboxName = False
                            Exit Function
                        End If
                    Next iLoop
                    ValidMailboxName = True
                End If
            Else
                ' No mailbox name supplied
                ValidMailboxName = False
            End If
        End Function

        ''' <summary>
        ''' Starts an enumeration or search that uses the current properties as the template. A
        ''' non-empty name is validated first, and an invalid one returns 0 without any lookup. An
        ''' empty name skips validation, which is how ListMailboxes asks for every mailbox of a
        ''' postoffice. The provider path returns 1 or 0 and loads the match into the properties;
        ''' the native path returns the native function's own result code.
        ''' </summary>
        Public Function FindFirstMailbox() As Integer
            If String.IsNullOrEmpty(MailboxName) = False Then
                If Not ValidMailboxName(MailboxName) Then
                    Return 0
                End If
            End If

            ' A nonzero platform value selects the provider object and zero selects the native
            ' functions; the same split appears in every record method below except GetLength.
            If ProviderPlatform.GetValue <> 0 Then

                ProviderInit()
                ' No query close follows, unlike in GetMailbox, because FindNextMailbox continues
                ' without rules from this search; ListMailboxes and GetFilteredListDataView finish
                ' with FindClose.
                If ProviderObject.FindFirst(GetMatchingRules()) Then
                    GetProperties()
                    Return 1
                Else
                    Return 0
                End If
            Else

                Dim retVal As Integer
                ' Structure filled from the properties; each Long is narrowed to a 32-bit integer
                ' here.
                Dim lpMailbox As IMAILBOXTYPE

                lpMailbox.Mailbox = MailboxName
                lpMailbox.Postoffice = Postoffice
                lpMailbox.RedirectAddress = RedirectAddress
                lpMailbox.RedirectStatus = RedirectStatus
                lpMailbox.Status = Status
                lpMailbox.Limit = Limit
                lpMailbox.Size = Size

                retVal = MailboxFindFirst(lpMailbox)

                ' Copies every field back, so the instance now describes the record the native
                ' call returned; FindNextMailbox later marshals these same fields as its input.
                MailboxName = lpMailbox.Mailbox
                Postoffice = lpMailbox.Postoffice
                RedirectAddress = lpMailbox.RedirectAddress
                RedirectStatus = lpMailbox.RedirectStatus
                Status = lpMailbox.Status
                Limit = lpMailbox.Limit
                Size = lpMailbox.Size

                Return retVal
            End If

        End Function

        ''' <summary>
        ''' Continues the enumeration begun by FindFirstMailbox. The provider path calls FindNext
        ''' with no rules, so it depends on the search FindFirstMailbox opened on the same provider
        ''' object. The native path sends the current fields again, which is why the list loops
        ''' reset them to the search template before each call.
        ''' </summary>
        Public Function FindNextMailbox() As Integer
            If String.IsNullOrEmpty(MailboxName) = False Then
                If Not ValidMailboxName(MailboxName) Then
                    Return 0
                End If
            End If

            If ProviderPlatform.GetValue <> 0 Then

                ProviderInit()
                If ProviderObject.FindNext() Then
                    GetProperties()
                    Return 1
                Else
                    Return 0
                End If
            Else


                Dim retVal As Integer
                Dim lpMailbox As IMAILBOXTYPE

                lpMailbox.Mailbox = MailboxName
                lpMailbox.Postoffice = Postoffice
                lpMailbox.RedirectAddress = RedirectAddress
                lpMailbox.RedirectStatus = RedirectStatus
                lpMailbox.Status = Status
                lpMailbox.Limit = Limit
                lpMailbox.Size = Size

                retVal = MailboxFindNext(lpMailbox)

                MailboxName = lpMailbox.Mailbox
                Postoffice = lpMailbox.Postoffice
                RedirectAddress = lpMailbox.RedirectAddress
                RedirectStatus = lpMailbox.RedirectStatus
                Status = lpMailbox.Status
                Limit = lpMailbox.Limit
                Size = lpMailbox.Size

                Return retVal
            End If
        End Function

        ''' <summary>
        ''' Creates a mailbox from the current properties. Unlike the lookups, an empty name is
        ''' rejected here, because ValidMailboxName returns False for it. The provider path passes
        ''' every column from GetColumnValues and does not read the record back, while the native
        ''' path copies whatever the native function wrote into the structure back into the
        ''' properties.
        ''' </summary>
        Public Function AddMailbox() As Integer

            If ValidMailboxName(MailboxName) = False Then
                Return 0
            End If

            If ProviderPlatform.GetValue <> 0 Then

                ProviderInit()
                If ProviderObject.Add(GetColumnValues(), True) Then
                    Return 1
                Else
                    Return 0
                End If

            Else


                Dim retVal As Integer
                Dim lpMailbox As IMAILBOXTYPE

                lpMailbox.Mailbox = MailboxName
                lpMailbox.Postoffice = Postoffice
                lpMailbox.RedirectAddress = RedirectAddress
                lpMailbox.RedirectStatus = RedirectStatus
                lpMailbox.Status = Status
                lpMailbox.Limit = Limit
                lpMailbox.Size = Size

                retVal = MailboxAdd(lpMailbox)

                MailboxName = lpMailbox.Mailbox
                Postoffice = lpMailbox.Postoffice
                RedirectAddress = lpMailbox.RedirectAddress
                RedirectStatus = lpMailbox.RedirectStatus
                Status = lpMailbox.Status
                Limit = lpMailbox.Limit
                Size = lpMailbox.Size

                Return retVal
            End If
        End Function

        ''' <summary>
        ''' Looks up one mailbox matching the current properties. The provider path uses GetFirst
        ''' and closes the provider's query connection whether or not a record matched. Callers such
        ''' as GetQuota and MailboxExists first set the fields they do not want to match on to -1 or
        ''' empty, so those fields do not narrow the match.
        ''' </summary>
        Public Function GetMailbox() As Integer

            If String.IsNullOrEmpty(MailboxName) = False Then
                If Not ValidMailboxName(MailboxName) Then
                    Return 0
                End If
            End If

            If ProviderPlatform.GetValue <> 0 Then

                Dim Retval As Integer
                ProviderInit()
                If ProviderObject.GetFirst(GetMatchingRules()) Then
                    GetProperties()
                    Retval = 1
                Else
                    Retval = 0
                End If
                ProviderObject.QueryConnectionClose()
                Return Retval
            Else


                Dim retVal As Integer
                Dim lpMailbox As IMAILBOXTYPE

                lpMailbox.Mailbox = MailboxName
                lpMailbox.Postoffice = Postoffice
                lpMailbox.RedirectAddress = RedirectAddress
                lpMailbox.RedirectStatus = RedirectStatus
                lpMailbox.Status = Status
                lpMailbox.Limit = Limit
                lpMailbox.Size = Size

                retVal = MailboxGet(lpMailbox)

                MailboxName = lpMailbox.Mailbox
                Postoffice = lpMailbox.Postoffice
                RedirectAddress = lpMailbox.RedirectAddress
                RedirectStatus = lpMailbox.RedirectStatus
                Status = lpMailbox.Status
                Limit = lpMailbox.Limit
                Size = lpMailbox.Size

                Return retVal
            End If
        End Function

        ''' <summary>
        ''' Deletes the mailbox matching the current properties. On the provider path the rules come
        ''' from GetMatchingRules, so every non-empty text field and a positive Status narrow the
        ''' filter that Delete receives.
        ''' </summary>
        Public Function RemoveMailbox() As Integer


            If String.IsNullOrEmpty(MailboxName) = False Then
                If Not ValidMailboxName(MailboxName) Then
                    Return 0
                End If
            End If

            If ProviderPlatform.GetValue <> 0 Then

                ProviderInit()
                If ProviderObject.Delete(GetMatchingRules(), False, True) Then
                    Return 1
                Else
                    Return 0
                End If
            Else


                Dim retVal As Integer
                Dim lpMailbox As IMAILBOXTYPE

                lpMailbox.Mailbox = MailboxName
                lpMailbox.Postoffice = Postoffice
                lpMailbox.RedirectAddress = RedirectAddress
                lpMailbox.RedirectStatus = RedirectStatus
                lpMailbox.Status = Status
                lpMailbox.Limit = Limit
                lpMailbox.Size = Size

                retVal = MailboxRemove(lpMailbox)

                MailboxName = lpMailbox.Mailbox
                Postoffice = lpMailbox.Postoffice
                RedirectAddress = lpMailbox.RedirectAddress
                RedirectStatus = lpMailbox.RedirectStatus
                Status = lpMailbox.Status
                Limit = lpMailbox.Limit
                Size = lpMailbox.Size

                Return retVal
            End If

        End Function

        ''' <summary>
        ''' Changes the mailbox described by the current properties to the values in the parameters.
        ''' The current properties must therefore still hold the existing record when this is
        ''' called, as GetMailbox or a Find leaves them. A result of 1 from either path makes the
        ''' parameters the instance's new state.
        ''' </summary>
        Public Function EditMailbox(ByVal NewPostoffice As String, ByVal NewMailbox As String, ByVal NewRedirectAddress As String, ByVal NewRedirectStatus As Long, ByVal NewStatus As Long, ByVal NewLimit As Long, ByVal NewSize As Long) As Integer

            Dim retVal As Integer

            If ProviderPlatform.GetValue <> 0 Then

                ProviderInit()
                Dim Values As ColumnValues
                Values = New ColumnValues()

                ' On the provider path, an empty text or a -1 number leaves that column out of the
                ' update, so it keeps its stored value. Example: NewStatus -1 and an empty
                ' NewRedirectAddress change neither Status nor RedirectAddress.
                If String.IsNullOrEmpty(NewPostoffice) = False Then Values.AddValue(5, NewPostoffice, False, True)
                If String.IsNullOrEmpty(NewMailbox) = False Then Values.AddValue(0, NewMailbox, False, True)
                If NewStatus <> -1 Then Values.AddValue(1, NewStatus, False, True)
                ' Limit is always written, so the caller must pass the wanted limit even when only
                ' other fields change.
                Values.AddValue(2, NewLimit, True, True)
                If NewRedirectStatus <> -1 Then Values.AddValue(3, NewRedirectStatus, False, True)
                If String.IsNullOrEmpty(NewRedirectAddress) = False Then Values.AddValue(4, NewRedirectAddress, False, True)

                ' The rules are built from the old values still in the properties, before those
                ' values are replaced below.
                If ProviderObject.Edit(GetMatchingRules(), Values, True) Then
                    retVal = 1
                Else
                    retVal = 0
                End If

            Else

                Dim lpOldMailbox As IMAILBOXTYPE
                Dim lpNewMailbox As IMAILBOXTYPE

                lpOldMailbox.Mailbox = MailboxName
                lpOldMailbox.Postoffice = Postoffice
                lpOldMailbox.RedirectAddress = RedirectAddress
                lpOldMailbox.RedirectStatus = RedirectStatus
                lpOldMailbox.Status = Status
                lpOldMailbox.Limit = Limit
                lpOldMailbox.Size = Size

                ' The native path sends every new value as given, placeholders included, alongside
                ' the old record.
                lpNewMailbox.Mailbox = NewMailbox
                lpNewMailbox.Postoffice = NewPostoffice
                lpNewMailbox.RedirectAddress = NewRedirectAddress
                lpNewMailbox.RedirectStatus = NewRedirectStatus
                lpNewMailbox.Status = NewStatus
                lpNewMailbox.Limit = NewLimit
                lpNewMailbox.Size = NewSize

                retVal = MailboxEdit(lpOldMailbox, lpNewMailbox)

            End If

            ' After success the properties take the parameters exactly, including any -1 or empty
            ' placeholders that the provider path skipped, rather than a reread of the stored
            ' record.
            If retVal = 1 Then
                ' Save off the new details.
                MailboxName = NewMailbox
                Postoffice = NewPostoffice
                RedirectAddress = NewRedirectAddress
                RedirectStatus = NewRedirectStatus
                Status = NewStatus
                Limit = NewLimit
                Size = NewSize
            End If

            Return retVal

        End Function

        ''' <summary>
        ''' Calls the native length function with the current fields on every platform; there is no
        ''' provider branch and nothing is copied back.
        ''' </summary>
        Public Function GetLength() As Integer

            Dim lpMailbox As IMAILBOXTYPE

            lpMailbox.Mailbox = MailboxName
            lpMailbox.Postoffice = Postoffice
            lpMailbox.RedirectAddress = RedirectAddress
            lpMailbox.RedirectStatus = RedirectStatus
            lpMailbox.Status = Status
            lpMailbox.Limit = Limit
            lpMailbox.Size = Size

            Return MailboxGetLength(lpMailbox)

        End Function

        ''' <summary>
        ''' Instance shortcut for the shared overload, using this mailbox's Postoffice and
        ''' MailboxName.
        ''' </summary>
        Public Function SetAutoResponderStatus(ByVal bEnabled As Boolean) As Integer

            Return SetAutoResponderStatus(Postoffice, MailboxName, bEnabled)

        End Function

        ''' <summary>
        ''' Reports whether Address is one of the SMTP addresses mapped to the mailbox. It walks
        ''' every address map whose destination is [SF:postoffice/mailbox] and compares the part of
        ''' each [SMTP:...] source between the colon and the closing bracket, ignoring case.
        ''' Example: the source [SMTP:Sales@po] matches the Address sales@po. Sources with any other
        ''' prefix are skipped.
        ''' </summary>
        Public Shared Function MailboxHasAddress(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Address As String) As Boolean
            Dim PostofficeAddress As String
            Dim ResponseValue As Boolean
            ResponseValue = False
            PostofficeAddress = ""


            ' Lowering the wanted address once here, and each candidate with ToLower, makes the
            ' comparison case-insensitive.
            Address = LCase(Address)

            ' First, get the first postoffice address.
            Using pofAddress As New AddressMap()
                pofAddress.Account = Postoffice
                pofAddress.DestinationAddress = "[SF:" + Postoffice + "/" + Mailbox + "]"
                pofAddress.Scope = ""
                pofAddress.SourceAddress = ""

                If pofAddress.FindFirstAddressMap() = 1 Then
                    ' Run through all the addresses for the postoffice.
                    Do
                        ' Check this address is an SMTP address.
                        If Left$(pofAddress.SourceAddress, 6) = "[SMTP:" Then
                            ' Extract the address from it.
                            PostofficeAddress = GetSubString(pofAddress.SourceAddress, ":", "]")

                            If PostofficeAddress.ToLower = Address Then
                                ResponseValue = True
                                Exit Do
                            End If
                        End If
                        ' The search fields are set again before each FindNextAddressMap, because
                        ' the found map's values were loaded into the same object, as the read of
                        ' SourceAddress above shows.
                        pofAddress.Account = Postoffice
                        pofAddress.DestinationAddress = "[SF:" + Postoffice + "/" + Mailbox + "]"
                        pofAddress.Scope = ""
                        pofAddress.SourceAddress = ""
                    Loop While pofAddress.FindNextAddressMap() = 1
                    ' FindClose runs after the loop ends, whether it ends on a match or after the
                    ' last FindNextAddressMap, and is skipped only when the first search found
                    ' nothing; the Using block disposes the object in every case.
                    pofAddress.FindClose()
                End If
            End Using


            Return ResponseValue

        End Function

        ''' <summary>
        ''' Turns the auto-responder on or off by file. Enabling copies the draft AUTORESPOND.CF_
        ''' over AUTORESPOND.CFG, disabling deletes AUTORESPOND.CFG, and GetAutoResponderStatus
        ''' reports whether that file exists. Both files live in the mailbox folder under mail
        ''' root\postoffice\MAILROOT\mailbox. Enabling with no draft returns 1 without creating
        ''' anything, so SetAutoResponderContents has to run first for enabling to produce the .CFG
        ''' file.
        ''' </summary>
        Public Shared Function SetAutoResponderStatus(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal bEnabled As Boolean) As Integer

            If String.IsNullOrEmpty(sMailbox) = False Then
                If Not ValidMailboxName(sMailbox) Then
                    Return 0
                End If
            End If

            ' From here on, an error moves execution to the next statement, so a failed copy or
            ' delete still reaches the Return of 1.
            On Error Resume Next

            Dim retVal As Integer
            Dim strFileName As String
            Dim strActualName As String


            If bEnabled Then


                strFileName = GetMailRoot() & "\" & sPostoffice & "\MAILROOT\" & sMailbox & "\AUTORESPOND.CF_"
                strActualName = GetMailRoot() & "\" & sPostoffice & "\MAILROOT\" & sMailbox & "\AUTORESPOND.CFG"

                If System.IO.File.Exists(strFileName) = False Then Return 1
                System.IO.File.Copy(strFileName, strActualName, True)

                retVal = 1

                Return retVal
            Else

                ' Its easy to disable, simply delete the autorespond.cfg file
                strFileName = GetMailRoot() & "\" & sPostoffice & "\MAILROOT\" & sMailbox & "\AUTORESPOND.CFG"
                ' Disabling a responder that is already disabled is treated as success.
                If System.IO.File.Exists(strFileName) = False Then Return 1
                System.IO.File.Delete(strFileName)

                retVal = 1

                Return retVal

            End If

        End Function

        Public Function SetAutoResponderContents(ByVal Headers As String, ByVal MessageBody As String) As Integer

            Return SetAutoResponderContents(Postoffice, MailboxName, Headers, MessageBody)

        End Function

        ''' <summary>
        ''' Writes the draft file AUTORESPOND.CF_, replacing any earlier one, without enabling it.
        ''' The layout is a fixed transfer-encoding header line, then Headers, a blank line and
        ''' MessageBody. Example: Headers Subject: Away and the body Back Monday give
        ''' Content-Transfer-Encoding: quoted-printable, CRLF, Subject: Away, CRLF, CRLF, Back
        ''' Monday, which is the layout GetAutoResponderSubject and GetAutoResponderContents parse.
        ''' </summary>
        Public Shared Function SetAutoResponderContents(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal Headers As String, ByVal MessageBody As String) As Integer

            If String.IsNullOrEmpty(sMailbox) = False Then
                If Not ValidMailboxName(sMailbox) Then
                    Return 0
                End If
            End If
            Dim I As System.IO.StreamWriter
            Dim retVal As Integer
            Dim sFileName As String

            sFileName = GetMailRoot() & "\" & sPostoffice & "\MAILROOT\" & sMailbox & "\AUTORESPOND.CF_"

            On Error Resume Next


            ' Under On Error Resume Next a failing constructor does not throw; instead Err.Number
            ' is nonzero and 0 is returned. Errors during the writes themselves are not checked,
            ' so 1 is returned once the file has opened.
            I = New System.IO.StreamWriter(sFileName, False)
            If Err.Number = 0 Then


                I.Write("Content-Transfer-Encoding: quoted-printable" & vbCrLf)
                I.Write(Headers & vbCrLf & vbCrLf & MessageBody)
                I.Close()
                retVal = 1
                Return retVal

            Else
                retVal = 0
            End If

            Return retVal

        End Function

        ''' <summary>
        ''' Returns the subject of the draft response: the text after Subject: and one space, up to
        ''' the next CRLF. If the draft has no Subject: marker the whole file is returned, and a
        ''' missing draft gives an empty string.
        ''' </summary>
        Public Function GetAutoResponderSubject() As String

            If String.IsNullOrEmpty(MailboxName) = False Then
                If Not ValidMailboxName(MailboxName) Then
                    Return 0
                End If
            End If

            Dim SubjectStart As Long
            Dim SubjectEnd As Long
            Dim SubjectTextStart As Long
            Dim sSubject As String

            Dim lFileSize As Long
            Dim sFileName As String
            Dim oReader As System.IO.StreamReader
            Dim sFileContent As String

            sFileName = GetMailRoot() & "\" & Postoffice & "\MAILROOT\" & MailboxName & "\AUTORESPOND.CF_"

            On Error Resume Next

            If System.IO.File.Exists(sFileName) = False Then Return ""

            oReader = New System.IO.StreamReader(sFileName)

            sFileContent = oReader.ReadToEnd()
            oReader.Close()

            ' Worked through with the SetAutoResponderContents example: the first line is 43
            ' characters followed by CRLF, so Subject: starts at 46. The text starts 9 characters
            ' later at 55, the CRLF after Away is at 59, and Mid takes 59 minus 55, which is 4
            ' characters: Away.
            SubjectStart = InStr(1, sFileContent, "Subject:")
            If SubjectStart > 0 Then

                ' Advance past the subject word itself
                lFileSize = Len("Subject: ")

                ' find the rest of the subject
                SubjectTextStart = SubjectStart + lFileSize

                ' Now just find the end of the line
                SubjectEnd = InStr(CInt(SubjectStart), sFileContent, vbCrLf)

                ' Its got a Subject so get it, initialise sSubject to whatever we have
                sSubject = Mid(sFileContent, CInt(SubjectTextStart), CInt(SubjectEnd - SubjectTextStart))

                Return sSubject

            Else
                sSubject = sFileContent
                Return sSubject
            End If

        End Function

        ''' <summary>
        ''' Returns the draft's message body: everything after the first blank line, found as two
        ''' CRLF pairs in a row, which is the separator SetAutoResponderContents writes after
        ''' Headers. In the earlier example StartPos points at the CRLF after Subject: Away, and Mid
        ''' starts 4 characters later, returning Back Monday. A draft without a blank line is
        ''' returned whole.
        ''' </summary>
        Public Function GetAutoResponderContents() As String

            If String.IsNullOrEmpty(MailboxName) = False Then
                If Not ValidMailboxName(MailboxName) Then
                    Return 0
                End If
            End If

            Dim StartPos As Long
            Dim sCFG As String

            Dim sFileName As String
            Dim oReader As System.IO.StreamReader
            Dim sFileContent As String

            sFileName = GetMailRoot() & "\" & Postoffice & "\MAILROOT\" & MailboxName & "\AUTORESPOND.CF_"

            On Error Resume Next

            If System.IO.File.Exists(sFileName) = False Then Return ""


            oReader = New System.IO.StreamReader(sFileName)

            sFileContent = oReader.ReadToEnd()
            oReader.Close()

            ' Now get the message body, find the first blank line.
            StartPos = InStr(1, sFileContent, vbCrLf & vbCrLf)
            If StartPos > 0 Then
                sCFG = Mid$(sFileContent, CInt(StartPos + Len(vbCrLf & vbCrLf)))
                Return sCFG
            Else
                sCFG = sFileContent
                Return sCFG
            End If

        End Function

        ''' <summary>
        ''' Reports enabled exactly when AUTORESPOND.CFG exists in the mailbox folder; this is the
        ''' file SetAutoResponderStatus creates or deletes.
        ''' </summary>
        Public Function GetAutoResponderStatus() As Boolean


            Dim sFileName As String

            sFileName = GetMailRoot() & "\" & Postoffice & "\MAILROOT\" & MailboxName & "\AUTORESPOND.CFG"

            On Error Resume Next

            GetAutoResponderStatus = System.IO.File.Exists(sFileName)

        End Function

        ''' <summary>
        ''' Reads a per-mailbox setting at scope 2 for postoffice/mailbox. With bCheckDefault True,
        ''' an empty or whitespace-only result is replaced by the registry value under the webmail
        ''' Options key. That value is named RegistryDefaultLabel or, when the label is empty,
        ''' Default followed by ValueName. Example: GetCulture with no stored Culture reads the
        ''' registry value Default Culture.
        ''' </summary>
        Public Function GetMailboxStringValue(ByVal ValueName As String, Optional ByVal RegistryDefaultLabel As String = "", Optional ByVal bCheckDefault As Boolean = True) As String

            Dim strValue As String
            'check the valid character names for mailbox names

            If String.IsNullOrEmpty(MailboxName) = False Then
                If Not ValidMailboxName(MailboxName) Then
                    Return 0
                End If
            End If


            strValue = ""
            Using Mailboxoption As New SystemOption()
                With Mailboxoption
                    .Scope = 2
                    .Query = Postoffice & "/" & MailboxName
                    .ValueName = ValueName
                    .GetOption()
                    strValue = .Value
                End With
            End Using

            If bCheckDefault Then

                If RegistryDefaultLabel = "" Then RegistryDefaultLabel = "Default " & ValueName

                ' Trim makes a value made only of spaces count as missing.
                If Len(Trim(strValue)) = 0 Then strValue = GetRegistryString("SOFTWARE\cylatia\cylatia\Services\webmail\Options", RegistryDefaultLabel)
            End If

            Return strValue

        End Function

        Public Function GetCulture() As String
            Return GetMailboxStringValue("Culture", "", True)
        End Function

        Public Function GetTimeZone() As String
            Return GetMailboxStringValue("TimeZone", "", True)
        End Function

        ''' <summary>
        ''' Stores a per-mailbox setting at scope 2 and returns the result of SetOption. No default
        ''' handling applies, and a non-empty invalid MailboxName returns 0 before anything is
        ''' written.
        ''' </summary>
        Public Function SetMailboxStringValue(ByVal LabelName As String, ByVal LabelValue As String) As Integer


            Dim retVal As Integer

            'check the valid character names for mailbox names
            If String.IsNullOrEmpty(MailboxName) = False Then
                If Not ValidMailboxName(MailboxName) Then
                    Return 0
                End If
            End If


            retVal = 0
            Using Mailboxoption As New SystemOption()
                With Mailboxoption
                    .Scope = 2
                    .Query = Postoffice & "/" & MailboxName
                    .ValueName = LabelName
                    .Value = LabelValue
                    retVal = .SetOption()
                End With
            End Using

            Return retVal
        End Function

        Public Function SetCulture(ByVal CultureValue As String) As Integer
            Return SetMailboxStringValue("Culture", CultureValue)
        End Function

        Public Function SetTimeZone(ByVal TimeZoneValue As String) As Integer
            Return SetMailboxStringValue("TimeZone", TimeZoneValue)
        End Function


        ''' <summary>
        ''' The charset falls back to the registry value Default Characterset rather than the
        ''' Default CharSet that the general rule would produce.
        ''' </summary>
        Public Function GetCharset() As String

            Dim CharsetValue As String
            CharsetValue = GetMailboxStringValue("CharSet", "Default Characterset", True)


            Return CharsetValue

        End Function

        ''' <summary>
        ''' The result of SetMailboxStringValue is discarded, so a failed write is not visible to
        ''' the caller.
        ''' </summary>
        Public Sub SetCharset(ByVal CharSet As String)
            SetMailboxStringValue("CharSet", CharSet)
        End Sub

        ''' <summary>
        ''' Return the GMT Adjustment in minutes for the given Windows time zone name.
        ''' </summary>
        ''' <remarks>
        ''' Time zones west of GMT are returned as positive minutes and time zones east of GMT as
        ''' negative minutes. For example, "Eastern Standard Time" returns 300 and
        ''' "AUS Eastern Standard Time" returns -600. Unknown time zones return 0.
        ''' </remarks>
        Public Function GetGMTAdjustment(ByVal TimeZone As String) As Long

            Dim TimeZoneGMTAdgustment As Long

            ' Names are matched exactly as listed, and the offsets are fixed standard-time values
            ' with no daylight-saving adjustment. Zones that differ from GMT by a half or quarter
            ' hour appear as such in minutes; for example, India Standard Time gives -330 and
            ' Nepal Standard Time gives -345.
            Select Case TimeZone
                Case "Dateline Standard Time" : TimeZoneGMTAdgustment = 720
                Case "Samoa Standard Time" : TimeZoneGMTAdgustment = 660
                Case "Hawaiian Standard Time" : TimeZoneGMTAdgustment = 600
                Case "Alaskan Standard Time" : TimeZoneGMTAdgustment = 540
                Case "Pacific Standard Time" : TimeZoneGMTAdgustment = 480
                Case "US Mountain Standard Time" : TimeZoneGMTAdgustment = 420
                Case "Mountain Standard Time" : TimeZoneGMTAdgustment = 420
                Case "Central America Standard Time" : TimeZoneGMTAdgustment = 360
                Case "Central Standard Time" : TimeZoneGMTAdgustment = 360
                Case "Mexico Standard Time" : TimeZoneGMTAdgustment = 360
                Case "Canada Central Standard Time" : TimeZoneGMTAdgustment = 360
                Case "SA Pacific Standard Time" : TimeZoneGMTAdgustment = 300
                Case "Eastern Standard Time" : TimeZoneGMTAdgustment = 300
                Case "US Eastern Standard Time" : TimeZoneGMTAdgustment = 300
                Case "Atlantic Standard Time" : TimeZoneGMTAdgustment = 240
                Case "SA Western Standard Time" : TimeZoneGMTAdgustment = 240
                Case "Pacific SA Standard Time" : TimeZoneGMTAdgustment = 240
                Case "Newfoundland Standard Time" : TimeZoneGMTAdgustment = 210
                Case "E. South America Standard Time" : TimeZoneGMTAdgustment = 180
                Case "SA Eastern Standard Time" : TimeZoneGMTAdgustment = 180
                Case "Greenland Standard Time" : TimeZoneGMTAdgustment = 180
                Case "Mid-Atlantic Standard Time" : TimeZoneGMTAdgustment = 120
                Case "Azores Standard Time" : TimeZoneGMTAdgustment = 60
                Case "Cape Verde Standard Time" : TimeZoneGMTAdgustment = 60
                Case "Greenwich Standard Time" : TimeZoneGMTAdgustment = 0
                Case "GMT Standard Time" : TimeZoneGMTAdgustment = 0
                Case "W. Europe Standard Time" : TimeZoneGMTAdgustment = -60
                Case "Central Europe Standard Time" : TimeZoneGMTAdgustment = -60
                Case "Romance Standard Time" : TimeZoneGMTAdgustment = -60
                Case "Central European Standard Time" : TimeZoneGMTAdgustment = -60
                Case "W. Central Africa Standard Time" : TimeZoneGMTAdgustment = -60
                Case "GTB Standard Time" : TimeZoneGMTAdgustment = -120
                Case "E. Europe Standard Time" : TimeZoneGMTAdgustment = -120
                Case "Egypt Standard Time" : TimeZoneGMTAdgustment = -120
                Case "South Africa Standard Time" : TimeZoneGMTAdgustment = -120
                Case "FLE Standard Time" : TimeZoneGMTAdgustment = -120
                Case "Israel Standard Time" : TimeZoneGMTAdgustment = -120
                Case "Arabic Standard Time" : TimeZoneGMTAdgustment = -180
                Case "Arab Standard Time" : TimeZoneGMTAdgustment = -180
                Case "Russian Standard Time" : TimeZoneGMTAdgustment = -180
                Case "E. Africa Standard Time" : TimeZoneGMTAdgustment = -180
                Case "Iran Standard Time" : TimeZoneGMTAdgustment = -210
                Case "Arabian Standard Time" : TimeZoneGMTAdgustment = -240
                Case "Caucasus Standard Time" : TimeZoneGMTAdgustment = -240
                Case "Afghanistan Standard Time" : TimeZoneGMTAdgustment = -270
                Case "Ekaterinburg Standard Time" : TimeZoneGMTAdgustment = -300
                Case "West Asia Standard Time" : TimeZoneGMTAdgustment = -300
                Case "India Standard Time" : TimeZoneGMTAdgustment = -330
                Case "Nepal Standard Time" : TimeZoneGMTAdgustment = -345
                Case "N. Central Asia Standard Time" : TimeZoneGMTAdgustment = -360
                Case "Central Asia Standard Time" : TimeZoneGMTAdgustment = -360
                Case "Sri Lanka Standard Time" : TimeZoneGMTAdgustment = -360
                Case "Myanmar Standard Time" : TimeZoneGMTAdgustment = -390
                Case "SE Asia Standard Time" : TimeZoneGMTAdgustment = -420
                Case "North Asia Standard Time" : TimeZoneGMTAdgustment = -420
                Case "China Standard Time" : TimeZoneGMTAdgustment = -480
                Case "North Asia East Standard Time" : TimeZoneGMTAdgustment = -480
                Case "Singapore Standard Time" : TimeZoneGMTAdgustment = -480
                Case "W. Australia Standard Time" : TimeZoneGMTAdgustment = -480
                Case "Taipei Standard Time" : TimeZoneGMTAdgustment = -480
                Case "Tokyo Standard Time" : TimeZoneGMTAdgustment = -540
                Case "Korea Standard Time" : TimeZoneGMTAdgustment = -540
                Case "Yakutsk Standard Time" : TimeZoneGMTAdgustment = -540
                Case "Cen. Australia Standard Time" : TimeZoneGMTAdgustment = -570
                Case "AUS Central Standard Time" : TimeZoneGMTAdgustment = -570
                Case "E. Australia Standard Time" : TimeZoneGMTAdgustment = -600
                Case "AUS Eastern Standard Time" : TimeZoneGMTAdgustment = -600
                Case "West Pacific Standard Time" : TimeZoneGMTAdgustment = -600
                Case "Tasmania Standard Time" : TimeZoneGMTAdgustment = -600
                Case "Vladivostok Standard Time" : TimeZoneGMTAdgustment = -600
                Case "Central Pacific Standard Time" : TimeZoneGMTAdgustment = -660
                Case "New Zealand Standard Time" : TimeZoneGMTAdgustment = -720
                Case "Fiji Standard Time" : TimeZoneGMTAdgustment = -720
                Case "Tonga Standard Time" : TimeZoneGMTAdgustment = -780
                Case Else : TimeZoneGMTAdgustment = 0
            End Select

            Return TimeZoneGMTAdgustment

        End Function

        ''' <summary>
        ''' Writes SignatureText to mail
        ''' config\Postoffices\postoffice\annotations\mailbox-AUTOSIG.TXT, replacing any earlier
        ''' file and creating the folder if needed. Returns 1 after writing, and 0 when either
        ''' containment check fails.
        ''' </summary>
        Public Function SetSignature(ByVal Postoffice As String, ByVal Mailbox As String, ByVal SignatureText As String) As Integer
            Dim sFileName As String
            Dim sDir As String
            Dim I As System.IO.StreamWriter

            sDir = GetMailConfigDirectory("") & "\Postoffices\" & Postoffice & "\annotations"
            sFileName = sDir & "\" & Mailbox & "-AUTOSIG.TXT"

            ' Both checks work on fully resolved paths: the annotations folder must lie inside
            ' Postoffices, and the file inside that folder. A postoffice or mailbox value whose ..
            ' segments lead outside therefore makes the method return 0 before any folder is
            ' created.
            If Not IsPathInsideFolder(GetMailConfigDirectory("") & "\Postoffices", sDir) Then Return 0
            If Not IsPathInsideFolder(sDir, sFileName) Then Return 0

            If Not System.IO.Directory.Exists(sDir) Then System.IO.Directory.CreateDirectory(sDir)

            I = New System.IO.StreamWriter(sFileName, False)

            If Err.Number = 0 Then
                I.Write(SignatureText)
                I.Close()
                Return 1
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Reads the signature file that SetSignature writes, with the same two containment checks;
        ''' a failed check or a missing file gives an empty string.
        ''' </summary>
        Public Function GetSignature(ByVal Postoffice As String, ByVal Mailbox As String) As String
            Dim sFileName As String
            Dim oFile As System.IO.StreamReader

            ' By default, use a blank line
            sFileName = GetMailConfigDirectory("") & "\Postoffices\" & Postoffice & "\annotations\" & Mailbox & "-AUTOSIG.TXT"

            If Not IsPathInsideFolder(GetMailConfigDirectory("") & "\Postoffices", GetMailConfigDirectory("") & "\Postoffices\" & Postoffice & "\annotations") Then Return ""
            If Not IsPathInsideFolder(GetMailConfigDirectory("") & "\Postoffices\" & Postoffice & "\annotations", sFileName) Then Return ""

            ' Find the filename.
            If System.IO.File.Exists(sFileName) = False Then Return ""

            oFile = New System.IO.StreamReader(sFileName)
            If Err.Number = 0 Then

                Dim sFileContent As String
                sFileContent = ""

                sFileContent = oFile.ReadToEnd()
                oFile.Close()

                Return sFileContent

            Else
                Return ""
            End If

        End Function

        ''' <summary>
        ''' Returns 1 only when the option read returns 1 and the stored value trims to 1; any other
        ''' value, a failed read or an exception gives 0. The key AutoSignitureStatus is spelt the
        ''' same way in SetAutoSignatureStatus, and both must stay identical.
        ''' </summary>
        Public Function GetAutoSignatureStatus(ByVal sAccount As String, ByVal sMailbox As String) As Integer
            Dim sTemp As String
            Dim lngReturnValue As Long
            lngReturnValue = 0

            Try

                Using oSetting As New SystemOption()
                    With oSetting
                        .Scope = 2
                        .Query = sAccount + "/" + sMailbox
                        .ValueName = "AutoSignitureStatus"

                        If .GetOption() <> 1 Then
                            lngReturnValue = 0
                            ' Exit Function leaves the Using block, which still disposes the
                            ' option object, and returns the Integer default of 0.
                            Exit Function
                        End If

                        sTemp = .Value

                        If Trim(sTemp) = "1" Then lngReturnValue = 1

                    End With
                End Using
                Return CInt(lngReturnValue)

            Catch e As Exception
                Return 0
            End Try

        End Function

        ''' <summary>
        ''' Stores lStatus as text under the key GetAutoSignatureStatus reads, and returns the
        ''' result of SetOption, or 0 on an exception. Only the text 1 reads back as enabled, so
        ''' storing 2 later reads as 0.
        ''' </summary>
        Public Function SetAutoSignatureStatus(ByVal sAccount As String, ByVal sMailbox As String, ByVal lStatus As Long) As Integer

            Dim lngReturnValue As Long
            lngReturnValue = 0

            Try

                Using oSetting As New SystemOption()
                    With oSetting
                        .Scope = 2
                        .Query = sAccount + "/" + sMailbox
                        .ValueName = "AutoSignitureStatus"
                        .Value = CStr(lStatus)

                        Return CInt(.SetOption())

                    End With
                End Using

            Catch e As Exception
                Return 0
            End Try

        End Function

        ''' <summary>
        ''' Resolves both paths to absolute form and checks, ignoring case, that sPath starts with
        ''' the base plus a trailing separator. The added separator keeps a sibling such as
        ''' Postoffices2 from passing for Postoffices, and resolving .. segments first means a path
        ''' like annotations\..\..\x is judged by where it lands. Any exception from GetFullPath,
        ''' for example one caused by illegal path characters, returns False.
        ''' </summary>
        Private Shared Function IsPathInsideFolder(ByVal sBaseFolder As String, ByVal sPath As String) As Boolean
            Try
                Dim sFullBase As String = System.IO.Path.GetFullPath(sBaseFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
                Return System.IO.Path.GetFullPath(sPath).StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase)
            Catch e As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Reads a registry string through RegistryAccess with an empty default. An exception is
        ''' written to the console and turned into an empty string, so callers always receive text.
        ''' </summary>
        Private Shared Function GetRegistryString(ByVal SubKey As String, ByVal ValueName As String) As String
            Try
                Return RegistryAccess.GetRegistryString(SubKey, ValueName, "", "")
            Catch E As Exception
                Console.WriteLine("Error occurs in ReadRegistry" + E.Message)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Returns the Mail Root registry value that prefixes every auto-responder and size path in
        ''' this class. An error jumps to the handler below, which clears it and returns an empty
        ''' string.
        ''' </summary>
        Private Shared Function GetMailRoot() As String

            On Error GoTo MailRootNoPubs

            Dim sTemp As String

            sTemp = GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Mail Root")

            Return sTemp

MailRootNoPubs:

            Err.Clear()

            On Error Resume Next

            sTemp = ""
            Return sTemp

        End Function

        ''' <summary>
        ''' Builds the path of the mailbox entry under the mail root and returns FileInfo.Length for
        ''' it. Under On Error Resume Next, an exception from that property does not reach the
        ''' caller, and the function returns its default of 0.
        ''' </summary>
        Public Function GetSize() As Long


            'check the valid character names for mailbox names
            If String.IsNullOrEmpty(MailboxName) = False Then
                If Not ValidMailboxName(MailboxName) Then
                    Return 0
                End If
            End If

            Dim sFilename As String
            On Error Resume Next


            sFilename = GetMailRoot() & "\" & Postoffice & "\MAILROOT\" & MailboxName
            Dim oFile As FileInfo = New FileInfo(sFilename)

            Return oFile.Length


        End Function

        ''' <summary>
        ''' Returns the mailbox's Limit after a lookup. Limit, RedirectAddress, RedirectStatus and
        ''' Size are reset first, so GetMailbox matches only on Postoffice, MailboxName and a
        ''' positive Status; the Size of -1 also asks the provider path for a size calculation. When
        ''' nothing matches on the provider path Limit stays -1, and any error returns 0.
        ''' </summary>
        Public Function GetQuota() As Long


            ' Just a wrapper for the full retrieve
            On Error GoTo GetQuotaCleanup

            Limit = -1
            RedirectAddress = ""
            RedirectStatus = -1
            Size = -1
            GetQuota = GetMailbox()
            GetQuota = Limit
            Exit Function

GetQuotaCleanup:

            Err.Clear()
            GetQuota = 0
            Exit Function

        End Function

        Public Property Postoffice() As String
            Get
                Return PostofficeVal
            End Get
            Set(ByVal Value As String)
                PostofficeVal = Value
            End Set
        End Property

        Public Property MailboxName() As String
            Get
                Return MailboxNameVal
            End Get
            Set(ByVal Value As String)
                MailboxNameVal = Value
            End Set
        End Property

        Public Property RedirectAddress() As String
            Get
                Return RedirectAddressVal
            End Get
            Set(ByVal Value As String)
                RedirectAddressVal = Value
            End Set
        End Property

        Public Property RedirectStatus() As Long
            Get
                Return RedirectStatusVal
            End Get
            Set(ByVal Value As Long)
                RedirectStatusVal = Value
            End Set
        End Property

        ''' <summary>
        ''' Only a positive Status takes part in the provider match rules; callers use -1 for
        ''' unspecified.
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
        ''' Callers pass -1 for unspecified before lookups; EditMailbox always writes Limit on the
        ''' provider path.
        ''' </summary>
        Public Property Limit() As Long
            Get
                Return LimitVal
            End Get
            Set(ByVal Value As Long)
                LimitVal = Value
            End Set
        End Property

        ''' <summary>
        ''' A negative Size set before a provider lookup selects a size-calculation mode in
        ''' GetProperties rather than giving a size.
        ''' </summary>
        Public Property Size() As Long
            Get
                Return SizeVal
            End Get
            Set(ByVal Value As Long)
                SizeVal = Value
            End Set
        End Property

        ''' <summary>
        ''' Read when the provider object is first created and by SetHost; changing it afterwards
        ''' does not rebind an existing provider object.
        ''' </summary>
        Public Property Host() As String
            Get
                Return HostVal
            End Get
            Set(ByVal Value As String)
                HostVal = Value
            End Set
        End Property

        ''' <summary>
        ''' Shallow copy through MemberwiseClone: value fields are duplicated, but reference-typed
        ''' state, including whatever backs the inherited ProviderObject, is shared with the source.
        ''' ListMailboxes uses this to take a snapshot of each found record while one instance keeps
        ''' searching.
        ''' </summary>
        Public Function Clone() As Mailbox
            Return CType(Me.MemberwiseClone(), Mailbox)
        End Function


        ''' <summary>
        ''' Checks whether a login is inside a lockout window; if so, it returns the seconds since
        ''' the recorded failure window began, and 0 means not locked. Mailbox may be given as
        ''' user@postoffice, which overrides the Postoffice argument. The registry lockout mode
        ''' picks the threshold: mode 2 reads it per postoffice, mode 1 reads it from the registry
        ''' with a default of 3, and any other mode returns 0 at once. The per-mailbox value under
        ''' ServiceName-Count on sHost has the form start-seconds:count.
        ''' </summary>
        Public Shared Function MailboxIsLocked(ByVal sHost As String, ByVal Postoffice As String, ByVal Mailbox As String, ByVal ServiceName As String) As Long
            Dim EventData As String = String.Empty

            Dim Expiration As Long = 0

            Dim UnixEpoch As New Date(1970, 1, 1)
            Dim CurrentTicks As TimeSpan
            Dim EventTicks As Double

            Dim CountKey As String
            Dim CountEnabledKey As String
            Dim MailboxName As String
            Dim OptionQuery As String
            Dim Lockout_Max_Count As Double
            Dim Window_Start As Double

            Dim Params As String
            Dim ParamList As String()
            Dim Item As String = String.Empty

            Dim ExpirationSpan As Integer
            Dim LockOutMode As Long

            Dim Response As Long

            MailboxName = String.Empty
            Response = 0

            Params = Mailbox
            ' Splitting on @ with empty entries dropped turns john@po into john and po, while john
            ' alone keeps the Postoffice argument.
            ParamList = Params.Split("@".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

            If ParamList.Length >= 1 Then
                MailboxName = ParamList(0)

                If ParamList.Length >= 2 Then
                    Postoffice = ParamList(1)
                End If
            End If

            CountKey = ServiceName + "-Count"
            CountEnabledKey = ServiceName + "-CountEnabled"
            OptionQuery = Postoffice

            ' Get the lockout mode

            LockOutMode = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\providers\authentication", "Auth Lockout Mode", 0, "")

            ' Mode 2 needs the postoffice's ServiceName-CountEnabled option to be 1. The threshold
            ' is then the postoffice-scope value of ServiceName-Count, and a missing value sets
            ' -1, which turns the check off. An empty CountEnabled leaves Expiration at 0, which
            ' also turns it off.
            If LockOutMode = 2 Then
                Item = SystemOption.GetSystemOption(1, OptionQuery, CountEnabledKey, "", "", Nothing)
                If String.IsNullOrEmpty(Item) = False Then
                    If Item = "1" Then
                        OptionQuery = Postoffice
                        Item = SystemOption.GetSystemOption(1, OptionQuery, CountKey, "", "", Nothing)
                        Response = CType(IIf(String.IsNullOrEmpty(Item), 0, 1), Long)
                        If Response <> 0 Then
                            Expiration = CType(Item, Long)
                        Else
                            Expiration = -1
                        End If
                        ' Response held only a flag above and is reset here so it can carry the
                        ' result below.
                        Response = 0
                    Else
                        Expiration = -1
                    End If
                End If
            ElseIf LockOutMode = 1 Then
                Expiration = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\providers\authentication", "Auth Lockout Value", 3, "")
            Else
                Return 0
            End If

            ' Only a positive threshold goes on to the comparison with the recorded failures.
            If Expiration > 0 Then

                ' The current time in seconds since 1970, in UTC, which is the same scale
                ' UnlockMailbox writes.
                CurrentTicks = DateTime.UtcNow - UnixEpoch

                Window_Start = CurrentTicks.TotalSeconds
                OptionQuery = Postoffice + "/" + MailboxName
                EventData = SystemOption.GetSystemOption(2, OptionQuery, CountKey, "", sHost, Nothing)

                If String.IsNullOrEmpty(EventData) = False Then
                    ParamList = EventData.Split(":".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                    If ParamList.Length >= 1 Then
                        Params = ParamList(0)
                        If Double.TryParse(Params, EventTicks) Then
                            ExpirationSpan = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\providers\authentication", "Auth Lockout Time", 3600, "")

                            ' Worked example: with a threshold of 3, a stored value of 1000000:4,
                            ' a current time of 1001200 and the default lockout time of 3600, 1200
                            ' is under 3600 and 4 is at least 3, so 1200 is returned. With a count
                            ' of 2, or with the current time at 1004000, 0 is returned.
                            If Window_Start - EventTicks < ExpirationSpan Then
                                If ParamList.Length >= 2 Then
                                    Params = ParamList(1)
                                    If Double.TryParse(Params, Lockout_Max_Count) Then
                                        If Lockout_Max_Count >= Expiration Then
                                            Response = CLng(Window_Start - EventTicks)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            Return Response

        End Function


        ''' <summary>
        ''' Fills oOptions, in a fixed order, with the full option set that the webmail client
        ''' receives. Three kinds of entries appear: untyped values read through the Options
        ''' helpers, typed values read at mailbox scope through AddMailboxOption, and typed values
        ''' computed here through AddMailboxOptionValue. A temporary Mailbox set to the requested
        ''' postoffice and mailbox serves the per-mailbox getters, so this instance's own properties
        ''' are not changed.
        ''' </summary>
        Public Sub PopulateOptionList(ByRef oOptions As OptionList, ByVal sMailbox As String, ByVal sPostoffice As String)

            Dim Licensing As Licensing

            Licensing = New Licensing()

            Using oMailbox As New Mailbox()

                oMailbox.Postoffice = sPostoffice
                oMailbox.MailboxName = sMailbox

                oOptions.Add("WebMail-PreviewPaneOrientation", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-PreviewPaneOrientation", "", False))
                oOptions.Add("WebMail-AllowNewWindows", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-AllowNewWindows", "", False))
                oOptions.Add("WebMail-MessagesListHeight", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-MessagesListHeight", "", False))
                oOptions.Add("WebMail-MessagesListWidth", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-MessagesListWidth", "", False))
                oOptions.Add("WebMail-LeftPaneWidth", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-LeftPaneWidth", "", False))
                oOptions.Add("WebMail-TasksListHeight", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-TasksListHeight", "", False))
                oOptions.Add("WebMail-ContactsListHeight", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-ContactsListHeight", "", False))
                oOptions.Add("WebMail-MailboxExpanded", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-MailboxExpanded", "", False))
                oOptions.Add("WebMail-PublicFoldersExpanded", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-PublicFoldersExpanded", "", False))
                oOptions.Add("WebMail-SharesExpanded", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-SharesExpanded", "", False))
                oOptions.Add("WebMail-MyFilesExpanded", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-MyFilesExpanded", "", False))
                oOptions.Add("WebMail-StartupPage", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-StartupPage", "", False))

                'These options control the spam filtering configuration
                oOptions.Add("MailBox-SpamFilteringStatus", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "Mailbox-SpamFilteringStatus", "", False))

                ' The output keys start with MailBox- while the stored options are read as
                ' Mailbox-. The two spellings differ, and changing either one changes which key
                ' the client sees or which stored option is read.
                oOptions.Add("MailBox-SpamFilteringAction-High", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "Mailbox-SpamFilteringAction-High", "", False))
                oOptions.Add("MailBox-SpamFilteringData-High", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "Mailbox-SpamFilteringData-High", "", False))

                oOptions.Add("MailBox-SpamFilteringAction-Medium", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "Mailbox-SpamFilteringAction-Medium", "", False))
                oOptions.Add("MailBox-SpamFilteringData-Medium", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "Mailbox-SpamFilteringData-Medium", "", False))

                oOptions.Add("MailBox-SpamFilteringAction-Low", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "Mailbox-SpamFilteringAction-Low", "", False))
                oOptions.Add("MailBox-SpamFilteringData-Low", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "Mailbox-SpamFilteringData-Low", "", False))

                'Add values for 2factor authentication
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "TwoFactorModel", "string", "0")
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "TwoFactorAddress", "string", "")
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "TwoFactorAddressType", "string", "")


                oOptions.Add("Login Details", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "Login Details", "", True))

                ' Licence gate pattern used below: without the licence, the entry is forced to 0
                ' whatever the stored setting is, and with it, the stored mailbox option is sent.
                If Licensing.GrantedLicense(iLicensing.POP_Retrieval) <> 1 Then
                    oOptions.Add("POP Retrieval", CStr(0)) 'Send fals if not licensed for this feature
                Else
                    oOptions.Add("POP Retrieval", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "POP Retrieval", "", True))
                End If

                If Licensing.GrantedLicense(iLicensing.ReportAsSpam) <> 1 Then
                    oOptions.Add("Mailbox Redirection", CStr(0)) 'Send fals if not licensed for this feature
                Else
                    oOptions.Add("Mailbox Redirection", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "Mailbox Redirection", "", True))
                End If

                If Licensing.GrantedLicense(iLicensing.ReportAsSpam) <> 1 Then
                    oOptions.Add("Auto Response", CStr(0)) ' Send false if not licensed for this feature
                Else
                    oOptions.Add("Auto Response", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "Auto Response", "", True))
                End If

                oOptions.Add("Filtering", Options.GetLicensedMailboxOption(oMailbox.Postoffice, sMailbox, "Filtering", "", True))
                oOptions.Add("GlobalAddressList", CStr(Options.GetLicensedRegistryOption("Directory")))

                If Licensing.GrantedLicense(iLicensing.Scheduling) <> 1 Then
                    oOptions.Add("Calendaring Enabled", CStr(0)) ' Send 0 if not licensed for this feature
                Else
                    oOptions.Add("Calendaring Enabled", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "Calendaring Enabled", "", True))
                End If

                ' These three entries exist only when the registry restriction state is 1;
                ' otherwise they are left out entirely rather than sent as 0.
                If RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "AutoResponder Restriction State", 0, "") = 1 Then
                    oOptions.Add("AutoResponderRestrictionState", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "AutoResponderRestrictionState", "", False))
                    oOptions.Add("AutoResponderStartTime", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "AutoResponderStartTime", "", False))
                    oOptions.Add("AutoResponderFinishTime", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "AutoResponderFinishTime", "", False))
                End If

                oOptions.Add("AutoComplete", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "AutoComplete", "", True))

                If Licensing.GrantedLicense(iLicensing.ReportAsSpam) <> 1 Then
                    oOptions.Add("MessageReportAsSpam", CStr(0)) 'Send 0 if not licensed for this feature
                Else
                    oOptions.Add("MessageReportAsSpam", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "MessageReportAsSpam", "", True))
                End If

                If Licensing.GrantedLicense(iLicensing.SpamFiltering) <> 1 Then
                    oOptions.Add("SpamFiltering", CStr(0)) 'Send 0 if not licensed for this future
                Else
                    oOptions.Add("SpamFiltering", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "SpamFiltering", "", True))
                End If

                oOptions.Add("Shares", Options.GetLicensedMailboxOption(oMailbox.Postoffice, sMailbox, "Shares", "", True))

                If Licensing.GrantedLicense(iLicensing.SpamFiltering) <> 1 Then
                    oOptions.Add("Whitelist", CStr(0)) 'Send 0 if not licensed for this future
                Else
                    oOptions.Add("Whitelist", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "Whitelist", "", True))
                End If

                If Licensing.GrantedLicense(iLicensing.SpamFiltering) <> 1 Then
                    oOptions.Add("Blacklist", CStr(0)) 'Send 0 if not licensed for this future
                Else
                    oOptions.Add("Blacklist", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "Blacklist", "", True))
                End If

                ' Banner advertising is 1 only when the registry setting is on and the licence
                ' checked here is granted; every other combination sends 0.
                If Options.GetRegistryOption("BannerAdvertisingEnabled", 0, "WebMail") = 1 Then
                    'Banner advertising is only enabled if licensed
                    oOptions.Add("BannerAdvertisingEnabled", CStr(IIf(Licensing.GrantedLicense(iLicensing.SpamFiltering) = 1, "1", "0")))
                Else
                    'The setting is turned off, so banner advertising is disabled
                    oOptions.Add("BannerAdvertisingEnabled", "0")
                End If
                If Licensing.GrantedLicense(iLicensing.Scheduling) <> 1 Then
                    oOptions.Add("Tasks Enabled", CStr(0)) 'Send 0 if not licensed for this feature
                Else
                    oOptions.Add("Tasks Enabled", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "Tasks Enabled", "", True))
                End If

                oOptions.Add("Chat Enabled", CStr(Options.GetOptionValue("Status", oMailbox.Postoffice, sMailbox, 0, "XMPP", -1, Nothing)))


                If Licensing.GrantedLicense(iLicensing.Publishing) <> 1 Then
                    oOptions.Add("Publish Access Status", CStr(0)) 'Send false if not licensed for this feature
                Else

                    oOptions.Add("Publish Access Status", CStr(Options.GetRegistryOption("Publish Access Status", 1, "WebMail")))
                End If

                oOptions.Add("DefaultContactsSource", Options.GetOptionString("DefaultContactsSource", oMailbox.Postoffice, sMailbox, "WebMail"))
                ' These flags come from licensing alone, with no per-mailbox setting.
                oOptions.Add("Contacts Enabled", CStr(IIf(Licensing.GrantedLicense(iLicensing.Contacts) = 1, "1", "0")))
                oOptions.Add("FileStore Enabled", CStr(IIf(Licensing.GrantedLicense(iLicensing.FileStore) = 1, "1", "0")))
                oOptions.Add("SpellChecking Enabled", CStr(IIf(Licensing.GrantedLicense(iLicensing.ReportAsSpam) = 1, "1", "0")))


                oOptions.Add("Allow LDAP Contacts", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "Allow LDAP Contacts", "", True))

                oOptions.Add("Password Recovery Enabled", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "Password Recovery Enabled", "", True))

                oOptions.Add("SyncML Enabled", CStr(IIf(Licensing.GrantedLicense(iLicensing.SyncMLService) = 1, "1", "0")))

                ' Add activity view enabled
                oOptions.Add("ActivityView Enabled", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "ActivityView Enabled", "", True))

                'Add personalisation enabled
                oOptions.Add("Personalisation Enabled", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "Personalisation Enabled", "", True))

                oOptions.Add("Services Enabled", CStr(Options.GetOptionValue("Services", oMailbox.Postoffice, sMailbox, 1, "WebMail", -1, Nothing)))

                oOptions.Add("SelectOnCreate", Options.GetMailboxOption(oMailbox.Postoffice, sMailbox, "SelectOnCreate", "0", True))

                'Add options for autosignature
                Dim MailboxAutoSigStatus As String = "0"
                ' The status is read through the temporary mailbox, and any result other than 1 is
                ' sent as 0.
                If oMailbox.GetAutoSignatureStatus(oMailbox.Postoffice, sMailbox) = 1 Then
                    MailboxAutoSigStatus = "1"
                End If

                oOptions.Add("MailBox-AutoSignatureEnabled", MailboxAutoSigStatus)
                oOptions.Add("DefaultAddress", GetDefaultAddress(oMailbox.Postoffice, sMailbox))
                Dim enableSMSConversations As Integer = 0


                'Check if the mailbox's ActiveSync folder exists, if it does and SMS service has been enabled, we enable the SMS feature
                If RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "SMS", 0, "") = 1 Then
                    ' SMS is offered only when the registry switch is 1 and an ActiveSync folder
                    ' for this postoffice and mailbox exists under the mail config directory.
                    If System.IO.Directory.Exists(GetMailConfigDirectory("") & "\ActiveSync\" & oMailbox.Postoffice & "\" & sMailbox) Then
                        enableSMSConversations = 1
                    End If
                End If
                oOptions.Add("AllowSMSConversations", enableSMSConversations.ToString())

                ' DownloadVData is added only when it is enabled; when it is off, the key is
                ' absent rather than 0.
                If RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "DownloadVData", 0, "") = 1 Then
                    oOptions.Add("DownloadVData", "1")
                End If

                'Add options that have been recently added but may not exist for the mailbox
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-HideBulk", "int", CStr(0))
                ' Typed entries, with defaults, for settings a mailbox may never have stored. Bool
                ' values go through the 1/0 normalisation in GetXMLNodes, so an empty default such
                ' as WorkDaysOnly becomes 0 in XML, while JSON leaves it out.
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-ClearDeletedOnLogOff", "bool", CStr(0))
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-AppointmentCreationMode", "bool", CStr(0))
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "SMTP-GreyListing", "bool", CStr(0))
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-UseDeletedItemsFolder", "bool", CStr(0))
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-Priv-CanChangePassword", "bool", CStr(1))

                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-EnableSecretQuestions", "bool", CStr(0))
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-SecretQuestion#1", "string", "")
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-SecretQuestion#2", "string", "")
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-SecretAnswer#1", "string", "")
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-SecretAnswer#2", "string", "")
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-EnableAlternateEmail", "bool", "")
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-AlternateEmail", "string", "")
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "StartWorkDay", "string", "")
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "WorkDaysOnly", "bool", "")
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "Publish Access Mode", "int", "")
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "MailBox-MailboxRulesStatus", "bool", "")
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "MsgFormat", "string", "")
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-PersonalisationEnabled", "bool", CStr(0))
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-WatermarkURL", "string", "")
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-WatermarkPosition", "string", "left bottom")
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-InterfaceOpacity", "string", "0.9")
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "WebMail-WatermarkTiling", "string", "no-repeat")

                ' This is to launch xmpp sessions on attachment
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "XMPP-AutoLogin", "bool", CStr(1))

                ' Computed values: CStr of a Boolean yields True or False. GetXMLNodes turns these
                ' into 1 or 0 for the bool entries, while GetJSONNodes sends them as the quoted
                ' strings True and False because they are not numeric.
                oOptions.AddMailboxOptionValue("CharSet", "string", oMailbox.GetCharset())
                oOptions.AddMailboxOptionValue("TimeZone", "string", oMailbox.GetTimeZone())
                oOptions.AddMailboxOptionValue("Culture", "string", oMailbox.GetCulture())
                oOptions.AddMailboxOptionValue("Migration", "bool", CStr(GetMigrationEnabled()))
                oOptions.AddMailboxOptionValue("CanEditDisplayName", "bool", CStr(Options.GetOptionValue("CanEditDisplayName", oMailbox.Postoffice, sMailbox, 0, "WebMail", -1, Nothing)))
                oOptions.AddMailboxOptionValue("PasswordRecoveryEnabled", "bool", CStr(RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Password Recovery Enabled", 0, "") = 1))
                oOptions.AddMailboxOptionValue("SharingEnabled", "bool", CStr(GetSharingEnabled(oMailbox.Postoffice, sMailbox)))
                oOptions.AddMailboxOption(oMailbox.Postoffice, sMailbox, "SMTP-WhitelistAuthorizedRecipients", "bool", CStr(0))

            End Using

        End Sub

        ''' <summary>
        ''' Builds the mailbox's option list and returns it as XML OPTION elements when sFormat is
        ''' empty, or as JSON members for any other value, such as json. Neither form includes an
        ''' enclosing root element or braces, so the caller has to supply them.
        ''' </summary>
        Public Function GetMailboxOptionsValues(ByVal sMailbox As String, ByVal sPostoffice As String, Optional ByVal sFormat As String = "") As String

            Dim OptionList As OptionList

            OptionList = New OptionList()

            PopulateOptionList(OptionList, sMailbox, sPostoffice)

            If String.IsNullOrEmpty(sFormat) Then
                Return OptionList.GetXMLNodes()
            Else
                Return OptionList.GetJSONNodes()
            End If

        End Function

        Private Function GetMigrationEnabled() As Boolean
            Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Migration Enabled", 0, "") = 1
        End Function

        ''' <summary>
        ''' Integer overload: the number's text goes into the node unchanged.
        ''' </summary>
        Public Shared Function BuildMailboxOptionNode(ByVal OptionName As String, ByVal OptionType As String, ByVal Value As Integer) As String
            Return BuildMailboxOptionNode(OptionName, OptionType, Value.ToString())
        End Function

        ''' <summary>
        ''' Boolean overload: True becomes 1 and False becomes 0, the same encoding GetXMLNodes uses
        ''' for bool options.
        ''' </summary>
        Public Shared Function BuildMailboxOptionNode(ByVal OptionName As String, ByVal OptionType As String, ByVal Value As Boolean) As String
            Dim strValue As String = CStr(IIf(Value = True, "1", "0"))
            Return BuildMailboxOptionNode(OptionName, OptionType, strValue)
        End Function

        ''' <summary>
        ''' Builds one node in the same PROP, TYPE, VALUE shape as GetXMLNodes, always including
        ''' TYPE. The string value is not normalised, so True passed here stays True.
        ''' </summary>
        Public Shared Function BuildMailboxOptionNode(ByVal OptionName As String, ByVal OptionType As String, ByVal Value As String) As String
            Return "<OPTION><PROP>" & OptionName & "</PROP><TYPE>" & OptionType & "</TYPE><VALUE>" & CDATA(Value) & "</VALUE></OPTION>"
        End Function

        ''' <summary>
        ''' Reads an option for this instance's postoffice and mailbox at scope 2, passing
        ''' DefaultValue as the default argument, and wraps the result in a node.
        ''' </summary>
        Public Function GetMailboxOptionNode(ByVal OptionName As String, ByVal OptionType As String, Optional ByVal DefaultValue As String = "") As String
            Dim Value As String

            Value = SystemOption.GetSystemOption(2, Me.Postoffice + "/" + MailboxName, OptionName, DefaultValue, "", Nothing)

            Return BuildMailboxOptionNode(OptionName, OptionType, Value)
        End Function


        ''' <summary>
        ''' Sharing is reported only when licensing allows it and the mailbox's Shares option is
        ''' exactly 1.
        ''' </summary>
        Private Function GetSharingEnabled(ByVal sPostoffice As String, ByVal sUsername As String) As Boolean
            If Licensing.AllowSharing() = False Then Return False
            If Options.GetOptionValue("Shares", sPostoffice, sUsername, 0, "WebMail", -1, Nothing) <> "1" Then Return False

            Return True
        End Function

        Public Function GetDefaultAddress() As String
            Return GetDefaultAddress(Postoffice, MailboxName)
        End Function

        ''' <summary>
        ''' Returns the saved DefaultAddress option or, when none is saved, the first address map
        ''' that points at [SF:postoffice/username]. The Mid call drops the first 6 characters and
        ''' the last one, which are the [SMTP: and ] wrapping: [SMTP:a@po] has 11 characters, so Mid
        ''' from position 7 for 4 characters gives a@po. When nothing is found, the result is an
        ''' empty string.
        ''' </summary>
        Public Shared Function GetDefaultAddress(ByVal Postoffice As String, ByVal Username As String) As String
            Dim sValue As String
            Dim pofAddress As AddressMap
            sValue = ""

            ' Get default address which is stored in the settings table


            ' If no saved default address for the mailbox, use the first found for that user
            sValue = SystemOption.GetSystemOption(2, Postoffice + "/" + Username, "DefaultAddress", "", "", Nothing)
            If sValue = "" Then
                ' Get the first address
                pofAddress = New AddressMap
                Try
                    ' Get the first postoffice address.
                    pofAddress.Account = Postoffice
                    pofAddress.DestinationAddress = "[SF:" + Postoffice + "/" + Username + "]"
                    pofAddress.SourceAddress = ""
                    pofAddress.Scope = ""

                    If pofAddress.FindFirstAddressMap() = 1 Then
                        sValue = Mid(pofAddress.SourceAddress, 7, Len(pofAddress.SourceAddress) - 7)
                    End If
                Finally
                    ' Finally disposes the address map even if the lookup or the Mid call throws.
                    If pofAddress IsNot Nothing Then
                        pofAddress.Dispose()
                    End If
                End Try
            End If

            Return sValue
        End Function


        ''' <summary>
        ''' Writes every key of the collection as a mailbox-scope option, with no filtering, and
        ''' always returns True. For a key posted more than once, NameValueCollection joins the
        ''' values with commas before they are stored.
        ''' </summary>
        Public Shared Function SetOptions(ByRef Values As System.Collections.Specialized.NameValueCollection, ByVal sSelectedPostoffice As String, ByVal sSelectedMailbox As String) As Boolean
            Dim sKey As String
            Dim sValue As String
            Dim sKeyName As String

            For Each sKeyName In Values.Keys

                sKey = sKeyName
                sValue = Values(sKeyName)
                SystemOption.SetSystemOption(2, sSelectedPostoffice & "/" & sSelectedMailbox, sKey, sValue, "")
            Next

            Return True
        End Function

        ''' <summary>
        ''' Stores each option element found anywhere in the document, reading its name and value
        ''' children; entries missing either child are skipped, and DisplayName and
        ''' UseDesktopWebMail are never stored. XPath matching is case-sensitive and the element
        ''' names are lowercase, so the uppercase OPTION, PROP and VALUE output of GetXMLNodes is
        ''' not accepted as input. Example: an option element with name Culture and value en-GB
        ''' stores Culture. An exception returns False, and options written before it are kept.
        ''' </summary>
        Public Shared Function SetOptions(ByRef Options As System.Xml.XmlDocument, ByVal sSelectedPostoffice As String, ByVal sSelectedMailbox As String) As Boolean

            Const xPath As String = "//option"

            Dim childNode As System.Xml.XmlNode
            Dim NameNode As System.Xml.XmlNode
            Dim ValueNode As System.Xml.XmlNode
            Dim sKey As String
            Dim sValue As String

            Try

                For Each childNode In Options.SelectNodes(xPath)


                    NameNode = childNode.SelectSingleNode("name")
                    ValueNode = childNode.SelectSingleNode("value")

                    If NameNode Is Nothing = False And ValueNode Is Nothing = False Then

                        sKey = NameNode.InnerText
                        sValue = ValueNode.InnerText

                        Select Case sKey

                            ' Continue For skips the store for these keys only and moves on to the
                            ' next option element.
                            Case "DisplayName"
                                'Do not set this value, it must be set by the core
                                Continue For

                            Case "UseDesktopWebMail"
                                ' This is deprecated
                                Continue For

                        End Select

                        SystemOption.SetSystemOption(2, sSelectedPostoffice & "/" & sSelectedMailbox, sKey, sValue, "")
                    End If

                Next

                Return True

            Catch ex As Exception
                Return False
            End Try

        End Function


        ''' <summary>
        ''' Reports whether a mailbox exists by running GetMailbox on a temporary instance with -1
        ''' and empty placeholders, so only the postoffice, the name and the host decide the match.
        ''' SetHost runs first for the native path. The Size of -1 also makes the provider path
        ''' calculate a size, which is then discarded. The ByRef parameters are not changed.
        ''' </summary>
        Public Shared Function MailboxExists(ByRef sPostoffice As String, ByRef sMailbox As String, Optional ByVal gHost As String = "") As Boolean

            Dim iReturnValue As Integer = 0
            Using CheckMailbox As New Mailbox()
                With CheckMailbox
                    .Host = gHost
                    .SetHost()
                    .Limit = -1
                    .MailboxName = sMailbox
                    .Postoffice = sPostoffice
                    .RedirectAddress = ""
                    .RedirectStatus = -1
                    .Size = -1
                    .Status = -1
                    iReturnValue = .GetMailbox
                End With
            End Using

            Return Not iReturnValue = 0
        End Function

        ''' <summary>
        ''' Returns snapshot copies of the mailboxes in sPostoffice: at most MaxItems when it is
        ''' positive, and all of them otherwise. One instance does the search. After each found
        ''' record is cloned, its fields are reset to the search template, which is an empty name
        ''' and -1 placeholders with Size -2, before FindNextMailbox runs. The limit is checked
        ''' before adding, so with MaxItems 2 the loop leaves once two clones exist. FindClose runs
        ''' whether or not anything was found.
        ''' </summary>
        Public Shared Function ListMailboxes(ByVal sPostoffice As String, Optional ByVal MaxItems As Integer = -1) As List(Of Mailbox)

            Dim Items As List(Of Mailbox)
            Items = New List(Of Mailbox)

            Using Response As New Mailbox()

                Dim counter As Integer

                With Response
                    .Postoffice = sPostoffice
                    .MailboxName = ""
                    .Limit = -1
                    .RedirectAddress = ""
                    .RedirectStatus = -1
                    .Size = -2

                    If .FindFirstMailbox() = 1 Then
                        Do
                            counter = Items.Count

                            If MaxItems > 0 Then
                                If counter >= MaxItems Then
                                    Exit Do
                                End If
                            End If

                            Items.Add(Response.Clone())
                            .Postoffice = sPostoffice
                            .MailboxName = ""
                            .Limit = -1
                            .RedirectAddress = ""
                            .RedirectStatus = -1
                            .Size = -2
                        Loop While .FindNextMailbox = 1
                    End If

                    .FindClose()

                End With
            End Using

            Return Items
        End Function


        ''' <summary>
        ''' Resets the failure count by storing now:0 under Auth-Failure-Count for the mailbox, in
        ''' the start-seconds:count form that MailboxIsLocked parses. MailboxIsLocked reads this key
        ''' when its ServiceName is Auth-Failure, and a count of 0 stays below any positive
        ''' threshold, so the next check returns 0. Always returns 1.
        ''' </summary>
        Public Shared Function UnlockMailbox(ByRef msHost As String, ByRef msPostoffice As String, ByRef msMailbox As String) As Long
            Dim UnixEpoch As New Date(1970, 1, 1)
            Dim NowTicks As Date = Date.Now
            Dim ElapsedTicks As TimeSpan

            ' Local time is converted to UTC and measured from 1970, matching the UtcNow-based
            ' scale in MailboxIsLocked. CStr of the seconds may include a fractional part, which
            ' Double.TryParse in that method accepts.
            ElapsedTicks = NowTicks.ToUniversalTime() - UnixEpoch

            Options.SetOption(msHost, 2, msPostoffice + "/" + msMailbox, "Auth-Failure-Count", CStr(ElapsedTicks.TotalSeconds) + ":0")

            Return 1
        End Function

        Public Shared Function GetMailboxNameFromLoginID(ByVal LoginID As String) As String

            Dim DomainMarker As Integer
            DomainMarker = InStr(1, LoginID, "@")

            If DomainMarker > 1 Then
                Return Mid(LoginID, 1, DomainMarker - 1)
            Else
                Return LoginID
            End If

        End Function

        Public Shared Function FullyQualifiedLoginID(ByVal sUsername As String, ByVal sPostoffice As String) As String
            Dim DomainMarker As Integer
            DomainMarker = InStr(1, sUsername, "@")
            If DomainMarker > 0 Then Return sUsername
            Return sUsername & "@" & sPostoffice
        End Function

        Public Shared Function GetMailboxDLI(ByVal PostofficeName As String, ByVal MailboxName As String) As String
            Dim strReturnDLI As String
            strReturnDLI = "VCF://" & PostofficeName & "/" & MailboxName & "/$VCFROOT/"
            ' Check is dli is wrapped in [], if not add it
            If Not MailboxName.StartsWith("[") Then
                strReturnDLI = strReturnDLI & "[" + MailboxName + "]"
            Else
                strReturnDLI = strReturnDLI & MailboxName
            End If
            Return strReturnDLI
        End Function


        ''' <summary>
        ''' Columns of the table that GetFilteredListDataView fills; Description is always written
        ''' empty.
        ''' </summary>
        Private Sub AddDataTableColumns(ByRef oTable As DataTable)
            oTable.Columns.Add("Mailbox", GetType(String))
            oTable.Columns.Add("Status", GetType(Long))
            oTable.Columns.Add("Description", GetType(String))
        End Sub

        ''' <summary>
        ''' Enumerates the postoffice's mailboxes, using this instance itself as the search object,
        ''' and returns a view of name and status rows. Filter keeps names that contain it anywhere,
        ''' ignoring case, so sal matches Sales, and an empty filter keeps all names. Afterwards
        ''' this instance's properties hold the search template or whatever the last native call
        ''' returned, not what the caller set.
        ''' </summary>
        Public Function GetFilteredListDataView(ByVal Postoffice As String, ByVal Filter As String) As DataView
            Dim bUseItem As Boolean
            Dim dtList As New DataTable("Mailbox")
            AddDataTableColumns(dtList)

            With Me
                ' Inside With Me, .Postoffice is the property, while the bare Postoffice on the
                ' right is the parameter, which hides the property.
                .Postoffice = Postoffice
                .MailboxName = ""
                .Limit = -1
                .RedirectAddress = ""
                .RedirectStatus = -1
                .Size = -2
                .Status = -1
                If .FindFirstMailbox() = 1 Then
                    Do
                        bUseItem = False

                        If Len(Filter) > 0 Then
                            If InStr(1, .MailboxName, Filter, CompareMethod.Text) > 0 Then bUseItem = True
                        Else
                            bUseItem = True
                        End If

                        If bUseItem Then
                            Dim NewRow As DataRow = dtList.NewRow()

                            NewRow("Mailbox") = .MailboxName
                            NewRow("Status") = .Status
                            NewRow("Description") = ""
                            dtList.Rows.Add(NewRow)
                        End If

                        ' Resets the fields to the search template before every FindNextMailbox,
                        ' as ListMailboxes does, here with Status -1 as well.
                        .Postoffice = Postoffice
                        .MailboxName = ""
                        .Limit = -1
                        .RedirectAddress = ""
                        .RedirectStatus = -1
                        .Size = -2
                        .Status = -1
                    Loop While .FindNextMailbox = 1
                End If

                ' Ends the search on every path, including when FindFirstMailbox found nothing.
                .FindClose()

            End With

            Dim dvList As DataView = New DataView(dtList)

            Return dvList

        End Function

    End Class

End Namespace
