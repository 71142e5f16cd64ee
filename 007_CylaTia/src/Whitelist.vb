' Whitelist adds nothing to the inherited MailboxBlacklist, and its parameterless constructor is
' empty.
Imports System.DirectoryServices
Imports CylaTia.Administration.AdministrationBase

Public Class Whitelist
    Inherits Administration.MailboxBlacklist

    Sub New()

    End Sub

End Class
