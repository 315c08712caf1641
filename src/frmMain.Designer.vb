<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.components = New System.ComponentModel.Container()
        Me.rtxtStatus = New Telerik.WinControls.UI.RadRichTextEditor()
        Me.tmrLoad = New System.Windows.Forms.Timer(Me.components)
        Me.TopImagePanel = New Telerik.WinControls.UI.RadPanel()
        Me.lblUpdatingDatabase = New Telerik.WinControls.UI.RadLabel()
        Me.lblVersion = New Telerik.WinControls.UI.RadLabel()
        Me.lblCompletionCaption = New Telerik.WinControls.UI.RadLabel()
        Me.pnlBackup = New Telerik.WinControls.UI.RadPanel()
        Me.picBackupImage = New System.Windows.Forms.PictureBox()
        Me.lblBackingUpDatabase = New Telerik.WinControls.UI.RadLabel()
        Me.pgrBackup = New Telerik.WinControls.UI.RadProgressBar()
        Me.btnCancelBackup = New Telerik.WinControls.UI.RadButton()
        Me.tmrUI = New System.Windows.Forms.Timer(Me.components)
        Me.lblCurrent = New Telerik.WinControls.UI.RadLabel()
        Me.btnCancel = New Telerik.WinControls.UI.RadButton()
        Me.ProgressBar = New Telerik.WinControls.UI.RadProgressBar()
        Me.picGreenTick = New System.Windows.Forms.PictureBox()
        Me.rtxtHidden = New Telerik.WinControls.UI.RadRichTextEditor()
        CType(Me.rtxtStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TopImagePanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TopImagePanel.SuspendLayout()
        CType(Me.lblUpdatingDatabase, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblVersion, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblCompletionCaption, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pnlBackup, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlBackup.SuspendLayout()
        CType(Me.picBackupImage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblBackingUpDatabase, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pgrBackup, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.btnCancelBackup, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblCurrent, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.btnCancel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ProgressBar, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picGreenTick, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rtxtHidden, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'rtxtStatus
        '
        Me.rtxtStatus.Location = New System.Drawing.Point(12, 92)
        Me.rtxtStatus.Name = "rtxtStatus"
        Me.rtxtStatus.Size = New System.Drawing.Size(616, 236)
        Me.rtxtStatus.TabIndex = 1
        '
        'tmrLoad
        '
        Me.tmrLoad.Enabled = True
        Me.tmrLoad.Interval = 500
        '
        'TopImagePanel
        '
        Me.TopImagePanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.TopImagePanel.Controls.Add(Me.lblUpdatingDatabase)
        Me.TopImagePanel.Controls.Add(Me.lblVersion)
        Me.TopImagePanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.TopImagePanel.Location = New System.Drawing.Point(0, 0)
        Me.TopImagePanel.Name = "TopImagePanel"
        Me.TopImagePanel.Size = New System.Drawing.Size(640, 80)
        Me.TopImagePanel.TabIndex = 0
        '
        'lblUpdatingDatabase
        '
        Me.lblUpdatingDatabase.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Bold)
        Me.lblUpdatingDatabase.Location = New System.Drawing.Point(12, 20)
        Me.lblUpdatingDatabase.Name = "lblUpdatingDatabase"
        Me.lblUpdatingDatabase.Size = New System.Drawing.Size(480, 30)
        Me.lblUpdatingDatabase.TabIndex = 0
        Me.lblUpdatingDatabase.Text = "Updating Database"
        '
        'lblVersion
        '
        Me.lblVersion.Location = New System.Drawing.Point(12, 56)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(200, 18)
        Me.lblVersion.TabIndex = 1
        '
        'lblCompletionCaption
        '
        Me.lblCompletionCaption.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold)
        Me.lblCompletionCaption.Location = New System.Drawing.Point(50, 344)
        Me.lblCompletionCaption.Name = "lblCompletionCaption"
        Me.lblCompletionCaption.Size = New System.Drawing.Size(480, 20)
        Me.lblCompletionCaption.TabIndex = 4
        '
        'pnlBackup
        '
        Me.pnlBackup.Controls.Add(Me.picBackupImage)
        Me.pnlBackup.Controls.Add(Me.lblBackingUpDatabase)
        Me.pnlBackup.Controls.Add(Me.pgrBackup)
        Me.pnlBackup.Controls.Add(Me.btnCancelBackup)
        Me.pnlBackup.Location = New System.Drawing.Point(120, 130)
        Me.pnlBackup.Name = "pnlBackup"
        Me.pnlBackup.Size = New System.Drawing.Size(400, 140)
        Me.pnlBackup.TabIndex = 7
        Me.pnlBackup.Visible = False
        '
        'picBackupImage
        '
        Me.picBackupImage.Image = Global.UpdateSchemaFromSnapshot.My.Resources.Resources.backup
        Me.picBackupImage.Location = New System.Drawing.Point(12, 12)
        Me.picBackupImage.Name = "picBackupImage"
        Me.picBackupImage.Size = New System.Drawing.Size(48, 48)
        Me.picBackupImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picBackupImage.TabIndex = 0
        Me.picBackupImage.TabStop = False
        '
        'lblBackingUpDatabase
        '
        Me.lblBackingUpDatabase.Location = New System.Drawing.Point(72, 24)
        Me.lblBackingUpDatabase.Name = "lblBackingUpDatabase"
        Me.lblBackingUpDatabase.Size = New System.Drawing.Size(316, 18)
        Me.lblBackingUpDatabase.TabIndex = 1
        '
        'pgrBackup
        '
        Me.pgrBackup.Location = New System.Drawing.Point(12, 72)
        Me.pgrBackup.Name = "pgrBackup"
        Me.pgrBackup.Size = New System.Drawing.Size(376, 24)
        Me.pgrBackup.TabIndex = 2
        '
        'btnCancelBackup
        '
        Me.btnCancelBackup.Location = New System.Drawing.Point(298, 106)
        Me.btnCancelBackup.Name = "btnCancelBackup"
        Me.btnCancelBackup.Size = New System.Drawing.Size(90, 24)
        Me.btnCancelBackup.TabIndex = 3
        Me.btnCancelBackup.Text = "Cancel"
        '
        'tmrUI
        '
        Me.tmrUI.Enabled = True
        Me.tmrUI.Interval = 100
        '
        'lblCurrent
        '
        Me.lblCurrent.Location = New System.Drawing.Point(12, 338)
        Me.lblCurrent.Name = "lblCurrent"
        Me.lblCurrent.Size = New System.Drawing.Size(616, 18)
        Me.lblCurrent.TabIndex = 2
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(538, 370)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(90, 24)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "Cancel"
        '
        'ProgressBar
        '
        Me.ProgressBar.Location = New System.Drawing.Point(12, 370)
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(516, 24)
        Me.ProgressBar.TabIndex = 5
        '
        'picGreenTick
        '
        Me.picGreenTick.Image = Global.UpdateSchemaFromSnapshot.My.Resources.Resources.green_tick
        Me.picGreenTick.Location = New System.Drawing.Point(12, 338)
        Me.picGreenTick.Name = "picGreenTick"
        Me.picGreenTick.Size = New System.Drawing.Size(32, 32)
        Me.picGreenTick.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picGreenTick.TabIndex = 3
        Me.picGreenTick.TabStop = False
        '
        'rtxtHidden
        '
        Me.rtxtHidden.Location = New System.Drawing.Point(12, 92)
        Me.rtxtHidden.Name = "rtxtHidden"
        Me.rtxtHidden.Size = New System.Drawing.Size(616, 236)
        Me.rtxtHidden.TabIndex = 8
        Me.rtxtHidden.Visible = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(640, 406)
        Me.Controls.Add(Me.pnlBackup)
        Me.Controls.Add(Me.rtxtStatus)
        Me.Controls.Add(Me.rtxtHidden)
        Me.Controls.Add(Me.lblCompletionCaption)
        Me.Controls.Add(Me.picGreenTick)
        Me.Controls.Add(Me.lblCurrent)
        Me.Controls.Add(Me.ProgressBar)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.TopImagePanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = Global.UpdateSchemaFromSnapshot.My.Resources.Resources.SQL
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Database Update"
        CType(Me.rtxtStatus, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TopImagePanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TopImagePanel.ResumeLayout(False)
        CType(Me.lblUpdatingDatabase, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblVersion, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblCompletionCaption, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pnlBackup, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlBackup.ResumeLayout(False)
        CType(Me.picBackupImage, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblBackingUpDatabase, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pgrBackup, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.btnCancelBackup, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblCurrent, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.btnCancel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ProgressBar, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picGreenTick, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rtxtHidden, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents rtxtStatus As Telerik.WinControls.UI.RadRichTextEditor
    Friend WithEvents tmrLoad As System.Windows.Forms.Timer
    Friend WithEvents TopImagePanel As Telerik.WinControls.UI.RadPanel
    Friend WithEvents lblUpdatingDatabase As Telerik.WinControls.UI.RadLabel
    Friend WithEvents lblCompletionCaption As Telerik.WinControls.UI.RadLabel
    Friend WithEvents lblVersion As Telerik.WinControls.UI.RadLabel
    Friend WithEvents pnlBackup As Telerik.WinControls.UI.RadPanel
    Friend WithEvents lblBackingUpDatabase As Telerik.WinControls.UI.RadLabel
    Private WithEvents tmrUI As System.Windows.Forms.Timer
    Private WithEvents pgrBackup As Telerik.WinControls.UI.RadProgressBar
    Friend WithEvents btnCancelBackup As Telerik.WinControls.UI.RadButton
    Friend WithEvents lblCurrent As Telerik.WinControls.UI.RadLabel
    Friend WithEvents btnCancel As Telerik.WinControls.UI.RadButton
    Private WithEvents picBackupImage As System.Windows.Forms.PictureBox
    Friend WithEvents ProgressBar As Telerik.WinControls.UI.RadProgressBar
    Private WithEvents picGreenTick As System.Windows.Forms.PictureBox
    Friend WithEvents rtxtHidden As Telerik.WinControls.UI.RadRichTextEditor
End Class
