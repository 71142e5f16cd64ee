Imports MEModel = CylaTia.Migration.Model

''' <summary>
''' Reads postoffices and mailboxes through the administration objects. IMAP is the only strategy
''' offered.
''' </summary>
Public Class FailedAuthenticationsMigrationSource
    Inherits MigrationSource

    Public Overrides ReadOnly Property AvailableMigrationStrategies() As System.Collections.Generic.List(Of System.Type)
        Get
            Return New List(Of System.Type)( _
                New Type() _
                { _
                    GetType(IMAPMigrationStrategy) _
                } _
            )
        End Get
    End Property

    Public Overrides ReadOnly Property CanDiscoverDomains() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function GetPostofficeNames() As System.Collections.Generic.List(Of String)
        Dim PostofficeNames As New List(Of String)

        Dim Postoffice As New CylaTia.Administration.Postoffice()

        ' The fields are blanked, and numeric ones set to -1, before the first find and again
        ' before every next find. The mailbox loops below follow the same pattern. A find
        ' returning anything but 1 ends the loop.
        Postoffice.Host = ""
        Postoffice.SetHost()
        Postoffice.Account = ""
        Postoffice.Name = ""
        Postoffice.Status = -1
        If Postoffice.FindFirstPostoffice() = 1 Then
            Do
                PostofficeNames.Add(Postoffice.Name)

                Postoffice.Account = ""
                Postoffice.Name = ""
                Postoffice.Status = -1
                ' Cancelling returns the names gathered so far.
                If CancellationPending Then Exit Do

            Loop While Postoffice.FindNextPostoffice() = 1
        End If

        Return PostofficeNames
    End Function

    Protected Overrides Function ConstructPostofficeModel(ByVal PostofficeName As String) As MEModel.Postoffice
        Dim Postoffice As MEModel.Postoffice = Nothing

        ' Runs for every postoffice, even when no mailboxes are queued. Migration Mode is always
        ' overwritten. Capture Mode is set only when no value is read, so an existing setting is
        ' kept.
        If AutomaticallyEnableFailedAuthenticationCapturing Then
            CylaTia.Administration.RegistryAccess.SetRegistryLong("SOFTWARE\CylaTia\CylaTia\Providers\Authentication", "Migration Mode", 2)

            If CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Providers\Authentication", "Capture Mode", Nothing) = Nothing Then
                CylaTia.Administration.RegistryAccess.SetRegistryLong("SOFTWARE\CylaTia\CylaTia\Providers\Authentication", "Capture Mode", 3)
            End If
        End If

        ' Without queuing the result is Nothing, and MigrationProgress then finishes without an
        ' apply step.
        If ImmediatelyQueueExistingMailboxes Then
            Postoffice = New MEModel.Postoffice(PostofficeName)

            Dim Mailbox As New CylaTia.Administration.Mailbox()
            Mailbox.MailboxName = ""
            Mailbox.Postoffice = PostofficeName
            Mailbox.Status = -1
            Mailbox.RedirectAddress = ""
            Mailbox.RedirectStatus = -1
            Mailbox.Limit = -1
            Mailbox.Size = -4

            If Mailbox.FindFirstMailbox() = 1 Then
                Do
                    Dim Login As New CylaTia.Administration.Login()

                    Login.Host = ""
                    Login.SetHost()
                    Login.Account = PostofficeName
                    Login.Description = ""
                    Login.Password = ""
                    Login.Rights = ""
                    Login.Status = -1

                    ' The login is looked up by the mailbox name and postoffice name joined with
                    ' "@".
                    Login.UserName = String.Format("{0}@{1}", Mailbox.MailboxName, PostofficeName)

                    ' Mailboxes with no login or an empty password are left out of the model.
                    If Login.GetLogin() = 1 AndAlso Not String.IsNullOrEmpty(Login.Password) Then
                        Dim ModelMailbox As MEModel.Mailbox = Postoffice.AddMailbox(Mailbox.MailboxName, Login.Password)
                        ' The legacy server authenticates by mailbox name alone, so the postoffice
                        ' part is dropped.
                        If OmitPostofficeInUsernames Then ModelMailbox.Username = ModelMailbox.Name
                    End If

                    Mailbox.MailboxName = ""
                    Mailbox.Postoffice = PostofficeName
                    Mailbox.Status = -1
                    Mailbox.RedirectAddress = ""
                    Mailbox.RedirectStatus = -1
                    Mailbox.Limit = -1
                    Mailbox.Size = -4

                    If CancellationPending Then Exit Do
                    ' One step for every mailbox visited, skipped ones included. This is the same
                    ' set that CountMailboxesInPostoffice counts.
                    IncrementProgress(Nothing)
                Loop While Mailbox.FindNextMailbox() = 1
            End If
        End If

        Return Postoffice
    End Function

    ''' <summary>
    ''' Uses the same search fields as ConstructPostofficeModel so both walk the same mailboxes.
    ''' Cancelling returns a partial count.
    ''' </summary>
    Protected Overrides Function CountMailboxesInPostoffice(ByVal PostofficeName As String) As Integer
        Dim MailboxCount As Integer = 0

        Dim Mailbox As New CylaTia.Administration.Mailbox()

        Mailbox.MailboxName = ""
        Mailbox.Postoffice = PostofficeName
        Mailbox.Status = -1
        Mailbox.RedirectAddress = ""
        Mailbox.RedirectStatus = -1
        Mailbox.Limit = -1
        Mailbox.Size = -4
        If Mailbox.FindFirstMailbox() = 1 Then
            Do
                MailboxCount += 1

                Mailbox.MailboxName = ""
                Mailbox.Postoffice = PostofficeName
                Mailbox.Status = -1
                Mailbox.RedirectAddress = ""
                Mailbox.RedirectStatus = -1
                Mailbox.Limit = -1
                Mailbox.Size = -4

                If CancellationPending Then Exit Do
            Loop While Mailbox.FindNextMailbox() = 1
        End If

        Return MailboxCount
    End Function

    Public Property ImmediatelyQueueExistingMailboxes() As Boolean = False
    Public Property OmitPostofficeInUsernames() As Boolean = False
    ''' <summary>
    ''' Subclasses can return False to leave the authentication registry values untouched.
    ''' </summary>
    Protected Overridable ReadOnly Property AutomaticallyEnableFailedAuthenticationCapturing() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
