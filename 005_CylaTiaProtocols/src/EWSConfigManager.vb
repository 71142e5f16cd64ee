' Settings are read from values under RegRoot in the registry and cached in memory. Each wrapper
' holds a value name and a default, and its Value method reads the registry on the first call or
' once UpdateInterval seconds have passed since the last read. Between reads the cached value is
' returned, so a changed registry value can take up to that interval to take effect. A boolean
' setting may also depend on a parent setting that can force it off.
Imports CylaTia.Administration.RegistryAccess

Public Class EWSConfigManager
    ' e.g. HKLM\SOFTWARE\CylaTia\CylaTia\Services\EWS
    Public Shared RegRoot As String = "SOFTWARE\CylaTia\CylaTia\Services\EWS"

    ' Represents a boolean setting, but is stored as an integer (nonzero as true)
    Public Class EWSGlobalBooleanSetting
        ''' <summary>
        ''' -1 means the value has not been read yet, so a stored value of -1 causes a registry read
        ''' on every call.
        ''' </summary>
        Private CurrentValue As Integer = -1
        Private DefaultValue As Integer = 0
        Private ValueName As String = ""

        ' Optional. If specified and the parent service is disabled, the feature is disabled.  Otherwise, the default result is returned
        Private ParentSetting As EWSGlobalBooleanSetting = Nothing

        Public LastUpdated As DateTime = Nothing
        ''' <summary>
        ''' Shared, so it sets the refresh period in seconds for every boolean setting at once.
        ''' </summary>
        Public Shared UpdateInterval As Integer = 300

        Public Sub New(sValueName As String, Optional iDefault As Integer = 0, Optional Parent As EWSGlobalBooleanSetting = Nothing)
            ValueName = sValueName
            DefaultValue = iDefault
            ParentSetting = Parent
        End Sub

        Public Function Value() As Boolean
            Dim bUpdate As Boolean = False

            ' Refresh when the value was never read, or when more than UpdateInterval seconds have
            ' passed since LastUpdated.
            bUpdate = (CurrentValue = -1)
            If (Not bUpdate) Then
                bUpdate = (DateDiff(DateInterval.Second, LastUpdated, Now()) > UpdateInterval)
            End If

            If bUpdate Then
                CurrentValue = GetRegistryLong(RegRoot, ValueName, DefaultValue, "")
                LastUpdated = Now()
            End If

            ' A disabled parent overwrites the cached value with 0. That 0 stays cached until the
            ' next refresh, even if the parent is enabled again in the meantime.
            If Not ParentSetting Is Nothing Then
                If Not ParentSetting.Value() Then
                    CurrentValue = 0
                End If
            End If

            Return CurrentValue <> 0
        End Function
    End Class

    Public Class EWSGlobalIntegerSetting
        Private CurrentValue As Integer = -1
        Private DefaultValue As Integer = 0
        Private ValueName As String = ""

        Public LastUpdated As DateTime = Nothing
        Public Shared UpdateInterval As Integer = 300

        Public Sub New(sValueName As String, Optional iDefault As Integer = 0)
            ValueName = sValueName
            DefaultValue = iDefault
            LastUpdated = DateTime.MinValue
        End Sub

        ''' <summary>
        ''' For example, a value read at 10:00:00 is served from cache until 10:05:00. A call at
        ''' 10:06:00 finds 360 &gt; 300 seconds and reads the registry again.
        ''' </summary>
        Public Function Value() As Integer
            Dim bUpdate As Boolean = False

            bUpdate = (CurrentValue = -1)
            If (Not bUpdate) Then
                bUpdate = (DateDiff(DateInterval.Second, LastUpdated, Now()) > UpdateInterval)
            End If

            If bUpdate Then
                CurrentValue = GetRegistryLong(RegRoot, ValueName, DefaultValue, "")
                LastUpdated = Now()
            End If

            Return CurrentValue
        End Function

        ' Values of an on/off setting such as "Public Folders Enabled".
        Public Enum [Enum]
            Disabled = 0
            Enabled = 1
        End Enum
    End Class

    Public Class EWSGlobalStringSetting
        Private CurrentValue As String = Nothing
        Private DefaultValue As String = Nothing
        Private ValueName As String = ""

        Public LastUpdated As DateTime = Nothing
        Public Shared UpdateInterval As Integer = 300

        Public Sub New(sValueName As String, Optional sDefault As String = "")
            ValueName = sValueName
            DefaultValue = sDefault
            LastUpdated = DateTime.MinValue
        End Sub

        Public Function Value() As String
            Dim bUpdate As Boolean = False

            ' Nothing marks a value that has not been read yet. A fresh instance starts with
            ' Nothing, so the first call always reads the registry.
            bUpdate = (CurrentValue = Nothing)
            If (Not bUpdate) Then
                bUpdate = (DateDiff(DateInterval.Second, LastUpdated, Now()) > UpdateInterval)
            End If

            If bUpdate Then
                CurrentValue = GetRegistryString(RegRoot, ValueName, DefaultValue, "")
                LastUpdated = Now()
            End If

            Return CurrentValue
        End Function
    End Class
End Class
