Imports System.Drawing
Imports TorreTo.TorreTo.Graphics

Public Class GraphicsTests

    <Fact>
    Public Sub RotateTurnsAWideImageOnItsSide()
        Using bmp As New Bitmap(40, 10)
            bmp.SetPixel(0, 0, Color.Red)
            Dim turned = DirectCast(Utilities.Rotate(bmp, RotateAmount.Rotate90Flip), Bitmap)
            Assert.Equal(10, turned.Width)
            Assert.Equal(40, turned.Height)
            Assert.Equal(Color.Red.ToArgb(), turned.GetPixel(9, 0).ToArgb())
        End Using
    End Sub

End Class
