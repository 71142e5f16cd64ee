' Reads and writes options through MEAISO.DLL, with the request held in public fields. Callers set
' Scope, Query, ValueName and, for writes, Value before calling GetOption or SetOption. Both
' return the DLL's integer result, or 0 without calling the DLL when a field fails the length
' check. GetOption overwrites Value with the reply.
Namespace CylaTia
    Public Class SystemOption

#Region " DLL Interface "

        Private Declare Function SystemGetOption Lib "MEAISO.DLL" Alias "GetOption" (ByVal Scope As Integer, _
        ByVal Query As String, ByVal ValueName As String, _
         ByVal ReturnValue As String) As Integer

        Private Declare Function SystemSetOption Lib "MEAISO.DLL" Alias "SetOption" (ByVal Scope As Integer, _
        ByVal Query As String, ByVal ValueName As String, _
         ByVal ReturnValue As String) As Integer

        Private Declare Function SetCurrentHost Lib "MEAISO.DLL" (ByVal CurrentHost As String) As Integer

#End Region

        Public Scope As Integer
        Public Query As String
        Public ValueName As String
        Public Value As String
        Public Host As String

        Public Function SetHost() As Integer
            SetHost = SetCurrentHost(Host)
        End Function

        Private Function ValidData() As Boolean
            ' Any field of 1024 or more characters fails the check; Nothing converts to False
            ' here.
            If Len(Query) >= 1024 Then Return Nothing
            If Len(ValueName) >= 1024 Then Return Nothing
            If Len(Value) >= 1024 Then Return Nothing
            Return True
        End Function

        Public Function GetOption() As Integer
            If ValidData() = False Then Return Nothing
            ' A 2048-space buffer gives the DLL room to write the reply into Value.
            Value = Space$(2048)
            GetOption = SystemGetOption(Scope, Query, ValueName, Value)
            Value = NonCString(Value)
        End Function

        Public Function SetOption() As Integer
            If ValidData() = False Then Return Nothing
            SetOption = SystemSetOption(Scope, Query, ValueName, Value)
        End Function

    End Class
End Namespace
