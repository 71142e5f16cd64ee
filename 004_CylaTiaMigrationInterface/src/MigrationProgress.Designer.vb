<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MigrationProgress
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
        Me.OperationDescription = New System.Windows.Forms.Label()
        Me.OperationProgress = New System.Windows.Forms.ProgressBar()
        Me.RootLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'RootLayout
        '
        Me.RootLayout.ColumnCount = 1
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Controls.Add(Me.OperationDescription, 0, 0)
        Me.RootLayout.Controls.Add(Me.OperationProgress, 0, 1)
        Me.RootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RootLayout.Location = New System.Drawing.Point(0, 0)
        Me.RootLayout.Name = "RootLayout"
        Me.RootLayout.RowCount = 2
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Size = New System.Drawing.Size(212, 44)
        Me.RootLayout.TabIndex = 0
        '
        'OperationDescription
        '
        Me.OperationDescription.AutoSize = True
        Me.OperationDescription.Location = New System.Drawing.Point(3, 0)
        Me.OperationDescription.Name = "OperationDescription"
        Me.OperationDescription.Size = New System.Drawing.Size(109, 13)
        Me.OperationDescription.TabIndex = 0
        Me.OperationDescription.Text = "Operation Description"
        '
        'OperationProgress
        '
        Me.OperationProgress.Dock = System.Windows.Forms.DockStyle.Top
        Me.OperationProgress.Location = New System.Drawing.Point(3, 16)
        Me.OperationProgress.Name = "OperationProgress"
        Me.OperationProgress.Size = New System.Drawing.Size(206, 23)
        Me.OperationProgress.TabIndex = 1
        '
        'MigrationProgress
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RootLayout)
        Me.Name = "MigrationProgress"
        Me.Size = New System.Drawing.Size(212, 44)
        Me.RootLayout.ResumeLayout(False)
        Me.RootLayout.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RootLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OperationDescription As System.Windows.Forms.Label
    Friend WithEvents OperationProgress As System.Windows.Forms.ProgressBar

End Class
