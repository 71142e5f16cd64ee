<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ResolveSitesWithSSLBindingsOnAllInterfaces
    Inherits ActiveSyncConfigurationWizardPage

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ResolveSitesWithSSLBindingsOnAllInterfaces))
        Me.RootLayout = New System.Windows.Forms.TableLayoutPanel
        Me.Explanation = New System.Windows.Forms.Label
        Me.YesRadioButton = New System.Windows.Forms.RadioButton
        Me.SelectExistingSiteInstructions = New System.Windows.Forms.Label
        Me.SitesList = New System.Windows.Forms.ListView
        Me.NoRadioButton = New System.Windows.Forms.RadioButton
        Me.ReleaseBindingsInstructionsLabel = New System.Windows.Forms.Label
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
        Me.RootLayout.Controls.Add(Me.SitesList, 1, 4)
        Me.RootLayout.Controls.Add(Me.NoRadioButton, 0, 6)
        Me.RootLayout.Controls.Add(Me.ReleaseBindingsInstructionsLabel, 1, 7)
        Me.RootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RootLayout.Location = New System.Drawing.Point(0, 0)
        Me.RootLayout.Name = "RootLayout"
        Me.RootLayout.RowCount = 8
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.Size = New System.Drawing.Size(461, 308)
        Me.RootLayout.TabIndex = 0
        '
        'Explanation
        '
        Me.Explanation.AutoSize = True
        Me.RootLayout.SetColumnSpan(Me.Explanation, 2)
        Me.Explanation.Location = New System.Drawing.Point(3, 0)
        Me.Explanation.Name = "Explanation"
        Me.Explanation.Size = New System.Drawing.Size(444, 39)
        Me.Explanation.TabIndex = 0
        Me.Explanation.Text = resources.GetString("Explanation.Text")
        '
        'YesRadioButton
        '
        Me.YesRadioButton.AutoSize = True
        Me.YesRadioButton.Checked = True
        Me.RootLayout.SetColumnSpan(Me.YesRadioButton, 2)
        Me.YesRadioButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.YesRadioButton.Location = New System.Drawing.Point(3, 62)
        Me.YesRadioButton.Name = "YesRadioButton"
        Me.YesRadioButton.Size = New System.Drawing.Size(398, 17)
        Me.YesRadioButton.TabIndex = 1
        Me.YesRadioButton.TabStop = True
        Me.YesRadioButton.Text = "Yes, Use the Following Domain to Answer AutoDiscover Requests"
        Me.YesRadioButton.UseVisualStyleBackColor = True
        '
        'SelectExistingSiteInstructions
        '
        Me.SelectExistingSiteInstructions.AutoSize = True
        Me.SelectExistingSiteInstructions.Location = New System.Drawing.Point(23, 82)
        Me.SelectExistingSiteInstructions.Name = "SelectExistingSiteInstructions"
        Me.SelectExistingSiteInstructions.Size = New System.Drawing.Size(362, 13)
        Me.SelectExistingSiteInstructions.TabIndex = 2
        Me.SelectExistingSiteInstructions.Text = "Select the site on which you wish to install AutoDiscover from the list below."
        '
        'SitesList
        '
        Me.SitesList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SitesList.HideSelection = False
        Me.SitesList.Location = New System.Drawing.Point(23, 98)
        Me.SitesList.MultiSelect = False
        Me.SitesList.Name = "SitesList"
        Me.SitesList.Size = New System.Drawing.Size(435, 138)
        Me.SitesList.TabIndex = 3
        Me.SitesList.UseCompatibleStateImageBehavior = False
        Me.SitesList.View = System.Windows.Forms.View.List
        '
        'NoRadioButton
        '
        Me.NoRadioButton.AutoSize = True
        Me.RootLayout.SetColumnSpan(Me.NoRadioButton, 2)
        Me.NoRadioButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NoRadioButton.Location = New System.Drawing.Point(3, 262)
        Me.NoRadioButton.Name = "NoRadioButton"
        Me.NoRadioButton.Size = New System.Drawing.Size(384, 17)
        Me.NoRadioButton.TabIndex = 4
        Me.NoRadioButton.Text = "No, I Will Manually Reconfigure My Web Server's SSL Bindings"
        Me.NoRadioButton.UseVisualStyleBackColor = True
        '
        'ReleaseBindingsInstructionsLabel
        '
        Me.ReleaseBindingsInstructionsLabel.AutoSize = True
        Me.ReleaseBindingsInstructionsLabel.Location = New System.Drawing.Point(23, 282)
        Me.ReleaseBindingsInstructionsLabel.Name = "ReleaseBindingsInstructionsLabel"
        Me.ReleaseBindingsInstructionsLabel.Size = New System.Drawing.Size(411, 26)
        Me.ReleaseBindingsInstructionsLabel.TabIndex = 5
        Me.ReleaseBindingsInstructionsLabel.Text = "You will need to release an IP address so it may be assigned to an AutoDiscover S" & _
            "SL binding."
        '
        'ResolveSitesWithSSLBindingsOnAllInterfaces
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RootLayout)
        Me.Name = "ResolveSitesWithSSLBindingsOnAllInterfaces"
        Me.Size = New System.Drawing.Size(461, 308)
        Me.RootLayout.ResumeLayout(False)
        Me.RootLayout.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RootLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Explanation As System.Windows.Forms.Label
    Friend WithEvents YesRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents SelectExistingSiteInstructions As System.Windows.Forms.Label
    Friend WithEvents SitesList As System.Windows.Forms.ListView
    Friend WithEvents NoRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents ReleaseBindingsInstructionsLabel As System.Windows.Forms.Label

End Class
