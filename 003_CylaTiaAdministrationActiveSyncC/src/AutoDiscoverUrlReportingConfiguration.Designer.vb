<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AutoDiscoverUrlReportingConfiguration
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
        Me.ReportSsl = New System.Windows.Forms.CheckBox()
        Me.HostLabel = New System.Windows.Forms.Label()
        Me.ReportedUrlLabel = New System.Windows.Forms.Label()
        Me.ReportedUrl = New System.Windows.Forms.Label()
        Me.HostInput = New System.Windows.Forms.TextBox()
        Me.PortLabel = New System.Windows.Forms.Label()
        Me.PortInput = New System.Windows.Forms.NumericUpDown()
        Me.RootLayout.SuspendLayout()
        CType(Me.PortInput, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RootLayout
        '
        Me.RootLayout.ColumnCount = 2
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Controls.Add(Me.Instructions, 0, 0)
        Me.RootLayout.Controls.Add(Me.ReportSsl, 0, 2)
        Me.RootLayout.Controls.Add(Me.HostLabel, 0, 4)
        Me.RootLayout.Controls.Add(Me.ReportedUrlLabel, 0, 6)
        Me.RootLayout.Controls.Add(Me.ReportedUrl, 0, 8)
        Me.RootLayout.Controls.Add(Me.HostInput, 1, 4)
        Me.RootLayout.Controls.Add(Me.PortLabel, 0, 3)
        Me.RootLayout.Controls.Add(Me.PortInput, 1, 3)
        Me.RootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RootLayout.Location = New System.Drawing.Point(0, 0)
        Me.RootLayout.Name = "RootLayout"
        Me.RootLayout.RowCount = 10
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Size = New System.Drawing.Size(469, 195)
        Me.RootLayout.TabIndex = 0
        '
        'Instructions
        '
        Me.Instructions.AutoSize = True
        Me.RootLayout.SetColumnSpan(Me.Instructions, 2)
        Me.Instructions.Location = New System.Drawing.Point(3, 0)
        Me.Instructions.Name = "Instructions"
        Me.Instructions.Size = New System.Drawing.Size(454, 26)
        Me.Instructions.TabIndex = 0
        Me.Instructions.Text = "AutoDiscover reports the URL on which ActiveSync is served. Verify, and correct if necessary, the configuration for how the ActiveSync URL is determined."
        '
        'ReportSsl
        '
        Me.ReportSsl.AutoSize = True
        Me.RootLayout.SetColumnSpan(Me.ReportSsl, 2)
        Me.ReportSsl.Location = New System.Drawing.Point(3, 49)
        Me.ReportSsl.Name = "ReportSsl"
        Me.ReportSsl.Size = New System.Drawing.Size(81, 17)
        Me.ReportSsl.TabIndex = 1
        Me.ReportSsl.Text = "Report SSL"
        Me.ReportSsl.UseVisualStyleBackColor = True
        '
        'HostLabel
        '
        Me.HostLabel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.HostLabel.AutoSize = True
        Me.HostLabel.Location = New System.Drawing.Point(3, 95)
        Me.HostLabel.Name = "HostLabel"
        Me.HostLabel.Size = New System.Drawing.Size(32, 26)
        Me.HostLabel.TabIndex = 2
        Me.HostLabel.Text = "Host:"
        Me.HostLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ReportedUrlLabel
        '
        Me.ReportedUrlLabel.AutoSize = True
        Me.RootLayout.SetColumnSpan(Me.ReportedUrlLabel, 2)
        Me.ReportedUrlLabel.Location = New System.Drawing.Point(3, 141)
        Me.ReportedUrlLabel.Name = "ReportedUrlLabel"
        Me.ReportedUrlLabel.Size = New System.Drawing.Size(329, 13)
        Me.ReportedUrlLabel.TabIndex = 5
        Me.ReportedUrlLabel.Text = "AutoDiscover will report the following domain for user@domainname:"
        '
        'ReportedUrl
        '
        Me.ReportedUrl.AutoSize = True
        Me.RootLayout.SetColumnSpan(Me.ReportedUrl, 2)
        Me.ReportedUrl.Location = New System.Drawing.Point(20, 174)
        Me.ReportedUrl.Margin = New System.Windows.Forms.Padding(20, 0, 3, 0)
        Me.ReportedUrl.Name = "ReportedUrl"
        Me.ReportedUrl.Size = New System.Drawing.Size(244, 13)
        Me.ReportedUrl.TabIndex = 6
        Me.ReportedUrl.Text = "https://example.com/Microsoft-Server-ActiveSync"
        '
        'HostInput
        '
        Me.HostInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.HostInput.Location = New System.Drawing.Point(41, 98)
        Me.HostInput.Name = "HostInput"
        Me.HostInput.Size = New System.Drawing.Size(425, 20)
        Me.HostInput.TabIndex = 4
        '
        'PortLabel
        '
        Me.PortLabel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PortLabel.AutoSize = True
        Me.PortLabel.Location = New System.Drawing.Point(3, 69)
        Me.PortLabel.Name = "PortLabel"
        Me.PortLabel.Size = New System.Drawing.Size(32, 26)
        Me.PortLabel.TabIndex = 7
        Me.PortLabel.Text = "Port:"
        Me.PortLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PortInput
        '
        Me.PortInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PortInput.Location = New System.Drawing.Point(41, 72)
        Me.PortInput.Maximum = New Decimal(New Integer() {999999, 0, 0, 0})
        Me.PortInput.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.PortInput.Name = "PortInput"
        Me.PortInput.Size = New System.Drawing.Size(425, 20)
        Me.PortInput.TabIndex = 8
        Me.PortInput.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'AutoDiscoverUrlReportingConfiguration
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RootLayout)
        Me.Name = "AutoDiscoverUrlReportingConfiguration"
        Me.Size = New System.Drawing.Size(469, 195)
        Me.RootLayout.ResumeLayout(False)
        Me.RootLayout.PerformLayout()
        CType(Me.PortInput, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RootLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Instructions As System.Windows.Forms.Label
    Friend WithEvents ReportSsl As System.Windows.Forms.CheckBox
    Friend WithEvents HostLabel As System.Windows.Forms.Label
    Friend WithEvents HostInput As System.Windows.Forms.TextBox
    Friend WithEvents ReportedUrlLabel As System.Windows.Forms.Label
    Friend WithEvents ReportedUrl As System.Windows.Forms.Label
    Friend WithEvents PortLabel As System.Windows.Forms.Label
    Friend WithEvents PortInput As System.Windows.Forms.NumericUpDown

End Class
