Public Class SpriteTests
    ' Mode word of a new-format sprite at 90 x 90 dpi with the given type (4 = 8 bpp, 5 = 16 bpp, 6 = 32 bpp).
    Private Shared Function NewMode(spriteType As Integer) As UInteger
        Return CUInt(spriteType << 27 Or 90 << 14 Or 90 << 1)
    End Function

    ''' <summary>
    ''' Writes a sprite file holding one sprite of one word per row: the file leaves out the first
    ''' word of the sprite area, so the sprite starts at 12 and its offsets count from its size word.
    ''' </summary>
    Private Shared Function WriteSprite(rows As Integer, rightBit As Integer, mode As UInteger, palette As Byte(), image As Byte(), mask As Byte()) As String
        Dim imageOffset As Integer = 44 + palette.Length
        Dim size As Integer = imageOffset + image.Length + mask.Length
        Dim stream As New MemoryStream()
        Using writer As New BinaryWriter(stream)
            For Each value As Integer In {1, 16, 16 + size, size}
                writer.Write(value)
            Next
            writer.Write(Text.Encoding.ASCII.GetBytes("test".PadRight(12, ChrW(0))))
            For Each value As UInteger In {0UI, CUInt(rows - 1), 0UI, CUInt(rightBit), CUInt(imageOffset),
                                           CUInt(If(mask.Length > 0, imageOffset + image.Length, imageOffset)), mode}
                writer.Write(value)
            Next
            writer.Write(palette)
            writer.Write(image)
            writer.Write(mask)
        End Using
        Dim path As String = IO.Path.GetTempFileName()
        File.WriteAllBytes(path, stream.ToArray())
        Return path
    End Function

    <Fact>
    Public Sub OpenOldModeSpriteWithMaskThroughForm1()
        ' Mode 12, 4 bpp, no palette: columns 0 to 7 hold colours 8 to 15 of the desktop palette,
        ' the leftmost pixel in the low nibble. The mask hides column 0 of the first row.
        Dim path As String = WriteSprite(2, 31, 12, {},
            {&H98, &HBA, &HDC, &HFE, &H98, &HBA, &HDC, &HFE},
            {&HF0, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF})
        Dim form As Form1 = Global.RasterAlchemy.My.MyProject.Forms.Form1

        form.OpenFile(path)

        Dim image As Bitmap = form.picImage.Image
        Assert.Equal(New Size(8, 2), image.Size)
        Assert.Equal(0, image.GetPixel(0, 0).A)
        Assert.Equal(Color.FromArgb(68, 153, 255).ToArgb(), image.GetPixel(0, 1).ToArgb())
        Assert.Equal(Color.FromArgb(238, 238, 0).ToArgb(), image.GetPixel(1, 0).ToArgb())
        Assert.Equal(Color.FromArgb(0, 187, 255).ToArgb(), image.GetPixel(7, 1).ToArgb())
        Assert.Equal(IO.Path.GetFileName(path) & Environment.NewLine & "HasmMask: 1", form.lblInfo2.Text)
    End Sub

    <Fact>
    Public Sub NewFormatSpriteUsesItsPaletteAndOneBitMask()
        ' Four palette entries, each written twice as &BBGGRR00; pixels 0 to 3 take them in order,
        ' and mask bits 1 to 3 leave pixel 0 transparent.
        Dim palette As New List(Of Byte)
        For Each c As Color In {Color.Red, Color.Lime, Color.Blue, Color.Yellow}
            palette.AddRange({0, c.R, c.G, c.B, 0, c.R, c.G, c.B})
        Next
        Dim path As String = WriteSprite(1, 31, NewMode(4), palette.ToArray(), {0, 1, 2, 3}, {&HE, 0, 0, 0})

        Dim image As Bitmap = New RospriteDecoder().DecodeFile(path)

        Assert.Equal(0, image.GetPixel(0, 0).A)
        Assert.Equal(Color.Lime.ToArgb(), image.GetPixel(1, 0).ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), image.GetPixel(2, 0).ToArgb())
        Assert.Equal(Color.Yellow.ToArgb(), image.GetPixel(3, 0).ToArgb())
    End Sub

    <Fact>
    Public Sub DirectColourSpritesKeepRedInTheLowBitsAndAreOpaque()
        ' Red in bits 0-4 (&H001F), blue in bits 10-14 (&H7C00).
        Dim path As String = WriteSprite(1, 31, NewMode(5), {}, {&H1F, 0, 0, &H7C}, {})

        Dim image As Bitmap = New RospriteDecoder().DecodeFile(path)

        Assert.Equal(Color.Red.ToArgb(), image.GetPixel(0, 0).ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), image.GetPixel(1, 0).ToArgb())

        ' 32 bpp: red in the low byte, and a reserved top byte of 0 that is no alpha.
        Dim path32 As String = WriteSprite(1, 31, NewMode(6), {}, {&H10, &H20, &H30, 0}, {})
        Assert.Equal(Color.FromArgb(16, 32, 48).ToArgb(), New RospriteDecoder().DecodeFile(path32).GetPixel(0, 0).ToArgb())
    End Sub

    <Fact>
    Public Sub FilesThatAreNoSpriteOrUseAnUnknownModeAreRefused()
        Dim text As String = IO.Path.GetTempFileName()
        File.WriteAllText(text, "This is plain text and no sprite file at all.")
        Assert.Null(New RospriteDecoder().DecodeFile(text))

        Dim mode3 As String = WriteSprite(1, 31, 3, {}, {0, 0, 0, 0}, {})
        Dim ex = Assert.Throws(Of Exception)(Function() New RospriteDecoder().DecodeFile(mode3))
        Assert.Equal("Screen mode 3 not supported", ex.Message)
    End Sub
End Class
