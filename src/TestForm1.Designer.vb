<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TestForm1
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
		Me.TrackBar1 = New Telerik.WinControls.UI.RadTrackBar()
		Me.ProgressBar = New Telerik.WinControls.UI.RadProgressBar()
		Me.PercentageProgressBar1 = New UpdateSchemaFromSnapshot.PercentageProgressBar()
		CType(Me.TrackBar1, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'TrackBar1
		'
		Me.TrackBar1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.TrackBar1.Location = New System.Drawing.Point(12, 125)
		Me.TrackBar1.Maximum = 100.0!
		Me.TrackBar1.Name = "TrackBar1"
		Me.TrackBar1.Size = New System.Drawing.Size(630, 45)
		Me.TrackBar1.TabIndex = 14
		'
		'ProgressBar
		'
		Me.ProgressBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ProgressBar.Location = New System.Drawing.Point(12, 176)
		Me.ProgressBar.Name = "ProgressBar"
		Me.ProgressBar.Size = New System.Drawing.Size(630, 23)
		Me.ProgressBar.TabIndex = 15
		'
		'PercentageProgressBar1
		'
		Me.PercentageProgressBar1.CustomText = Nothing
		Me.PercentageProgressBar1.DisplayStyle = UpdateSchemaFromSnapshot.ProgressBarDisplayText.Percentage
		Me.PercentageProgressBar1.Location = New System.Drawing.Point(12, 22)
		Me.PercentageProgressBar1.Name = "PercentageProgressBar1"
		Me.PercentageProgressBar1.Size = New System.Drawing.Size(630, 25)
		Me.PercentageProgressBar1.TabIndex = 16
		'
		'TestForm1
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(654, 262)
		Me.Controls.Add(Me.PercentageProgressBar1)
		Me.Controls.Add(Me.ProgressBar)
		Me.Controls.Add(Me.TrackBar1)
		Me.Name = "TestForm1"
		Me.Text = "TestForm1"
		CType(Me.TrackBar1, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents TrackBar1 As Telerik.WinControls.UI.RadTrackBar
    Friend WithEvents ProgressBar As Telerik.WinControls.UI.RadProgressBar
	Friend WithEvents PercentageProgressBar1 As UpdateSchemaFromSnapshot.PercentageProgressBar
End Class
