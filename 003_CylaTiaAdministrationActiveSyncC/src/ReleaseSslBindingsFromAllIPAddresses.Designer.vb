<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReleaseSslBindingsFromAllIPAddresses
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ReleaseSslBindingsFromAllIPAddresses))
        Me.RootLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.Instructions = New System.Windows.Forms.Label()
        Me.SitesList = New System.Windows.Forms.ListView()
        Me.RootLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'RootLayout
        '
        Me.RootLayout.ColumnCount = 1
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Controls.Add(Me.Instructions, 0, 0)
        Me.RootLayout.Controls.Add(Me.SitesList, 0, 2)
        Me.RootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RootLayout.Location = New System.Drawing.Point(0, 0)
        Me.RootLayout.Name = "RootLayout"
        Me.RootLayout.RowCount = 3
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Size = New System.Drawing.Size(331, 233)
        Me.RootLayout.TabIndex = 0
        '
        'Instructions
        '
        Me.Instructions.AutoSize = True
        Me.Instructions.Location = New System.Drawing.Point(3, 0)
        Me.Instructions.Name = "Instructions"
        Me.Instructions.Size = New System.Drawing.Size(325, 117)
        Me.Instructions.TabIndex = 0
        Me.Instructions.Text = resources.GetString("Instructions.Text")
        '
        'SitesList
        '
        Me.SitesList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SitesList.HideSelection = False
        Me.SitesList.Location = New System.Drawing.Point(3, 140)
        Me.SitesList.Name = "SitesList"
        Me.SitesList.Size = New System.Drawing.Size(325, 90)
        Me.SitesList.TabIndex = 1
        Me.SitesList.UseCompatibleStateImageBehavior = False
        Me.SitesList.View = System.Windows.Forms.View.List
        '
        'ReleaseSslBindingsFromAllIPAddresses
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RootLayout)
        Me.Name = "ReleaseSslBindingsFromAllIPAddresses"
        Me.Size = New System.Drawing.Size(331, 233)
        Me.RootLayout.ResumeLayout(False)
        Me.RootLayout.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RootLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Instructions As System.Windows.Forms.Label
    Friend WithEvents SitesList As System.Windows.Forms.ListView

End Class
