<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DomainSelection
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
        Me.RootLayout = New System.Windows.Forms.TableLayoutPanel
        Me.Instructions = New System.Windows.Forms.Label
        Me.DomainsList = New System.Windows.Forms.ListView
        Me.DomainNameColumn = CType(New System.Windows.Forms.ColumnHeader, System.Windows.Forms.ColumnHeader)
        Me.AutoDiscoverColumn = CType(New System.Windows.Forms.ColumnHeader, System.Windows.Forms.ColumnHeader)
        Me.ActiveSyncColumn = CType(New System.Windows.Forms.ColumnHeader, System.Windows.Forms.ColumnHeader)
        Me.RootLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'RootLayout
        '
        Me.RootLayout.ColumnCount = 1
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Controls.Add(Me.Instructions, 0, 0)
        Me.RootLayout.Controls.Add(Me.DomainsList, 0, 1)
        Me.RootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RootLayout.Location = New System.Drawing.Point(0, 0)
        Me.RootLayout.Name = "RootLayout"
        Me.RootLayout.RowCount = 2
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Size = New System.Drawing.Size(440, 304)
        Me.RootLayout.TabIndex = 0
        '
        'Instructions
        '
        Me.Instructions.AutoSize = True
        Me.Instructions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Instructions.Location = New System.Drawing.Point(3, 0)
        Me.Instructions.Name = "Instructions"
        Me.Instructions.Size = New System.Drawing.Size(434, 13)
        Me.Instructions.TabIndex = 0
        Me.Instructions.Text = "Select the domain from the list below for which you wish to configure ActiveSync." & _
            ""
        '
        'DomainsList
        '
        Me.DomainsList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.DomainNameColumn, Me.AutoDiscoverColumn, Me.ActiveSyncColumn})
        Me.DomainsList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DomainsList.FullRowSelect = True
        Me.DomainsList.HideSelection = False
        Me.DomainsList.Location = New System.Drawing.Point(3, 16)
        Me.DomainsList.MultiSelect = False
        Me.DomainsList.Name = "DomainsList"
        Me.DomainsList.Size = New System.Drawing.Size(434, 285)
        Me.DomainsList.TabIndex = 1
        Me.DomainsList.UseCompatibleStateImageBehavior = False
        Me.DomainsList.View = System.Windows.Forms.View.Details
        '
        'DomainNameColumn
        '
        Me.DomainNameColumn.Text = "Domain Name"
        Me.DomainNameColumn.Width = 200
        '
        'AutoDiscoverColumn
        '
        Me.AutoDiscoverColumn.Text = "AutoDiscover"
        Me.AutoDiscoverColumn.Width = 120
        '
        'ActiveSyncColumn
        '
        Me.ActiveSyncColumn.Text = "ActiveSync"
        Me.ActiveSyncColumn.Width = 120
        '
        'DomainSelection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RootLayout)
        Me.Name = "DomainSelection"
        Me.Size = New System.Drawing.Size(440, 304)
        Me.RootLayout.ResumeLayout(False)
        Me.RootLayout.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RootLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Instructions As System.Windows.Forms.Label
    Friend WithEvents DomainsList As System.Windows.Forms.ListView
    Friend WithEvents DomainNameColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents AutoDiscoverColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents ActiveSyncColumn As System.Windows.Forms.ColumnHeader

End Class
