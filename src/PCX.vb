' Writes an image to disk as a run-length-encoded PCX file with 8 bits per plane. An image that is
' already 8-bit indexed, or that has at most 256 distinct colours, is stored as one plane of
' palette indices, followed by a 256-colour palette at the end of the file. Any other image is
' stored as three planes per scan line: red, green and blue. SavePcx builds the 128-byte header
' and the padded pixel rows, and hands each row or plane to RleEncode, which compresses that
' buffer on its own.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Module PCX
    Public Sub SavePcx(filename As String, img As Image)
        Dim Bmp As New Bitmap(img)
        Dim Width As Integer = Bmp.Width
        Dim Height As Integer = Bmp.Height
        ' PCX needs an even number of bytes per line, so the width is rounded up to an even
        ' number: width 5 gives 6, and width 6 stays 6.
        Dim Stride As Integer = ((Width + 1) \ 2) * 2

        Dim Is8 As Boolean = False
        Dim Pal() As Color = Nothing
        Dim Indexed(,) As Integer = Nothing

        If Bmp.PixelFormat = PixelFormat.Format8bppIndexed Then
            Is8 = True
            Dim Plt As ColorPalette = Bmp.Palette
            ReDim Pal(255)
            ' Reads all 256 palette slots, so the stored palette always has 256 entries.
            For i As Integer = 0 To 255
                Pal(i) = Plt.Entries(i)
            Next

            ReDim Indexed(Width - 1, Height - 1)
            Dim bd = Bmp.LockBits(New Rectangle(0, 0, Width, Height), ImageLockMode.ReadOnly, PixelFormat.Format8bppIndexed)
            ' The buffer keeps each row's padding, so a pixel sits at y * BufferStride + x, not
            ' y * Width + x.
            Dim BufferStride = Math.Abs(bd.Stride)
            Dim buf(BufferStride * Height - 1) As Byte
            Marshal.Copy(bd.Scan0, buf, 0, buf.Length)
            For y As Integer = 0 To Height - 1
                For x As Integer = 0 To Width - 1
                    Indexed(x, y) = buf(y * BufferStride + x)
                Next
            Next
            Bmp.UnlockBits(bd)
        Else
            ' Maps each distinct ARGB value to a palette index. Each new colour gets the next
            ' index in the order it is first seen.
            Dim Colors As New Dictionary(Of Integer, Integer)
            For y As Integer = 0 To Height - 1
                For x As Integer = 0 To Width - 1
                    Dim c As Color = Bmp.GetPixel(x, y)
                    Dim argb As Integer = c.ToArgb()

                    If Not Colors.ContainsKey(argb) Then
                        Colors(argb) = Colors.Count
                        ' Exit For leaves only the inner x loop. The same test at the end of each
                        ' row then stops the y loop once a 257th colour appears.
                        If Colors.Count > 256 Then Exit For
                    End If
                Next

                If Colors.Count > 256 Then Exit For
            Next

            ' With more than 256 colours, Is8 stays False and Pal stays Nothing, so the
            ' three-plane path below is used.
            If Colors.Count <= 256 Then
                Is8 = True
                ReDim Pal(255)
                Dim i As Integer = 0
                For Each e In Colors
                    Pal(i) = Color.FromArgb(e.Key)
                    i += 1
                Next
                ' Unused slots are filled with black so the palette always has 256 entries,
                ' matching the 256 written after the pixel data.
                For j As Integer = i To 255
                    Pal(j) = Color.Black
                Next

                ReDim Indexed(Width - 1, Height - 1)
                For y As Integer = 0 To Height - 1
                    For x As Integer = 0 To Width - 1
                        Dim argb As Integer = Bmp.GetPixel(x, y).ToArgb()
                        Indexed(x, y) = Colors(argb)
                    Next
                Next
            End If
        End If

        Using fs As New FileStream(filename, FileMode.Create)
            Using bw As New BinaryWriter(fs)
                ' The header is 128 bytes: 16 fixed bytes, a 48-byte 16-colour palette, 10 bytes
                ' of layout fields and 54 bytes of filler.
                bw.Write(CByte(10)) ' manufacturer/signature
                bw.Write(CByte(5)) ' version
                bw.Write(CByte(1)) ' encoding
                bw.Write(CByte(8)) ' bits per pixel

                bw.Write(CUShort(0)) ' x start
                bw.Write(CUShort(0)) ' y start
                bw.Write(CUShort(Width - 1)) ' x end
                bw.Write(CUShort(Height - 1)) ' y end

                bw.Write(CUShort(72)) ' hRes
                bw.Write(CUShort(72)) ' vRes

                ' The header's 16-colour palette holds the first 16 entries of the full palette.
                ' In a three-plane file it stays zeroed.
                If Is8 AndAlso Pal IsNot Nothing Then
                    For i As Integer = 0 To 15
                        If i < Pal.Length Then
                            bw.Write(Pal(i).R)
                            bw.Write(Pal(i).G)
                            bw.Write(Pal(i).B)
                        Else
                            bw.Write(CByte(0))
                            bw.Write(CByte(0))
                            bw.Write(CByte(0))
                        End If
                    Next
                Else
                    For i As Integer = 0 To 47
                        bw.Write(CByte(0))
                    Next
                End If

                bw.Write(CByte(0)) ' reserved
                bw.Write(CByte(If(Is8, 1, 3))) ' color planes
                ' Written per plane, so a three-plane file still gives Stride here, not three
                ' times Stride.
                bw.Write(CUShort(Stride)) ' bytes per line

                bw.Write(CUShort(1)) ' color palette information
                bw.Write(CUShort(0)) ' hScreenSize
                bw.Write(CUShort(0)) ' vScreenSize

                ' This filler brings the header to exactly 128 bytes, where the pixel data begins.
                For i As Integer = 0 To 53
                    bw.Write(CByte(0))
                Next

                If Is8 Then
                    For y As Integer = 0 To Height - 1
                        ' The row buffer is Stride bytes long, so for an odd width the last byte
                        ' stays zero as padding.
                        Dim row(Stride - 1) As Byte
                        For x As Integer = 0 To Width - 1
                            row(x) = CByte(Indexed(x, y))
                        Next
                        Dim rle() As Byte = RleEncode(row)
                        bw.Write(rle)
                    Next

                    ' Marker byte 12 announces the 768 bytes of RGB palette that follow the pixel
                    ' data.
                    bw.Write(CByte(12)) ' palette marker

                    For i As Integer = 0 To 255
                        If Pal IsNot Nothing AndAlso i < Pal.Length Then
                            bw.Write(Pal(i).R)
                            bw.Write(Pal(i).G)
                            bw.Write(Pal(i).B)
                        Else
                            bw.Write(CByte(0))
                            bw.Write(CByte(0))
                            bw.Write(CByte(0))
                        End If
                    Next
                Else
                    ' Each scan line is written as three separately encoded planes, in the order
                    ' red, green, blue.
                    For y As Integer = 0 To Height - 1
                        Dim rrow(Stride - 1) As Byte
                        Dim grow(Stride - 1) As Byte
                        Dim brow(Stride - 1) As Byte
                        For x As Integer = 0 To Width - 1
                            Dim px As Color = Bmp.GetPixel(x, y)
                            rrow(x) = px.R
                            grow(x) = px.G
                            brow(x) = px.B
                        Next
                        bw.Write(RleEncode(rrow))
                        bw.Write(RleEncode(grow))
                        bw.Write(RleEncode(brow))
                    Next
                End If
            End Using
        End Using
        Bmp.Dispose()
    End Sub

    ''' <summary>
    ''' A run of 2 to 63 equal bytes becomes a count byte (0xC0 OR count) followed by the value. A
    ''' single byte is copied as it is, unless its top two bits are both set. For example, 5,5,5,200
    ''' encodes as C3 05 C1 C8. An empty input gives an empty array.
    ''' </summary>
    Private Function RleEncode(data() As Byte) As Byte()
        Dim result As New List(Of Byte)
        Dim index = 0
        While index < data.Length
            Dim count = 1
            ' Runs are capped at 63 because only six bits are left for the count. A longer run is
            ' split, so 70 equal bytes give FF v C7 v.
            While index + count < data.Length AndAlso data(index + count) = data(index) AndAlso count < 63
                count += 1
            End While

            If count > 1 Then
                result.Add(CByte(&HC0 Or count))
                result.Add(data(index))
            Else
                ' A lone byte of 192 or more would be read as a count byte, so it is written as an
                ' explicit run of one (0xC1) followed by the byte.
                If (data(index) And &HC0) = &HC0 Then
                    result.Add(CByte(&HC1))
                    result.Add(data(index))
                Else
                    result.Add(data(index))
                End If
            End If
            index += count
        End While

        Return result.ToArray()
    End Function

End Module
