' Defines an abstract environment check and a wizard page that runs a fixed set of these checks
' and lists the ones that fail. When the wizard asks whether the page is relevant, each check's
' Verify runs and each failure is added to a list view. A failing check that cannot be ignored
' sets a flag, and OnPageShown reads that flag later. Activating a listed item opens a details
' dialog for the check stored in that row.
Imports CylaTia.Forms

''' <summary>
''' Subclasses supply the text, whether a failure can be accepted, and the check itself. They see
''' the configuration given to the constructor only through Config.
''' </summary>
Public MustInherit Class EnvironmentPrerequisite
    Private _Config As ActiveSyncConfiguration
    Public MustOverride ReadOnly Property Description() As String
    Public MustOverride ReadOnly Property Implications() As String
    Public MustOverride ReadOnly Property Ignorable() As Boolean
    Public MustOverride Function Verify() As Boolean

    Protected ReadOnly Property Config() As ActiveSyncConfiguration
        Get
            Return _Config
        End Get
    End Property

    Public Sub New(ByVal Config As ActiveSyncConfiguration)
        _Config = Config
    End Sub

End Class

Public Class EnvironmentPrerequisitesVerification
    Inherits ActiveSyncConfigurationWizardPage

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Environment Prerequisites"
        End Get
    End Property
    Public Overrides ReadOnly Property Description() As String
        Get
            Return "It may not be possible to configure ActiveSync and AutoDiscover in your environment."
        End Get
    End Property
    Public Overrides ReadOnly Property Position() As CylaTia.Forms.WizardPagePosition
        Get
            Return WizardPagePosition.Middle
        End Get
    End Property
    ''' <summary>
    ''' The page refuses reverse navigation, so the wizard cannot go back from here.
    ''' </summary>
    Public Overrides ReadOnly Property AllowReverseNavigation() As Boolean
        Get
            Return False
        End Get
    End Property
    Private _Prerequisites As List(Of EnvironmentPrerequisite)
    Private _UnignorableMissingPrerequisite As Boolean = False

#Region " Helper Methods "

    ''' <summary>
    ''' The image list is created on the first failure only. Its "Critical" and "Warning" keys must
    ''' match the ImageKey chosen below. The Tag keeps the prerequisite so the activate handler can
    ''' get it back.
    ''' </summary>
    Private Sub AddMissingPrerequisiteToList(ByVal Prerequisite As EnvironmentPrerequisite)
        If MissingPrerequisitesList.SmallImageList Is Nothing Then
            MissingPrerequisitesList.SmallImageList = New ImageList
            MissingPrerequisitesList.SmallImageList.ColorDepth = ColorDepth.Depth32Bit
            MissingPrerequisitesList.SmallImageList.Images.Add("Critical", Icons.LoadImage(Me.GetType().Assembly, "Critical.png", "CylaTia.Administration.ActiveSync.ConfigurationWizard"))
            MissingPrerequisitesList.SmallImageList.Images.Add("Warning", Icons.LoadImage(Me.GetType().Assembly, "Warning.png", "CylaTia.Administration.ActiveSync.ConfigurationWizard"))
        End If

        Dim NewItem As ListViewItem = MissingPrerequisitesList.Items.Add(Prerequisite.Description)
        NewItem.Tag = Prerequisite
        NewItem.ImageKey = If(Prerequisite.Ignorable, "Warning", "Critical")
        ' The column order is fixed: the description, then "Yes" only for an ignorable check, then
        ' the implications.
        NewItem.SubItems.Add(If(Prerequisite.Ignorable, "Yes", String.Empty))
        NewItem.SubItems.Add(Prerequisite.Implications)
    End Sub

#End Region

#Region " Verify Functions "

    ''' <summary>
    ''' Clearing first keeps repeated relevance checks from adding duplicate rows. For example, if
    ''' the version check passes, the web server check fails and is ignorable, and the DNS check
    ''' fails and is not, the list gets two rows and the flag becomes True.
    ''' </summary>
    Private Sub VerifyPrerequisites()
        MissingPrerequisitesList.Items.Clear()

        For Each Prerequisite As EnvironmentPrerequisite In Prerequisites
            If Not Prerequisite.Verify Then
                AddMissingPrerequisiteToList(Prerequisite)

                If Not Prerequisite.Ignorable Then
                    UnignorableMissingPrerequisite = True
                End If
            End If
        Next
    End Sub

#End Region

#Region " Overrides of ConfigurationWizardPage "

    ''' <summary>
    ''' The relevance test also runs the checks. If every check passes, the list is empty and the
    ''' page is skipped.
    ''' </summary>
    Public Overrides Function IsCurrentlyRelevant() As Boolean
        VerifyPrerequisites()
        Return MissingPrerequisitesList.Items.Count > 0
    End Function

    ''' <summary>
    ''' This depends on IsCurrentlyRelevant having run first, because that call sets the flag. When
    ''' a check that cannot be ignored has failed, removing the later pages makes this page the last
    ''' one.
    ''' </summary>
    Public Overrides Sub OnPageShown()
        If UnignorableMissingPrerequisite Then
            ContinueInstructions.Text = "To configure ActiveSync and AutoDiscover, you must " & _
                "either resolve the above prerequisites, and then run the ActiveSync Configuration " & _
                "Wizard again, or follow the ActiveSync Deployment Guide."
            Wizard.RemoveAllSubsequentPages()
        End If
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' The list is built once, on first access, in a fixed order: version, web server, DNS. That
    ''' order is also the order of the rows in the list.
    ''' </summary>
    Private ReadOnly Property Prerequisites() As List(Of EnvironmentPrerequisite)
        Get
            If _Prerequisites Is Nothing Then
                _Prerequisites = New List(Of EnvironmentPrerequisite)(New EnvironmentPrerequisite() { _
                    New CompatibleCylaTiaVersionPrerequisite(Config), _
                    New ConfigurableWebServerPrerequisite(Config), _
                    New ConfigurableDnsPrerequisite(Config) _
                    })
            End If
            Return _Prerequisites
        End Get
    End Property

    Private Property UnignorableMissingPrerequisite() As Boolean
        Get
            Return _UnignorableMissingPrerequisite
        End Get
        Set(ByVal value As Boolean)
            _UnignorableMissingPrerequisite = value
        End Set
    End Property

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' ItemActivate can fire with nothing selected, so the count is checked first. Only the first
    ''' selected row is shown.
    ''' </summary>
    Private Sub MissingPrerequisitesList_ItemActivate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MissingPrerequisitesList.ItemActivate
        If MissingPrerequisitesList.SelectedItems.Count > 0 Then
            Dim Prerequisite As EnvironmentPrerequisite = CType(MissingPrerequisitesList.SelectedItems(0).Tag, EnvironmentPrerequisite)

            Dim sb As New System.Text.StringBuilder
            sb.AppendLine(Prerequisite.Description)
            sb.AppendLine()
            sb.AppendLine(Prerequisite.Implications)
            sb.AppendLine()
            ' The closing paragraph matches the row's icon: accepting the limitations applies only
            ' to ignorable checks.
            If Prerequisite.Ignorable Then
                sb.AppendLine("This prerequisite limits the functionality of the ActiveSync Configuration " & _
                    "Wizard, but you may choose to accept the limitations and continue anyway.")
            Else
                sb.AppendLine("This prerequisite prevents the ActiveSync Configuration Wizard from operating " & _
                    "on this machine. To configure ActiveSync and AutoDiscover, you must either resolve this " & _
                    "prerequisite and run the wizard again, or follow the ActiveSync Deployment Guide.")
            End If

            Dim Dialog As New TextMessageDialog("Missing Prerequisite Details", sb.ToString, New Size(400, 300), True)
            Dialog.ShowDialog()
        End If
    End Sub

#End Region

End Class
