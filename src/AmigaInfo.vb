' Reads an Amiga Workbench icon file and returns one bitmap of it. LoadIcon is the entry point and
' hands the path to ParseIconFile. ParseIconFile checks the header, reads the fixed DiskObject
' fields and follows its pointers as plain file offsets to get the default tool and the tool
' types. It then decodes the classic planar images that follow the header. When the tool types
' carry NewIcons lines, the images decoded from them replace the classic ones. Any failure reaches
' LoadIcon as an exception, which it turns into a message box and a Nothing result.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text

Module AmigaInfo
    ''' <summary>
    ''' Result of ParseIconFile. The two image fields hold the classic bitmaps unless NewIcons data
    ''' decodes; a NewIcons bitmap replaces and disposes the classic one it stands in for.
    ''' </summary>
    Private Class AmigaIcon
        Public FileName As String
        Public Version As Integer
        Public IconType As Integer
        Public TypeName As String
        Public CurrentX As Integer
        Public CurrentY As Integer
        Public StackSize As Integer
        Public DefaultTool As String
        Public ToolTypes As New List(Of String)
        Public NormalImage As Bitmap
        Public SelectedImage As Bitmap
        Public NormalImageInfo As ClassicImageInfo
        Public SelectedImageInfo As ClassicImageInfo
        Public HasClassic As Boolean
        Public HasNewIcons As Boolean
        Public HasGlowIcons As Boolean
        Public DrawerDataPresent As Boolean
    End Class

    ''' <summary>
    ''' One 20-byte Image header plus the sizes derived from it. ReadClassicImageHeader sets
    ''' ImageDataOffset, and the fallback in ParseClassicImages may rewrite it. The same instance is
    ''' handed back as normalInfo or selectedInfo, so the caller sees that rewrite.
    ''' </summary>
    Private Class ClassicImageInfo
        Public HeaderOffset As Integer
        Public LeftEdge As Short
        Public TopEdge As Short
        Public Width As Integer
        Public Height As Integer
        Public Depth As Integer
        Public ImageDataOffset As Integer
        Public PlanePick As Integer
        Public PlaneOnOff As Integer
        Public NextImage As UInteger
        Public DataSize As Integer
        Public BytesPerRow As Integer
        Public PlaneSize As Integer
    End Class

    Private CurrentIcon As AmigaIcon

    ''' <summary>
    ''' Colours indexed by a classic pixel's colour index. GetWorkbenchPalette fills indices beyond
    ''' these 16 with black, and DecodeClassicImage draws index 0 as transparent whatever colour is
    ''' stored here.
    ''' </summary>
    Private ReadOnly WorkbenchPalette As Color() = {
        Color.FromArgb(0, 0, 0),
        Color.FromArgb(11, 11, 11),
        Color.FromArgb(255, 255, 255),
        Color.FromArgb(66, 99, 144),
        Color.FromArgb(123, 123, 123),
        Color.FromArgb(162, 162, 162),
        Color.FromArgb(157, 137, 125),
        Color.FromArgb(252, 171, 147),
        Color.FromArgb(170, 85, 0),
        Color.FromArgb(85, 85, 85),
        Color.FromArgb(85, 170, 255),
        Color.FromArgb(255, 85, 85),
        Color.FromArgb(85, 255, 85),
        Color.FromArgb(255, 85, 255),
        Color.FromArgb(85, 255, 255),
        Color.FromArgb(255, 255, 85)
    }

    ''' <summary>
    ''' Big-endian: the first byte is the high byte, so bytes E3 10 give &amp;HE310. Throws
    ''' EndOfStreamException unless both bytes lie inside the array.
    ''' </summary>
    Private Function ReadU16BE(data As Byte(), offset As Integer) As UShort
        If data Is Nothing OrElse offset < 0 OrElse offset + 2 > data.Length Then
            Throw New EndOfStreamException()
        End If
        Return CUShort(CInt(data(offset)) << 8 Or data(offset + 1))
    End Function

    ''' <summary>
    ''' Four bytes, most significant first; for example 00 00 01 2C gives 300.
    ''' </summary>
    Private Function ReadU32BE(data As Byte(), offset As Integer) As UInteger
        If data Is Nothing OrElse offset < 0 OrElse offset + 4 > data.Length Then
            Throw New EndOfStreamException()
        End If
        Return CUInt(data(offset)) << 24 Or CUInt(data(offset + 1)) << 16 Or CUInt(data(offset + 2)) << 8 Or data(offset + 3)
    End Function

    ''' <summary>
    ''' Swaps the byte pair because BitConverter reads in the machine's byte order. On a
    ''' little-endian host, FF FE then gives -2.
    ''' </summary>
    Private Function ReadS16BE(data As Byte(), offset As Integer) As Short
        Return BitConverter.ToInt16({data(offset + 1), data(offset)}, 0)
    End Function

    ''' <summary>
    ''' The top byte lands in the sign bit of the Integer, so FF FF FF FF gives -1.
    ''' </summary>
    Private Function ReadS32BE(data As Byte(), offset As Integer) As Integer
        If offset < 0 OrElse offset + 4 > data.Length Then
            Throw New EndOfStreamException()
        End If
        Return CInt(data(offset)) << 24 Or CInt(data(offset + 1)) << 16 Or CInt(data(offset + 2)) << 8 Or data(offset + 3)
    End Function

    ''' <summary>
    ''' Returns the normal image if one decoded, otherwise the selected one, otherwise Nothing. A
    ''' blank path returns Nothing with no message. The caller owns the returned bitmap.
    ''' </summary>
    Public Function LoadIcon(path As String) As Bitmap
        Try
            If String.IsNullOrWhiteSpace(path) Then
                Return Nothing
            End If

            If Not File.Exists(path) Then
                Throw New FileNotFoundException("File not found.", path)
            End If

            Dim icon As AmigaIcon = ParseIconFile(path)

            If icon Is Nothing Then
                Throw New Exception("The file could not be parsed as an Amiga icon.")
            End If

            Dim outputBitmap As Bitmap = Nothing

            ' Only one bitmap leaves this method, so the selected image is disposed whenever the
            ' normal image is the one returned.
            If Not (icon.NormalImage Is Nothing) Then
                outputBitmap = icon.NormalImage
                If Not (icon.SelectedImage Is Nothing) Then icon.SelectedImage.Dispose()
            ElseIf Not (icon.SelectedImage Is Nothing) Then
                outputBitmap = icon.SelectedImage
            End If

            Return outputBitmap

        Catch ex As Exception
            ' Missing files, bad magic and decode errors all end here, so callers never see an
            ' exception, only Nothing.
            MessageBox.Show("Failed to load icon:" &
                            Environment.NewLine &
                            Environment.NewLine &
                            ex.Message,
                            "Parse Error",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the whole file into memory. The drawer-data flag must be known before the classic
    ''' images are located, because it moves their start. NewIcons are checked last so they can
    ''' replace the classic bitmaps.
    ''' </summary>
    Private Function ParseIconFile(path As String) As AmigaIcon
        Dim bytes As Byte() = File.ReadAllBytes(path)

        ' 78 is where the DiskObject ends: do_StackSize at 74 plus its 4 bytes.
        If bytes.Length < 78 Then
            Throw New Exception(
            "File is too small to contain an Amiga DiskObject.")
        End If

        Dim magic As UShort = ReadU16BE(bytes, 0)
        ' Any other first word is rejected before any further field is read.
        If magic <> &HE310 Then
            Throw New Exception(
            "Invalid Amiga icon magic. Expected $E310, found $" &
            magic.ToString("X4") & ".")
        End If

        Dim icon As New AmigaIcon()

        icon.FileName = path
        icon.Version = ReadU16BE(bytes, 2)

        ' ------------------------------------------------------------
        ' Exact DiskObject offsets from workbench/workbench.h
        '
        ' 0   magic              UWORD
        ' 2   version            UWORD
        ' 4   gadget.LeftEdge    WORD
        ' 6   gadget.TopEdge     WORD
        '  ... gadget fields
        ' 32  gadget.UserData
        ' 36  gadget.SpecialInfo
        ' 40  gadget.GadgetID
        ' 42  gadget.GadgetRender
        ' 46  gadget.SelectRender
        ' 48  do_Type            UBYTE
        ' 50  do_DefaultTool    APTR
        ' 54  do_ToolTypes      APTR
        ' 58  do_CurrentX       LONG
        ' 62  do_CurrentY       LONG
        ' 66  do_DrawerData     APTR
        ' 70  do_ToolWindow     APTR
        ' 74  do_StackSize      LONG
        ' ------------------------------------------------------------

        icon.IconType = bytes(48)
        ' Only values 1 to 8 have names; every other type byte maps to "Unknown".
        icon.TypeName = GetIconTypeName(icon.IconType)
        ' Read as signed, so a stored value with the top bit set comes out negative.
        icon.StackSize = ReadS32BE(bytes, 74)

        Dim defaultToolPtr As UInteger = ReadU32BE(bytes, 50)
        ' The pointer is used as a file offset. A value of zero or one past the end of the file
        ' leaves DefaultTool as Nothing.
        If defaultToolPtr <> 0 Then
            Dim offset As Integer = SafePointerToOffset(defaultToolPtr, bytes.Length)
            If offset >= 0 Then
                icon.DefaultTool = ReadCString(bytes, offset)
            End If
        End If

        Dim toolTypesPtr As UInteger = ReadU32BE(bytes, 54)
        ' If the pointer doesn't resolve, ToolTypes keeps the empty list from its field
        ' initializer, so it is never Nothing here.
        If toolTypesPtr <> 0 Then
            Dim offset As Integer = SafePointerToOffset(toolTypesPtr, bytes.Length)
            If offset >= 0 Then
                icon.ToolTypes = ReadToolTypes(bytes, offset)
            End If
        End If

        Dim drawerDataPtr As UInteger = ReadU32BE(bytes, 66)
        ' Only the pointer is tested. ParseClassicImages skips the 56 drawer-data bytes without
        ' reading them.
        icon.DrawerDataPresent = (drawerDataPtr <> 0)

        ' ------------------------------------------------------------
        ' Classic icon images come after DiskObject and optional DrawerData.
        ' ------------------------------------------------------------
        Dim normalImage As Bitmap = Nothing
        Dim selectedImage As Bitmap = Nothing
        Dim normalInfo As ClassicImageInfo = Nothing
        Dim selectedInfo As ClassicImageInfo = Nothing

        ' On False the image fields stay Nothing but the icon is still returned, so NewIcons data
        ' alone can still supply images. HasClassic depends only on the normal image.
        If ParseClassicImages(bytes, icon.DrawerDataPresent, normalImage, selectedImage, normalInfo, selectedInfo) Then

            icon.NormalImage = normalImage
            icon.SelectedImage = selectedImage
            icon.NormalImageInfo = normalInfo
            icon.SelectedImageInfo = selectedInfo
            icon.HasClassic = (normalImage IsNot Nothing)
        End If

        ' ------------------------------------------------------------
        ' Basic tooltype checks.
        ' ------------------------------------------------------------
        If Not (icon.ToolTypes Is Nothing) AndAlso icon.ToolTypes.Count > 0 Then

            ' Detection alone sets HasNewIcons, even when decoding later fails or yields nothing.
            If ContainsNewIcons(icon.ToolTypes) Then

                icon.HasNewIcons = True

                ' Decoding errors are swallowed here, so a bad NewIcons block leaves the classic
                ' images in place.
                Try
                    Dim newIcons As Bitmap() = ParseNewIcons(icon.ToolTypes)

                    If newIcons IsNot Nothing Then

                        ' Each NewIcons image replaces its classic counterpart only if it decoded.
                        ' The old bitmap is disposed first so its GDI+ resources are released.
                        If newIcons.Length > 0 AndAlso newIcons(0) IsNot Nothing Then
                            If Not (icon.NormalImage Is Nothing) Then icon.NormalImage.Dispose()
                            icon.NormalImage = newIcons(0)
                        End If

                        If newIcons.Length > 1 AndAlso newIcons(1) IsNot Nothing Then
                            If Not (icon.SelectedImage Is Nothing) Then icon.SelectedImage.Dispose()
                            icon.SelectedImage = newIcons(1)
                        End If

                    End If

                Catch
                    ' Do not prevent the classic icon from loading.
                End Try

            End If

        End If

        Return icon

    End Function

    ''' <summary>
    ''' Accepts the pointer only if it falls inside the file. With a length of 1000, a pointer of
    ''' 900 returns 900, while 1000 or zero returns -1.
    ''' </summary>
    Private Function SafePointerToOffset(pointer As UInteger, fileLength As Integer) As Integer
        If pointer = 0 Then Return -1

        ' Classic Workbench icon files usually store actual file offsets here.
        If pointer < CUInt(fileLength) Then
            Return CInt(pointer)
        End If

        Return -1
    End Function

    Private Function GetIconTypeName(t As Integer) As String
        Select Case t
            Case 1 : Return "Disk"
            Case 2 : Return "Drawer"
            Case 3 : Return "Tool"
            Case 4 : Return "Project"
            Case 5 : Return "Garbage"
            Case 6 : Return "Device"
            Case 7 : Return "Kick"
            Case 8 : Return "AppIcon"
            Case Else : Return "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' Scans forward to a NUL byte or to the end of the array, so an unterminated string runs to
    ''' the end of the file. An offset outside the array gives Nothing, and a NUL at the offset
    ''' gives an empty string. The ASCII decoder turns bytes above 127 into "?".
    ''' </summary>
    Private Function ReadCString(data As Byte(), offset As Integer) As String
        If data Is Nothing OrElse offset < 0 OrElse offset >= data.Length Then
            Return Nothing
        End If

        Dim i As Integer = offset
        While i < data.Length AndAlso data(i) <> 0
            i += 1
        End While

        If i <= offset Then
            Return String.Empty
        End If

        Return Encoding.ASCII.GetString(data, offset, i - offset)

    End Function

    ''' <summary>
    ''' A length byte followed by that many bytes, so bytes 03 41 42 43 give "ABC" and a string
    ''' holds at most 255 characters. A length that runs past the array gives Nothing.
    ''' </summary>
    Private Function ReadBSTR(data As Byte(), offset As Integer) As String
        If data Is Nothing OrElse offset < 0 OrElse offset >= data.Length Then
            Return Nothing
        End If

        Dim length As Integer = data(offset)

        If length = 0 Then
            Return String.Empty
        End If

        If offset + 1 + length > data.Length Then
            Return Nothing
        End If

        ' ISO-8859-1 keeps every byte as the character of the same number, as NewIcons data needs.
        Return Encoding.GetEncoding(28591).GetString(data, offset + 1, length)

    End Function

    ''' <summary>
    ''' Walks 4-byte entries from the offset until a zero entry or the end of the array. Each entry
    ''' inside the file is read as a length-prefixed string. Entries outside the file, or strings
    ''' that don't fit, are dropped silently, so the list can be shorter than the array.
    ''' </summary>
    Private Function ReadToolTypes(data As Byte(), offset As Integer) As List(Of String)

        Dim toolTypes As New List(Of String)

        If data Is Nothing OrElse offset < 0 OrElse offset >= data.Length Then
            Return toolTypes
        End If

        Dim pos As Integer = offset

        ' ToolTypes array is a NULL-terminated list of APTRs.
        While pos + 4 <= data.Length
            Dim entryPtr As UInteger = ReadU32BE(data, pos)
            pos += 4

            If entryPtr = 0 Then
                Exit While
            End If

            If entryPtr < CUInt(data.Length) Then
                Dim s As String = ReadBSTR(data, CInt(entryPtr))
                If s IsNot Nothing Then
                    toolTypes.Add(s)
                End If
            End If
        End While

        Return toolTypes

    End Function

    ''' <summary>
    ''' Results go out through ByRef parameters, which are cleared first. normalInfo can stay set on
    ''' a False return, but ParseIconFile copies the outputs only on True.
    ''' </summary>
    Private Function ParseClassicImages(
    data As Byte(),
    hasDrawerData As Boolean,
    ByRef normalImage As Bitmap,
    ByRef selectedImage As Bitmap,
    ByRef normalInfo As ClassicImageInfo,
    ByRef selectedInfo As ClassicImageInfo) As Boolean

        normalImage = Nothing
        selectedImage = Nothing
        normalInfo = Nothing
        selectedInfo = Nothing

        If data Is Nothing OrElse data.Length < 78 Then
            Return False
        End If

        ' The first Image header sits right after the DiskObject at 78, or at 134 when the 56
        ' drawer-data bytes are present.
        Dim offset As Integer = 78

        If hasDrawerData Then
            If offset + 56 > data.Length Then
                Return False
            End If

            offset += 56
        End If

        ' First image = normal icon image.
        Dim firstImage As ClassicImageInfo = ReadClassicImageHeader(data, offset)

        If firstImage Is Nothing Then
            Return False
        End If

        normalInfo = firstImage

        If Not ValidateImageData(data, firstImage) Then

            ' Fallback for simple local files.
            ' Some defective files can have a broken ImageData pointer,
            ' but the real image data still follows immediately after
            ' the 20-byte Image structure.
            Dim fallbackDataOffset As Integer = offset + 20

            If fallbackDataOffset + firstImage.DataSize <= data.Length Then
                ' firstImage is the same object as normalInfo, so the caller also sees this
                ' corrected offset.
                firstImage.ImageDataOffset = fallbackDataOffset
            Else
                Return False
            End If

        End If

        normalImage = DecodeClassicImage(data, firstImage)

        If normalImage Is Nothing Then
            Return False
        End If

        ' Second image immediately follows first classic image data.
        Dim secondOffset As Integer = firstImage.ImageDataOffset + firstImage.DataSize

        ' The second header starts where the first image's data ends: data at 98 with a DataSize
        ' of 240 puts it at 338. A full 20-byte header must fit there. If the first image used its
        ' own pointer, this position follows wherever that pointer pointed.
        If secondOffset + 20 <= data.Length Then

            Dim secondImage As ClassicImageInfo = ReadClassicImageHeader(data, secondOffset)

            If secondImage IsNot Nothing AndAlso secondImage.Width > 0 AndAlso secondImage.Height > 0 Then

                If ValidateImageData(data, secondImage) Then

                    selectedInfo = secondImage
                    ' If decoding fails, selectedImage stays Nothing while selectedInfo is still
                    ' set.
                    selectedImage = DecodeClassicImage(data, secondImage)

                Else

                    ' Same fallback for the inactive/selected image.
                    Dim fallbackDataOffset As Integer = secondOffset + 20

                    If fallbackDataOffset + secondImage.DataSize <= data.Length Then
                        secondImage.ImageDataOffset = fallbackDataOffset
                        selectedInfo = secondImage
                        selectedImage = DecodeClassicImage(data, secondImage)
                    End If

                End If

            End If

        End If

        ' True whenever the normal image decoded, whatever happened to the second one.
        Return (normalImage IsNot Nothing)

    End Function

    ''' <summary>
    ''' Returns Nothing if the 20 bytes don't fit, or if the width or height falls outside 1 to 4096
    ''' or the depth outside 1 to 8. An ImageData pointer outside the file becomes -1.
    ''' ValidateImageData rejects that, which sends ParseClassicImages to its fallback.
    ''' </summary>
    Private Function ReadClassicImageHeader(data As Byte(), offset As Integer) As ClassicImageInfo

        If data Is Nothing OrElse offset < 0 OrElse offset + 20 > data.Length Then
            Return Nothing
        End If

        Dim img As New ClassicImageInfo()

        img.HeaderOffset = offset

        ' Amiga Image structure, used by Workbench icons:
        '
        ' 0  LeftEdge     WORD
        ' 2  TopEdge      WORD
        ' 4  Width        WORD
        ' 6  Height       WORD
        ' 8  Depth        WORD
        '10  ImageData    APTR, file offset for local icons
        '14  PlanePick    UBYTE
        '15  PlaneOnOff   UBYTE
        '16  NextImage    APTR

        img.LeftEdge = ReadS16BE(data, offset)
        img.TopEdge = ReadS16BE(data, offset + 2)

        img.Width = ReadU16BE(data, offset + 4)
        img.Height = ReadU16BE(data, offset + 6)
        img.Depth = ReadU16BE(data, offset + 8)

        img.ImageDataOffset = SafePointerToOffset(ReadU32BE(data, offset + 10), data.Length)

        img.PlanePick = data(offset + 14)
        img.PlaneOnOff = data(offset + 15)
        img.NextImage = ReadU32BE(data, offset + 16)

        If img.Width <= 0 OrElse img.Width > 4096 Then Return Nothing
        If img.Height <= 0 OrElse img.Height > 4096 Then Return Nothing
        If img.Depth <= 0 OrElse img.Depth > 8 Then Return Nothing

        ' Classic Amiga image rows are WORD aligned and may contain padding.
        img.BytesPerRow = ((img.Width + 15) \ 16) * 2
        ' Width 37 rounds up to 3 words, so BytesPerRow is 6. Height 20 gives a PlaneSize of 120,
        ' and depth 2 gives a DataSize of 240.
        img.PlaneSize = img.BytesPerRow * img.Height
        img.DataSize = img.PlaneSize * img.Depth

        Return img

    End Function

    ''' <summary>
    ''' The last test is written as a subtraction so that offset plus size can't overflow Integer.
    ''' </summary>
    Private Function ValidateImageData(data As Byte(), img As ClassicImageInfo) As Boolean

        If img Is Nothing Then Return False
        If img.ImageDataOffset < 0 Then Return False
        If img.DataSize <= 0 Then Return False
        If img.ImageDataOffset > data.Length Then Return False
        If img.DataSize > data.Length - img.ImageDataOffset Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Builds each pixel's colour index bit by bit: bit n comes from plane n if that plane is
    ''' picked, otherwise from PlaneOnOff. Returns Nothing if the image data doesn't fit the file.
    ''' </summary>
    Private Function DecodeClassicImage(data As Byte(), img As ClassicImageInfo) As Bitmap

        If Not ValidateImageData(data, img) Then Return Nothing

        ' Depth 3 gives 8 entries, all taken from WorkbenchPalette. Depth 5 gives 32, with entries
        ' 16 to 31 black.
        Dim colorCount As Integer = 1 << img.Depth
        Dim palette As Color() = GetWorkbenchPalette(colorCount)

        Dim bmp As New Bitmap(img.Width, img.Height, PixelFormat.Format32bppArgb)

        For y As Integer = 0 To img.Height - 1

            For x As Integer = 0 To img.Width - 1

                ' For x = 19: word 1, bit 3, mask 1 << 12 = &H1000.
                Dim wordIndex As Integer = x \ 16

                ' Amiga bitplane data is ordered most-significant bit first.
                ' Therefore pixel 0 starts at bit 15 and counts downwards.
                Dim bitInWord As Integer = x And 15
                Dim bitMask As Integer = 1 << (15 - bitInWord)

                Dim colorIndex As Integer = 0
                Dim pickedPlane As Integer = 0

                For plane As Integer = 0 To img.Depth - 1

                    If (img.PlanePick And (1 << plane)) = 0 Then
                        Continue For
                    End If

                    ' Only picked planes are stored, one after another, so a plane's data is found by
                    ' the number of picked planes before it.
                    Dim bitplaneDataOffset As Integer =
                        img.ImageDataOffset +
                        pickedPlane * img.PlaneSize +
                        y * img.BytesPerRow +
                        wordIndex * 2
                    ' The counter moves only for picked planes. With PlanePick 5 (binary 101),
                    ' plane 0 reads the first block and plane 2 the next one, one PlaneSize later.
                    pickedPlane += 1

                    ' A word past the end of the data is skipped, so that plane's bit stays 0.
                    If bitplaneDataOffset + 1 >= data.Length Then Continue For

                    Dim planeWord As Integer =
                    (CInt(data(bitplaneDataOffset)) << 8) Or data(bitplaneDataOffset + 1)

                    If (planeWord And bitMask) <> 0 Then
                        colorIndex = colorIndex Or (1 << plane)
                    End If

                Next

                ' Planes not picked take their bit from PlaneOnOff.
                For plane As Integer = 0 To 7

                    ' Covers all eight bits, not just Depth. With PlanePick 1 and PlaneOnOff 2,
                    ' bit 1 is always set, so pixels get index 2 or 3.
                    If (img.PlanePick And (1 << plane)) = 0 Then

                        If (img.PlaneOnOff And (1 << plane)) <> 0 Then
                            colorIndex = colorIndex Or (1 << plane)
                        End If

                    End If

                Next

                ' An out-of-range index, for example from a PlaneOnOff bit above Depth, falls back
                ' to 0 and so draws as transparent.
                If colorIndex < 0 OrElse colorIndex >= palette.Length Then
                    colorIndex = 0
                End If

                If colorIndex = 0 Then
                    bmp.SetPixel(x, y, Color.Transparent)
                Else
                    bmp.SetPixel(x, y, palette(colorIndex))
                End If

            Next

        Next

        Return bmp

    End Function

    ''' <summary>
    ''' Copies the first count entries of WorkbenchPalette and pads the rest with black; a count
    ''' below 1 is treated as 1.
    ''' </summary>
    Private Function GetWorkbenchPalette(count As Integer) As Color()
        If count < 1 Then count = 1
        Dim palette(count - 1) As Color
        For i As Integer = 0 To count - 1
            If i < WorkbenchPalette.Length Then
                palette(i) = WorkbenchPalette(i)
            Else
                palette(i) = Color.Black
            End If
        Next
        Return palette
    End Function

    ''' <summary>
    ''' Case-insensitive. Any entry containing "DON'T EDIT", or starting with IM1= or IM2=, counts
    ''' as NewIcons, whether or not image lines follow.
    ''' </summary>
    Private Function ContainsNewIcons(toolTypes As List(Of String)) As Boolean

        If toolTypes Is Nothing Then
            Return False
        End If

        For Each t As String In toolTypes

            If t Is Nothing Then
                Continue For
            End If

            If t.IndexOf("DON'T EDIT", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            If t.StartsWith("IM1=", StringComparison.OrdinalIgnoreCase) Then Return True
            If t.StartsWith("IM2=", StringComparison.OrdinalIgnoreCase) Then Return True

        Next

        Return False

    End Function

    ''' <summary>
    ''' Collects the IM1 and IM2 payloads with their four-character prefix removed. Without IM1
    ''' lines it returns Nothing, even when IM2 lines exist. Otherwise it returns two slots, the
    ''' second Nothing when there is no IM2 data.
    ''' </summary>
    Private Function ParseNewIcons(toolTypes As List(Of String)) As Bitmap()

        If toolTypes Is Nothing Then Return Nothing

        Dim im1Lines As New List(Of String)()
        Dim im2Lines As New List(Of String)()
        Dim currentTarget As List(Of String) = Nothing

        For Each t As String In toolTypes

            If t Is Nothing Then
                Continue For

            End If

            If t.StartsWith("IM1=", StringComparison.OrdinalIgnoreCase) Then

                currentTarget = im1Lines
                currentTarget.Add(t.Substring(4))

            ElseIf t.StartsWith("IM2=", StringComparison.OrdinalIgnoreCase) Then

                currentTarget = im2Lines
                currentTarget.Add(t.Substring(4))

            ElseIf currentTarget IsNot Nothing AndAlso t.Length > 0 Then

                ' Every non-empty entry after an IM line counts as its continuation until the next
                ' IM line, including unrelated tool types that come after it.
                currentTarget.Add(t)

            End If

        Next

        If im1Lines.Count = 0 Then
            Return Nothing
        End If

        Dim images(1) As Bitmap
        images(0) = DecodeNewIconImage(im1Lines)

        If im2Lines.Count > 0 Then
            images(1) = DecodeNewIconImage(im2Lines)
        End If

        Return images

    End Function

    ''' <summary>
    ''' The lines are joined and read as a 5-character header, then a 7-bit stream that holds the
    ''' palette followed by the pixels. Header characters are offset by 33. Width and height take
    ''' one character each, and the colour count takes two 6-bit digits, so header values 34 and 33
    ''' give (1 &lt;&lt; 6) Or 0 = 64 colours. A "B" first character turns on transparency.
    ''' </summary>
    Private Function DecodeNewIconImage(lines As List(Of String)) As Bitmap

        If lines Is Nothing OrElse lines.Count = 0 Then Return Nothing

        Dim source As String = String.Join(String.Empty, lines)

        If source.Length < 5 Then Return Nothing

        Dim header As Byte() = Encoding.ASCII.GetBytes(source.Substring(0, 5))

        Dim useTransparency As Boolean = (header(0) = Asc("B"c))
        Dim width As Integer = header(1) - 33
        Dim height As Integer = header(2) - 33
        Dim colorCount As Integer = ((header(3) - 33) << 6) Or (header(4) - 33)

        If width <= 0 OrElse height <= 0 OrElse colorCount <= 0 Then Return Nothing
        ' More than 256 colours is rejected before any palette is allocated.
        If colorCount > 256 Then Return Nothing

        Dim encoded As New List(Of Integer)()

        For i As Integer = 5 To source.Length - 1

            ' 32 to 111 map to 0 to 79, and 161 to 208 map to 80 to 127. 209 to 255 expand to (ch
            ' - 208) * 7 zero values, so 210 adds 14. Every other character is ignored.
            Dim ch As Integer = AscW(source(i))

            If ch >= 32 AndAlso ch <= 111 Then
                encoded.Add(ch - 32)

            ElseIf ch >= 161 AndAlso ch <= 208 Then
                encoded.Add(ch - 81)

            ElseIf ch >= 209 AndAlso ch <= 255 Then

                Dim run As Integer = ch - 208

                For r As Integer = 0 To run * 7 - 1
                    encoded.Add(0)
                Next

            End If

        Next

        Dim palette(colorCount - 1) As Color
        Dim offset As Integer = 0

        For i As Integer = 0 To colorCount - 1

            ' Each colour needs three more values; if they run out, the whole image is rejected.
            If offset + 2 >= encoded.Count Then Return Nothing

            ' Each 7-bit value is doubled, so 127 becomes 254; the cap at 255 is never reached.
            Dim r As Integer = Math.Min(255, encoded(offset) * 2)
            Dim g As Integer = Math.Min(255, encoded(offset + 1) * 2)
            Dim b As Integer = Math.Min(255, encoded(offset + 2) * 2)

            palette(i) = Color.FromArgb(r, g, b)
            offset += 3

        Next

        Dim bitsPerPixel As Integer = 1

        ' The smallest bit width whose range covers the colour count, at least 1: 2 colours need 1
        ' bit, 5 need 3, and 64 need 6.
        While (1 << bitsPerPixel) < colorCount
            bitsPerPixel += 1
        End While

        Dim bmp As New Bitmap(width, height, PixelFormat.Format32bppArgb)
        Dim accumulator As Integer = 0
        Dim accumulatorBits As Integer = 0
        Dim pixelIndex As Integer = 0
        Dim mask As Integer = (1 << bitsPerPixel) - 1

        ' Pixel bits start right after the last palette value. Each value adds 7 bits at the
        ' bottom of the accumulator, and pixels are taken from the top as soon as enough bits
        ' exist. At 3 bits per pixel, one value yields two pixels and leaves 1 bit over.
        For i As Integer = offset To encoded.Count - 1

            accumulator = (accumulator << 7) Or encoded(i)
            accumulatorBits += 7

            ' Stops at width * height, so surplus data is ignored. Short data leaves the remaining
            ' pixels unset.
            While accumulatorBits >= bitsPerPixel AndAlso pixelIndex < (width * height)

                accumulatorBits -= bitsPerPixel
                Dim colorIndex As Integer = (accumulator >> accumulatorBits) And mask

                ' An index at or above the colour count, possible when bitsPerPixel covers more
                ' values than the palette has, is drawn as colour 0.
                If colorIndex >= colorCount Then colorIndex = 0

                Dim x As Integer = pixelIndex Mod width
                Dim y As Integer = pixelIndex \ width

                ' Index 0 is transparent only when the header asked for it; otherwise it takes
                ' palette(0).
                If useTransparency AndAlso colorIndex = 0 Then

                    bmp.SetPixel(x, y, Color.Transparent)

                Else

                    bmp.SetPixel(x, y, palette(colorIndex))

                End If

                pixelIndex += 1

            End While

        Next

        Return bmp

    End Function

End Module
