Imports System.ComponentModel
Imports System.IO

Namespace Global.CylaTia.Migration

    <DisplayName("IMAP")>
    Public Class IMAPMigrationStrategy
        Inherits RemoteServerMigrationStrategy

        Public Sub New()
            Port = 143
        End Sub

        ''' <summary>
        ''' An IMAP server greets with an untagged OK or PREAUTH.
        ''' </summary>
        Protected Overrides Function TestConnection(ByVal Connection As Stream, ByRef FailureMessage As String) As Boolean
            Dim Greeting = New StreamReader(Connection).ReadLine()
            If Greeting IsNot Nothing AndAlso (Greeting.StartsWith("* OK", StringComparison.OrdinalIgnoreCase) OrElse Greeting.StartsWith("* PREAUTH", StringComparison.OrdinalIgnoreCase)) Then
                Return True
            End If
            FailureMessage = String.Format("The server did not answer as an IMAP server: {0}", Greeting)
            Return False
        End Function

    End Class

End Namespace
