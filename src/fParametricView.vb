''' <summary>
''' Shows a resource picture of a two-tower cable-stayed bridge, zoomed to fit, and closes when the
''' button is clicked.
''' </summary>
Public Class fParametricView

    Private Sub fParametricView_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PictureBox1.BackgroundImage = My.Resources.Cable_Stayed_Two_Tower
        PictureBox1.BackgroundImageLayout = ImageLayout.Zoom
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
End Class
