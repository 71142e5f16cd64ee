<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MigrationWizardList
    Inherits System.Windows.Forms.UserControl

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
        Me.WizardList = New System.Windows.Forms.ListView
        Me.SourceColumn = New System.Windows.Forms.ColumnHeader
        Me.DescriptionColumn = New System.Windows.Forms.ColumnHeader
        Me.RootLayout = New System.Windows.Forms.TableLayoutPanel
        Me.DetailPanel = New System.Windows.Forms.FlowLayoutPanel
        Me.TitleLabel = New System.Windows.Forms.Label
        Me.DescriptionLabel = New System.Windows.Forms.Label
        Me.RootLayout.SuspendLayout()
        Me.DetailPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'WizardList
        '
        Me.WizardList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.SourceColumn, Me.DescriptionColumn})
        Me.WizardList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WizardList.FullRowSelect = True
        Me.WizardList.HideSelection = False
        Me.WizardList.Location = New System.Drawing.Point(3, 3)
        Me.WizardList.MultiSelect = False
        Me.WizardList.Name = "WizardList"
        Me.WizardList.Size = New System.Drawing.Size(489, 232)
        Me.WizardList.TabIndex = 1
        Me.WizardList.TileSize = New System.Drawing.Size(489, 60)
        Me.WizardList.UseCompatibleStateImageBehavior = False
        Me.WizardList.View = System.Windows.Forms.View.Tile
        '
        'SourceColumn
        '
        Me.SourceColumn.Text = "Source"
        Me.SourceColumn.Width = 160
        '
        'DescriptionColumn
        '
        Me.DescriptionColumn.Text = "Description"
        Me.DescriptionColumn.Width = 300
        '
        'RootLayout
        '
        Me.RootLayout.ColumnCount = 1
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.Controls.Add(Me.WizardList, 0, 0)
        Me.RootLayout.Controls.Add(Me.DetailPanel, 0, 1)
        Me.RootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RootLayout.Location = New System.Drawing.Point(0, 0)
        Me.RootLayout.Name = "RootLayout"
        Me.RootLayout.RowCount = 2
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.RootLayout.Size = New System.Drawing.Size(495, 318)
        Me.RootLayout.TabIndex = 2
        '
        'DetailPanel
        '
        Me.DetailPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.DetailPanel.Controls.Add(Me.TitleLabel)
        Me.DetailPanel.Controls.Add(Me.DescriptionLabel)
        Me.DetailPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DetailPanel.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.DetailPanel.Location = New System.Drawing.Point(3, 241)
        Me.DetailPanel.Name = "DetailPanel"
        Me.DetailPanel.Size = New System.Drawing.Size(489, 74)
        Me.DetailPanel.TabIndex = 2
        '
        'TitleLabel
        '
        Me.TitleLabel.AutoSize = True
        Me.TitleLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TitleLabel.Location = New System.Drawing.Point(3, 0)
        Me.TitleLabel.Name = "TitleLabel"
        Me.TitleLabel.Size = New System.Drawing.Size(35, 15)
        Me.TitleLabel.TabIndex = 0
        Me.TitleLabel.Text = "Title"
        Me.TitleLabel.Visible = False
        '
        'DescriptionLabel
        '
        Me.DescriptionLabel.AutoSize = True
        Me.DescriptionLabel.Location = New System.Drawing.Point(3, 15)
        Me.DescriptionLabel.Name = "DescriptionLabel"
        Me.DescriptionLabel.Size = New System.Drawing.Size(60, 13)
        Me.DescriptionLabel.TabIndex = 1
        Me.DescriptionLabel.Text = "Description"
        Me.DescriptionLabel.Visible = False
        '
        'MigrationWizardList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RootLayout)
        Me.Name = "MigrationWizardList"
        Me.Size = New System.Drawing.Size(495, 318)
        Me.RootLayout.ResumeLayout(False)
        Me.DetailPanel.ResumeLayout(False)
        Me.DetailPanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents WizardList As System.Windows.Forms.ListView
    Friend WithEvents SourceColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents DescriptionColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents RootLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents DetailPanel As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents TitleLabel As System.Windows.Forms.Label
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label

End Class
