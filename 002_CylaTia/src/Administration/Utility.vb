' Generates random passwords for mailbox accounts, writes an optional activity log, and reads and
' writes registry settings on the local machine or on a remote host. Password generation reads its
' length from the registry through RegistryAccess. It fills a character array from four character
' sets using a rejection-sampled cryptographic random source, then changes characters until no
' mailbox name, post office name or fixed word appears in it. Logging checks a registry flag
' before each write. For local access from a 64-bit process, the registry helpers rewrite product
' key paths into the Wow6432Node branch before calling modRegistry or My.Computer.Registry; remote
' hosts go through SystemOption.
Imports System.IO
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Security.Cryptography
Imports System.Reflection
Imports System.Web.Configuration
Imports System.Web


Namespace Administration

    Public Class Utilities
        ''' <summary>
        ''' One cryptographic generator is shared by every caller of RandomInteger.
        ''' </summary>
        Shared rng As RandomNumberGenerator = RandomNumberGenerator.Create()

        ''' <summary>
        ''' Filled once, on the first password request, with four sets: symbols, lowercase,
        ''' uppercase and digits. The set order is fixed because the fill loop places one character
        ''' from each set.
        ''' </summary>
        Private Shared RequiredCharacterSets As New List(Of Char())
        ''' <summary>
        ''' Guards the lazy fill of RequiredCharacterSets and the whole generation, so concurrent
        ''' calls never see a half-built set list.
        ''' </summary>
        Private Shared PasswordGenerationLock As New Object

        ''' <summary>
        ''' Returns a value from MinValue up to but not including MaxValue. Draws are rejected above
        ''' the last whole multiple of the range so that every result is equally likely.
        ''' </summary>
        Private Shared Function RandomInteger(ByVal MinValue As Integer, ByVal MaxValue As Integer) As Integer
            ' An empty or inverted range returns MinValue and never calls the generator.
            If MaxValue <= MinValue Then Return MinValue

            Dim Range As UInteger = CUInt(MaxValue - MinValue)
            ' Example: for a range of 10, UInteger.MaxValue Mod 10 is 5, so Limit is 4294967290.
            ' Draws 0 to 4294967289 split evenly into ten residues, and the five highest draws are
            ' redrawn.
            Dim Limit As UInteger = UInteger.MaxValue - (UInteger.MaxValue Mod Range)
            Dim Buffer(3) As Byte
            Dim Value As UInteger

            Do
                rng.GetBytes(Buffer)
                Value = BitConverter.ToUInt32(Buffer, 0)
            Loop While Value >= Limit

            Return MinValue + CInt(Value Mod Range)
        End Function

        Private Shared Function SelectRandomCharacter(ByVal CharacterSet As Char()) As Char
            ' The upper bound is exclusive, so the index stays within the array.
            Return CharacterSet(RandomInteger(0, CharacterSet.Length))
        End Function

        Private Shared Function SelectRandomPasswordCharacter() As Char
            ' Picks a set uniformly, then a character within it. Digits, with only 10 members, are
            ' as likely as symbols, with 32.
            Return SelectRandomCharacter(RequiredCharacterSets(RandomInteger(0, RequiredCharacterSets.Count)))
        End Function

        Public Shared Function RandomPassword() As String
            Return RandomPassword(String.Empty, String.Empty)
        End Function

        Public Shared Function RandomPassword(MailboxName As String, PostofficeName As String, Optional Host As String = "") As String
            ' 66 acts as a marker meaning the value was not found, so a missing setting can be
            ' told apart from a real one.
            Dim PasswordLength As Integer = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\providers\authentication", "Minimum Password Length", 66, Host)

            If PasswordLength = 66 Then
                PasswordLength = 7
            End If

            'Minimum requirment
            If PasswordLength < 6 Then PasswordLength = 6

            ' Substrings that must not appear in the result. Empty names are skipped, and "pass"
            ' and "test" are always checked.
            Dim UserNames As New List(Of String)
            If Not String.IsNullOrEmpty(MailboxName) Then
                UserNames.Add(MailboxName)
            End If

            If Not String.IsNullOrEmpty(PostofficeName) Then
                UserNames.Add(PostofficeName)
            End If

            UserNames.Add("pass")
            UserNames.Add("test")

            ' The array starts filled with Nothing, which is character zero. The loops below use
            ' that value to tell an empty slot from a filled one.
            Dim rgch As Char() = New [Char](PasswordLength - 1) {}
            Dim sb As String
            Dim Retry As Boolean

            SyncLock PasswordGenerationLock
                If RequiredCharacterSets.Count = 0 Then
                    ' 32 slots: codes 33–47 (15), 58–64 (7), 91–96 (6) and 123–126 (4). These are
                    ' the printable ASCII characters that are neither letters nor digits.
                    Dim Chars = New Char(31) {}
                    Dim CharNo As Integer = 0
                    For i As Integer = 33 To 47
                        Chars(CharNo) = ChrW(i)
                        CharNo += 1
                    Next

                    For i As Integer = 58 To 64
                        Chars(CharNo) = ChrW(i)
                        CharNo += 1
                    Next

                    For i As Integer = 91 To 96
                        Chars(CharNo) = ChrW(i)
                        CharNo += 1
                    Next

                    For i As Integer = 123 To 126
                        Chars(CharNo) = ChrW(i)
                        CharNo += 1
                    Next

                    RequiredCharacterSets.Add(Chars)
                    ' The string is converted implicitly to a Char array when it is added.
                    RequiredCharacterSets.Add("abcdefghijklmnopqrstuvwxyz")
                    RequiredCharacterSets.Add("ABCDEFGHIJKLMNOPQRSTUVWXYZ")
                    RequiredCharacterSets.Add("0123456789")
                End If

                'First add our required characters (can be optimised by a single dictionary)
                For i As Integer = 0 To RequiredCharacterSets.Count - 1
                    Dim CharSet As Char() = RequiredCharacterSets(i)

                    'Try and select a random, empty spot
                    Dim RandomOffset As Integer = RandomInteger(0, PasswordLength)

                    ' Linear probing that wraps to index 0 at the end. The minimum length of 6
                    ' leaves room for the four required characters, so the probe always finds a
                    ' free slot.
                    While rgch(RandomOffset) <> Nothing
                        RandomOffset += 1
                        If RandomOffset = PasswordLength Then
                            RandomOffset = 0
                        End If
                    End While

                    rgch(RandomOffset) = SelectRandomCharacter(CharSet)
                Next

                'Fill the rest of the password with random characters
                For i As Integer = 0 To PasswordLength - 1
                    ' Slots not taken by a required character get a random character from a
                    ' randomly chosen set.
                    If rgch(i) = Nothing Then
                        rgch(i) = SelectRandomPasswordCharacter()
                    End If
                Next

                sb = New [String](rgch)

                Do
                    Retry = False

                    For Each sUsername As String In UserNames
                        'Check if this username exists in the password string
                        Dim iIndex As Integer = sb.IndexOf(sUsername, StringComparison.InvariantCultureIgnoreCase)
                        If iIndex >= 0 Then
                            'Offset of match

                            'Select the offset to change within the range of the username in the password
                            Dim IndexToModify As Integer = RandomInteger(iIndex, iIndex + sUsername.Length)
                            Dim CurrentCharacter As Char = rgch(IndexToModify)

                            'Get charset of the character to replace
                            Dim CharSet As Char() = Nothing
                            ' Every character came from one of the sets, so a matching set is
                            ' always found. Replacing from that same set keeps the guarantee of
                            ' one character per set.
                            For Each a As Char() In RequiredCharacterSets
                                If Array.IndexOf(a, CurrentCharacter) >= 0 Then
                                    CharSet = a
                                    Exit For
                                End If
                            Next

                            'Select replacement character
                            rgch(IndexToModify) = SelectRandomCharacter(CharSet)
                            ' Only the first name found is handled in each pass. The scan restarts
                            ' from the rebuilt string, because the replacement can match the old
                            ' character again or create a new match.
                            Retry = True
                            sb = New [String](rgch)
                            Exit For
                        End If
                    Next

                Loop While Retry
            End SyncLock

            Return sb
        End Function


    End Class

    ''' <summary>
    ''' Writes to a file in the application directory. The file name falls back to the default when
    ''' none has been set.
    ''' </summary>
    Module modLogging
        'Requires Early dectection mechanism
        Dim LogFileName As String
        Const DefaultLogFileName As String = "MEAdministration.log"

        Public Sub SetLogFileName(ByRef sLogFileName As String)
            ' Setting an empty name brings back the default on the next clear or log call.
            LogFileName = sLogFileName
        End Sub

        Public Sub ClearLog()
            If (LogFileName = "") Then LogFileName = DefaultLogFileName

            Try
                ' Any failure to delete, including a missing file, is ignored.
                File.Delete(My.Application.Info.DirectoryPath + "\" + LogFileName)
            Catch e As Exception
                ' do nothing

            End Try
        End Sub

        Public Sub LogActivity(ByRef Level As Integer, ByRef sString As String)
            If (LogFileName = "") Then LogFileName = DefaultLogFileName

            ' Writes only when the flag value is exactly 1. The registry is read on every call,
            ' not cached. The text is appended as given after a timestamp and a tab.
            If (RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "IIS Provisioning Logging Enabled", 0, "") = 1) Then
                File.AppendAllText(My.Application.Info.DirectoryPath + "\" + LogFileName, Now & vbTab & sString)
            End If
        End Sub
    End Module

    ''' <summary>
    ''' Key paths under the product's software branch, for use with the RegistryAccess helpers.
    ''' </summary>
    Class RegistryContainers
        Public Const Authentication As String = "Software\CylaTia\CylaTia\Providers\Authentication"
        Public Const Registration As String = "Software\CylaTia\CylaTia\Registration"
        Public Const SMTP As String = "Software\CylaTia\CylaTia\Connectors\SMTP"
    End Class

    <CLSCompliant(True)> Public Module RegistryAccess
        ''' <summary>
        ''' At 0, local calls from a 64-bit process are redirected to Wow6432Node. Any other value
        ''' turns the redirect off.
        ''' </summary>
        Public ProcessorArchitecture As Integer = 0
        ''' <summary>
        ''' Shared by every caller of GetCachedRegistryLong for the life of the process. Entries are
        ''' never removed.
        ''' </summary>
        Public SettingsCache As New RegistryCache

        Public Class RegistryCache
            Dim Mutex As New Object
            Public Values As New Dictionary(Of String, String)

            Private Function GetKey(ByVal sKey As String, ByVal sValueName As String, ByVal sHost As String) As String
                ' Key path, value name and host are lower-cased and joined with "-", so lookups
                ' ignore case.
                Return sKey.ToLowerInvariant & "-" & sValueName.ToLowerInvariant & "-" & sHost.ToLowerInvariant
            End Function

            Public Function TryGet(ByRef sValue As String, ByVal sKey As String, ByVal sValueName As String, ByVal sHost As String) As Boolean
                Dim sMungedKey As String = GetKey(sKey, sValueName, sHost)

                SyncLock Mutex
                    Return Values.TryGetValue(sMungedKey, sValue)
                End SyncLock
            End Function

            Public Function AddValue(ByVal sValue As String, ByVal sKey As String, ByVal sValueName As String, ByVal sHost As String) As Boolean
                Dim sMungedKey As String = GetKey(sKey, sValueName, sHost)

                Try
                    SyncLock Mutex
                        ' Dictionary.Add throws on a duplicate key, so when two threads fill the
                        ' same entry the first value stays and the second call returns False.
                        Values.Add(sMungedKey, sValue)
                    End SyncLock
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            End Function

        End Class


        'Because 64 bit can access 32 bit settings too
        Function GetRegistryString(ByVal sKeyName As String, ByVal szValueName As String, _
                Optional ByVal DefaultValue As String = "", _
                Optional ByVal sHost As String = "") As String
            Dim ValueString As String = ""
            ' The key is always read under HKEY_LOCAL_MACHINE, so callers pass a path without a
            ' root.
            sKeyName = "HKEY_LOCAL_MACHINE\" + sKeyName

            Try

                '64bit needs to call the vb Object
                If ((sHost.Length > 0) And (Not sHost.ToUpper() = "LOCALHOST")) Then
                    ' Remote if the host is non-empty and not "localhost" in any case. A Nothing
                    ' host throws on Length, and the Catch below then returns the default.
                    SystemOption.GetRemoteRegistryString(sHost, sKeyName, szValueName, ValueString)
                Else
                    If ProcessorArchitecture = 0 Then
                        If IntPtr.Size > 4 Then
                            If Not sKeyName.Contains("SOFTWARE\Wow6432Node\CylaTia") Then
                                ' Replace with CompareMethod.Text ignores case and changes every
                                ' occurrence, starting from the first character.
                                sKeyName = Replace(sKeyName, "SOFTWARE\CylaTia", "SOFTWARE\Wow6432Node\CylaTia", 1, -1, CompareMethod.Text)
                            End If

                            ValueString = My.Computer.Registry.GetValue(sKeyName, szValueName, DefaultValue)
                        Else
                            ValueString = My.Computer.Registry.GetValue(sKeyName, szValueName, DefaultValue)
                        End If
                    Else
                        ValueString = My.Computer.Registry.GetValue(sKeyName, szValueName, DefaultValue)
                    End If
                End If

                ' An empty or missing value gives the caller's default, just as an exception does.
                If (String.IsNullOrEmpty(ValueString)) Then
                    Return DefaultValue
                Else
                    Return ValueString
                End If
            Catch ex As Exception
                Return DefaultValue
            End Try

        End Function

        ''' <summary>
        ''' The cache key leaves out the default. After the first call for a key, later calls get
        ''' the stored result even if they pass a different default.
        ''' </summary>
        Function GetCachedRegistryLong(ByVal sKeyName As String, ByVal sValueName As String, _
                Optional ByRef lDefault As Integer = 0, _
                Optional ByRef sHost As String = "") As Integer
            Dim sSettingString As String = Nothing

            If sHost Is Nothing Then
                ' Turns a Nothing host into the empty string, so the cache key and the later host
                ' checks work.
                sHost = ""
            End If

            'Look in Cache
            If SettingsCache.TryGet(sSettingString, sKeyName, sValueName, sHost) Then
                ' Cached values are always Integer.ToString output, so CInt reads them back
                ' unchanged.
                Return CInt(sSettingString)
            Else
                Dim lValue As Integer = GetRegistryLong(sKeyName, sValueName, lDefault, sHost)
                SettingsCache.AddValue(lValue.ToString, sKeyName, sValueName, sHost)
                Return lValue
            End If
        End Function

        Function HostIsRemote(ByVal sHost As String) As String
            ' True unless the host is empty, Nothing or "localhost" in any case.
            Return (Not (String.IsNullOrEmpty(sHost) OrElse sHost.ToLowerInvariant = "localhost"))
        End Function

        Function GetRegistryLong(ByVal sKeyName As String, ByVal szValueName As String, Optional ByVal ldefault As Long = 0, Optional ByVal sHost As String = "") As Integer
            If HostIsRemote(sHost) Then
                Dim IISValue As Integer

                ' A failed remote read returns the caller's default.
                If SystemOption.GetRemoteRegistryWord(sHost, sKeyName, szValueName, IISValue) Then
                    Return IISValue
                Else
                    Return ldefault
                End If
            Else
                'Because 64 bit can access 32 bit settings too
                If ProcessorArchitecture = 0 Then

                    If IntPtr.Size > 4 Then
                        If Not sKeyName.Contains("SOFTWARE\Wow6432Node\CylaTia") Then
                            sKeyName = Replace(sKeyName, "SOFTWARE\CylaTia", "SOFTWARE\Wow6432Node\CylaTia", 1, -1, CompareMethod.Text)
                        End If

                        ' -2147483646 is the same Integer value as the &H80000002 used as the
                        ' default hKey in the setters below.
                        Return modRegistry.GetRegistryLong(sKeyName, szValueName, ldefault, -2147483646)
                    Else
                        Return modRegistry.GetRegistryLong(sKeyName, szValueName, ldefault, -2147483646)
                    End If
                Else
                    Return modRegistry.GetRegistryLong(sKeyName, szValueName, ldefault, -2147483646)
                End If
            End If
        End Function

        ''' <summary>
        ''' The Wow6432Node redirect here does not depend on KeyRoot. It applies to any root when
        ''' the process is 64-bit and ProcessorArchitecture is 0.
        ''' </summary>
        Public Function UpdateKey(ByVal KeyRoot As Integer, ByVal sKeyName As String, ByVal SubKeyName As String, ByVal SubKeyValue As String, ByVal lType As Integer) As Boolean
            'Because 64 bit can access 32 bit settings too
            If ProcessorArchitecture = 0 Then
                If IntPtr.Size > 4 Then
                    If Not sKeyName.Contains("SOFTWARE\Wow6432Node\CylaTia") Then
                        sKeyName = Replace(sKeyName, "SOFTWARE\CylaTia", "SOFTWARE\Wow6432Node\CylaTia", 1, -1, CompareMethod.Text)
                    End If

                    Return modRegistry.UpdateKey(KeyRoot, sKeyName, SubKeyName, SubKeyValue, lType)
                Else
                    Return modRegistry.UpdateKey(KeyRoot, sKeyName, SubKeyName, SubKeyValue, lType)
                End If
            Else
                Return modRegistry.UpdateKey(KeyRoot, sKeyName, SubKeyName, SubKeyValue, lType)
            End If
        End Function

        Function SetRegistryString(ByVal sKeyName As String, ByVal ValueName As String, ByVal Value As String, Optional hKey As Integer = &H80000002) As Integer
            'Because 64 bit can access 32 bit settings too
            If ProcessorArchitecture = 0 Then
                ' The path is rewritten only when hKey is &H80000002.
                If hKey = &H80000002 Then
                    If IntPtr.Size > 4 Then
                        If Not sKeyName.Contains("SOFTWARE\Wow6432Node\CylaTia") Then
                            sKeyName = Replace(sKeyName, "SOFTWARE\CylaTia", "SOFTWARE\Wow6432Node\CylaTia", 1, -1, CompareMethod.Text)
                        End If
                    End If
                End If
            End If

            Return modRegistry.SetRegistryString(sKeyName, ValueName, Value, &H80000002)
        End Function

        Function SetRegistryLong(ByVal sKeyName As String, ByVal szValueName As String, Optional ByVal ldefault As Long = 0, Optional hKey As Integer = &H80000002) As Integer
            If ProcessorArchitecture = 0 Then
                '64 bit seems to pick up 32 bit subkeys
                If hKey = &H80000002 Then
                    If IntPtr.Size > 4 Then
                        If Not sKeyName.Contains("SOFTWARE\Wow6432Node\CylaTia") Then
                            sKeyName = Replace(sKeyName, "SOFTWARE\CylaTia", "SOFTWARE\Wow6432Node\CylaTia", 1, -1, CompareMethod.Text)
                        End If
                    End If
                End If
            End If

            ' CInt throws OverflowException for a value outside the Integer range.
            Return modRegistry.SetRegistryLong(sKeyName, szValueName, CInt(ldefault), hKey)
        End Function

        Function SetRemoteRegistryLong(ByVal sPath As String, ByVal sKey As String, ByVal Value As Integer, Optional ByRef sHost As String = "") As Integer
            Dim GetValue As Integer = 0
            If Not (String.IsNullOrEmpty(sHost)) AndAlso UCase(sHost) <> "LOCALHOST" Then
                ' A non-empty, non-localhost host goes to SystemOption. Otherwise the local setter
                ' is used with its default hKey and the Wow6432Node redirect.
                GetValue = SystemOption.SetRemoteRegistryWord(sHost, sPath, sKey, Value)
            Else
                GetValue = SetRegistryLong(sPath, sKey, Value)
            End If

            Return GetValue
        End Function

        Function DeleteRegistryValue(ByVal sKeyName As String, ByVal szValueName As String, Optional hKey As Integer = &H80000002) As Integer
            If ProcessorArchitecture = 0 Then
                '64bit needs to call the vb Object
                '64 bit seems to pick up 32 bit subkeys
                If hKey = &H80000002 Then
                    If IntPtr.Size > 4 Then
                        If Not sKeyName.Contains("SOFTWARE\Wow6432Node\CylaTia") Then
                            sKeyName = Replace(sKeyName, "SOFTWARE\CylaTia", "SOFTWARE\Wow6432Node\CylaTia", 1, -1, CompareMethod.Text)
                        End If
                    End If
                End If
            End If

            Return modRegistry.DeleteRegistryValue(sKeyName, szValueName, hKey)
        End Function

    End Module

End Namespace
