''' <summary>
''' Holds the state that the wizard pages share: the queue, the scope, the source, the postoffice
''' name, the model and the completion flag. The strategy is not kept here. It is read from and
''' written to the MigrationConfiguration singleton, and which entry is used depends on the current
''' scope and postoffice name.
''' </summary>
Public Class MigrationWizardData
    Private _MigrationQueue As MigrationQueue
    Private _Scope As MigrationScope
    Private _Source As MigrationWizardSource
    Private _PostofficeName As String
    Private _Model As Model.MigrationModel
    Private _MigrationComplete As Boolean

    Private _WizardSequenceInsertionPosition As Integer = 1

    Public ReadOnly Property MigrationQueue As MigrationQueue
        Get
            Return _MigrationQueue
        End Get
    End Property

    Public Property Scope As MigrationScope
        Get
            Return _Scope
        End Get
        Set(value As MigrationScope)
            _Scope = value
        End Set
    End Property

    Public Property WizardSource As MigrationWizardSource
        Get
            Return _Source
        End Get
        Set(value As MigrationWizardSource)
            _Source = value
        End Set
    End Property

    ''' <summary>
    ''' Passes straight through to the configuration entry chosen by MailboxMigrationStrategy, so a
    ''' change here changes the shared configuration rather than local wizard state.
    ''' </summary>
    Public Property Strategy As MigrationStrategy
        Get
            Return Me.MailboxMigrationStrategy.MigrationStrategy
        End Get

        Set(value As MigrationStrategy)
            Me.MailboxMigrationStrategy.MigrationStrategy = value
        End Set
    End Property

    Public Property PostofficeName As String
        Get
            ' Returns a non-empty name only when the scope is Postoffice, even if a name was
            ' stored under another scope.
            Return IIf(Me.Scope = MigrationScope.Postoffice,
                       _PostofficeName,
                       String.Empty)

        End Get
        Set(value As String)
            _PostofficeName = value
        End Set
    End Property

    ''' <summary>
    ''' A Server scope uses the server-wide strategy entry. Any other scope uses the entry for the
    ''' postoffice name, which is non-empty only under Postoffice scope. Every remaining case yields
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property MailboxMigrationStrategy As MailboxMigrationStrategy
        Get
            Dim ReturnValue As MailboxMigrationStrategy = Nothing

            If Me.Scope = MigrationScope.Server Then
                ReturnValue = MigrationConfiguration.Instance.ServerMigrationStrategy
            Else
                If Not String.IsNullOrEmpty(PostofficeName) Then
                    ReturnValue = MigrationConfiguration.Instance.GetPostofficeMigrationStrategy(Me.PostofficeName, True)
                End If
            End If

            Return ReturnValue
        End Get

    End Property

    Public Property Model As Model.MigrationModel
        Get
            Return _Model
        End Get
        Set(value As Model.MigrationModel)
            _Model = value
        End Set
    End Property

    Public Property MigrationComplete As Boolean
        Get
            Return _MigrationComplete
        End Get
        Set(value As Boolean)
            _MigrationComplete = value
        End Set
    End Property

    Public Property WizardSequenceInsertionPosition As Integer
        Get
            Return _WizardSequenceInsertionPosition
        End Get
        Set(value As Integer)
            _WizardSequenceInsertionPosition = value
        End Set
    End Property

    Public Sub New(MigrationQueue As MigrationQueue)
        _MigrationQueue = MigrationQueue
    End Sub

End Class
