<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EnvironmentPrerequisitesVerification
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EnvironmentPrerequisitesVerification))
        Me.RootLayout = New System.Windows.Forms.TableLayoutPanel
        Me.Explanation = New System.Windows.Forms.Label
        Me.MissingPrerequisitesList = New System.Windows.Forms.ListView
        Me.PrerequisiteDescriptionColumn = New System.Windows.Forms.ColumnHeader
        Me.IgnorableColumn = New System.Windows.Forms.ColumnHeader
        Me.ImplicationsColumn = New System.Windows.Forms.ColumnHeader
        Me.ContinueInstructions = New System.Windows.Forms.Label
        Me.RootLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'RootLayout
        '
        Me.RootLayout.ColumnCount = 1
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Controls.Add(Me.Explanation, 0, 0)
        Me.RootLayout.Controls.Add(Me.MissingPrerequisitesList, 0, 2)
        Me.RootLayout.Controls.Add(Me.ContinueInstructions, 0, 4)
        Me.RootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RootLayout.Location = New System.Drawing.Point(0, 0)
        Me.RootLayout.Name = "RootLayout"
        Me.RootLayout.RowCount = 5
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.Size = New System.Drawing.Size(545, 390)
        Me.RootLayout.TabIndex = 0
        '
        'Explanation
        '
        Me.Explanation.AutoSize = True
        Me.Explanation.Location = New System.Drawing.Point(3, 0)
        Me.Explanation.Name = "Explanation"
        Me.Explanation.Size = New System.Drawing.Size(520, 26)
        Me.Explanation.TabIndex = 0
        Me.Explanation.Text = "The ActiveSync Configuration Wizard has detected that your environment lacks some" & _
            " of the prerequisites for successful configuration of ActiveSync and AutoDiscover" & _
            ", and has listed the problems below."
        '
        'MissingPrerequisitesList
        '
        Me.MissingPrerequisitesList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.PrerequisiteDescriptionColumn, Me.IgnorableColumn, Me.ImplicationsColumn})
        Me.MissingPrerequisitesList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MissingPrerequisitesList.FullRowSelect = True
        Me.MissingPrerequisitesList.Location = New System.Drawing.Point(3, 49)
        Me.MissingPrerequisitesList.MultiSelect = False
        Me.MissingPrerequisitesList.Name = "MissingPrerequisitesList"
        Me.MissingPrerequisitesList.ShowItemToolTips = True
        Me.MissingPrerequisitesList.Size = New System.Drawing.Size(539, 292)
        Me.MissingPrerequisitesList.TabIndex = 1
        Me.MissingPrerequisitesList.UseCompatibleStateImageBehavior = False
        Me.MissingPrerequisitesList.View = System.Windows.Forms.View.Details
        '
        'PrerequisiteDescriptionColumn
        '
        Me.PrerequisiteDescriptionColumn.Text = "Prerequisite Description"
        Me.PrerequisiteDescriptionColumn.Width = 200
        '
        'IgnorableColumn
        '
        Me.IgnorableColumn.Text = "Ignorable"
        '
        'ImplicationsColumn
        '
        Me.ImplicationsColumn.Text = "Implications"
        Me.ImplicationsColumn.Width = 1200
        '
        'ContinueInstructions
        '
        Me.ContinueInstructions.AutoSize = True
        Me.ContinueInstructions.Location = New System.Drawing.Point(3, 364)
        Me.ContinueInstructions.Name = "ContinueInstructions"
        Me.ContinueInstructions.Size = New System.Drawing.Size(538, 26)
        Me.ContinueInstructions.TabIndex = 2
        Me.ContinueInstructions.Text = resources.GetString("ContinueInstructions.Text")
        '
        'EnvironmentPrerequisitesVerification
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RootLayout)
        Me.Name = "EnvironmentPrerequisitesVerification"
        Me.Size = New System.Drawing.Size(545, 390)
        Me.RootLayout.ResumeLayout(False)
        Me.RootLayout.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RootLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Explanation As System.Windows.Forms.Label
    Friend WithEvents MissingPrerequisitesList As System.Windows.Forms.ListView
    Friend WithEvents PrerequisiteDescriptionColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents ImplicationsColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents ContinueInstructions As System.Windows.Forms.Label
    Friend WithEvents IgnorableColumn As System.Windows.Forms.ColumnHeader

End Class
