<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ActiveSyncHostHeaderSelection
    Inherits CylaTia.Administration.ActiveSync.ConfigurationWizard.ActiveSyncConfigurationWizardPage

    'UserControl overrides dispose to clean up the component list.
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
        Me.Instructions = New System.Windows.Forms.Label()
        Me.HostNameLabel = New System.Windows.Forms.Label()
        Me.HostNameInput = New System.Windows.Forms.TextBox()
        Me.DomainNameLabel = New System.Windows.Forms.Label()
        Me.RootLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'RootLayout
        '
        Me.RootLayout.ColumnCount = 3
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.RootLayout.Controls.Add(Me.Instructions, 0, 0)
        Me.RootLayout.Controls.Add(Me.HostNameLabel, 0, 2)
        Me.RootLayout.Controls.Add(Me.HostNameInput, 1, 2)
        Me.RootLayout.Controls.Add(Me.DomainNameLabel, 2, 2)
        Me.RootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RootLayout.Location = New System.Drawing.Point(0, 0)
        Me.RootLayout.Name = "RootLayout"
        Me.RootLayout.RowCount = 4
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.Size = New System.Drawing.Size(357, 63)
        Me.RootLayout.TabIndex = 0
        '
        'Instructions
        '
        Me.Instructions.AutoSize = True
        Me.RootLayout.SetColumnSpan(Me.Instructions, 3)
        Me.Instructions.Location = New System.Drawing.Point(3, 0)
        Me.Instructions.Name = "Instructions"
        Me.Instructions.Size = New System.Drawing.Size(284, 13)
        Me.Instructions.TabIndex = 0
        Me.Instructions.Text = "You may choose the host name to be used for ActiveSync."
        '
        'HostNameLabel
        '
        Me.HostNameLabel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.HostNameLabel.AutoSize = True
        Me.HostNameLabel.Location = New System.Drawing.Point(3, 33)
        Me.HostNameLabel.Name = "HostNameLabel"
        Me.HostNameLabel.Size = New System.Drawing.Size(63, 26)
        Me.HostNameLabel.TabIndex = 1
        Me.HostNameLabel.Text = "Host Name:"
        Me.HostNameLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'HostNameInput
        '
        Me.HostNameInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.HostNameInput.Location = New System.Drawing.Point(72, 36)
        Me.HostNameInput.Name = "HostNameInput"
        Me.HostNameInput.Size = New System.Drawing.Size(206, 20)
        Me.HostNameInput.TabIndex = 2
        Me.HostNameInput.Text = "autodiscover"
        '
        'DomainNameLabel
        '
        Me.DomainNameLabel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DomainNameLabel.AutoSize = True
        Me.DomainNameLabel.Location = New System.Drawing.Point(284, 33)
        Me.DomainNameLabel.Name = "DomainNameLabel"
        Me.DomainNameLabel.Size = New System.Drawing.Size(70, 26)
        Me.DomainNameLabel.TabIndex = 3
        Me.DomainNameLabel.Text = ".domainname"
        Me.DomainNameLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ActiveSyncHostHeaderSelection
        '
        Me.Controls.Add(Me.RootLayout)
        Me.Name = "ActiveSyncHostHeaderSelection"
        Me.Size = New System.Drawing.Size(357, 63)
        Me.RootLayout.ResumeLayout(False)
        Me.RootLayout.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RootLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Instructions As System.Windows.Forms.Label
    Friend WithEvents HostNameLabel As System.Windows.Forms.Label
    Friend WithEvents HostNameInput As System.Windows.Forms.TextBox
    Friend WithEvents DomainNameLabel As System.Windows.Forms.Label

End Class
