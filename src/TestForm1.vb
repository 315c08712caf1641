''' <summary>
''' Each TrackBar1 scroll copies its position into PercentageProgressBar1 and ProgressBar.Value1,
''' keeping both in step.
''' </summary>
Public Class TestForm1

    Private Sub TrackBar1_Scroll(sender As Object, e As EventArgs) Handles TrackBar1.Scroll
        PercentageProgressBar1.Value = CInt(TrackBar1.Value)
		ProgressBar.Value1 = CInt(TrackBar1.Value)
    End Sub

End Class
