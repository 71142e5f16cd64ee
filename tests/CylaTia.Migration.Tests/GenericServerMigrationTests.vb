Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports CylaTia.Administration
Imports CylaTia.Migration.Interface
Imports Xunit

''' <summary>
''' The generic-server source over a temporary tab-file configuration: the postoffice list the
''' scope page loads, and the model the progress page builds for one postoffice and queues.
''' </summary>
Public Class GenericServerMigrationTests

    ' The product's settings as a 64-bit process sees them (its 32-bit view).
    Private Shared ReadOnly ProductKey As String = If(IntPtr.Size > 4, "SOFTWARE\Wow6432Node\CylaTia\CylaTia", "SOFTWARE\CylaTia\CylaTia")
    Private Shared ReadOnly AuthenticationKey As String = ProductKey & "\Providers\Authentication"

    <Fact>
    Public Sub ListsPostofficesAndBuildsTheModelOfOne()
        Dim ConfigurationDirectory = Path.Combine(Path.GetTempPath(), "cylatia-migration-test-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(ConfigurationDirectory)
        Dim Saved = SaveValues({ProductKey, "Configuration Directory"}, {AuthenticationKey, "Migration Mode"}, {AuthenticationKey, "Capture Mode"})
        Try
            Registry.LocalMachine.CreateSubKey(ProductKey).SetValue("Configuration Directory", ConfigurationDirectory)
            AddPostoffice("alpha.test")
            AddPostoffice("beta.test")
            AddMailbox("beta.test", "ann", "secret")
            AddMailbox("beta.test", "bob", Nothing)

            Dim Source = CType(New GenericServerMigrationWizard().Source, FailedAuthenticationsMigrationSource)
            Source.ImmediatelyQueueExistingMailboxes = True

            Dim Names As List(Of String) = RunJob(Source, AddressOf Source.GetPostofficeNamesAsync)
            Assert.Equal({"alpha.test", "beta.test"}, Names.OrderBy(Function(N) N))

            ' Only the mailbox with a stored password is taken, logging in as mailbox@postoffice.
            Dim Model As CylaTia.Migration.Model.MigrationModel = RunJob(Source, Sub() Source.ConstructModelOfPostofficeAsync("beta.test"))
            Dim Postoffice = Assert.Single(Model.Postoffices)
            Assert.Equal("beta.test", Postoffice.Name)
            Dim Mailbox = Assert.Single(Postoffice.Mailboxes)
            Assert.Equal({"ann", "ann@beta.test", "secret"}, {Mailbox.Name, Mailbox.Username, Mailbox.Password})
            Assert.Equal(2, Registry.LocalMachine.OpenSubKey(AuthenticationKey).GetValue("Migration Mode"))

            ' As the progress page does next: the model's mailboxes are queued for migration.
            Dim Queue As New CylaTia.Migration.MigrationQueue()
            Dim Worker As New CylaTia.Migration.ApplyMigrationModelWorker(Model, Queue)
            RunJob(Worker, AddressOf Worker.RunWorkerAsync)
            Assert.Same(Mailbox, Assert.Single(Queue.Mailboxes))
        Finally
            RestoreValues(Saved)
            IO.Directory.Delete(ConfigurationDirectory, True)
        End Try
    End Sub

    Private Shared Sub AddPostoffice(ByVal Name As String)
        Dim Postoffice As New Postoffice With {.Name = Name, .Account = Name, .Status = 1}
        Assert.Equal(1, Postoffice.AddPostoffice())
    End Sub

    Private Shared Sub AddMailbox(ByVal PostofficeName As String, ByVal Name As String, ByVal Password As String)
        Dim Mailbox As New Mailbox With {.MailboxName = Name, .Postoffice = PostofficeName, .Status = 1, .RedirectAddress = "", .Limit = -1}
        Assert.Equal(1, Mailbox.AddMailbox())
        If Password IsNot Nothing Then
            Dim Login As New Login With {.UserName = Name & "@" & PostofficeName, .Password = Password, .Account = PostofficeName, .Rights = "", .Status = 1}
            Assert.Equal(1, Login.AddLogin())
        End If
    End Sub

    ''' <summary>
    ''' Starts one job of the source and returns its result once RunWorkerCompleted is raised.
    ''' </summary>
    Private Shared Function RunJob(ByVal Source As BackgroundWorker, ByVal Start As Action) As Object
        Dim Completed As RunWorkerCompletedEventArgs = Nothing
        Dim Done As New ManualResetEvent(False)
        Dim Handler As RunWorkerCompletedEventHandler = Sub(Sender, e)
                                                             Completed = e
                                                             Done.Set()
                                                         End Sub
        AddHandler Source.RunWorkerCompleted, Handler
        Start()
        Assert.True(Done.WaitOne(TimeSpan.FromSeconds(60)))
        RemoveHandler Source.RunWorkerCompleted, Handler
        If Completed.Error IsNot Nothing Then Throw New Exception("The job failed.", Completed.Error)
        Return Completed.Result
    End Function

    ''' <summary>
    ''' The test's registry values are put back as they were, or removed, afterwards.
    ''' </summary>
    Private Shared Function SaveValues(ParamArray Values As String()()) As List(Of Tuple(Of String, String, Object))
        Return Values.Select(Function(V) Tuple.Create(V(0), V(1), Registry.LocalMachine.OpenSubKey(V(0))?.GetValue(V(1)))).ToList()
    End Function

    Private Shared Sub RestoreValues(ByVal Saved As List(Of Tuple(Of String, String, Object)))
        For Each Value In Saved
            Using Key = Registry.LocalMachine.CreateSubKey(Value.Item1)
                If Value.Item3 Is Nothing Then
                    Key.DeleteValue(Value.Item2, False)
                Else
                    Key.SetValue(Value.Item2, Value.Item3)
                End If
            End Using
        Next
    End Sub

End Class
