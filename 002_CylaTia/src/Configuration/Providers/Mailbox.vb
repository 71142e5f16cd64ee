Namespace Configuration.Providers
    ''' <summary>
    ''' Provider for the Mailbox table of one postoffice (postoffices\&lt;po&gt;\mailbox.tab).
    ''' </summary>
    Public Class Mailbox
        Inherits ProviderBase

        ''' <summary>
        ''' A negative Size given to the administration wrapper selects how the size is worked out;
        ''' None leaves it uncalculated.
        ''' </summary>
        Public Enum SizeCalcMode
            None = -1
        End Enum

        Public Sub New(ByVal Postoffice As String, Optional ByVal sHost As String = Nothing)
            Dim Scope As New AdapterBase.ColumnMatchingRules
            Scope.AddRule(Schemas.MailboxColumns.Postoffice, Postoffice, False, True, False)
            MyBase.SetProperty(Schemas.MailboxColumns.Postoffice, Postoffice)
            Me.SetAdapter(Schemas.Tables.Mailbox, Scope, AdapterBase.AdapterAccess.ReadWrite, sHost)
            ConfigureWriter()
        End Sub

        ''' <summary>
        ''' Bytes held in the mailbox folder under the mail root, counted until Limit is passed
        ''' when Limit is above 0. A missing folder counts as 0.
        ''' </summary>
        Public Shared Function GetSize(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal Mode As SizeCalcMode, ByVal Limit As Integer) As Long
            Dim lSize As Long = 0

            If Mode = SizeCalcMode.None Then Return 0

            Dim sFolder As String = Administration.GetMailRoot() & "\" & sPostoffice & "\MAILROOT\" & sMailbox
            If Not IO.Directory.Exists(sFolder) Then Return 0

            For Each sFile As String In IO.Directory.GetFiles(sFolder, "*", IO.SearchOption.AllDirectories)
                lSize += New IO.FileInfo(sFile).Length
                If Limit > 0 AndAlso lSize > Limit Then Exit For
            Next

            Return lSize
        End Function
    End Class
End Namespace
