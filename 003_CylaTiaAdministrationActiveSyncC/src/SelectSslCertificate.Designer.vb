<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SelectSslCertificate
    Inherits CylaTia.Administration.ActiveSync.ConfigurationWizard.ActiveSyncConfigurationWizardPage

    'Component overrides dispose to clean up the component list.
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
    Friend WithEvents RootLayout As System.Windows.Forms.TableLayoutPanel

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SelectSslCertificate))
        Me.RootLayout = New System.Windows.Forms.TableLayoutPanel
        Me.Label1 = New System.Windows.Forms.Label
        Me.CertificatesList = New System.Windows.Forms.ListView
        Me.FriendlyNameColumn = New System.Windows.Forms.ColumnHeader
        Me.SubjectColumn = New System.Windows.Forms.ColumnHeader
        Me.IssuerColumn = New System.Windows.Forms.ColumnHeader
        Me.VerfiedColumn = New System.Windows.Forms.ColumnHeader
        Me.ButtonsLayout = New System.Windows.Forms.FlowLayoutPanel
        Me.ImportCertificateButton = New System.Windows.Forms.Button
        Me.CreateSelfSignedCertificateButton = New System.Windows.Forms.Button
        Me.RootLayout.SuspendLayout()
        Me.ButtonsLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'RootLayout
        '
        Me.RootLayout.ColumnCount = 1
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Controls.Add(Me.Label1, 0, 0)
        Me.RootLayout.Controls.Add(Me.CertificatesList, 0, 1)
        Me.RootLayout.Controls.Add(Me.ButtonsLayout, 0, 2)
        Me.RootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RootLayout.Location = New System.Drawing.Point(0, 0)
        Me.RootLayout.Name = "RootLayout"
        Me.RootLayout.RowCount = 3
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.Size = New System.Drawing.Size(437, 346)
        Me.RootLayout.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(420, 65)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = resources.GetString("Label1.Text")
        '
        'CertificatesList
        '
        Me.CertificatesList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.FriendlyNameColumn, Me.SubjectColumn, Me.IssuerColumn, Me.VerfiedColumn})
        Me.CertificatesList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CertificatesList.FullRowSelect = True
        Me.CertificatesList.HideSelection = False
        Me.CertificatesList.Location = New System.Drawing.Point(3, 68)
        Me.CertificatesList.MultiSelect = False
        Me.CertificatesList.Name = "CertificatesList"
        Me.CertificatesList.Size = New System.Drawing.Size(431, 240)
        Me.CertificatesList.TabIndex = 1
        Me.CertificatesList.UseCompatibleStateImageBehavior = False
        Me.CertificatesList.View = System.Windows.Forms.View.Details
        '
        'FriendlyNameColumn
        '
        Me.FriendlyNameColumn.Text = "Name"
        Me.FriendlyNameColumn.Width = 200
        '
        'SubjectColumn
        '
        Me.SubjectColumn.Text = "Subject"
        Me.SubjectColumn.Width = 200
        '
        'IssuerColumn
        '
        Me.IssuerColumn.Text = "Issuer"
        Me.IssuerColumn.Width = 200
        '
        'VerfiedColumn
        '
        Me.VerfiedColumn.Text = "Verified"
        '
        'ButtonsLayout
        '
        Me.ButtonsLayout.AutoSize = True
        Me.ButtonsLayout.Controls.Add(Me.ImportCertificateButton)
        Me.ButtonsLayout.Controls.Add(Me.CreateSelfSignedCertificateButton)
        Me.ButtonsLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ButtonsLayout.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.ButtonsLayout.Location = New System.Drawing.Point(3, 314)
        Me.ButtonsLayout.Name = "ButtonsLayout"
        Me.ButtonsLayout.Size = New System.Drawing.Size(431, 29)
        Me.ButtonsLayout.TabIndex = 2
        '
        'ImportCertificateButton
        '
        Me.ImportCertificateButton.Location = New System.Drawing.Point(248, 3)
        Me.ImportCertificateButton.Name = "ImportCertificateButton"
        Me.ImportCertificateButton.Size = New System.Drawing.Size(180, 23)
        Me.ImportCertificateButton.TabIndex = 0
        Me.ImportCertificateButton.Text = "Import Certificate..."
        Me.ImportCertificateButton.UseVisualStyleBackColor = True
        '
        'CreateSelfSignedCertificateButton
        '
        Me.CreateSelfSignedCertificateButton.Location = New System.Drawing.Point(62, 3)
        Me.CreateSelfSignedCertificateButton.Name = "CreateSelfSignedCertificateButton"
        Me.CreateSelfSignedCertificateButton.Size = New System.Drawing.Size(180, 23)
        Me.CreateSelfSignedCertificateButton.TabIndex = 1
        Me.CreateSelfSignedCertificateButton.Text = "Create Self-Signed Certificate"
        Me.CreateSelfSignedCertificateButton.UseVisualStyleBackColor = True
        '
        'SelectSslCertificate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RootLayout)
        Me.Name = "SelectSslCertificate"
        Me.Size = New System.Drawing.Size(437, 346)
        Me.RootLayout.ResumeLayout(False)
        Me.RootLayout.PerformLayout()
        Me.ButtonsLayout.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents CertificatesList As System.Windows.Forms.ListView
    Friend WithEvents FriendlyNameColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents SubjectColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents IssuerColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents VerfiedColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents ButtonsLayout As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents ImportCertificateButton As System.Windows.Forms.Button
    Friend WithEvents CreateSelfSignedCertificateButton As System.Windows.Forms.Button

End Class
