Imports CylaTia.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfigureDnsARecord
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
        Me.RootLayout = New System.Windows.Forms.TableLayoutPanel
        Me.Explanation = New System.Windows.Forms.Label
        Me.CreateAutoDiscoverDnsARecordCheckBox = New System.Windows.Forms.CheckBox
        Me.CreateActiveSyncDnsARecordCheckBox = New System.Windows.Forms.CheckBox
        Me.IPAddressInput = New System.Windows.Forms.TextBox
        Me.IPAddressLabel = New System.Windows.Forms.Label
        Me.CreateDnsARecordInstructions = New System.Windows.Forms.Label
        Me.RootLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'RootLayout
        '
        Me.RootLayout.ColumnCount = 2
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Controls.Add(Me.Explanation, 0, 0)
        Me.RootLayout.Controls.Add(Me.CreateAutoDiscoverDnsARecordCheckBox, 0, 4)
        Me.RootLayout.Controls.Add(Me.CreateActiveSyncDnsARecordCheckBox, 0, 2)
        Me.RootLayout.Controls.Add(Me.IPAddressInput, 1, 7)
        Me.RootLayout.Controls.Add(Me.IPAddressLabel, 0, 7)
        Me.RootLayout.Controls.Add(Me.CreateDnsARecordInstructions, 0, 6)
        Me.RootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RootLayout.Location = New System.Drawing.Point(0, 0)
        Me.RootLayout.Name = "RootLayout"
        Me.RootLayout.RowCount = 9
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Size = New System.Drawing.Size(421, 213)
        Me.RootLayout.TabIndex = 0
        '
        'Explanation
        '
        Me.Explanation.AutoSize = True
        Me.RootLayout.SetColumnSpan(Me.Explanation, 2)
        Me.Explanation.Location = New System.Drawing.Point(3, 0)
        Me.Explanation.Name = "Explanation"
        Me.Explanation.Size = New System.Drawing.Size(411, 26)
        Me.Explanation.TabIndex = 0
        Me.Explanation.Text = "Configuring ActiveSync and AutoDiscover requires modifying your DNS configuration" & _
            ". Would you like to create the following DNS A records for this domain?"
        '
        'CreateAutoDiscoverDnsARecordCheckBox
        '
        Me.CreateAutoDiscoverDnsARecordCheckBox.AutoSize = True
        Me.CreateAutoDiscoverDnsARecordCheckBox.Checked = True
        Me.CreateAutoDiscoverDnsARecordCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.RootLayout.SetColumnSpan(Me.CreateAutoDiscoverDnsARecordCheckBox, 2)
        Me.CreateAutoDiscoverDnsARecordCheckBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CreateAutoDiscoverDnsARecordCheckBox.Location = New System.Drawing.Point(3, 92)
        Me.CreateAutoDiscoverDnsARecordCheckBox.Name = "CreateAutoDiscoverDnsARecordCheckBox"
        Me.CreateAutoDiscoverDnsARecordCheckBox.Size = New System.Drawing.Size(189, 17)
        Me.CreateAutoDiscoverDnsARecordCheckBox.TabIndex = 1
        Me.CreateAutoDiscoverDnsARecordCheckBox.Text = "AutoDiscover DNS A Record"
        Me.CreateAutoDiscoverDnsARecordCheckBox.UseVisualStyleBackColor = True
        '
        'CreateActiveSyncDnsARecordCheckBox
        '
        Me.CreateActiveSyncDnsARecordCheckBox.AutoSize = True
        Me.CreateActiveSyncDnsARecordCheckBox.Checked = True
        Me.CreateActiveSyncDnsARecordCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.RootLayout.SetColumnSpan(Me.CreateActiveSyncDnsARecordCheckBox, 2)
        Me.CreateActiveSyncDnsARecordCheckBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CreateActiveSyncDnsARecordCheckBox.Location = New System.Drawing.Point(3, 49)
        Me.CreateActiveSyncDnsARecordCheckBox.Name = "CreateActiveSyncDnsARecordCheckBox"
        Me.CreateActiveSyncDnsARecordCheckBox.Size = New System.Drawing.Size(177, 17)
        Me.CreateActiveSyncDnsARecordCheckBox.TabIndex = 5
        Me.CreateActiveSyncDnsARecordCheckBox.Text = "ActiveSync DNS A Record"
        Me.CreateActiveSyncDnsARecordCheckBox.UseVisualStyleBackColor = True
        '
        'IPAddressInput
        '
        Me.IPAddressInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.IPAddressInput.Location = New System.Drawing.Point(102, 161)
        Me.IPAddressInput.Name = "IPAddressInput"
        Me.IPAddressInput.Size = New System.Drawing.Size(316, 20)
        Me.IPAddressInput.TabIndex = 4
        '
        'IPAddressLabel
        '
        Me.IPAddressLabel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.IPAddressLabel.AutoSize = True
        Me.IPAddressLabel.Location = New System.Drawing.Point(3, 158)
        Me.IPAddressLabel.Name = "IPAddressLabel"
        Me.IPAddressLabel.Size = New System.Drawing.Size(93, 26)
        Me.IPAddressLabel.TabIndex = 3
        Me.IPAddressLabel.Text = "Public IP Address:"
        Me.IPAddressLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CreateDnsARecordInstructions
        '
        Me.CreateDnsARecordInstructions.AutoSize = True
        Me.RootLayout.SetColumnSpan(Me.CreateDnsARecordInstructions, 2)
        Me.CreateDnsARecordInstructions.Location = New System.Drawing.Point(3, 132)
        Me.CreateDnsARecordInstructions.Name = "CreateDnsARecordInstructions"
        Me.CreateDnsARecordInstructions.Size = New System.Drawing.Size(415, 26)
        Me.CreateDnsARecordInstructions.TabIndex = 2
        Me.CreateDnsARecordInstructions.Text = "The ActiveSync Configuration Wizard has attempted to detect a suitable IP address" & _
            " for the DNS A record. Please verify and, if necessary, correct the proposed IP a" & _
            "ddress."
        '
        'ConfigureDnsARecord
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RootLayout)
        Me.Name = "ConfigureDnsARecord"
        Me.Size = New System.Drawing.Size(421, 213)
        Me.RootLayout.ResumeLayout(False)
        Me.RootLayout.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RootLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Explanation As System.Windows.Forms.Label
    Friend WithEvents CreateAutoDiscoverDnsARecordCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents CreateDnsARecordInstructions As System.Windows.Forms.Label
    Friend WithEvents IPAddressLabel As System.Windows.Forms.Label
    Friend WithEvents IPAddressInput As System.Windows.Forms.TextBox
    Friend WithEvents CreateActiveSyncDnsARecordCheckBox As System.Windows.Forms.CheckBox

End Class
