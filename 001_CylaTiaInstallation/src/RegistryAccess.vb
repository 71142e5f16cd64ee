<CLSCompliant(True)>
Public Module RegistryAccess

    ' Note the target processor occurs only for non-HKLM registry
    ' keys. Only local machine uses Wow6432Node
    ' all other registry writes are unaffected as Microsoft 
    ' have a 1 to 1 mapping of keys to physical storage in that case
    Public ProcessorArchitecture As Integer = System.Reflection.ProcessorArchitecture.None

    ''' <summary>
    ''' On a 64-bit process the path is redirected here, and UpdateKey's own Replace then finds
    ''' nothing, because "SOFTWARE\Wow6432Node\CylaTia" does not contain "SOFTWARE\CylaTia". An
    ''' ldefault outside the Int32 range raises OverflowException on the narrowing call.
    ''' </summary>
    Public Function SetRegistryLong(ByVal sKeyName As String, ByVal szValueName As String, Optional ByVal ldefault As Long = 0) As Integer
        If (ProcessorArchitecture = System.Reflection.ProcessorArchitecture.None) Then
            If ((IntPtr.Size > 4)) Then
                ' we really should look in the WoW Node
                Return modRegistry.SetRegistryLong(Replace(sKeyName, "SOFTWARE\CylaTia", "SOFTWARE\Wow6432Node\CylaTia"), szValueName, ldefault)
            End If
            Return modRegistry.SetRegistryLong(sKeyName, szValueName, ldefault)
        End If
        Return modRegistry.SetRegistryLong(sKeyName, szValueName, ldefault)
    End Function
End Module
