' Stand-in for Telerik UI for WinForms: RadMessageBox, a modal message form of its own.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Telerik.WinControls
    Public Enum RadMessageIcon
        Info
        Question
        Exclamation
        [Error]
    End Enum

    Public NotInheritable Class RadMessageBox
        Private Sub New()
        End Sub

        Public Shared Function Show(text As String, caption As String, buttons As MessageBoxButtons, icon As RadMessageIcon) As DialogResult
            Return Show(Nothing, text, caption, buttons, icon)
        End Function

        Public Shared Function Show(owner As IWin32Window, text As String, caption As String, buttons As MessageBoxButtons, icon As RadMessageIcon) As DialogResult
            Dim results As DialogResult()
            Dim closeResult As DialogResult
            Select Case buttons
                Case MessageBoxButtons.YesNo
                    results = {DialogResult.Yes, DialogResult.No} : closeResult = DialogResult.No
                Case MessageBoxButtons.RetryCancel
                    results = {DialogResult.Retry, DialogResult.Cancel} : closeResult = DialogResult.Cancel
                ' Telerik's RadMessageBox shows every MessageBoxButtons set. Here OKCancel,
                ' YesNoCancel and AbortRetryIgnore all fall into this branch and get a single OK
                ' button, so a caller never gets Cancel, Abort or Ignore back.
                Case Else
                    results = {DialogResult.OK} : closeResult = DialogResult.OK
            End Select

            Dim image As Icon
            Select Case icon
                Case RadMessageIcon.Question : image = SystemIcons.Question
                Case RadMessageIcon.Exclamation : image = SystemIcons.Exclamation
                Case RadMessageIcon.Error : image = SystemIcons.Error
                Case Else : image = SystemIcons.Information
            End Select

            Using box As New Form()
                box.Text = caption
                box.FormBorderStyle = FormBorderStyle.FixedDialog
                box.MinimizeBox = False
                box.MaximizeBox = False
                box.ShowInTaskbar = False
                box.StartPosition = If(owner Is Nothing, FormStartPosition.CenterScreen, FormStartPosition.CenterParent)

                Dim picture As New PictureBox With {.Image = image.ToBitmap(), .Location = New Point(12, 12), .Size = New Size(32, 32)}
                box.Controls.Add(picture)

                Dim textSize = TextRenderer.MeasureText(text, box.Font, New Size(400, 0), TextFormatFlags.WordBreak)
                Dim label As New Label With {.Text = text, .Location = New Point(56, 12),
                                             .Size = New Size(textSize.Width + 4, Math.Max(textSize.Height, 32) + 4)}
                box.Controls.Add(label)

                Const buttonWidth = 75, buttonHeight = 23
                Dim top = label.Bottom + 12
                Dim width = Math.Max(label.Right + 12, 12 + results.Length * (buttonWidth + 6) + 6)
                Dim left = width - results.Length * (buttonWidth + 6) - 6
                For Each result In results
                    Dim button As New Button With {.Text = result.ToString(), .DialogResult = result,
                                                   .Location = New Point(left, top), .Size = New Size(buttonWidth, buttonHeight)}
                    box.Controls.Add(button)
                    If box.AcceptButton Is Nothing Then box.AcceptButton = button
                    If result = closeResult Then box.CancelButton = button
                    left += buttonWidth + 6
                Next
                box.ClientSize = New Size(width, top + buttonHeight + 12)

                Dim answer = If(owner Is Nothing, box.ShowDialog(), box.ShowDialog(owner))
                If answer = DialogResult.Cancel AndAlso Array.IndexOf(results, DialogResult.Cancel) < 0 Then answer = closeResult
                Return answer
            End Using
        End Function
    End Class
End Namespace
