Public Class PcxTests
    Private Shared Function Save(image As Bitmap) As Byte()
        Dim path As String = IO.Path.GetTempFileName()
        PCX.SavePcx(path, image)
        Return File.ReadAllBytes(path)
    End Function

    Private Shared Function Slice(bytes As Byte(), start As Integer, count As Integer) As Byte()
        Dim part(count - 1) As Byte
        Array.Copy(bytes, start, part, 0, count)
        Return part
    End Function

    <Fact>
    Public Sub FewColoursAreWrittenAsOnePlaneWithThePaletteAtTheEnd()
        ' 67 x 2: row 0 is 66 pixels of colour 0 then one of colour 1, row 1 is colour 2. Lines are
        ' padded to 68 bytes with 0, and runs stop at 63.
        Dim image As New Bitmap(67, 2)
        For x As Integer = 0 To 66
            image.SetPixel(x, 0, If(x < 66, Color.Red, Color.Lime))
            image.SetPixel(x, 1, Color.Blue)
        Next

        Dim bytes As Byte() = Save(image)

        Assert.Equal(New Byte() {10, 5, 1, 8, 0, 0, 0, 0, 66, 0, 1, 0}, Slice(bytes, 0, 12))
        Assert.Equal(New Byte() {0, 1, 68, 0}, Slice(bytes, 64, 4))
        Assert.Equal(New Byte() {&HFF, 0, &HC3, 0, 1, 0, &HFF, 2, &HC4, 2, 0, 12}, Slice(bytes, 128, 12))
        Assert.Equal(New Byte() {255, 0, 0, 0, 255, 0, 0, 0, 255, 0, 0, 0}, Slice(bytes, 140, 12))
        Assert.Equal(128 + 11 + 1 + 768, bytes.Length)
    End Sub

    <Fact>
    Public Sub MoreThan256ColoursAreWrittenAsThreePlanes()
        ' 257 x 1 with red = x Mod 256 and green = x \ 256: each line is 258 bytes per plane.
        Dim image As New Bitmap(257, 1)
        For x As Integer = 0 To 256
            image.SetPixel(x, 0, Color.FromArgb(x Mod 256, x \ 256, 0))
        Next

        Dim bytes As Byte() = Save(image)

        Assert.Equal(New Byte() {0, 3, 2, 1}, Slice(bytes, 64, 4))
        ' Red: 0 to 191 stand alone, 192 to 255 each as a run of one, then 0 and the padding.
        Assert.Equal(New Byte() {190, 191, &HC1, 192, &HC1, 193}, Slice(bytes, 128 + 190, 6))
        Assert.Equal(New Byte() {&HC1, 255, &HC2, 0}, Slice(bytes, 128 + 318, 4))
        ' Green: 256 zeros, 1 and the padding; blue: 258 zeros. Nothing follows.
        Assert.Equal(New Byte() {&HFF, 0, &HFF, 0, &HFF, 0, &HFF, 0, &HC4, 0, 1, 0}, Slice(bytes, 128 + 322, 12))
        Assert.Equal(New Byte() {&HFF, 0, &HFF, 0, &HFF, 0, &HFF, 0, &HC6, 0}, Slice(bytes, 128 + 334, 10))
        Assert.Equal(128 + 322 + 12 + 10, bytes.Length)
    End Sub
End Class
