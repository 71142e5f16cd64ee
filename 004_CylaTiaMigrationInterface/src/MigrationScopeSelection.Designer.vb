<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MigrationScopeSelection
    Inherits CylaTia.Forms.WizardPage

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SourcePostoffficesList = New System.Windows.Forms.ListBox()
        Me.RootLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.MigratePostofficeRadioButton = New System.Windows.Forms.RadioButton()
        Me.MigrateServerRadioButton = New System.Windows.Forms.RadioButton()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.LabelSwitchingLayout = New System.Windows.Forms.FlowLayoutPanel()
        Me.LoadingSign = New System.Windows.Forms.Label()
        Me.PostofficesLabel = New System.Windows.Forms.Label()
        Me.Explanation = New System.Windows.Forms.Label()
        Me.ProviderSpecificExplanationMessage = New System.Windows.Forms.Label()
        Me.RootLayout.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.LabelSwitchingLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'SourcePostoffficesList
        '
        Me.SourcePostoffficesList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SourcePostoffficesList.FormattingEnabled = True
        Me.SourcePostoffficesList.Location = New System.Drawing.Point(0, 39)
        Me.SourcePostoffficesList.Name = "SourcePostoffficesList"
        Me.SourcePostoffficesList.Size = New System.Drawing.Size(329, 82)
        Me.SourcePostoffficesList.TabIndex = 0
        Me.SourcePostoffficesList.Visible = False
        '
        'RootLayout
        '
        Me.RootLayout.ColumnCount = 2
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Controls.Add(Me.MigratePostofficeRadioButton, 0, 2)
        Me.RootLayout.Controls.Add(Me.MigrateServerRadioButton, 0, 4)
        Me.RootLayout.Controls.Add(Me.Panel1, 1, 3)
        Me.RootLayout.Controls.Add(Me.Explanation, 0, 0)
        Me.RootLayout.Controls.Add(Me.ProviderSpecificExplanationMessage, 0, 1)
        Me.RootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RootLayout.Location = New System.Drawing.Point(0, 0)
        Me.RootLayout.Name = "RootLayout"
        Me.RootLayout.RowCount = 5
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.RootLayout.Size = New System.Drawing.Size(355, 248)
        Me.RootLayout.TabIndex = 1
        '
        'MigratePostofficeRadioButton
        '
        Me.MigratePostofficeRadioButton.AutoSize = True
        Me.MigratePostofficeRadioButton.Checked = True
        Me.RootLayout.SetColumnSpan(Me.MigratePostofficeRadioButton, 2)
        Me.MigratePostofficeRadioButton.Location = New System.Drawing.Point(3, 74)
        Me.MigratePostofficeRadioButton.Name = "MigratePostofficeRadioButton"
        Me.MigratePostofficeRadioButton.Size = New System.Drawing.Size(187, 17)
        Me.MigratePostofficeRadioButton.TabIndex = 4
        Me.MigratePostofficeRadioButton.TabStop = True
        Me.MigratePostofficeRadioButton.Text = "Migrate a single domain/postoffice"
        Me.MigratePostofficeRadioButton.UseVisualStyleBackColor = True
        '
        'MigrateServerRadioButton
        '
        Me.MigrateServerRadioButton.AutoSize = True
        Me.RootLayout.SetColumnSpan(Me.MigrateServerRadioButton, 2)
        Me.MigrateServerRadioButton.Location = New System.Drawing.Point(3, 228)
        Me.MigrateServerRadioButton.Name = "MigrateServerRadioButton"
        Me.MigrateServerRadioButton.Size = New System.Drawing.Size(302, 17)
        Me.MigrateServerRadioButton.TabIndex = 5
        Me.MigrateServerRadioButton.Text = "Migrate all domains/postoffices from the legacy mail system"
        Me.MigrateServerRadioButton.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.SourcePostoffficesList)
        Me.Panel1.Controls.Add(Me.LabelSwitchingLayout)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(23, 97)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(329, 125)
        Me.Panel1.TabIndex = 6
        '
        'LabelSwitchingLayout
        '
        Me.LabelSwitchingLayout.AutoSize = True
        Me.LabelSwitchingLayout.Controls.Add(Me.LoadingSign)
        Me.LabelSwitchingLayout.Controls.Add(Me.PostofficesLabel)
        Me.LabelSwitchingLayout.Dock = System.Windows.Forms.DockStyle.Top
        Me.LabelSwitchingLayout.Location = New System.Drawing.Point(0, 0)
        Me.LabelSwitchingLayout.Name = "LabelSwitchingLayout"
        Me.LabelSwitchingLayout.Padding = New System.Windows.Forms.Padding(0, 0, 20, 0)
        Me.LabelSwitchingLayout.Size = New System.Drawing.Size(329, 39)
        Me.LabelSwitchingLayout.TabIndex = 3
        '
        'LoadingSign
        '
        Me.LoadingSign.AutoSize = True
        Me.LoadingSign.Location = New System.Drawing.Point(0, 0)
        Me.LoadingSign.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.LoadingSign.Name = "LoadingSign"
        Me.LoadingSign.Size = New System.Drawing.Size(291, 26)
        Me.LoadingSign.TabIndex = 2
        Me.LoadingSign.Text = "Discovering the domains/postoffices which are available for migration..."
        '
        'PostofficesLabel
        '
        Me.PostofficesLabel.AutoSize = True
        Me.PostofficesLabel.Location = New System.Drawing.Point(0, 26)
        Me.PostofficesLabel.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.PostofficesLabel.Name = "PostofficesLabel"
        Me.PostofficesLabel.Size = New System.Drawing.Size(270, 13)
        Me.PostofficesLabel.TabIndex = 1
        Me.PostofficesLabel.Text = "Select the domain/postoffice which you wish to migrate:"
        Me.PostofficesLabel.Visible = False
        '
        'Explanation
        '
        Me.Explanation.AutoSize = True
        Me.RootLayout.SetColumnSpan(Me.Explanation, 2)
        Me.Explanation.Location = New System.Drawing.Point(3, 0)
        Me.Explanation.Name = "Explanation"
        Me.Explanation.Size = New System.Drawing.Size(335, 39)
        Me.Explanation.TabIndex = 7
        Me.Explanation.Text = "CylaTia allows you to either migrate all domains/postoffices from a legacy mai" & _
            "l system or to select which domain/postoffice you wish to migrate. "
        '
        'ProviderSpecificExplanationMessage
        '
        Me.ProviderSpecificExplanationMessage.AutoSize = True
        Me.RootLayout.SetColumnSpan(Me.ProviderSpecificExplanationMessage, 2)
        Me.ProviderSpecificExplanationMessage.Location = New System.Drawing.Point(3, 53)
        Me.ProviderSpecificExplanationMessage.Margin = New System.Windows.Forms.Padding(3, 14, 3, 5)
        Me.ProviderSpecificExplanationMessage.Name = "ProviderSpecificExplanationMessage"
        Me.ProviderSpecificExplanationMessage.Size = New System.Drawing.Size(332, 13)
        Me.ProviderSpecificExplanationMessage.TabIndex = 8
        Me.ProviderSpecificExplanationMessage.Text = "The list below shows the domains detected in the legacy mail system."
        '
        'MigrationScopeSelection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RootLayout)
        Me.Name = "MigrationScopeSelection"
        Me.Size = New System.Drawing.Size(355, 248)
        Me.RootLayout.ResumeLayout(False)
        Me.RootLayout.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.LabelSwitchingLayout.ResumeLayout(False)
        Me.LabelSwitchingLayout.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SourcePostoffficesList As System.Windows.Forms.ListBox
    Friend WithEvents RootLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents PostofficesLabel As System.Windows.Forms.Label
    Friend WithEvents LoadingSign As System.Windows.Forms.Label
    Friend WithEvents LabelSwitchingLayout As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents MigratePostofficeRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents MigrateServerRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Explanation As System.Windows.Forms.Label
    Friend WithEvents ProviderSpecificExplanationMessage As System.Windows.Forms.Label
End Class
