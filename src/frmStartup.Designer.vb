<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmStartup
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
        Me.optFromSnapshotFile = New Telerik.WinControls.UI.RadRadioButton()
        Me.optLiveDatabase = New Telerik.WinControls.UI.RadRadioButton()
        Me.txtSnapshotPath = New Telerik.WinControls.UI.RadTextBoxControl()
        Me.btnBrowseSnapshotPath = New Telerik.WinControls.UI.RadButton()
        Me.lblServer = New Telerik.WinControls.UI.RadLabel()
        Me.chkWindowsAuthentication = New Telerik.WinControls.UI.RadCheckBox()
        Me.txtServer = New Telerik.WinControls.UI.RadTextBoxControl()
        Me.txtUser = New Telerik.WinControls.UI.RadTextBoxControl()
        Me.txtPassword = New Telerik.WinControls.UI.RadTextBoxControl()
        Me.lblUser = New Telerik.WinControls.UI.RadLabel()
        Me.lblPassword = New Telerik.WinControls.UI.RadLabel()
        Me.lstDatabases = New Telerik.WinControls.UI.RadCheckedListBox()
        Me.btnConnect = New Telerik.WinControls.UI.RadButton()
        CType(Me.optFromSnapshotFile, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.optLiveDatabase, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSnapshotPath, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.btnBrowseSnapshotPath, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblServer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkWindowsAuthentication, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtServer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtUser, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPassword, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblUser, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblPassword, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lstDatabases, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.btnConnect, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'optFromSnapshotFile
        '
        Me.optFromSnapshotFile.CheckState = System.Windows.Forms.CheckState.Checked
        Me.optFromSnapshotFile.Location = New System.Drawing.Point(12, 12)
        Me.optFromSnapshotFile.Name = "optFromSnapshotFile"
        Me.optFromSnapshotFile.Size = New System.Drawing.Size(116, 18)
        Me.optFromSnapshotFile.TabIndex = 0
        Me.optFromSnapshotFile.Text = "From Snapshot File"
        Me.optFromSnapshotFile.ToggleState = Telerik.WinControls.Enumerations.ToggleState.[On]
        '
        'optLiveDatabase
        '
        Me.optLiveDatabase.Location = New System.Drawing.Point(12, 66)
        Me.optLiveDatabase.Name = "optLiveDatabase"
        Me.optLiveDatabase.Size = New System.Drawing.Size(118, 18)
        Me.optLiveDatabase.TabIndex = 1
        Me.optLiveDatabase.TabStop = False
        Me.optLiveDatabase.Text = "From Live Database"
        '
        'txtSnapshotPath
        '
        Me.txtSnapshotPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSnapshotPath.Location = New System.Drawing.Point(12, 37)
        Me.txtSnapshotPath.Name = "txtSnapshotPath"
        Me.txtSnapshotPath.Size = New System.Drawing.Size(524, 20)
        Me.txtSnapshotPath.TabIndex = 2
        '
        'btnBrowseSnapshotPath
        '
        Me.btnBrowseSnapshotPath.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnBrowseSnapshotPath.Location = New System.Drawing.Point(534, 37)
        Me.btnBrowseSnapshotPath.Name = "btnBrowseSnapshotPath"
        Me.btnBrowseSnapshotPath.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseSnapshotPath.TabIndex = 3
        Me.btnBrowseSnapshotPath.Text = "..."
        '
        'lblServer
        '
        Me.lblServer.Location = New System.Drawing.Point(12, 108)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(37, 18)
        Me.lblServer.TabIndex = 4
        Me.lblServer.Text = "Server"
        '
        'chkWindowsAuthentication
        '
        Me.chkWindowsAuthentication.Location = New System.Drawing.Point(12, 132)
        Me.chkWindowsAuthentication.Name = "chkWindowsAuthentication"
        Me.chkWindowsAuthentication.Size = New System.Drawing.Size(143, 18)
        Me.chkWindowsAuthentication.TabIndex = 5
        Me.chkWindowsAuthentication.Text = "Windows Authentication"
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(79, 106)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(153, 20)
        Me.txtServer.TabIndex = 6
        Me.txtServer.Text = "(local)"
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(79, 169)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(114, 20)
        Me.txtUser.TabIndex = 7
        Me.txtUser.Text = "sa"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(79, 195)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(114, 20)
        Me.txtPassword.TabIndex = 8
        '
        'lblUser
        '
        Me.lblUser.Location = New System.Drawing.Point(12, 169)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(29, 18)
        Me.lblUser.TabIndex = 9
        Me.lblUser.Text = "User"
        '
        'lblPassword
        '
        Me.lblPassword.Location = New System.Drawing.Point(12, 195)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(53, 18)
        Me.lblPassword.TabIndex = 10
        Me.lblPassword.Text = "Password"
        '
        'lstDatabases
        '
        Me.lstDatabases.Location = New System.Drawing.Point(299, 106)
        Me.lstDatabases.Name = "lstDatabases"
        Me.lstDatabases.Size = New System.Drawing.Size(173, 182)
        Me.lstDatabases.TabIndex = 12
        '
        'btnConnect
        '
        Me.btnConnect.Location = New System.Drawing.Point(12, 231)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(110, 24)
        Me.btnConnect.TabIndex = 13
        Me.btnConnect.Text = "Connect"
        '
        'FrmStartup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(570, 327)
        Me.Controls.Add(Me.btnConnect)
        Me.Controls.Add(Me.lstDatabases)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtUser)
        Me.Controls.Add(Me.txtServer)
        Me.Controls.Add(Me.chkWindowsAuthentication)
        Me.Controls.Add(Me.lblServer)
        Me.Controls.Add(Me.btnBrowseSnapshotPath)
        Me.Controls.Add(Me.txtSnapshotPath)
        Me.Controls.Add(Me.optLiveDatabase)
        Me.Controls.Add(Me.optFromSnapshotFile)
        Me.Name = "FrmStartup"
        Me.RootElement.ApplyShapeToControl = True
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Schema Updater"
        CType(Me.optFromSnapshotFile, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.optLiveDatabase, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSnapshotPath, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.btnBrowseSnapshotPath, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblServer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkWindowsAuthentication, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtServer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtUser, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPassword, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblUser, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblPassword, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lstDatabases, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.btnConnect, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private WithEvents optFromSnapshotFile As Telerik.WinControls.UI.RadRadioButton
    Private WithEvents optLiveDatabase As Telerik.WinControls.UI.RadRadioButton
    Private WithEvents txtSnapshotPath As Telerik.WinControls.UI.RadTextBoxControl
    Private WithEvents btnBrowseSnapshotPath As Telerik.WinControls.UI.RadButton
    Private WithEvents lblServer As Telerik.WinControls.UI.RadLabel
    Private WithEvents chkWindowsAuthentication As Telerik.WinControls.UI.RadCheckBox
    Private WithEvents txtServer As Telerik.WinControls.UI.RadTextBoxControl
    Private WithEvents txtUser As Telerik.WinControls.UI.RadTextBoxControl
    Private WithEvents txtPassword As Telerik.WinControls.UI.RadTextBoxControl
    Private WithEvents lblUser As Telerik.WinControls.UI.RadLabel
    Private WithEvents lblPassword As Telerik.WinControls.UI.RadLabel
    Private WithEvents lstDatabases As Telerik.WinControls.UI.RadCheckedListBox
    Private WithEvents btnConnect As Telerik.WinControls.UI.RadButton
End Class
