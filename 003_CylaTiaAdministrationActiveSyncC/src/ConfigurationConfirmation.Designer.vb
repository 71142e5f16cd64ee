<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfigurationConfirmation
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
        Me.DeploymentActionsDisplay = New System.Windows.Forms.TextBox
        Me.Instructions = New System.Windows.Forms.Label
        Me.RootLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'RootLayout
        '
        Me.RootLayout.ColumnCount = 1
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Controls.Add(Me.Explanation, 0, 0)
        Me.RootLayout.Controls.Add(Me.DeploymentActionsDisplay, 0, 2)
        Me.RootLayout.Controls.Add(Me.Instructions, 0, 4)
        Me.RootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RootLayout.Location = New System.Drawing.Point(0, 0)
        Me.RootLayout.Name = "RootLayout"
        Me.RootLayout.RowCount = 5
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.Size = New System.Drawing.Size(374, 304)
        Me.RootLayout.TabIndex = 0
        '
        'Explanation
        '
        Me.Explanation.AutoSize = True
        Me.Explanation.Location = New System.Drawing.Point(3, 0)
        Me.Explanation.Name = "Explanation"
        Me.Explanation.Size = New System.Drawing.Size(350, 39)
        Me.Explanation.TabIndex = 0
        Me.Explanation.Text = "The ActiveSync Configuration Wizard is ready to deploy ActiveSync and AutoDiscove" & _
            "r for the selected domain. The following actions will be performed:"
        '
        'DeploymentActionsDisplay
        '
        Me.DeploymentActionsDisplay.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DeploymentActionsDisplay.Location = New System.Drawing.Point(3, 62)
        Me.DeploymentActionsDisplay.Multiline = True
        Me.DeploymentActionsDisplay.Name = "DeploymentActionsDisplay"
        Me.DeploymentActionsDisplay.ReadOnly = True
        Me.DeploymentActionsDisplay.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.DeploymentActionsDisplay.Size = New System.Drawing.Size(368, 193)
        Me.DeploymentActionsDisplay.TabIndex = 1
        '
        'Instructions
        '
        Me.Instructions.AutoSize = True
        Me.Instructions.Location = New System.Drawing.Point(3, 278)
        Me.Instructions.Name = "Instructions"
        Me.Instructions.Size = New System.Drawing.Size(350, 26)
        Me.Instructions.TabIndex = 2
        Me.Instructions.Text = "Click Next to perform the above deployment operations, Back to change your select" & _
            "ions, or Cancel to abort."
        '
        'ConfigurationConfirmation
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RootLayout)
        Me.Name = "ConfigurationConfirmation"
        Me.Size = New System.Drawing.Size(374, 304)
        Me.RootLayout.ResumeLayout(False)
        Me.RootLayout.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RootLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Explanation As System.Windows.Forms.Label
    Friend WithEvents DeploymentActionsDisplay As System.Windows.Forms.TextBox
    Friend WithEvents Instructions As System.Windows.Forms.Label

End Class
