' Holds an error's title, description, numeric code and dialog icon as plain public fields, with
' no logic.
Imports System
Imports System.Runtime.InteropServices

Namespace Administration

    <CLSCompliant(True)> _
    Public Class ExtendedStatusResult

        Public ErrorTitle As String

        Public Description As String

        Public ErrorCode As Integer

        Public IconType As DialogIcon

    End Class

End Namespace
