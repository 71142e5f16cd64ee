<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ServiceSelection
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
        Me.Instructions = New System.Windows.Forms.Label
        Me.ConfigureActiveSyncCheckBox = New System.Windows.Forms.CheckBox
        Me.ActiveSyncExplanation = New System.Windows.Forms.Label
        Me.ConfigureAutoDiscoverCheckBox = New System.Windows.Forms.CheckBox
        Me.AutoDiscoverExplanation = New System.Windows.Forms.Label
        Me.RootLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'RootLayout
        '
        Me.RootLayout.ColumnCount = 2
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Controls.Add(Me.Instructions, 0, 0)
        Me.RootLayout.Controls.Add(Me.ConfigureActiveSyncCheckBox, 0, 2)
        Me.RootLayout.Controls.Add(Me.ActiveSyncExplanation, 1, 3)
        Me.RootLayout.Controls.Add(Me.ConfigureAutoDiscoverCheckBox, 0, 5)
        Me.RootLayout.Controls.Add(Me.AutoDiscoverExplanation, 1, 6)
        Me.RootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RootLayout.Location = New System.Drawing.Point(0, 0)
        Me.RootLayout.Name = "RootLayout"
        Me.RootLayout.RowCount = 7
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.Size = New System.Drawing.Size(446, 133)
        Me.RootLayout.TabIndex = 0
        '
        'Instructions
        '
        Me.Instructions.AutoSize = True
        Me.RootLayout.SetColumnSpan(Me.Instructions, 2)
        Me.Instructions.Location = New System.Drawing.Point(3, 0)
        Me.Instructions.Name = "Instructions"
        Me.Instructions.Size = New System.Drawing.Size(396, 13)
        Me.Instructions.TabIndex = 0
        Me.Instructions.Text = "Select the services you wish to configure for this domain from the following opti" & _
            "ons:"
        '
        'ConfigureActiveSyncCheckBox
        '
        Me.ConfigureActiveSyncCheckBox.AutoSize = True
        Me.ConfigureActiveSyncCheckBox.Checked = True
        Me.ConfigureActiveSyncCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.RootLayout.SetColumnSpan(Me.ConfigureActiveSyncCheckBox, 2)
        Me.ConfigureActiveSyncCheckBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ConfigureActiveSyncCheckBox.Location = New System.Drawing.Point(3, 36)
        Me.ConfigureActiveSyncCheckBox.Name = "ConfigureActiveSyncCheckBox"
        Me.ConfigureActiveSyncCheckBox.Size = New System.Drawing.Size(90, 17)
        Me.ConfigureActiveSyncCheckBox.TabIndex = 1
        Me.ConfigureActiveSyncCheckBox.Text = "ActiveSync"
        Me.ConfigureActiveSyncCheckBox.UseVisualStyleBackColor = True
        '
        'ActiveSyncExplanation
        '
        Me.ActiveSyncExplanation.AutoSize = True
        Me.ActiveSyncExplanation.Location = New System.Drawing.Point(23, 56)
        Me.ActiveSyncExplanation.Name = "ActiveSyncExplanation"
        Me.ActiveSyncExplanation.Size = New System.Drawing.Size(309, 13)
        Me.ActiveSyncExplanation.TabIndex = 2
        Me.ActiveSyncExplanation.Text = "This option will configure the ActiveSync service for this domain."
        '
        'ConfigureAutoDiscoverCheckBox
        '
        Me.ConfigureAutoDiscoverCheckBox.AutoSize = True
        Me.ConfigureAutoDiscoverCheckBox.Checked = True
        Me.ConfigureAutoDiscoverCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.RootLayout.SetColumnSpan(Me.ConfigureAutoDiscoverCheckBox, 2)
        Me.ConfigureAutoDiscoverCheckBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ConfigureAutoDiscoverCheckBox.Location = New System.Drawing.Point(3, 92)
        Me.ConfigureAutoDiscoverCheckBox.Name = "ConfigureAutoDiscoverCheckBox"
        Me.ConfigureAutoDiscoverCheckBox.Size = New System.Drawing.Size(102, 17)
        Me.ConfigureAutoDiscoverCheckBox.TabIndex = 3
        Me.ConfigureAutoDiscoverCheckBox.Text = "AutoDiscover"
        Me.ConfigureAutoDiscoverCheckBox.UseVisualStyleBackColor = True
        '
        'AutoDiscoverExplanation
        '
        Me.AutoDiscoverExplanation.AutoSize = True
        Me.AutoDiscoverExplanation.Location = New System.Drawing.Point(23, 112)
        Me.AutoDiscoverExplanation.Name = "AutoDiscoverExplanation"
        Me.AutoDiscoverExplanation.Size = New System.Drawing.Size(319, 13)
        Me.AutoDiscoverExplanation.TabIndex = 4
        Me.AutoDiscoverExplanation.Text = "This option will configure the AutoDiscover service for this domain."
        '
        'ServiceSelection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RootLayout)
        Me.Name = "ServiceSelection"
        Me.Size = New System.Drawing.Size(446, 133)
        Me.RootLayout.ResumeLayout(False)
        Me.RootLayout.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RootLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Instructions As System.Windows.Forms.Label
    Friend WithEvents ConfigureActiveSyncCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ActiveSyncExplanation As System.Windows.Forms.Label
    Friend WithEvents ConfigureAutoDiscoverCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents AutoDiscoverExplanation As System.Windows.Forms.Label

End Class
