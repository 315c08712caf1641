''' <summary>
''' Mirrors the track bar position into the progress bar whenever the user scrolls it.
''' </summary>
Public Class FormTest

    Private Sub TrackBar_Scroll(sender As Object, e As EventArgs) Handles TrackBar.Scroll
        PercentageProgressBar1.Value = TrackBar.Value
    End Sub

    Private Sub FormTest_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub
End Class
