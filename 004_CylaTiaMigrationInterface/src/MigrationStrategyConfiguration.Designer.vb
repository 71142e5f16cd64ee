<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MigrationStrategyConfiguration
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
        Me.RootLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.StrategyConfiguration = New System.Windows.Forms.PropertyGrid()
        Me.StrategySelection = New System.Windows.Forms.ComboBox()
        Me.StrategySelectionLabel = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ExplanationLabel = New System.Windows.Forms.Label()
        Me.TestButton = New System.Windows.Forms.Button()
        Me.RootLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'RootLayout
        '
        Me.RootLayout.ColumnCount = 2
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.RootLayout.Controls.Add(Me.StrategyConfiguration, 0, 4)
        Me.RootLayout.Controls.Add(Me.StrategySelection, 0, 1)
        Me.RootLayout.Controls.Add(Me.StrategySelectionLabel, 0, 0)
        Me.RootLayout.Controls.Add(Me.Label1, 0, 3)
        Me.RootLayout.Controls.Add(Me.ExplanationLabel, 0, 5)
        Me.RootLayout.Controls.Add(Me.TestButton, 1, 5)
        Me.RootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RootLayout.Location = New System.Drawing.Point(0, 0)
        Me.RootLayout.Name = "RootLayout"
        Me.RootLayout.RowCount = 6
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.RootLayout.Size = New System.Drawing.Size(400, 350)
        Me.RootLayout.TabIndex = 0
        '
        'StrategyConfiguration
        '
        Me.RootLayout.SetColumnSpan(Me.StrategyConfiguration, 2)
        Me.StrategyConfiguration.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StrategyConfiguration.Location = New System.Drawing.Point(3, 130)
        Me.StrategyConfiguration.Name = "StrategyConfiguration"
        Me.StrategyConfiguration.Size = New System.Drawing.Size(394, 188)
        Me.StrategyConfiguration.TabIndex = 2
        '
        'StrategySelection
        '
        Me.RootLayout.SetColumnSpan(Me.StrategySelection, 2)
        Me.StrategySelection.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StrategySelection.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.StrategySelection.FormattingEnabled = True
        Me.StrategySelection.Location = New System.Drawing.Point(3, 33)
        Me.StrategySelection.Name = "StrategySelection"
        Me.StrategySelection.Size = New System.Drawing.Size(394, 21)
        Me.StrategySelection.TabIndex = 1
        '
        'StrategySelectionLabel
        '
        Me.StrategySelectionLabel.AutoSize = True
        Me.RootLayout.SetColumnSpan(Me.StrategySelectionLabel, 2)
        Me.StrategySelectionLabel.Location = New System.Drawing.Point(3, 0)
        Me.StrategySelectionLabel.Name = "StrategySelectionLabel"
        Me.StrategySelectionLabel.Size = New System.Drawing.Size(321, 13)
        Me.StrategySelectionLabel.TabIndex = 3
        Me.StrategySelectionLabel.Text = "Select the strategy with which you wish to migrate mailbox content:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.RootLayout.SetColumnSpan(Me.Label1, 2)
        Me.Label1.Location = New System.Drawing.Point(3, 97)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(206, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Configure your selected migration strategy:"
        '
        'ExplanationLabel
        '
        Me.ExplanationLabel.AutoSize = True
        Me.ExplanationLabel.Location = New System.Drawing.Point(3, 321)
        Me.ExplanationLabel.Name = "ExplanationLabel"
        Me.ExplanationLabel.Size = New System.Drawing.Size(260, 26)
        Me.ExplanationLabel.TabIndex = 5
        Me.ExplanationLabel.Text = "Please see the supporting documentation for detailed explanation of these setting" & _
            "s."
        '
        'TestButton
        '
        Me.TestButton.Location = New System.Drawing.Point(322, 324)
        Me.TestButton.Name = "TestButton"
        Me.TestButton.Size = New System.Drawing.Size(75, 23)
        Me.TestButton.TabIndex = 6
        Me.TestButton.Text = "Test..."
        Me.TestButton.UseVisualStyleBackColor = True
        '
        'MigrationStrategyConfiguration
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RootLayout)
        Me.Name = "MigrationStrategyConfiguration"
        Me.Size = New System.Drawing.Size(400, 350)
        Me.RootLayout.ResumeLayout(False)
        Me.RootLayout.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RootLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents StrategyConfiguration As System.Windows.Forms.PropertyGrid
    Friend WithEvents StrategySelection As System.Windows.Forms.ComboBox
    Friend WithEvents StrategySelectionLabel As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ExplanationLabel As System.Windows.Forms.Label
    Friend WithEvents TestButton As System.Windows.Forms.Button

End Class
