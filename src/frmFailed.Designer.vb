<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFailed
    Inherits Telerik.WinControls.UI.RadForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFailed))
        Me.btnOK = New Telerik.WinControls.UI.RadButton()
        Me.btnDetails = New Telerik.WinControls.UI.RadButton()
        Me.lbl1 = New Telerik.WinControls.UI.RadLabel()
        Me.lbl2 = New Telerik.WinControls.UI.RadLabel()
        Me.PictureBox = New System.Windows.Forms.PictureBox()
        Me.btnRetry = New Telerik.WinControls.UI.RadButton()
        CType(Me.btnOK, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.btnDetails, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lbl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lbl2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.btnRetry, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(210, 142)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(74, 26)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "&Quit"
        '
        'btnDetails
        '
        Me.btnDetails.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDetails.Location = New System.Drawing.Point(370, 142)
        Me.btnDetails.Name = "btnDetails"
        Me.btnDetails.Size = New System.Drawing.Size(74, 26)
        Me.btnDetails.TabIndex = 4
        Me.btnDetails.Text = "&Details"
        '
        'lbl1
        '
        Me.lbl1.AutoSize = False
        Me.lbl1.Location = New System.Drawing.Point(112, 12)
        Me.lbl1.Name = "lbl1"
        Me.lbl1.Size = New System.Drawing.Size(332, 47)
        Me.lbl1.TabIndex = 0
        Me.lbl1.Text = "The database update has failed. The program you are installing will probably NOT " & _
    "work until this databases update runs successfully."
        '
        'lbl2
        '
        Me.lbl2.AutoSize = False
        Me.lbl2.Location = New System.Drawing.Point(112, 72)
        Me.lbl2.Name = "lbl2"
        Me.lbl2.Size = New System.Drawing.Size(308, 47)
        Me.lbl2.TabIndex = 1
        Me.lbl2.Text = "This failure information has been saved to disk as a support aid. If you would l" & _
    "ike to open it now, click the Details button."
        '
        'PictureBox
        '
        Me.PictureBox.Image = CType(resources.GetObject("PictureBox.Image"), System.Drawing.Image)
        Me.PictureBox.Location = New System.Drawing.Point(12, 12)
        Me.PictureBox.Name = "PictureBox"
        Me.PictureBox.Size = New System.Drawing.Size(78, 78)
        Me.PictureBox.TabIndex = 4
        Me.PictureBox.TabStop = False
        '
        'btnRetry
        '
        Me.btnRetry.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRetry.Location = New System.Drawing.Point(290, 142)
        Me.btnRetry.Name = "btnRetry"
        Me.btnRetry.Size = New System.Drawing.Size(74, 26)
        Me.btnRetry.TabIndex = 3
        Me.btnRetry.Text = "&Retry"
        '
        'frmFailed
        '
        Me.AcceptButton = Me.btnDetails
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(456, 180)
        Me.Controls.Add(Me.btnRetry)
        Me.Controls.Add(Me.PictureBox)
        Me.Controls.Add(Me.lbl2)
        Me.Controls.Add(Me.lbl1)
        Me.Controls.Add(Me.btnDetails)
        Me.Controls.Add(Me.btnOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmFailed"
        Me.RootElement.ApplyShapeToControl = True
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Update Failed"
        Me.TopMost = True
        CType(Me.btnOK, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.btnDetails, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lbl1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lbl2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.btnRetry, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnOK As Telerik.WinControls.UI.RadButton
    Friend WithEvents btnDetails As Telerik.WinControls.UI.RadButton
    Friend WithEvents lbl1 As Telerik.WinControls.UI.RadLabel
    Friend WithEvents lbl2 As Telerik.WinControls.UI.RadLabel
    Friend WithEvents PictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents btnRetry As Telerik.WinControls.UI.RadButton
End Class
