' Provider for the settings table of entries addressed like registry values, plus shared helpers
' that turn a key path, value name and root scope into column rules. The helpers then read, add,
' delete or list entries through a new Settings instance. Each helper first maps a leading
' HKEY_LOCAL_MACHINE\ on the path to the Computer scope. As AddRegistryValue writes them, column 0
' holds the root scope, 1 the path, 2 the value, 3 the value name and 4 the type.
' MonitoredRegistryValue stands apart, caching one integer read through GetRegistryLong.
Imports System.Collections.Generic

Imports CylaTia.Administration.RegistryAccess


Namespace Configuration.Providers
    <System.CLSCompliant(True)> Public Class Settings
        Inherits ProviderBase

        Public Sub New(ByVal Scope As AdapterBase.ColumnMatchingRules, Optional ByVal sHost As String = Nothing)
            MyBase.New(Schemas.Tables.Settings, Scope, , sHost)
        End Sub

        ''' <summary>
        ''' Reads a column of the current row as a string, passing an empty string to the base as
        ''' the fallback.
        ''' </summary>
        Public Function GetProperty(ByVal ColumnId As Schemas.SettingsColumns) As String
            Return MyBase.GetPropertyAsString(ColumnId, "")
        End Function

        ''' <summary>
        ''' Caches one integer registry value and rereads it lazily: GetValue returns the cached
        ''' number until more than CheckInterval seconds have passed since the last load.
        ''' </summary>
        <System.CLSCompliant(True)> Public Class MonitoredRegistryValue
            Public sKeyName, ValueName As String
            Private LastLoad As DateTime
            Private Value As Int32
            Public CheckInterval As Integer = 60
            Public ldefault As Int32 = 0
            Public Sub New(ByVal sKeyName As String, ByVal ValueName As String, Optional ByVal ldefault As Int32 = 0)
                Me.sKeyName = sKeyName
                Me.ValueName = ValueName
                Me.ldefault = ldefault

                Reload()
            End Sub

            Public Sub Reload()
                LastLoad = DateTime.UtcNow
                Value = GetRegistryLong(sKeyName, ValueName, ldefault, "")
            End Sub

            ''' <summary>
            ''' The native value of the Providers "Platform" setting under the names its callers use.
            ''' </summary>
            Public Enum ProviderTypes
                Unmanaged = CylaTia.Administration.Providers.PlatformCodes.Native
            End Enum

            Public Enum Values
                mePlatformWindows = CylaTia.Administration.Providers.PlatformCodes.Native
            End Enum

            Public Function GetValue() As Int32
                ' Strictly greater than: with the default 60, a value loaded at 0 s is still
                ' served from cache at 60 s and reloaded at 61 s.
                If ((DateTime.UtcNow - LastLoad).TotalSeconds > CheckInterval) Then
                    Reload()
                End If
                Return Value
            End Function
        End Class

        ''' <summary>
        ''' Relative key paths. The helpers below use them with whatever root scope the caller
        ''' passes, because only a literal HKEY_LOCAL_MACHINE\ prefix changes the scope.
        ''' </summary>
        Public Const ApplicationRoot As String = "SOFTWARE\CylaTia\CylaTia"
        Public Const ProviderRoot As String = "SOFTWARE\CylaTia\CylaTia\Providers"
        Public Const ConnectorsRoot As String = "SOFTWARE\CylaTia\CylaTia\Connectors"
        Public Const ServicesRoot As String = "SOFTWARE\CylaTia\CylaTia\Services"
        Public Const RegistrationRoot As String = "SOFTWARE\CylaTia\CylaTia\Registration"
        Public Const ProviderAuthentication As String = "SOFTWARE\CylaTia\CylaTia\Providers\Authentication"

        ''' <summary>
        ''' Reads the entry as a string and parses it as Int32. A missing, empty or non-numeric
        ''' entry, or any failure, yields iDefault; for example "42" gives 42 and "4x" gives
        ''' iDefault.
        ''' </summary>
        Public Shared Function GetRegistryValue( _
            ByVal sPath As String, ByVal sValueName As String, ByVal iKeyRoot As Schemas.SettingsScopes, Optional ByVal iDefault As Integer = 0, Optional ByVal sHost As String = "") As Integer
            Try

                Dim sLegacyValue As String = GetRegistryString(sPath, sValueName, iKeyRoot, String.Empty, sHost)

                If (String.IsNullOrEmpty(sLegacyValue) = False) Then
                    Dim iReturnValue As Int32
                    If (Int32.TryParse(sLegacyValue, iReturnValue)) Then
                        Return iReturnValue
                    Else
                        Return iDefault
                    End If
                End If
                Return iDefault
            Catch ex As Exception
                Return iDefault
            End Try
        End Function

        ''' <summary>
        ''' Returns the Value column of the first entry matching root, path and value name, or
        ''' sDefault when none matches or the lookup throws.
        ''' </summary>
        Public Shared Function GetRegistryString( _
            ByVal sPath As String, ByVal sValueName As String, ByVal iKeyRoot As Schemas.SettingsScopes, Optional ByVal sDefault As String = "", Optional ByVal sHost As String = "") As String
            Try
                Dim Scope As New AdapterBase.ColumnMatchingRules

                ' The 19 characters of HKEY_LOCAL_MACHINE\ are cut off and the scope is forced to
                ' Computer, so "HKEY_LOCAL_MACHINE\SOFTWARE\X" becomes path "SOFTWARE\X" under
                ' Computer. IndexOf is case-sensitive, so a differently cased prefix stays in the
                ' path.
                If (sPath.IndexOf("HKEY_LOCAL_MACHINE\") = 0) Then
                    sPath = sPath.Substring(19)
                    iKeyRoot = Schemas.SettingsScopes.Computer
                End If

                Scope.AddRule(0, CInt(iKeyRoot), False, True)
                Scope.AddRule(1, sPath, False, True, False)
                Scope.AddRule(3, sValueName, False, True, False)
                ' Column 4 is the type column AddRegistryValue writes, so only entries whose type
                ' is 1 are read here.
                Scope.AddRule(4, 1, False, True)

                Dim Settings As New Providers.Settings(Scope, sHost)
                If (Settings.GetFirst(Scope)) Then
                    Return Settings.GetProperty(Schemas.SettingsColumns.Value)
                End If

                Return sDefault
            Catch ex As Exception
                Return sDefault
            End Try
        End Function

        ''' <summary>
        ''' Writes one entry with root, path, value name, value and type; the Settings instance it
        ''' adds through is scoped to the root and path only.
        ''' </summary>
        Public Shared Function AddRegistryValue(ByVal sPath As String, ByVal sValueName As String, ByVal sValue As String, ByVal iKeyRoot As Schemas.SettingsScopes, Optional ByVal iType As Schemas.SettingsTypes = Schemas.SettingsTypes.StringValue, Optional ByVal sHost As String = "") As Boolean

            Try
                Dim Values As New AdapterBase.ColumnValues()
                If (sPath.IndexOf("HKEY_LOCAL_MACHINE\") = 0) Then
                    sPath = sPath.Substring(19)
                    iKeyRoot = Schemas.SettingsScopes.Computer
                End If

                Values.AddValue(0, CLng(iKeyRoot), False, True)
                Values.AddValue(1, sPath, False, True)
                Values.AddValue(3, sValueName, False, True)
                Values.AddValue(2, sValue, False, True)
                Values.AddValue(4, CLng(iType), False, True)

                Dim Scope As New AdapterBase.ColumnMatchingRules
                Scope.AddRule(0, CInt(iKeyRoot), False, True)
                Scope.AddRule(1, sPath, False, True, False)

                Dim Settings As New Providers.Settings(Scope, sHost)

                Return Settings.Add(Values, True)
            Catch ex As Exception
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Deletes entries matching root, path and value name. It has no Try block, so unlike the
        ''' other helpers a failure reaches the caller as an exception.
        ''' </summary>
        Public Shared Function DeleteRegistryValue(ByVal sPath As String, ByVal sValueName As String, ByVal iKeyRoot As Schemas.SettingsScopes, Optional ByVal sHost As String = "") As Boolean
            Dim Scope As New AdapterBase.ColumnMatchingRules
            If (sPath.IndexOf("HKEY_LOCAL_MACHINE\") = 0) Then
                sPath = sPath.Substring(19)
                iKeyRoot = Schemas.SettingsScopes.Computer
            End If
            Scope.AddRule(0, CInt(iKeyRoot), False, True)
            Scope.AddRule(1, sPath, False, True, False)
            Scope.AddRule(3, sValueName, False, True, False)

            Dim Settings As New Providers.Settings(Scope, sHost)
            Return Settings.Delete(Scope, False, True)
        End Function

        ''' <summary>
        ''' Appends column 2 of every entry under the path whose type column equals QueryType to
        ''' Objects, creating the list only when something matches. An existing list is not cleared.
        ''' An exception returns False even if items were already added.
        ''' </summary>
        Public Shared Function GetRegistryChildren(ByRef Objects As List(Of AdapterBase.ColumnValue), ByVal sPath As String, ByVal iKeyRoot As Schemas.SettingsScopes, Optional ByVal QueryType As Schemas.SettingsTypes = Schemas.SettingsTypes.Undefined, Optional ByVal sHost As String = "") As Boolean
            Dim Result As Boolean = False
            Try
                Dim Scope As New AdapterBase.ColumnMatchingRules
                If (sPath.IndexOf("HKEY_LOCAL_MACHINE\") = 0) Then
                    sPath = sPath.Substring(19)
                    iKeyRoot = Schemas.SettingsScopes.Computer
                End If

                Scope.AddRule(0, CInt(iKeyRoot), False, True)
                Scope.AddRule(1, sPath, False, True, False)
                Scope.AddRule(4, CInt(QueryType), False, True)

                Dim Settings As New Providers.Settings(Scope, sHost)
                Dim sValue As String = String.Empty

                If (Settings.FindFirst(Scope)) Then
                    If (Objects Is Nothing) Then
                        Objects = New List(Of AdapterBase.ColumnValue)
                    End If
                    Result = True
                    Do
                        Objects.Add(Settings.GetPropertyItem(2))
                    Loop While (Settings.FindNext)
                End If
            Catch ex As Exception
                Return False
            End Try
            Return Result
        End Function
    End Class
End Namespace
