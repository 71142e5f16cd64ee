' Presents a wizard page where the user picks a migration strategy type and edits that strategy's
' settings. Each time the page is shown, it lists the strategy types the chosen source allows, by
' display name, and then selects the current strategy or the source's default. Changing the
' selection creates an instance of the new type and stores it in the shared wizard data. The
' configuration editor and the test button then work on that stored instance. Validation requires
' a strategy and then defers to the strategy's own configuration check.
Imports System.ComponentModel
Imports CylaTia.Forms

Public Class MigrationStrategyConfiguration
    Inherits WizardPage

    Public Overrides ReadOnly Property Title As String
        Get
            Return "Migration Strategy"
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "How do you wish to migrate mailbox content?"
        End Get
    End Property

    Public Overrides ReadOnly Property Position As Forms.WizardPagePosition
        Get
            Return WizardPagePosition.Center
        End Get
    End Property

    ''' <summary>
    ''' A missing strategy is reported against the selection list; any other failure is reported
    ''' against the configuration editor, using the message that ValidateConfiguration fills in.
    ''' </summary>
    Protected Overrides Function ValidatePage() As Boolean
        Dim IsValid As Boolean = True

        If (Data.Strategy Is Nothing) Then
            IsValid = False
            ProvideErrorFeedback(StrategySelection, "You must select a migration strategy")
        Else
            Dim ValidationError As String = String.Empty

            IsValid = Data.Strategy IsNot Nothing AndAlso Data.Strategy.ValidateConfiguration(ValidationError)

            If Not IsValid Then
                ProvideErrorFeedback(StrategyConfiguration, ValidationError)
            End If
        End If

        Return IsValid
    End Function

    ''' <summary>
    ''' Holds the strategy types in the same order as the items in StrategySelection, so the
    ''' selected index can be used directly as an index into this array.
    ''' </summary>
    Dim Strategies() As Type

    Private Sub DiscoverMigrationStrategies()

        StrategySelection.Items.Clear()

        ' When the source lists no available strategies (Nothing), every implementation is
        ' offered; otherwise only the listed types are offered.
        Strategies =
            MigrationStrategy.GetImplementations.Where(Function(Strategy As Type) (Data.WizardSource.Source.AvailableMigrationStrategies Is Nothing OrElse Data.WizardSource.Source.AvailableMigrationStrategies.Contains(Strategy))).ToArray()

        Dim StrategyPresentationName As String
        Dim NameAttribute As DisplayNameAttribute

        For Each Strategy As Type In Strategies
            StrategyPresentationName = Strategy.Name
            ' Only a DisplayNameAttribute declared directly on the type is used, because inherit
            ' is False; without one, the bare type name is shown.
            NameAttribute = CType(Strategy.GetCustomAttributes(GetType(DisplayNameAttribute), False).FirstOrDefault, DisplayNameAttribute)

            If NameAttribute IsNot Nothing Then
                StrategyPresentationName = NameAttribute.DisplayName
            End If

            StrategySelection.Items.Add(StrategyPresentationName)
        Next
    End Sub

    ''' <summary>
    ''' Builds a new instance only when the type actually changes, so reselecting the current type
    ''' keeps the settings already entered.
    ''' </summary>
    Private Sub SwitchStrategy(Strategy As Type)

        Dim ShouldSwitch As Boolean = True

        If Data.Strategy IsNot Nothing Then
            ShouldSwitch = (Not (Data.Strategy.GetType() Is Strategy))
        End If

        If ShouldSwitch Then
            ' The type needs a public parameterless constructor, because it is created from its
            ' full name.
            Dim Instance As MigrationStrategy = Strategy.Assembly.CreateInstance(Strategy.FullName)

            ' Handle some special cases.
            If Data.Strategy IsNot Nothing AndAlso (Strategy Is GetType(RemoteServerMigrationStrategy) And Data.Strategy.GetType() Is GetType(RemoteServerMigrationStrategy)) Then
                Dim NewStrategy As RemoteServerMigrationStrategy = CType(Instance, RemoteServerMigrationStrategy)
                Dim OldStrategy As RemoteServerMigrationStrategy = CType(Data.Strategy, RemoteServerMigrationStrategy)
                NewStrategy.RemoteServerAddress = OldStrategy.RemoteServerAddress
                NewStrategy.Port = OldStrategy.Port
                NewStrategy.UseSSL = OldStrategy.UseSSL
            End If

            ApplyStrategy(Instance)
        End If
    End Sub

    ''' <summary>
    ''' Stores the strategy in the wizard data, shows it in the configuration editor, and shows the
    ''' test button only for strategies that can test themselves.
    ''' </summary>
    Private Sub ApplyStrategy(Strategy As MigrationStrategy)
        Data.Strategy = Strategy
        StrategyConfiguration.SelectedObject = Data.Strategy
        TestButton.Visible = Data.Strategy.CanTestConfiguration
    End Sub

    ''' <summary>
    ''' Shared state that the MigrationWizard constructor assigns to the wizard's Context.
    ''' </summary>
    Private ReadOnly Property Data As MigrationWizardData
        Get
            Return Wizard.Context
        End Get
    End Property

    ''' <summary>
    ''' Example: with three types and a source default equal to Strategies(1), SwitchStrategy
    ''' creates that strategy and the index becomes 1. A type not in the list falls back to index 0.
    ''' </summary>
    Private Sub LoadStrategySettings()
        If Strategies.Length > 0 Then
            Dim StrategyIndex As Integer = 0
            Dim StrategyType As Type = Nothing

            If Data.Strategy IsNot Nothing Then
                StrategyType = Data.Strategy.GetType()
            Else
                If Data.WizardSource.Source.DefaultMigrationStrategy IsNot Nothing Then
                    StrategyType = Data.WizardSource.Source.DefaultMigrationStrategy
                End If
            End If

            If StrategyType IsNot Nothing Then
                StrategyIndex = Array.IndexOf(Strategies, StrategyType)

                If StrategyIndex < 0 Then
                    StrategyIndex = 0
                Else
                    ' An existing strategy is rebound without being recreated, so its settings
                    ' survive when the page is shown again.
                    If Data.Strategy IsNot Nothing Then
                        ApplyStrategy(Data.Strategy)
                    Else
                        SwitchStrategy(StrategyType)
                    End If
                End If
            End If

            ' Setting the index can raise SelectedIndexChanged. Because the strategy already
            ' matches that type, SwitchStrategy then leaves it as is.
            StrategySelection.SelectedIndex = StrategyIndex
        End If
    End Sub

    Public Overrides Sub OnPageShown()
        ' Discovery must come first, because LoadStrategySettings looks up types in Strategies.
        DiscoverMigrationStrategies()
        LoadStrategySettings()
    End Sub

    Private Sub StrategySelection_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles StrategySelection.SelectedIndexChanged
        ' Depends on Strategies and the list items staying index-aligned.
        SwitchStrategy(Strategies(StrategySelection.SelectedIndex))
    End Sub

    Private Sub TestButton_Click(sender As System.Object, e As System.EventArgs) Handles TestButton.Click

        Dim FailureMessage As String = String.Empty

        If Data.Strategy Is Nothing Then
            MessageBox.Show("No strategy selected.", "Test failed", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ' On failure, TestConfiguration supplies the reason in FailureMessage, which is shown
            ' as a warning rather than an error.
            If Not Data.Strategy.TestConfiguration(FailureMessage) Then
                MessageBox.Show($"Potential misconfiguration detected: {FailureMessage}", "Potential Misconfiguration", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                MessageBox.Show("Configuration tested successfully.", "Test Succeeded", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If

    End Sub

    Private Sub StrategyConfiguration_Click(sender As System.Object, e As System.EventArgs) Handles StrategyConfiguration.Click

    End Sub
End Class
