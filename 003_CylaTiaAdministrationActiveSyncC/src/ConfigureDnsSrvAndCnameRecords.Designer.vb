<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfigureDnsSrvAndCnameRecords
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ConfigureDnsSrvAndCnameRecords))
        Me.RootLayout = New System.Windows.Forms.TableLayoutPanel
        Me.Explanation = New System.Windows.Forms.Label
        Me.CreateDnsSrvRecordCheckBox = New System.Windows.Forms.CheckBox
        Me.CreateDnsCnameRecordCheckBox = New System.Windows.Forms.CheckBox
        Me.CnameExplanation = New System.Windows.Forms.Label
        Me.SrvExplanation = New System.Windows.Forms.Label
        Me.RootLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'RootLayout
        '
        Me.RootLayout.ColumnCount = 2
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Controls.Add(Me.Explanation, 0, 0)
        Me.RootLayout.Controls.Add(Me.CreateDnsCnameRecordCheckBox, 0, 5)
        Me.RootLayout.Controls.Add(Me.CreateDnsSrvRecordCheckBox, 0, 2)
        Me.RootLayout.Controls.Add(Me.SrvExplanation, 1, 3)
        Me.RootLayout.Controls.Add(Me.CnameExplanation, 1, 6)
        Me.RootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RootLayout.Location = New System.Drawing.Point(0, 0)
        Me.RootLayout.Name = "RootLayout"
        Me.RootLayout.RowCount = 8
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Size = New System.Drawing.Size(424, 263)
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
        Me.Explanation.Text = "Configuring ActiveSync and AutoDiscover requires modifying your DNS configuratio" & _
            "n. Would you like to create the following DNS records?"
        '
        'CreateDnsSrvRecordCheckBox
        '
        Me.CreateDnsSrvRecordCheckBox.AutoSize = True
        Me.CreateDnsSrvRecordCheckBox.Checked = True
        Me.CreateDnsSrvRecordCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.RootLayout.SetColumnSpan(Me.CreateDnsSrvRecordCheckBox, 2)
        Me.CreateDnsSrvRecordCheckBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CreateDnsSrvRecordCheckBox.Location = New System.Drawing.Point(3, 49)
        Me.CreateDnsSrvRecordCheckBox.Name = "CreateDnsSrvRecordCheckBox"
        Me.CreateDnsSrvRecordCheckBox.Size = New System.Drawing.Size(167, 17)
        Me.CreateDnsSrvRecordCheckBox.TabIndex = 1
        Me.CreateDnsSrvRecordCheckBox.Text = "Create DNS SRV Record"
        Me.CreateDnsSrvRecordCheckBox.UseVisualStyleBackColor = True
        '
        'CreateDnsCnameRecordCheckBox
        '
        Me.CreateDnsCnameRecordCheckBox.AutoSize = True
        Me.CreateDnsCnameRecordCheckBox.Checked = True
        Me.CreateDnsCnameRecordCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.RootLayout.SetColumnSpan(Me.CreateDnsCnameRecordCheckBox, 2)
        Me.CreateDnsCnameRecordCheckBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CreateDnsCnameRecordCheckBox.Location = New System.Drawing.Point(3, 118)
        Me.CreateDnsCnameRecordCheckBox.Name = "CreateDnsCnameRecordCheckBox"
        Me.CreateDnsCnameRecordCheckBox.Size = New System.Drawing.Size(185, 17)
        Me.CreateDnsCnameRecordCheckBox.TabIndex = 2
        Me.CreateDnsCnameRecordCheckBox.Text = "Create DNS CNAME Record"
        Me.CreateDnsCnameRecordCheckBox.UseVisualStyleBackColor = True
        '
        'CnameExplanation
        '
        Me.CnameExplanation.AutoSize = True
        Me.CnameExplanation.Location = New System.Drawing.Point(23, 138)
        Me.CnameExplanation.Name = "CnameExplanation"
        Me.CnameExplanation.Size = New System.Drawing.Size(384, 78)
        Me.CnameExplanation.TabIndex = 4
        Me.CnameExplanation.Text = resources.GetString("CnameExplanation.Text")
        '
        'SrvExplanation
        '
        Me.SrvExplanation.AutoSize = True
        Me.SrvExplanation.Location = New System.Drawing.Point(23, 69)
        Me.SrvExplanation.Name = "SrvExplanation"
        Me.SrvExplanation.Size = New System.Drawing.Size(359, 26)
        Me.SrvExplanation.TabIndex = 5
        Me.SrvExplanation.Text = "An SRV record will allow clients to query DNS to determine where to direct AutoD" & _
            "iscover requests."
        '
        'ConfigureDnsSrvAndCnameRecords
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RootLayout)
        Me.Name = "ConfigureDnsSrvAndCnameRecords"
        Me.Size = New System.Drawing.Size(424, 263)
        Me.RootLayout.ResumeLayout(False)
        Me.RootLayout.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RootLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Explanation As System.Windows.Forms.Label
    Friend WithEvents CreateDnsSrvRecordCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents CreateDnsCnameRecordCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents CnameExplanation As System.Windows.Forms.Label
    Friend WithEvents SrvExplanation As System.Windows.Forms.Label

End Class
