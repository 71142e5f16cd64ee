<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExistingSiteSelection
    Inherits CylaTia.Administration.ActiveSync.ConfigurationWizard.ActiveSyncConfigurationWizardPage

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
        Me.RootLayout = New System.Windows.Forms.TableLayoutPanel
        Me.Explanation = New System.Windows.Forms.Label
        Me.YesRadioButton = New System.Windows.Forms.RadioButton
        Me.SelectExistingSiteInstructions = New System.Windows.Forms.Label
        Me.ShowOnlySecureSitesCheckBox = New System.Windows.Forms.CheckBox
        Me.SitesList = New System.Windows.Forms.ListView
        Me.NameColumn = CType(New System.Windows.Forms.ColumnHeader, System.Windows.Forms.ColumnHeader)
        Me.SecureHostColumn = CType(New System.Windows.Forms.ColumnHeader, System.Windows.Forms.ColumnHeader)
        Me.NoRadioButton = New System.Windows.Forms.RadioButton
        Me.AlternativeConfigurationExplanation = New System.Windows.Forms.Label
        Me.NoSecureSitesWarning = New System.Windows.Forms.Label
        Me.RootLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'RootLayout
        '
        Me.RootLayout.ColumnCount = 2
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Controls.Add(Me.Explanation, 0, 0)
        Me.RootLayout.Controls.Add(Me.YesRadioButton, 0, 2)
        Me.RootLayout.Controls.Add(Me.SelectExistingSiteInstructions, 1, 3)
        Me.RootLayout.Controls.Add(Me.ShowOnlySecureSitesCheckBox, 1, 4)
        Me.RootLayout.Controls.Add(Me.SitesList, 1, 6)
        Me.RootLayout.Controls.Add(Me.NoRadioButton, 0, 8)
        Me.RootLayout.Controls.Add(Me.AlternativeConfigurationExplanation, 1, 9)
        Me.RootLayout.Controls.Add(Me.NoSecureSitesWarning, 1, 5)
        Me.RootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RootLayout.Location = New System.Drawing.Point(0, 0)
        Me.RootLayout.Name = "RootLayout"
        Me.RootLayout.RowCount = 10
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.Size = New System.Drawing.Size(419, 318)
        Me.RootLayout.TabIndex = 0
        '
        'Explanation
        '
        Me.Explanation.AutoSize = True
        Me.RootLayout.SetColumnSpan(Me.Explanation, 2)
        Me.Explanation.Location = New System.Drawing.Point(3, 0)
        Me.Explanation.Name = "Explanation"
        Me.Explanation.Size = New System.Drawing.Size(401, 26)
        Me.Explanation.TabIndex = 0
        Me.Explanation.Text = "ActiveSync can be deployed to an existing site as an application. Would you like " & _
            "to use an existing site for ActiveSync?"
        '
        'YesRadioButton
        '
        Me.YesRadioButton.AutoSize = True
        Me.YesRadioButton.Checked = True
        Me.RootLayout.SetColumnSpan(Me.YesRadioButton, 2)
        Me.YesRadioButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.YesRadioButton.Location = New System.Drawing.Point(3, 49)
        Me.YesRadioButton.Name = "YesRadioButton"
        Me.YesRadioButton.Size = New System.Drawing.Size(286, 17)
        Me.YesRadioButton.TabIndex = 1
        Me.YesRadioButton.TabStop = True
        Me.YesRadioButton.Text = "Yes, Configure ActiveSync on an Existing Site"
        Me.YesRadioButton.UseVisualStyleBackColor = True
        '
        'SelectExistingSiteInstructions
        '
        Me.SelectExistingSiteInstructions.AutoSize = True
        Me.SelectExistingSiteInstructions.Location = New System.Drawing.Point(23, 69)
        Me.SelectExistingSiteInstructions.Name = "SelectExistingSiteInstructions"
        Me.SelectExistingSiteInstructions.Size = New System.Drawing.Size(312, 13)
        Me.SelectExistingSiteInstructions.TabIndex = 2
        Me.SelectExistingSiteInstructions.Text = "Select the site you wish to use for ActiveSync from the list below."
        '
        'ShowOnlySecureSitesCheckBox
        '
        Me.ShowOnlySecureSitesCheckBox.AutoSize = True
        Me.ShowOnlySecureSitesCheckBox.Checked = True
        Me.ShowOnlySecureSitesCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ShowOnlySecureSitesCheckBox.Location = New System.Drawing.Point(23, 85)
        Me.ShowOnlySecureSitesCheckBox.Name = "ShowOnlySecureSitesCheckBox"
        Me.ShowOnlySecureSitesCheckBox.Size = New System.Drawing.Size(262, 17)
        Me.ShowOnlySecureSitesCheckBox.TabIndex = 3
        Me.ShowOnlySecureSitesCheckBox.Text = "Show Only Secure Sites (Strongly Recommended)"
        Me.ShowOnlySecureSitesCheckBox.UseVisualStyleBackColor = True
        '
        'SitesList
        '
        Me.SitesList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.NameColumn, Me.SecureHostColumn})
        Me.SitesList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SitesList.FullRowSelect = True
        Me.SitesList.HideSelection = False
        Me.SitesList.Location = New System.Drawing.Point(23, 147)
        Me.SitesList.MultiSelect = False
        Me.SitesList.Name = "SitesList"
        Me.SitesList.Size = New System.Drawing.Size(393, 112)
        Me.SitesList.TabIndex = 4
        Me.SitesList.UseCompatibleStateImageBehavior = False
        Me.SitesList.View = System.Windows.Forms.View.Details
        '
        'NameColumn
        '
        Me.NameColumn.Text = "Name"
        Me.NameColumn.Width = 150
        '
        'SecureHostColumn
        '
        Me.SecureHostColumn.Text = "Secure Host"
        Me.SecureHostColumn.Width = 150
        '
        'NoRadioButton
        '
        Me.NoRadioButton.AutoSize = True
        Me.RootLayout.SetColumnSpan(Me.NoRadioButton, 2)
        Me.NoRadioButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NoRadioButton.Location = New System.Drawing.Point(3, 285)
        Me.NoRadioButton.Name = "NoRadioButton"
        Me.NoRadioButton.Size = New System.Drawing.Size(260, 17)
        Me.NoRadioButton.TabIndex = 5
        Me.NoRadioButton.TabStop = True
        Me.NoRadioButton.Text = "No, Configure ActiveSync for this Domain"
        Me.NoRadioButton.UseVisualStyleBackColor = True
        '
        'AlternativeConfigurationExplanation
        '
        Me.AlternativeConfigurationExplanation.AutoSize = True
        Me.AlternativeConfigurationExplanation.Location = New System.Drawing.Point(23, 305)
        Me.AlternativeConfigurationExplanation.Name = "AlternativeConfigurationExplanation"
        Me.AlternativeConfigurationExplanation.Size = New System.Drawing.Size(270, 13)
        Me.AlternativeConfigurationExplanation.TabIndex = 6
        Me.AlternativeConfigurationExplanation.Text = "This will involve entering the host to use for ActiveSync."
        '
        'NoSecureSitesWarning
        '
        Me.NoSecureSitesWarning.AutoSize = True
        Me.NoSecureSitesWarning.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.NoSecureSitesWarning.Location = New System.Drawing.Point(23, 105)
        Me.NoSecureSitesWarning.Name = "NoSecureSitesWarning"
        Me.NoSecureSitesWarning.Size = New System.Drawing.Size(392, 39)
        Me.NoSecureSitesWarning.TabIndex = 7
        Me.NoSecureSitesWarning.Text = "Warning: The ActiveSync Configuration Wizard detected no eligible sites with SSL " & _
            "support. You can use the checkbox above to select an insecure site, but this is " & _
            "strongly advised against."
        '
        'ExistingSiteSelection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RootLayout)
        Me.Name = "ExistingSiteSelection"
        Me.Size = New System.Drawing.Size(419, 318)
        Me.RootLayout.ResumeLayout(False)
        Me.RootLayout.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RootLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Explanation As System.Windows.Forms.Label
    Friend WithEvents YesRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents SelectExistingSiteInstructions As System.Windows.Forms.Label
    Friend WithEvents ShowOnlySecureSitesCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents SitesList As System.Windows.Forms.ListView
    Friend WithEvents NoRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents NameColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents SecureHostColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents AlternativeConfigurationExplanation As System.Windows.Forms.Label
    Friend WithEvents NoSecureSitesWarning As System.Windows.Forms.Label

End Class
