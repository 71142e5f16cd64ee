<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MigrationSourceSelection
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
        Me.MigrationWizardList = New MigrationWizardList
        Me.SuspendLayout()
        '
        'MigrationWizardList
        '
        Me.MigrationWizardList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MigrationWizardList.Location = New System.Drawing.Point(0, 0)
        Me.MigrationWizardList.Name = "MigrationWizardList"
        Me.MigrationWizardList.SelectedWizard = Nothing
        Me.MigrationWizardList.Size = New System.Drawing.Size(400, 350)
        Me.MigrationWizardList.TabIndex = 0
        '
        'MigrationSourceSelection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.MigrationWizardList)
        Me.Name = "MigrationSourceSelection"
        Me.Size = New System.Drawing.Size(400, 350)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MigrationWizardList As MigrationWizardList
End Class
