<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SelectEligibleSslSite
    Inherits ActiveSync.ConfigurationWizard.ActiveSyncConfigurationWizardPage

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SelectEligibleSslSite))
        Me.RootLayout = New System.Windows.Forms.TableLayoutPanel
        Me.Explanation = New System.Windows.Forms.Label
        Me.SelectSiteInstructions = New System.Windows.Forms.Label
        Me.YesRadioButton = New System.Windows.Forms.RadioButton
        Me.SitesList = New System.Windows.Forms.ListView
        Me.SiteNameColumn = New System.Windows.Forms.ColumnHeader
        Me.CertificateSubjectColumn = New System.Windows.Forms.ColumnHeader
        Me.InformationColumn = New System.Windows.Forms.ColumnHeader
        Me.NoRadioButton = New System.Windows.Forms.RadioButton
        Me.AlternativeExplanation = New System.Windows.Forms.Label
        Me.ButtonsLayout = New System.Windows.Forms.FlowLayoutPanel
        Me.ShowWarningDetailsButton = New System.Windows.Forms.Button
        Me.RootLayout.SuspendLayout()
        Me.ButtonsLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'RootLayout
        '
        Me.RootLayout.ColumnCount = 2
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Controls.Add(Me.Explanation, 0, 0)
        Me.RootLayout.Controls.Add(Me.SelectSiteInstructions, 1, 3)
        Me.RootLayout.Controls.Add(Me.YesRadioButton, 0, 2)
        Me.RootLayout.Controls.Add(Me.SitesList, 1, 4)
        Me.RootLayout.Controls.Add(Me.NoRadioButton, 0, 7)
        Me.RootLayout.Controls.Add(Me.AlternativeExplanation, 1, 8)
        Me.RootLayout.Controls.Add(Me.ButtonsLayout, 1, 5)
        Me.RootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RootLayout.Location = New System.Drawing.Point(0, 0)
        Me.RootLayout.Name = "RootLayout"
        Me.RootLayout.RowCount = 9
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.Size = New System.Drawing.Size(562, 391)
        Me.RootLayout.TabIndex = 0
        '
        'Explanation
        '
        Me.Explanation.AutoSize = True
        Me.RootLayout.SetColumnSpan(Me.Explanation, 2)
        Me.Explanation.Location = New System.Drawing.Point(3, 0)
        Me.Explanation.Name = "Explanation"
        Me.Explanation.Size = New System.Drawing.Size(523, 39)
        Me.Explanation.TabIndex = 0
        Me.Explanation.Text = resources.GetString("Explanation.Text")
        '
        'SelectSiteInstructions
        '
        Me.SelectSiteInstructions.AutoSize = True
        Me.SelectSiteInstructions.Location = New System.Drawing.Point(23, 82)
        Me.SelectSiteInstructions.Name = "SelectSiteInstructions"
        Me.SelectSiteInstructions.Size = New System.Drawing.Size(334, 13)
        Me.SelectSiteInstructions.TabIndex = 2
        Me.SelectSiteInstructions.Text = "Select a site to serve AutoDiscover for this domain from the list below."
        '
        'YesRadioButton
        '
        Me.YesRadioButton.AutoSize = True
        Me.YesRadioButton.Checked = True
        Me.RootLayout.SetColumnSpan(Me.YesRadioButton, 2)
        Me.YesRadioButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.YesRadioButton.Location = New System.Drawing.Point(3, 62)
        Me.YesRadioButton.Name = "YesRadioButton"
        Me.YesRadioButton.Size = New System.Drawing.Size(253, 17)
        Me.YesRadioButton.TabIndex = 1
        Me.YesRadioButton.TabStop = True
        Me.YesRadioButton.Text = "Yes, Use the Following Eligible SSL Site"
        Me.YesRadioButton.UseVisualStyleBackColor = True
        '
        'SitesList
        '
        Me.SitesList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.SiteNameColumn, Me.CertificateSubjectColumn, Me.InformationColumn})
        Me.SitesList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SitesList.FullRowSelect = True
        Me.SitesList.HideSelection = False
        Me.SitesList.Location = New System.Drawing.Point(23, 98)
        Me.SitesList.MultiSelect = False
        Me.SitesList.Name = "SitesList"
        Me.SitesList.ShowItemToolTips = True
        Me.SitesList.Size = New System.Drawing.Size(536, 173)
        Me.SitesList.TabIndex = 3
        Me.SitesList.UseCompatibleStateImageBehavior = False
        Me.SitesList.View = System.Windows.Forms.View.Details
        '
        'SiteNameColumn
        '
        Me.SiteNameColumn.Text = "Site Name"
        Me.SiteNameColumn.Width = 180
        '
        'CertificateSubjectColumn
        '
        Me.CertificateSubjectColumn.Text = "Certificate Subject"
        Me.CertificateSubjectColumn.Width = 180
        '
        'InformationColumn
        '
        Me.InformationColumn.Text = "Information/Warnings"
        Me.InformationColumn.Width = 300
        '
        'NoRadioButton
        '
        Me.NoRadioButton.AutoSize = True
        Me.RootLayout.SetColumnSpan(Me.NoRadioButton, 2)
        Me.NoRadioButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NoRadioButton.Location = New System.Drawing.Point(3, 332)
        Me.NoRadioButton.Name = "NoRadioButton"
        Me.NoRadioButton.Size = New System.Drawing.Size(272, 17)
        Me.NoRadioButton.TabIndex = 4
        Me.NoRadioButton.Text = "No, Configure AutoDiscover for this Domain"
        Me.NoRadioButton.UseVisualStyleBackColor = True
        '
        'AlternativeExplanation
        '
        Me.AlternativeExplanation.AutoSize = True
        Me.AlternativeExplanation.Location = New System.Drawing.Point(23, 352)
        Me.AlternativeExplanation.Name = "AlternativeExplanation"
        Me.AlternativeExplanation.Size = New System.Drawing.Size(534, 39)
        Me.AlternativeExplanation.TabIndex = 5
        Me.AlternativeExplanation.Text = resources.GetString("AlternativeExplanation.Text")
        '
        'ButtonsLayout
        '
        Me.ButtonsLayout.AutoSize = True
        Me.ButtonsLayout.Controls.Add(Me.ShowWarningDetailsButton)
        Me.ButtonsLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ButtonsLayout.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.ButtonsLayout.Location = New System.Drawing.Point(23, 277)
        Me.ButtonsLayout.Name = "ButtonsLayout"
        Me.ButtonsLayout.Size = New System.Drawing.Size(536, 29)
        Me.ButtonsLayout.TabIndex = 6
        '
        'ShowWarningDetailsButton
        '
        Me.ShowWarningDetailsButton.Location = New System.Drawing.Point(433, 3)
        Me.ShowWarningDetailsButton.Name = "ShowWarningDetailsButton"
        Me.ShowWarningDetailsButton.Size = New System.Drawing.Size(100, 23)
        Me.ShowWarningDetailsButton.TabIndex = 0
        Me.ShowWarningDetailsButton.Text = "Warning Details..."
        Me.ShowWarningDetailsButton.UseVisualStyleBackColor = True
        '
        'SelectEligibleSslSite
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RootLayout)
        Me.Name = "SelectEligibleSslSite"
        Me.Size = New System.Drawing.Size(562, 391)
        Me.RootLayout.ResumeLayout(False)
        Me.RootLayout.PerformLayout()
        Me.ButtonsLayout.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RootLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Explanation As System.Windows.Forms.Label
    Friend WithEvents YesRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents SelectSiteInstructions As System.Windows.Forms.Label
    Friend WithEvents SitesList As System.Windows.Forms.ListView
    Friend WithEvents NoRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents AlternativeExplanation As System.Windows.Forms.Label
    Friend WithEvents SiteNameColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents CertificateSubjectColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents InformationColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents ButtonsLayout As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents ShowWarningDetailsButton As System.Windows.Forms.Button

End Class
