Imports System.Drawing
Imports TorreTo.TorreTo.Graphics

Public Class GraphicsTests

    <Fact>
    Public Sub RotateTurnsAWideImageOnItsSide()
        Using bmp As New Bitmap(40, 10)
            bmp.SetPixel(0, 0, Color.Red)
            ' Traced: the red pixel at (0,0) of the 40x10 image must end up at (9,0), the top
            ' right corner of the 10x40 result.
            Dim turned = DirectCast(Utilities.Rotate(bmp, RotateAmount.Rotate90Flip), Bitmap)
            Assert.Equal(10, turned.Width)
            Assert.Equal(40, turned.Height)
            Assert.Equal(Color.Red.ToArgb(), turned.GetPixel(9, 0).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub LoadReadsAnImageFileAndResizeStretchesIt()
        ' The extension is upper case, so Load must accept "PNG" whatever its case.
        Dim name = Path.Combine(NewDir(), "pic.PNG")
        Using bmp As New Bitmap(4, 2)
            bmp.Save(name, Imaging.ImageFormat.Png)
        End Using
        Dim img = Utilities.Load(name)
        Assert.Equal(4, img.Width)
        ' A file that does not exist gives Nothing instead of an exception.
        Assert.Null(Utilities.Load(name & ".gif"))

        ' Traced: Resize(img, 10, 30) gives width 30 and height 10, so the height argument comes
        ' first and the width second.
        Dim resized = Utilities.Resize(img, 10, 30)
        Assert.Equal(30, resized.Width)
        Assert.Equal(10, resized.Height)
    End Sub

End Class
