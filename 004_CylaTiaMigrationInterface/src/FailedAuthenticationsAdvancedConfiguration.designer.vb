<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FailedAuthenticationsAdvancedConfiguration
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FailedAuthenticationsAdvancedConfiguration))
        Me.ImmediatelyQueueExistingMailboxesCheckBox = New System.Windows.Forms.CheckBox()
        Me.RootLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.ExplanationLabel = New System.Windows.Forms.Label()
        Me.OmitPostofficeInUsernamesCheckBox = New System.Windows.Forms.CheckBox()
        Me.RootLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'ImmediatelyQueueExistingMailboxesCheckBox
        '
        Me.ImmediatelyQueueExistingMailboxesCheckBox.Location = New System.Drawing.Point(3, 86)
        Me.ImmediatelyQueueExistingMailboxesCheckBox.Name = "ImmediatelyQueueExistingMailboxesCheckBox"
        Me.ImmediatelyQueueExistingMailboxesCheckBox.Size = New System.Drawing.Size(411, 33)
        Me.ImmediatelyQueueExistingMailboxesCheckBox.TabIndex = 0
        Me.ImmediatelyQueueExistingMailboxesCheckBox.Text = "Migrate content for mailboxes which already exist in CylaTia."
        Me.ImmediatelyQueueExistingMailboxesCheckBox.UseVisualStyleBackColor = True
        '
        'RootLayout
        '
        Me.RootLayout.ColumnCount = 1
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Controls.Add(Me.ImmediatelyQueueExistingMailboxesCheckBox, 0, 1)
        Me.RootLayout.Controls.Add(Me.ExplanationLabel, 0, 0)
        Me.RootLayout.Controls.Add(Me.OmitPostofficeInUsernamesCheckBox, 0, 2)
        Me.RootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RootLayout.Location = New System.Drawing.Point(0, 5)
        Me.RootLayout.Name = "RootLayout"
        Me.RootLayout.RowCount = 3
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.Size = New System.Drawing.Size(417, 197)
        Me.RootLayout.TabIndex = 1
        '
        'ExplanationLabel
        '
        Me.ExplanationLabel.AutoSize = True
        Me.ExplanationLabel.Location = New System.Drawing.Point(3, 0)
        Me.ExplanationLabel.Margin = New System.Windows.Forms.Padding(3, 0, 3, 5)
        Me.ExplanationLabel.Name = "ExplanationLabel"
        Me.ExplanationLabel.Size = New System.Drawing.Size(405, 78)
        Me.ExplanationLabel.TabIndex = 1
        Me.ExplanationLabel.Text = resources.GetString("ExplanationLabel.Text")
        '
        'OmitPostofficeInUsernamesCheckBox
        '
        Me.OmitPostofficeInUsernamesCheckBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.OmitPostofficeInUsernamesCheckBox.Location = New System.Drawing.Point(3, 125)
        Me.OmitPostofficeInUsernamesCheckBox.Name = "OmitPostofficeInUsernamesCheckBox"
        Me.OmitPostofficeInUsernamesCheckBox.Size = New System.Drawing.Size(411, 33)
        Me.OmitPostofficeInUsernamesCheckBox.TabIndex = 2
        Me.OmitPostofficeInUsernamesCheckBox.Text = "The legacy system uses only the name of the mailbox as the username for authentica" & _
            "tion"
        Me.OmitPostofficeInUsernamesCheckBox.UseVisualStyleBackColor = True
        '
        'FailedAuthenticationsAdvancedConfiguration
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RootLayout)
        Me.Name = "FailedAuthenticationsAdvancedConfiguration"
        Me.Padding = New System.Windows.Forms.Padding(0, 5, 0, 5)
        Me.Size = New System.Drawing.Size(417, 207)
        Me.RootLayout.ResumeLayout(False)
        Me.RootLayout.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ImmediatelyQueueExistingMailboxesCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents RootLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ExplanationLabel As System.Windows.Forms.Label
    Friend WithEvents OmitPostofficeInUsernamesCheckBox As System.Windows.Forms.CheckBox

End Class
