<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MigrationWizardReport
    Inherits CylaTia.Forms.WizardPage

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MigrationWizardReport))
        Me.ReportMessage = New System.Windows.Forms.Label
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
        Me.PostofficesReport = New System.Windows.Forms.TextBox
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ReportMessage
        '
        Me.ReportMessage.AutoSize = True
        Me.ReportMessage.Location = New System.Drawing.Point(3, 0)
        Me.ReportMessage.Name = "ReportMessage"
        Me.ReportMessage.Size = New System.Drawing.Size(359, 65)
        Me.ReportMessage.TabIndex = 0
        Me.ReportMessage.Text = resources.GetString("ReportMessage.Text")
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.ReportMessage, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.PostofficesReport, 0, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(400, 350)
        Me.TableLayoutPanel1.TabIndex = 1
        '
        'PostofficesReport
        '
        Me.PostofficesReport.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PostofficesReport.Location = New System.Drawing.Point(3, 68)
        Me.PostofficesReport.Multiline = True
        Me.PostofficesReport.Name = "PostofficesReport"
        Me.PostofficesReport.ReadOnly = True
        Me.PostofficesReport.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.PostofficesReport.Size = New System.Drawing.Size(394, 279)
        Me.PostofficesReport.TabIndex = 1
        '
        'MigrationWizardReport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "MigrationWizardReport"
        Me.Size = New System.Drawing.Size(400, 350)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ReportMessage As System.Windows.Forms.Label
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents PostofficesReport As System.Windows.Forms.TextBox
End Class
