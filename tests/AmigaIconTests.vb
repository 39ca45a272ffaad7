<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class AmigaIconTests
    Private Shared Sub WriteBE(bytes As List(Of Byte), value As Long, count As Integer)
        For i As Integer = count - 1 To 0 Step -1
            bytes.Add(CByte((value >> (8 * i)) And 255))
        Next
    End Sub

    ''' <summary>
    ''' Writes a .info file with a 78-byte DiskObject whose DefaultTool pointer is a memory address
    ''' with the top bit set, as a running system saves it, an optional 56-byte DrawerData block,
    ''' one classic image of depth 2 and 16 x 1 pixels whose pixel x has colour x Mod 4, and
    ''' tooltypes as a zero-ended table of file offsets to length-prefixed strings.
    ''' </summary>
    Private Shared Function WriteIcon(drawerData As Boolean, toolTypes As Byte()()) As String
        Dim bytes As New List(Of Byte)
        WriteBE(bytes, &HE3100001L, 4)
        bytes.AddRange(New Byte(43) {})
        bytes.AddRange({3, 0})
        WriteBE(bytes, &H80C01234L, 4)
        Dim toolTypesPointer As Integer = bytes.Count
        WriteBE(bytes, 0, 12)
        WriteBE(bytes, If(drawerData, 1, 0), 4)
        WriteBE(bytes, 0, 4)
        WriteBE(bytes, 4096, 4)
        If drawerData Then bytes.AddRange(New Byte(55) {})
        ' Image header: edges, width 16, height 1, depth 2, data offset, PlanePick 3, PlaneOnOff 0.
        WriteBE(bytes, 0, 4)
        For Each value As Integer In {16, 1, 2}
            WriteBE(bytes, value, 2)
        Next
        WriteBE(bytes, bytes.Count + 10, 4)
        bytes.AddRange({3, 0, 0, 0, 0, 0})
        ' Plane 0 holds bit 0 of each colour, plane 1 bit 1, most significant bit first.
        bytes.AddRange({&H55, &H55, &H33, &H33})

        If toolTypes IsNot Nothing Then
            Dim table As Integer = bytes.Count
            Dim position As Integer = table + 4 * (toolTypes.Length + 1)
            For Each toolType As Byte() In toolTypes
                WriteBE(bytes, position, 4)
                position += toolType.Length + 1
            Next
            WriteBE(bytes, 0, 4)
            For Each toolType As Byte() In toolTypes
                bytes.Add(CByte(toolType.Length))
                bytes.AddRange(toolType)
            Next
            Dim pointer As New List(Of Byte)
            WriteBE(pointer, table, 4)
            For i As Integer = 0 To 3
                bytes(toolTypesPointer + i) = pointer(i)
            Next
        End If

        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".info")
        File.WriteAllBytes(path, bytes.ToArray())
        Return path
    End Function

    <Fact>
    Public Sub OpenClassicIconWithDrawerDataThroughForm1()
        Dim path As String = WriteIcon(True, Nothing)
        Dim form As Form1 = Global.RasterAlchemy.My.MyProject.Forms.Form1

        form.OpenFile(path)

        Dim image As Bitmap = form.picImage.Image
        Assert.Equal(New Size(16, 1), image.Size)
        Assert.Equal(0, image.GetPixel(0, 0).A)
        Assert.Equal(Color.FromArgb(11, 11, 11).ToArgb(), image.GetPixel(1, 0).ToArgb())
        Assert.Equal(Color.FromArgb(255, 255, 255).ToArgb(), image.GetPixel(2, 0).ToArgb())
        Assert.Equal(Color.FromArgb(66, 99, 144).ToArgb(), image.GetPixel(15, 0).ToArgb())
    End Sub

    <Fact>
    Public Sub NewIconsImageReplacesTheClassicOneWithItsOwnPalette()
        ' Header "B", 4 x 2 pixels, 2 colours. Palette values are 7 bits, doubled: colour 0 is
        ' (10, 20, 30), colour 1 is (200, 0, 0), where 100 is written as character 181. Pixels
        ' 1001011 come as "k" (75 + 32), and character 209 stands for seven zero bits.
        Dim image As Byte() = Text.Encoding.GetEncoding(28591).GetBytes("IM1=B%#!#%*/" & ChrW(181) & "  k" & ChrW(209))
        Dim path As String = WriteIcon(False, {Text.Encoding.ASCII.GetBytes("*** DON'T EDIT THE FOLLOWING LINES!! ***"), image})

        Dim icon As Bitmap = AmigaInfo.LoadIcon(path)

        Assert.Equal(New Size(4, 2), icon.Size)
        Assert.Equal(Color.FromArgb(200, 0, 0).ToArgb(), icon.GetPixel(0, 0).ToArgb())
        Assert.Equal(0, icon.GetPixel(1, 0).A)
        Assert.Equal(0, icon.GetPixel(0, 1).A)
        Assert.Equal(Color.FromArgb(200, 0, 0).ToArgb(), icon.GetPixel(2, 1).ToArgb())
    End Sub
End Class
