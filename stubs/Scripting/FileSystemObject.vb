' Stand-in for the Windows Script Runtime's Scripting.FileSystemObject (a COM class, absent on Linux),
' which the code creates by its ProgId with CreateObject: only the member the code calls, answered
' by System.IO. Compiled into 001_CylaTiaInstallation.
Namespace Global.Scripting
    <Runtime.InteropServices.ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject
        Public Function FileExists(ByVal FileSpec As String) As Boolean
            Return IO.File.Exists(FileSpec)
        End Function
    End Class
End Namespace
