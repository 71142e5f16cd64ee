' Fills a ListView with the migration wizard types found for MigrationWizardSource in its
' extensions directory, and reports which one the user picks. OnLoad first creates the small and
' large image lists and registers the "Default" icons, then runs discovery, because items refer to
' icons by key. Each item's Tag holds the wizard's Type, which SelectedWizard reads back.
' Selection changes refresh the title and description labels and raise SelectedWizardChanged,
' while activating an item raises WizardActivated with the selected type.
Imports System.ComponentModel
Imports CylaTia.Migration
Imports PriraTo

Public Class MigrationWizardList

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The getter returns the Tag of the first selected item, or Nothing when nothing is selected.
    ''' The setter selects the first item whose Tag is the very same Type object, and leaves the
    ''' selection as it was if no item matches.
    ''' </summary>
    Public Property SelectedWizard As Type
        Get
            Dim T As Type = Nothing
            If WizardList.SelectedItems.Count > 0 Then
                T = WizardList.SelectedItems(0).Tag
            End If
            Return T
        End Get
        Set(ByVal value As Type)
            For Each Item As ListViewItem In WizardList.Items
                If Item.Tag Is value Then
                    Item.Selected = True
                    Return
                End If
            Next
        End Set
    End Property

    Public Event SelectedWizardChanged(ByVal Sender As Object)
    Public Event WizardActivated(ByVal Sender As Object, ByVal WizardType As Type)
    Protected Sub RaiseWizardActivated(ByVal WizardType As Type)
        RaiseEvent WizardActivated(Me, WizardType)
    End Sub


    ''' <summary>
    ''' Clears and rebuilds the whole list on each call, so calling it again does not add duplicate
    ''' items.
    ''' </summary>
    Private Sub DiscoverMigrationWizards()
        WizardList.Items.Clear()

        ' T is reused as the For Each variable below, so after the loop it no longer holds the
        ' base type.
        Dim T = GetType(MigrationWizardSource)
        Dim Types = T.FindImplementingTypes(MigrationWizardSource.ExtensionsDirectory, True)

        For Each T In Types

            'Add an item to the list.
            Dim Name = T.Name
            ' The item name falls back to the type's short name when there is no
            ' DisplayNameAttribute.
            Dim NameAttr = T.GetCustomAttributes(GetType(DisplayNameAttribute), False).FirstOrDefault
            If NameAttr IsNot Nothing Then
                Name = CType(NameAttr, DisplayNameAttribute).DisplayName
            End If
            ' The Tag set here is what SelectedWizard returns, so every item carries its wizard
            ' Type.
            Dim li = WizardList.Items.Add(Name)
            li.Tag = T

            'Set the description if there is one.
            Dim DescAttr = T.GetCustomAttributes(GetType(DescriptionAttribute), False).FirstOrDefault
            If DescAttr IsNot Nothing Then
                ' The description becomes sub-item 1, which DisplaySelectedWizardDetails reads;
                ' without the attribute the item has only its text.
                li.SubItems.Add(CType(DescAttr, DescriptionAttribute).Description)
            End If

            'Set the icon if it has one.
            Dim IconAttr = T.GetCustomAttributes(GetType(IconAttribute), False).FirstOrDefault
            If IconAttr IsNot Nothing Then

                Dim R = T.Assembly.GetManifestResourceNames
                Dim Small = LoadWizardIcon(T, CType(IconAttr, IconAttribute).SmallIconName)
                Dim Large = LoadWizardIcon(T, CType(IconAttr, IconAttribute).LargeIconName)
                ' The icon key is the type's full name; RegisterIcon adds nothing when both
                ' resource loads return Nothing.
                RegisterIcon(T.FullName, Small, Large)
                li.ImageKey = T.FullName
            Else
                ' Relies on OnLoad having registered "Default" before discovery runs.
                li.ImageKey = "Default"
            End If
        Next

    End Sub

    Private Function LoadWizardIcon(ByVal WizardType As Type, ByVal IconName As String) As Bitmap
        Dim Icon As Bitmap = Nothing
        ' This overload scopes the resource name by the type's namespace, so only the file name is
        ' passed; a missing resource gives a null stream and the method returns Nothing.
        Using s = WizardType.Assembly.GetManifestResourceStream(WizardType, IconName)
            If s IsNot Nothing Then
                Icon = New Bitmap(s)
            End If
        End Using
        Return Icon
    End Function

    ''' <summary>
    ''' When only one size exists it is used for both lists, and when neither exists nothing is
    ''' registered.
    ''' </summary>
    Private Sub RegisterIcon(ByVal Key As String, ByVal SmallIcon As Bitmap, ByVal LargeIcon As Bitmap)

        'Abort if we have no icons.
        If SmallIcon Is Nothing And LargeIcon Is Nothing Then Return

        'Assign the small icon to the large if we don't have a large.  Verse versa.
        If SmallIcon Is Nothing Then SmallIcon = LargeIcon
        If LargeIcon Is Nothing Then LargeIcon = SmallIcon


        'Register them.
        WizardList.SmallImageList.Images.Add(Key, SmallIcon)
        ' Needs the image lists created in OnLoad; they are Nothing before then.
        WizardList.LargeImageList.Images.Add(Key, LargeIcon)
    End Sub

    Private Sub DisplaySelectedWizardDetails()

        Dim Item As ListViewItem = Nothing
        If WizardList.SelectedItems.Count > 0 Then
            Item = WizardList.SelectedItems(0)
        End If

        ' Both labels are hidden when nothing is selected, and their old text is left in place.
        TitleLabel.Visible = Item IsNot Nothing
        DescriptionLabel.Visible = Item IsNot Nothing
        If Item IsNot Nothing Then
            TitleLabel.Text = Item.Text
            If Item.SubItems.Count > 1 Then
                DescriptionLabel.Text = Item.SubItems(1).Text
            Else
                DescriptionLabel.Text = String.Empty
            End If
        End If

    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        ' Small icons are 16 by 16 and large ones 64 by 64, both at 32-bit colour depth, and
        ' images are scaled to these sizes.
        WizardList.SmallImageList = New ImageList
        WizardList.SmallImageList.ImageSize = New Size(16, 16)
        WizardList.SmallImageList.ColorDepth = ColorDepth.Depth32Bit
        WizardList.LargeImageList = New ImageList
        WizardList.LargeImageList.ImageSize = New Size(64, 64)
        WizardList.LargeImageList.ColorDepth = ColorDepth.Depth32Bit

        'Load default icons.
        Dim Small = LoadWizardIcon(Me.GetType, "DefaultSmallIcon.png")
        Dim Large = LoadWizardIcon(Me.GetType, "DefaultLargeIcon.png")
        RegisterIcon("Default", Small, Large)

        'Discover migration wizards.
        DiscoverMigrationWizards()

    End Sub

    Private Sub WizardList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WizardList.SelectedIndexChanged
        ' The labels are refreshed before the event is raised, so handlers see the new selection's
        ' details.
        DisplaySelectedWizardDetails()
        RaiseEvent SelectedWizardChanged(Me)
    End Sub

    Private Sub WizardList_ItemActivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles WizardList.ItemActivate
        ' Passes Nothing if no item is selected when activation fires.
        RaiseWizardActivated(Me.SelectedWizard)
    End Sub
End Class
