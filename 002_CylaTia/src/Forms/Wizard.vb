Imports System.Drawing
Imports System.Windows.Forms

Namespace Forms

    ''' <summary>
    ''' A dialog that shows its pages one at a time, with Back, Next, Finish and Cancel. Pages
    ''' that are not currently relevant are skipped. Context is shared by all pages.
    ''' </summary>
    Public Class Wizard
        Inherits Form

        Private ReadOnly Pages As New List(Of WizardPage)
        Private CurrentIndex As Integer = -1

        Private ReadOnly Header As New Panel()
        Private ReadOnly TitleLabel As New Label()
        Private ReadOnly DescriptionLabel As New Label()
        Private ReadOnly SideImage As New PictureBox()
        Private ReadOnly PageHost As New Panel()
        Private ReadOnly ButtonBar As New Panel()
        Private ReadOnly ProgressLabel As New Label()
        Private ReadOnly BackButton As New Button()
        Private ReadOnly NextButton As New Button()
        Private ReadOnly FinishButton As New Button()
        Private ReadOnly CancelWizardButton As New Button()

        Public Property Context() As Object
        Public Property ShowProgress() As Boolean = True

        Public Property AllowResize() As Boolean
            Get
                Return FormBorderStyle = FormBorderStyle.Sizable
            End Get
            Set(ByVal value As Boolean)
                FormBorderStyle = If(value, FormBorderStyle.Sizable, FormBorderStyle.FixedDialog)
                MaximizeBox = value
            End Set
        End Property

        ''' <summary>Shown beside the first and last pages.</summary>
        Public Property Image() As Image
            Get
                Return SideImage.Image
            End Get
            Set(ByVal value As Image)
                SideImage.Image = value
            End Set
        End Property

        Public Sub New(ByVal Title As String, ByVal Pages As IEnumerable(Of WizardPage))
            Text = Title
            StartPosition = FormStartPosition.CenterScreen
            AllowResize = True
            MinimizeBox = False
            ClientSize = New Size(500, 360)

            TitleLabel.Font = New Font(Font, FontStyle.Bold)
            TitleLabel.SetBounds(12, 8, 470, 18)
            TitleLabel.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
            DescriptionLabel.SetBounds(24, 28, 458, 30)
            DescriptionLabel.Anchor = TitleLabel.Anchor
            ' Panels get the dialog's width first, so that anchored children keep their margins.
            Header.Size = New Size(500, 60)
            Header.Dock = DockStyle.Top
            Header.BackColor = SystemColors.Window
            Header.Controls.AddRange(New Control() {TitleLabel, DescriptionLabel})

            SideImage.Dock = DockStyle.Left
            SideImage.Width = 164
            SideImage.SizeMode = PictureBoxSizeMode.Zoom
            SideImage.Visible = False
            PageHost.Dock = DockStyle.Fill
            PageHost.Padding = New Padding(12)

            ProgressLabel.SetBounds(12, 14, 130, 18)
            BackButton.Text = "< &Back"
            NextButton.Text = "&Next >"
            FinishButton.Text = "&Finish"
            CancelWizardButton.Text = "Cancel"
            Dim x As Integer = 158
            For Each b As Button In New Button() {BackButton, NextButton, FinishButton, CancelWizardButton}
                b.SetBounds(x, 10, 75, 23)
                b.Anchor = AnchorStyles.Right Or AnchorStyles.Bottom
                x += If(b Is NextButton, 87, 81)
            Next
            ButtonBar.Size = New Size(500, 44)
            ButtonBar.Dock = DockStyle.Bottom
            ButtonBar.Controls.AddRange(New Control() {ProgressLabel, BackButton, NextButton, FinishButton, CancelWizardButton})
            CancelButton = CancelWizardButton

            Controls.AddRange(New Control() {PageHost, SideImage, Header, ButtonBar})

            AddHandler BackButton.Click, Sub() Navigate(WizardNavigation.Back)
            AddHandler NextButton.Click, Sub() Navigate(WizardNavigation.Next)
            AddHandler FinishButton.Click, AddressOf FinishClicked
            AddHandler CancelWizardButton.Click, Sub() Close()

            InsertPages(0, Pages)
        End Sub

        Public Sub AppendPage(ByVal Page As WizardPage)
            InsertPages(Me.Pages.Count, New WizardPage() {Page})
        End Sub

        Public Sub InsertPages(ByVal Index As Integer, ByVal NewPages As IEnumerable(Of WizardPage))
            Dim Added As New List(Of WizardPage)(NewPages)
            For Each Page As WizardPage In Added
                Page.Wizard = Me
                AddHandler Page.ReadyToAdvance, AddressOf PageReadyToAdvance
                ' The dialog grows to hold the largest page, header and buttons included.
                ClientSize = New Size(Math.Max(ClientSize.Width, Page.Width + 24), _
                                      Math.Max(ClientSize.Height, Page.Height + Header.Height + ButtonBar.Height + 24))
            Next
            Pages.InsertRange(Index, Added)
            If Index <= CurrentIndex Then CurrentIndex += Added.Count
            UpdateButtons()
        End Sub

        Public Sub RemovePage(ByVal Index As Integer)
            RemovePages(Index, 1)
        End Sub

        Public Sub RemovePages(ByVal Index As Integer, ByVal Count As Integer)
            For Each Page As WizardPage In Pages.GetRange(Index, Count)
                RemoveHandler Page.ReadyToAdvance, AddressOf PageReadyToAdvance
                PageHost.Controls.Remove(Page)
            Next
            Pages.RemoveRange(Index, Count)
            If CurrentIndex >= Index + Count Then
                CurrentIndex -= Count
            ElseIf CurrentIndex >= Index Then
                CurrentIndex = Index - 1
            End If
            UpdateButtons()
        End Sub

        ''' <summary>
        ''' Removes every page after the current one (every page when none is shown yet).
        ''' </summary>
        Public Sub RemoveAllSubsequentPages()
            RemovePages(CurrentIndex + 1, Pages.Count - CurrentIndex - 1)
        End Sub

        ''' <summary>
        ''' Back and Next go to the nearest relevant page that way; Next first validates the
        ''' current page and lets it take its input. Finished goes straight to the last page.
        ''' </summary>
        Public Sub Navigate(ByVal Direction As WizardNavigation)
            Select Case Direction
                Case WizardNavigation.Back
                    For i As Integer = CurrentIndex - 1 To 0 Step -1
                        If Pages(i).IsCurrentlyRelevant() Then
                            ShowPage(i)
                            Exit For
                        End If
                    Next
                Case WizardNavigation.Next
                    If CurrentIndex >= 0 Then
                        If Not Pages(CurrentIndex).RunValidation() Then Return
                        Pages(CurrentIndex).OnPageAdvance()
                    End If
                    For i As Integer = CurrentIndex + 1 To Pages.Count - 1
                        If Pages(i).IsCurrentlyRelevant() Then
                            ShowPage(i)
                            Exit For
                        End If
                    Next
                Case WizardNavigation.Finished
                    If Pages.Count > 0 Then ShowPage(Pages.Count - 1)
            End Select
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            If CurrentIndex < 0 Then Navigate(WizardNavigation.Next)
        End Sub

        Private Sub ShowPage(ByVal Index As Integer)
            Dim Page As WizardPage = Pages(Index)
            CurrentIndex = Index

            PageHost.SuspendLayout()
            PageHost.Controls.Clear()
            Page.Dock = DockStyle.Fill
            PageHost.Controls.Add(Page)
            PageHost.ResumeLayout()

            Dim Exterior As Boolean = Page.Position <> WizardPagePosition.Middle
            SideImage.Visible = Exterior AndAlso SideImage.Image IsNot Nothing
            TitleLabel.Text = Page.Title
            DescriptionLabel.Text = Page.Description
            UpdateButtons()

            Page.OnPageShown()
        End Sub

        Private Sub UpdateButtons()
            Dim Page As WizardPage = If(CurrentIndex >= 0 AndAlso CurrentIndex < Pages.Count, Pages(CurrentIndex), Nothing)
            Dim IsLast As Boolean = CurrentIndex >= Pages.Count - 1
            BackButton.Enabled = Page IsNot Nothing AndAlso CurrentIndex > 0 AndAlso Page.AllowReverseNavigation
            NextButton.Enabled = Page IsNot Nothing AndAlso Not IsLast AndAlso Not Page.AdvancesAutomatically
            FinishButton.Enabled = Page IsNot Nothing AndAlso IsLast AndAlso Not Page.AdvancesAutomatically
            ProgressLabel.Visible = ShowProgress
            ProgressLabel.Text = String.Format("Step {0} of {1}", CurrentIndex + 1, Pages.Count)
            If NextButton.Enabled Then
                AcceptButton = NextButton
            ElseIf FinishButton.Enabled Then
                AcceptButton = FinishButton
            End If
        End Sub

        ''' <summary>
        ''' A page that advances automatically moves on by itself; the last one lets the user finish.
        ''' </summary>
        Private Sub PageReadyToAdvance(ByVal Sender As Object, ByVal e As EventArgs)
            If CurrentIndex < 0 OrElse Pages(CurrentIndex) IsNot Sender Then Return
            If CurrentIndex < Pages.Count - 1 Then
                Navigate(WizardNavigation.Next)
            Else
                FinishButton.Enabled = True
            End If
        End Sub

        Private Sub FinishClicked(ByVal Sender As Object, ByVal e As EventArgs)
            Dim Page As WizardPage = Pages(CurrentIndex)
            If Not Page.RunValidation() Then Return
            Page.OnPageAdvance()
            DialogResult = DialogResult.OK
            Close()
        End Sub

    End Class

End Namespace
