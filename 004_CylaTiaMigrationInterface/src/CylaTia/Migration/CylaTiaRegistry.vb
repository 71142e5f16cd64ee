Imports Microsoft.Win32

Namespace Global.CylaTia.Migration

    ''' <summary>
    ''' Values under the product's HKLM key, named by a key relative to it such as
    ''' "Providers\Authentication". As in the administration library's registry access, a 64-bit
    ''' process uses the product's 32-bit view under Wow6432Node.
    ''' </summary>
    Public Class CylaTiaRegistry

        Private Shared ReadOnly Property RootKey As String
            Get
                Return If(IntPtr.Size > 4, "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\CylaTia\CylaTia\", "HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\")
            End Get
        End Property

        Public Shared Function GetValue(ByVal Key As String, ByVal Name As String, ByVal DefaultValue As Object) As Object
            Return Registry.GetValue(RootKey & Key, Name, DefaultValue)
        End Function

        Public Shared Sub SetValue(ByVal Key As String, ByVal Name As String, ByVal Value As Object)
            Registry.SetValue(RootKey & Key, Name, Value)
        End Sub

    End Class

End Namespace
