''' <summary>
''' Checks canvas resizing on a 2 x 2 picture of four distinct colours, so each asserted pixel shows
''' where the picture landed: placed by the anchor when growing, cropped when shrinking, and refused
''' below size 1.
''' </summary>
Public Class CanvasTests
    ' A 2 x 2 picture: red, lime / blue, yellow.
    Private Shared Function Picture() As Bitmap
        Dim image As New Bitmap(2, 2)
        image.SetPixel(0, 0, Color.Red)
        image.SetPixel(1, 0, Color.Lime)
        image.SetPixel(0, 1, Color.Blue)
        image.SetPixel(1, 1, Color.Yellow)
        Return image
    End Function

    <Fact>
    Public Sub GrowingPlacesThePictureByTheAnchorOnTheBackground()
        Dim corner As Bitmap = Form1.ResizeCanvas(Picture(), 5, 4, CanvasAnchor.TopLeft, Color.Purple)
        Assert.Equal(New Size(5, 4), corner.Size)
        Assert.Equal(Color.Red.ToArgb(), corner.GetPixel(0, 0).ToArgb())
        ' At 0, 0 the picture ends at column 1, so column 2 already shows the background.
        Assert.Equal(Color.Purple.ToArgb(), corner.GetPixel(2, 0).ToArgb())
        Assert.Equal(Color.Purple.ToArgb(), corner.GetPixel(4, 3).ToArgb())

        ' Middle: (5 - 2) \ 2 = 1 across and (4 - 2) \ 2 = 1 down.
        Dim centre As Bitmap = Form1.ResizeCanvas(Picture(), 5, 4, CanvasAnchor.Center, Color.Purple)
        Assert.Equal(Color.Purple.ToArgb(), centre.GetPixel(0, 0).ToArgb())
        Assert.Equal(Color.Red.ToArgb(), centre.GetPixel(1, 1).ToArgb())
        Assert.Equal(Color.Yellow.ToArgb(), centre.GetPixel(2, 2).ToArgb())
        Assert.Equal(Color.Purple.ToArgb(), centre.GetPixel(3, 2).ToArgb())

        ' BottomRight gives (5 - 2) * 2 \ 2 = 3 across and (4 - 2) * 2 \ 2 = 2 down, and the
        ' transparent background leaves alpha 0 around the picture.
        Dim bottomRight As Bitmap = Form1.ResizeCanvas(Picture(), 5, 4, CanvasAnchor.BottomRight, Color.Transparent)
        Assert.Equal(0, bottomRight.GetPixel(0, 0).A)
        Assert.Equal(Color.Red.ToArgb(), bottomRight.GetPixel(3, 2).ToArgb())
        Assert.Equal(Color.Yellow.ToArgb(), bottomRight.GetPixel(4, 3).ToArgb())
    End Sub

    <Fact>
    Public Sub ShrinkingCropsAndSizesBelowOneAreRefused()
        ' BottomRight gives (1 - 2) * 2 \ 2 = -1 both ways, so only the yellow bottom-right pixel
        ' lands on the canvas.
        Dim cropped As Bitmap = Form1.ResizeCanvas(Picture(), 1, 1, CanvasAnchor.BottomRight, Color.Purple)
        Assert.Equal(New Size(1, 1), cropped.Size)
        Assert.Equal(Color.Yellow.ToArgb(), cropped.GetPixel(0, 0).ToArgb())

        Assert.Null(Form1.ResizeCanvas(Picture(), 0, 2, CanvasAnchor.Center, Color.Purple))
        Assert.Null(Form1.ResizeCanvas(Picture(), 2, -5, CanvasAnchor.Center, Color.Purple))
    End Sub
End Class
