Imports System.Windows.Forms


Public Class frmFailed

    ''' <summary>
    ''' Quit gives OK, Retry gives Retry and the title bar close gives Ignore, whether the
    ''' framework has left the result at None or set it to Cancel for the close.
    ''' </summary>
    Private Sub frmFailed_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' When you hit the close button to the top Right, make it the equivalent of Ignore
        Select Case DialogResult
            Case DialogResult.None, DialogResult.Cancel
                DialogResult = DialogResult.Ignore
        End Select
    End Sub

    Private Sub frmFailed_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Cleared on load so a title bar close maps to Ignore even when the form is shown again.
        DialogResult = Windows.Forms.DialogResult.None
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnDetails_Click(sender As Object, e As EventArgs) Handles btnDetails.Click

        Try
            Process.Start(MainForm.RTFFilePath)
        Catch ex As Exception
            Telerik.WinControls.RadMessageBox.Show(MainForm, "Unable to launch file log file", "Launch Failure", MessageBoxButtons.OK, Telerik.WinControls.RadMessageIcon.Error)
        End Try

    End Sub

    Private Sub btnRetry_Click(sender As Object, e As EventArgs) Handles btnRetry.Click
        MainForm.AddStatusText(False, vbCrLf & "Retrying..." & vbCrLf, clsRedgateSchemaCompare.StatusType.Header, Color.Green)
        DialogResult = System.Windows.Forms.DialogResult.Retry
        Me.Close()
    End Sub

    Private Sub frmFailed_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Minimizing or restoring this dialog applies the same state to the main form.
        MainForm.WindowState = Me.WindowState
    End Sub
End Class
