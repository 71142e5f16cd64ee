' Reads and writes named options, keyed by scope, query and value name, and registry-style
' settings on a host. Each call goes either to the native library functions or to the
' Configuration providers, chosen by whether ProviderPlatform.GetValue() is nonzero. The instance
' methods work on the Scope, Query, ValueName, Value and Host properties, which callers set first;
' SetHost passes Host to the native side before a read or write. The shared GetSystemOption and
' SetSystemOption wrap that setup. With caching on, one provider is kept in ProviderObject and
' pointed back at the Options table on each read.
Namespace Administration
<CLSCompliant(true)>  _
Public Class SystemOption
  Inherits Providers.ProviderAdapterBase

#Region "Native API Calls"
''SystemOption
    Private Declare Function SystemGetOption Lib "MEAISO.dll" Alias "GetOption" (ByVal Scope As Integer, ByVal Query As String, ByVal ValueName As String, ByVal ReturnValue As String) As Integer
    Private Declare Function SystemSetOption Lib "MEAISO.dll" Alias "SetOption" (ByVal Scope As Integer, ByVal Query As String, ByVal ValueName As String, ByVal ReturnValue As String) As Integer
    Private Declare Function SetCurrentHost Lib "MEAISO.dll" Alias "SetCurrentHost" (ByVal CurrentHost As String) As Integer


    Public Declare Function CountryIsPermitted Lib "MEAIAU.DLL" (ByVal countryCode As String, ByVal Postoffice As String, ByVal Mailbox As String, ByVal Action As String) As Integer


    Private Declare Function _GetRemoteRegistryWord Lib "MEAISO.dll" Alias "GetRemoteRegistryWord" (ByVal HostName As String, ByVal ParentKey As String, ByVal RegistryKey As String, ByRef KeyValue As Integer) As Integer

    Private Declare Function _SetRemoteRegistryWord Lib "MEAISO.dll" Alias "SetRemoteRegistryWord" (ByVal HostName As String, ByVal ParentKey As String, ByVal RegistryKey As String, ByVal KeyValue As Integer) As Integer
    Private Declare Function _SetRemoteRegistryString Lib "MEAISO.dll" Alias "SetRemoteRegistryString" (ByVal HostName As String, ByVal ParentKey As String, ByVal RegistryKey As String, ByVal KeyValue As String) As Integer
    Private Declare Function _GetRemoteRegistryString Lib "MEAISO.dll" Alias "GetRemoteRegistryString" (ByVal HostName As String, ByVal ParentKey As String, ByVal RegistryKey As String, ByVal KeyValue As String) As Integer
#End Region


#Region " Constructors "

    Public Sub New()
    End Sub

    ''' <summary>
    ''' When bUseCache is True, GetOption keeps and reuses one provider in ProviderObject instead of
    ''' opening and disposing a new one on every call.
    ''' </summary>
    Public Sub New(ByVal bUseCache As Boolean)
        Me.bUseCache = bUseCache
    End Sub

#End Region


    ''' <summary>
    ''' Scopes of the options kept for a login (a mailbox).
    ''' </summary>
    Public Enum SystemOptionRegistryScope
        ''' <summary>
        ''' Login reads and writes the options stored under the Mailbox scope of the configuration
        ''' schema.
        ''' </summary>
        Login = Configuration.Schemas.OptionsScope.Mailbox
    End Enum

#Region " Class Variables "

    ''' <summary>
    ''' Stays False for the parameterless constructor, so each GetOption opens its own provider
    ''' inside a Using block.
    ''' </summary>
    Private bUseCache As Boolean = False

#End Region


#Region " Methods "


    ''' <summary>
    ''' Both strings marshal inline as fixed character arrays of 16 and 256 characters, so the
    ''' structure has a fixed size when passed by reference to GeoIPValidate.
    ''' </summary>
    Public Structure IGeoIPData
        <VBFixedString(16), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public CountryCode As String
        <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> _
        Public CountryDescription As String
    End Structure

    ''' <summary>
    ''' Gives back the country code that GeoIPValidate wrote into geoData when it returns nonzero,
    ''' and an empty string for a zero result.
    ''' </summary>
    Public Shared Function GetCountryCodeByIPAddress(ByVal IPAddress As String) As String

        Dim geoData As IGeoIPData = New IGeoIPData()

        If GeoIPValidate(IPAddress, geoData) <> 0 Then
            Return geoData.CountryCode
        End If

        Return ""
    End Function
    Public Declare Function GeoIPValidate Lib "MEAISO.dll" (ByVal IPAddress As String, ByRef GeoData As IGeoIPData) As Integer
    ''' <summary>
    ''' Cuts the string at its first Chr(0). For "AB" &amp; Chr(0) &amp; "  ", InStr returns 3 and
    ''' Left keeps 2 characters, "AB". A string with no Chr(0) comes back unchanged.
    ''' </summary>
    Private Shared Function NonCString(ByVal InString As String) As String

        Dim StringLength = InStr(1, InString, Chr(0))

        If StringLength > 0 Then
            Return Left(InString, StringLength - 1)
        End If

        Return InString

    End Function

    Public Overrides Sub ProviderInit()
    End Sub

    ''' <summary>
    ''' MemberwiseClone is shallow, so reference-typed fields, including any cached provider, are
    ''' shared between the clone and the original.
    ''' </summary>
    Public Function Clone() As SystemOption
        Return MemberwiseClone()
    End Function


    ''' <summary>
    ''' Appends a Chr(0) terminator before a string is handed to a native call;
    ''' SetRemoteRegistryString uses it for the value it writes.
    ''' </summary>
    Private Shared Function CString(ByVal InString As String) As String
        Return InString & Chr(0)
    End Function

    ''' <summary>
    ''' On the provider platform there is no native host to set, and 1 is returned. Otherwise Host
    ''' goes to SetCurrentHost and its result is returned.
    ''' </summary>
    Public Function SetHost() As Integer

        If ProviderPlatform.GetValue() <> 0 Then
            Return 1
        End If

        Return SetCurrentHost(Host)
    End Function

    ''' <summary>
    ''' Query, ValueName and Value must each be shorter than 1024 characters. Len of Nothing is 0,
    ''' so properties that were never set pass.
    ''' </summary>
    Private Function ValidData() As Boolean
        If Len(Query) >= 1024 Then
            Return False
        End If

        If Len(ValueName) >= 1024 Then
            Return False
        End If

        If Len(Value) >= 1024 Then
            Return False
        End If

        Return True

    End Function


    ''' <summary>
    ''' Returns 1 when the option is found and 0 otherwise, leaving the result in Value, or an empty
    ''' string when nothing is found or the read fails.
    ''' </summary>
    Public Function GetOption() As Integer

        ' Check Parameters
        If Not ValidData() Then
            Return 0
        End If

        Try

            If ProviderPlatform.GetValue() <> 0 Then

                ' These three rules select one option row, by scope, query and option name;
                ' GetFirst reads the first row that matches them.
                Dim mappings As New CylaTia.Configuration.AdapterBase.ColumnMatchingRules()
                mappings.AddRule(Configuration.Schemas.OptionsColumns.Scope, Scope, False, True)
                mappings.AddRule(Configuration.Schemas.OptionsColumns.Query, Query, False, True, False)
                mappings.AddRule(Configuration.Schemas.OptionsColumns.OptionName, ValueName, False, True, False)

                If Not bUseCache Then

                    ' The Using block disposes this provider when the call ends, so nothing
                    ' carries over to the next GetOption.
                    Using x As New Configuration.Providers.Options(mappings, Host, Configuration.AdapterBase.AdapterAccess.ReadWrite, bUseCache)
                        If x.GetFirst(mappings) Then
                            Me.Value = x.GetPropertyAsString(Configuration.Schemas.OptionsColumns.OptionValue, "")
                            x.QueryConnectionClose()
                            Return 1
                        Else
                            Me.Value = String.Empty
                            Return 0
                        End If
                    End Using

                Else

                    ' The first cached call creates the provider. Later calls reuse it, so the
                    ' cache lives as long as this SystemOption instance.
                    If ProviderObject Is Nothing Then
                        ProviderObject = New CylaTia.Configuration.Providers.Options(mappings, Host, Configuration.AdapterBase.AdapterAccess.ReadWrite, bUseCache)
                    Else
                        ' The reused provider drops the table it read and is pointed back at the
                        ' Options table with this call's match rules.
                        ProviderObject.CurrentAdapter.Close()
                        ProviderObject.CurrentAdapter.TableName = String.Empty
                        ProviderObject.CurrentAdapter.SetActiveTable(Configuration.Schemas.Tables.Options, mappings, Nothing)
                    End If

                    If ProviderObject.GetFirst(mappings) Then
                        Me.Value = ProviderObject.GetPropertyAsString(Configuration.Schemas.OptionsColumns.OptionValue, "")
                        GetOption = 1
                    Else
                        Me.Value = String.Empty
                        GetOption = 0
                    End If

                    ' Only the query connection is closed here. ProviderObject itself is kept for
                    ' the next cached read.
                    ProviderObject.QueryConnectionClose()
                    Return GetOption

                End If
            End If

            ' Value is filled with 2048 spaces to serve as the output buffer that SystemGetOption
            ' writes into. NonCString then trims it at the terminator. The native return value
            ' becomes GetOption's result.
            Me.Value = Space(2048)
            GetOption = SystemGetOption(Scope, Query, ValueName, Value)
            Me.Value = NonCString(Value)
        Catch ex As Exception
            ' Any exception, including one from the provider or the native call, clears Value and
            ' reports 0.
            Me.Value = String.Empty
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Without the provider platform, the write goes straight to SystemSetOption. Otherwise any
    ''' existing row for the option is deleted, and a fresh row holding all four columns is added.
    ''' </summary>
    Public Function SetOption() As Integer

        If Not ValidData() Then
            Return 0
        End If

        If ProviderPlatform.GetValue() = 0 Then
            Return SystemSetOption(Scope, Query, ValueName, Value)
        End If

        ' The provider is opened with the Scope and Query rules only. The OptionName rule is added
        ' later, just before the delete, so only this one option's row is removed.
        Dim regCollection As New CylaTia.Configuration.AdapterBase.ColumnMatchingRules()
        regCollection.AddRule(Configuration.Schemas.OptionsColumns.Scope, Scope, False, True)
        regCollection.AddRule(Configuration.Schemas.OptionsColumns.Query, Query, False, True, False)
        Dim x As New Configuration.Providers.Options(regCollection, Host, Configuration.AdapterBase.AdapterAccess.ReadWrite, False)

        Try

            'Build the set of column values
            Dim values As New CylaTia.Configuration.AdapterBase.ColumnValues()
            values.AddValue(CylaTia.Configuration.Schemas.OptionsColumns.Scope, Scope, False, True)
            values.AddValue(CylaTia.Configuration.Schemas.OptionsColumns.Query, Query, False, True)
            values.AddValue(CylaTia.Configuration.Schemas.OptionsColumns.OptionName, ValueName, False, True)
            values.AddValue(CylaTia.Configuration.Schemas.OptionsColumns.OptionValue, Value, False, True)


            ' A failed delete, for example when no row exists yet, is ignored so the Add below
            ' still runs.
            Try

                regCollection.AddRule(Configuration.Schemas.OptionsColumns.OptionName, ValueName, False, True, False)
                x.Delete(regCollection, False, False)

            Catch ex As Exception
            End Try

            ' When Add reports False, the function ends without a Return and yields Integer's
            ' default of 0.
            If x.Add(values, True) Then
                Return 1
            End If
        Catch ex As Exception
            Return 0
        Finally
            ' Runs on every path, including the early Returns, so the provider opened above is
            ' always closed.
            x.Close()
        End Try

    End Function
#End Region

#Region " Properties "
    Public Property Scope() As Integer
    Public Property Query() As String
    Public Property ValueName() As String
    Public Property Value() As String
    Public Property Host() As String

#End Region


    ''' <summary>
    ''' With no instance passed, a temporary SystemOption is created and the function calls itself
    ''' with it, so all the work happens in the first branch. lScope goes through CInt, so "3"
    ''' becomes 3, and a non-numeric scope throws inside the Try and returns DefaultValue. A nonzero
    ''' GetOption result counts as True.
    ''' </summary>
    Public Shared Function GetSystemOption(ByRef lScope As String, ByRef sQuery As String, ByRef sValueName As String, Optional ByVal DefaultValue As String = "", Optional ByVal sHost As String = "", Optional ByRef oMEAOSO As SystemOption = Nothing) As String


        If Not oMEAOSO Is Nothing Then

            Try

                oMEAOSO.Scope = CInt(lScope)
                oMEAOSO.Query = sQuery
                oMEAOSO.ValueName = sValueName
                oMEAOSO.Host = sHost

                ' Host is applied before the read so that, on the native path, the lookup targets
                ' sHost.
                oMEAOSO.SetHost()

                If oMEAOSO.GetOption Then
                    Return oMEAOSO.Value
                Else
                    Return DefaultValue
                End If

            Catch ex As Exception
                Return DefaultValue
            End Try
        End If

        Using RegistryOption As New SystemOption
            Return GetSystemOption(lScope, sQuery, sValueName, DefaultValue, sHost, RegistryOption)
        End Using

    End Function

    ''' <summary>
    ''' Returns 0 when sValue is Nothing or an exception occurs, and 1 once the write has run
    ''' without an exception.
    ''' </summary>
    Public Shared Function SetSystemOption(ByRef lScope As String, ByRef sQuery As String, ByRef sValueName As String, ByRef sValue As String, Optional ByVal sHost As String = "") As Integer

        SetSystemOption = 0

        Try

            ' Exit Function leaves the preset result of 0.
            If IsNothing(sValue) Then Exit Function

            Using RegistryOption As New SystemOption()
                RegistryOption.Host = sHost
                ' SetHost depends only on Host, so calling it before Scope, Query and ValueName
                ' are set still works.
                RegistryOption.SetHost()
                RegistryOption.Scope = CInt(lScope)
                RegistryOption.Query = sQuery
                RegistryOption.ValueName = sValueName
                RegistryOption.Value = sValue
                RegistryOption.SetOption()
            End Using

            Return 1

        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' On the provider platform, this reads a Settings row with scope 0, path ParentKey, name
    ''' RegistryKey and the numeric type. A stored "42" sets KeyValue to 42 and returns 1. A stored
    ''' "abc" fails TryParse, which sets KeyValue to 0, and returns 0.
    ''' </summary>
    Public Shared Function GetRemoteRegistryWord(ByVal HostName As String, ByVal ParentKey As String, ByVal RegistryKey As String, ByRef KeyValue As Integer) As Integer

        If (HostName Is Nothing) Then
            HostName = ""
        End If

        If (ProviderPlatform.GetValue() <> 0) Then

            Dim regCollection As New CylaTia.Configuration.AdapterBase.ColumnMatchingRules()
            regCollection.AddRule(CylaTia.Configuration.Schemas.SettingsColumns.Scope, 0, False, True)
            regCollection.AddRule(CylaTia.Configuration.Schemas.SettingsColumns.Path, ParentKey, False, True, False)
            regCollection.AddRule(CylaTia.Configuration.Schemas.SettingsColumns.Name, RegistryKey, False, True, False)
            regCollection.AddRule(CylaTia.Configuration.Schemas.SettingsColumns.Type, CylaTia.Configuration.Schemas.SettingsTypes.NumericValue, False, True)

            Dim regSettings As New Configuration.Providers.Settings(regCollection, HostName)
            If regSettings.GetFirst(regCollection) Then

                Dim ReturnValue As String = regSettings.GetProperty(Configuration.Schemas.SettingsColumns.Value)

                If Not String.IsNullOrEmpty(ReturnValue) Then

                    If Integer.TryParse(regSettings.GetProperty(CylaTia.Configuration.Schemas.SettingsColumns.Value), KeyValue) Then
                        Return 1
                    End If

                End If

                Return 0
            End If

            Return 0
        End If

        ' On the native path, KeyValue is passed by reference and the native result is returned as
        ' is.
        Return _GetRemoteRegistryWord(HostName, ParentKey, RegistryKey, KeyValue)

    End Function
    ''' <summary>
    ''' On the provider platform, the number is stored as text through CStr, so 42 becomes "42",
    ''' under Computer scope with the numeric type. The result is 1 when AddRegistryValue succeeds.
    ''' </summary>
    Public Shared Function SetRemoteRegistryWord(ByVal HostName As String, ByVal ParentKey As String, ByVal RegistryKey As String, ByVal KeyValue As Integer) As Integer

        If (HostName Is Nothing) Then
            HostName = ""
        End If

        If (ProviderPlatform.GetValue() <> 0) Then
            If Configuration.Providers.Settings.AddRegistryValue(ParentKey, RegistryKey, CStr(KeyValue), Configuration.Schemas.SettingsScopes.Computer, CylaTia.Configuration.Schemas.SettingsTypes.NumericValue, HostName) Then
                Return 1
            Else
                Return 0
            End If
        End If

        Return _SetRemoteRegistryWord(HostName, ParentKey, RegistryKey, KeyValue)

    End Function

    ''' <summary>
    ''' This mirrors SetRemoteRegistryWord, but stores the value with the string type. On the native
    ''' path, CString adds a Chr(0) terminator first.
    ''' </summary>
    Public Shared Function SetRemoteRegistryString(ByVal HostName As String, ByVal ParentKey As String, ByVal RegistryKey As String, ByVal KeyValue As String) As Integer
        If (HostName Is Nothing) Then
            HostName = ""
        End If

        If (HostName Is Nothing) Then
            HostName = ""
        End If


        If (ProviderPlatform.GetValue() <> 0) Then
            If Configuration.Providers.Settings.AddRegistryValue(ParentKey, RegistryKey, KeyValue, Configuration.Schemas.SettingsScopes.Computer, CylaTia.Configuration.Schemas.SettingsTypes.StringValue, HostName) Then
                Return 1
            Else
                Return 0
            End If
        End If

        Return _SetRemoteRegistryString(HostName, ParentKey, RegistryKey, CString(KeyValue))
    End Function


    ''' <summary>
    ''' On the provider platform, an empty result counts as not found and returns 0, so a stored
    ''' empty string is also reported as 0. On the native path, a 4096-space buffer is filled, and
    ''' only a result of 1 copies the trimmed text into KeyValue.
    ''' </summary>
    Public Shared Function GetRemoteRegistryString(ByVal HostName As String, ByVal ParentKey As String, ByVal RegistryKey As String, ByRef KeyValue As String) As Integer

        If (HostName Is Nothing) Then
            HostName = ""
        End If

        If (ProviderPlatform.GetValue() <> 0) Then

            KeyValue = Configuration.Providers.Settings.GetRegistryString(ParentKey, RegistryKey, Configuration.Schemas.SettingsScopes.Computer, "", HostName)

            If Not String.IsNullOrEmpty(KeyValue) Then
                Return 1
            Else
                Return 0
            End If

        End If

        Dim Buffer As String = Space(4096)
        Dim Result = _GetRemoteRegistryString(HostName, ParentKey, RegistryKey, Buffer)

        If Result = 1 Then
            KeyValue = NonCString(Buffer)
            Return Result
        End If

        Return 0
    End Function
End Class
End Namespace
