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
