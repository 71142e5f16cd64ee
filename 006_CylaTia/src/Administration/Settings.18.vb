' Reads a setting's registry value as a string or number, chosen by its datatype, and returns it
' as text, expanding a queue-directory placeholder in path strings.
Imports CylaTia.Administration.Web.Servers
Imports PriraTo.Core.Helper
Imports Microsoft.Win32

Namespace Administration
    ''' <summary>
    ''' Contains all interop settings to CylaTia
    ''' </summary>
    Partial Public Class Settings


        Partial Public Class Setting

            ''' <summary>
            ''' arrSource needs at least two entries, element 1 being the key path; any datatype but
            ''' regsz or dword yields an empty string.
            ''' </summary>
            Public Function GetSettingValue_Registry(ByRef arrSource() As String) As String
                Dim strRet As String = ""

                Dim finalKey As String
                ' Only an HKEY_LOCAL_MACHINE\ prefix is removed; other hive names stay in the
                ' path.
                finalKey = arrSource(1).Replace("HKEY_LOCAL_MACHINE\", "")

                Select Case datatype
                    Case "regsz"
                        strRet = RegistryAccess.GetRegistryString(finalKey, keyname, DefaultValue, "")

                        If control = "path" Then
                            strRet = Replace(strRet, "{:Queues:}", modConfig.GetQueueDirectory)
                        End If
                    Case "dword"
                        Dim lngValue As Integer
                        Dim lngDefault As Integer = 0
                        If Not String.IsNullOrEmpty(DefaultValue) Then
                            Try
                                ' A non-numeric default such as "abc" makes CInt throw, so 0 is
                                ' used.
                                lngDefault = CInt(DefaultValue)
                            Catch ex As Exception
                                lngDefault = 0
                            End Try
                        End If

                        lngValue = RegistryAccess.GetRegistryLong(finalKey, keyname, CLng(lngDefault), "")
                        strRet = lngValue.ToString
                End Select
                Return strRet
            End Function
        End Class

    End Class
End Namespace
