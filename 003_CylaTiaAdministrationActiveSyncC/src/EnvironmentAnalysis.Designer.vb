<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EnvironmentAnalysis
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
        Me.PleaseWaitLabel = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'PleaseWaitLabel
        '
        Me.PleaseWaitLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PleaseWaitLabel.Location = New System.Drawing.Point(0, 0)
        Me.PleaseWaitLabel.Name = "PleaseWaitLabel"
        Me.PleaseWaitLabel.Size = New System.Drawing.Size(364, 40)
        Me.PleaseWaitLabel.TabIndex = 0
        Me.PleaseWaitLabel.Text = "The ActiveSync Configuration Wizard is analysing the capabilities of your environ" & _
            "ment. This may take a few seconds..."
        '
        'EnvironmentAnalysis
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.PleaseWaitLabel)
        Me.Name = "EnvironmentAnalysis"
        Me.Size = New System.Drawing.Size(364, 40)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PleaseWaitLabel As System.Windows.Forms.Label

End Class
