<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormTest
    Inherits Telerik.WinControls.UI.RadForm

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
        Me.TrackBar = New Telerik.WinControls.UI.RadTrackBar()
        Me.ProgressBarSys = New Telerik.WinControls.UI.RadProgressBar()
        Me.PercentageProgressBar1 = New UpdateSchemaFromSnapshot.PercentageProgressBar()
        Me.RadPanel = New Telerik.WinControls.UI.RadPanel()
        CType(Me.TrackBar, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ProgressBarSys, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ProgressBarSys.SuspendLayout()
        CType(Me.RadPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TrackBar
        '
        Me.TrackBar.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TrackBar.Location = New System.Drawing.Point(12, 51)
        Me.TrackBar.Maximum = 100.0!
        Me.TrackBar.Name = "TrackBar"
        Me.TrackBar.Size = New System.Drawing.Size(736, 34)
        Me.TrackBar.TabIndex = 1
        '
        'ProgressBarSys
        '
        Me.ProgressBarSys.Controls.Add(Me.RadPanel)
        Me.ProgressBarSys.Location = New System.Drawing.Point(12, 123)
        Me.ProgressBarSys.Name = "ProgressBarSys"
        Me.ProgressBarSys.Size = New System.Drawing.Size(736, 34)
        Me.ProgressBarSys.TabIndex = 2
        '
        'PercentageProgressBar1
        '
        Me.PercentageProgressBar1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PercentageProgressBar1.CustomText = Nothing
        Me.PercentageProgressBar1.DisplayStyle = ProgressBarDisplayText.Percentage
        Me.PercentageProgressBar1.Location = New System.Drawing.Point(12, 12)
        Me.PercentageProgressBar1.Name = "PercentageProgressBar1"
        Me.PercentageProgressBar1.Size = New System.Drawing.Size(736, 24)
        Me.PercentageProgressBar1.TabIndex = 0
        Me.PercentageProgressBar1.WindowsThemesEnabled = True
        '
        'RadPanel
        '
        Me.RadPanel.Location = New System.Drawing.Point(309, 40)
        Me.RadPanel.Name = "RadPanel"
        Me.RadPanel.Size = New System.Drawing.Size(200, 57)
        Me.RadPanel.TabIndex = 3
        '
        'FormTest
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(760, 252)
        Me.Controls.Add(Me.ProgressBarSys)
        Me.Controls.Add(Me.TrackBar)
        Me.Controls.Add(Me.PercentageProgressBar1)
        Me.Name = "FormTest"
        Me.RootElement.ApplyShapeToControl = True
        Me.Text = "FormTest"
        CType(Me.TrackBar, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ProgressBarSys, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ProgressBarSys.ResumeLayout(False)
        CType(Me.RadPanel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PercentageProgressBar1 As PercentageProgressBar
    Private WithEvents TrackBar As Telerik.WinControls.UI.RadTrackBar
    Private WithEvents ProgressBarSys As Telerik.WinControls.UI.RadProgressBar
    Private WithEvents RadPanel As Telerik.WinControls.UI.RadPanel

End Class
