Public Class RospriteDecoder
	'Old mode information table
	Private ReadOnly OldModeInfoArr As OldModeInfo() = {
		New OldModeInfo With {.Mode =  0, .FgBpp = 1, .Xdpi = 90, .Ydpi = 45},
		New OldModeInfo With {.Mode =  1, .FgBpp = 2, .Xdpi = 45, .Ydpi = 45},
		New OldModeInfo With {.Mode =  2, .FgBpp = 4, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode =  4, .FgBpp = 1, .Xdpi = 45, .Ydpi = 45},
		New OldModeInfo With {.Mode =  5, .FgBpp = 2, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode =  8, .FgBpp = 2, .Xdpi = 90, .Ydpi = 45},
		New OldModeInfo With {.Mode =  9, .FgBpp = 4, .Xdpi = 45, .Ydpi = 45},
		New OldModeInfo With {.Mode = 10, .FgBpp = 8, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 11, .FgBpp = 2, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 12, .FgBpp = 4, .Xdpi = 90, .Ydpi = 45},
		New OldModeInfo With {.Mode = 13, .FgBpp = 8, .Xdpi = 45, .Ydpi = 45},
		New OldModeInfo With {.Mode = 14, .FgBpp = 4, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 15, .FgBpp = 8, .Xdpi = 90, .Ydpi = 45},
		New OldModeInfo With {.Mode = 16, .FgBpp = 4, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 17, .FgBpp = 4, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 18, .FgBpp = 1, .Xdpi = 90, .Ydpi = 90},
		New OldModeInfo With {.Mode = 19, .FgBpp = 2, .Xdpi = 90, .Ydpi = 90},
		New OldModeInfo With {.Mode = 20, .FgBpp = 4, .Xdpi = 90, .Ydpi = 90},
		New OldModeInfo With {.Mode = 21, .FgBpp = 8, .Xdpi = 90, .Ydpi = 90},
		New OldModeInfo With {.Mode = 22, .FgBpp = 4, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 23, .FgBpp = 1, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 24, .FgBpp = 8, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 25, .FgBpp = 1, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 26, .FgBpp = 2, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 27, .FgBpp = 4, .Xdpi = 90, .Ydpi = 90},
		New OldModeInfo With {.Mode = 28, .FgBpp = 8, .Xdpi = 90, .Ydpi = 90},
		New OldModeInfo With {.Mode = 29, .FgBpp = 1, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 30, .FgBpp = 2, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 31, .FgBpp = 4, .Xdpi = 90, .Ydpi = 90},
		New OldModeInfo With {.Mode = 32, .FgBpp = 8, .Xdpi = 90, .Ydpi = 90},
		New OldModeInfo With {.Mode = 33, .FgBpp = 1, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 34, .FgBpp = 2, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 35, .FgBpp = 4, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 36, .FgBpp = 8, .Xdpi = 90, .Ydpi = 45},
		New OldModeInfo With {.Mode = 37, .FgBpp = 1, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 38, .FgBpp = 2, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 39, .FgBpp = 4, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 40, .FgBpp = 8, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 41, .FgBpp = 1, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 42, .FgBpp = 2, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 43, .FgBpp = 4, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 44, .FgBpp = 1, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 45, .FgBpp = 2, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 46, .FgBpp = 4, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 47, .FgBpp = 8, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 48, .FgBpp = 4, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 49, .FgBpp = 8, .Xdpi =  0, .Ydpi =  0},
		New OldModeInfo With {.Mode = 107, .FgBpp = 16, .Xdpi = 0, .Ydpi = 0}
	}

	Private Class OldModeInfo
		Public Mode As UInteger
		Public FgBpp As Integer
		Public Xdpi As Integer
		Public Ydpi As Integer
	End Class

	Dim Data As Byte()

	Public Function DecodeFile(filename As String) As Bitmap
		Data = IO.File.ReadAllBytes(filename)
		Return Decode()
	End Function

	Private Function GetUInt32(pos As Integer) As UInteger
		Return BitConverter.ToUInt32(Data, pos)
	End Function

	Private Function GetUInt16(pos As Integer) As UInt16
		Return BitConverter.ToUInt16(Data, pos)
	End Function

	Private Function GetRgb(pos As Integer) As Color
		Dim R = Data(pos)
		Dim G = Data(pos + 1)
		Dim B = Data(pos + 2)
		Return Color.FromArgb(255, R, G, B)
	End Function

	Private Function AverageColor(c1 As Color, c2 As Color) As Color
		Dim A As Byte = CByte((CInt(c1.A) + c2.A) \ 2)
		Dim R As Byte = CByte((CInt(c1.R) + c2.R) \ 2)
		Dim G As Byte = CByte((CInt(c1.G) + c2.G) \ 2)
		Dim B As Byte = CByte((CInt(c1.B) + c2.B) \ 2)
		Return Color.FromArgb(A, R, G, B)
	End Function

	Private Function GetPal4(k As Integer) As Color
		If k < 0 OrElse k > 3 Then Return Color.Black
		Dim pal As Color() = {
			Color.White,
			Color.FromArgb(255, 187, 187, 187),
			Color.FromArgb(255, 119, 119, 119),
			Color.Black
		}
		Return pal(k)
	End Function

	Private Function GetPal16(k As Integer) As Color
		If k < 0 OrElse k > 15 Then Return Color.Black
		Dim pal As Color() = {
			Color.White,
			Color.FromArgb(255, 221, 221, 221),
			Color.FromArgb(255, 187, 187, 187),
			Color.FromArgb(255, 153, 153, 153),
			Color.FromArgb(255, 119, 119, 119),
			Color.FromArgb(255, 85, 85, 85),
			Color.FromArgb(255, 51, 51, 51),
			Color.Black,
			Color.FromArgb(255, 68, 153, 255),
			Color.FromArgb(255, 238, 238, 0),
			Color.FromArgb(255, 0, 204, 0),
			Color.FromArgb(255, 221, 0, 0),
			Color.FromArgb(255, 238, 238, 187),
			Color.FromArgb(255, 85, 136, 0),
			Color.FromArgb(255, 255, 187, 0),
			Color.FromArgb(255, 0, 187, 255)
		}
		Return pal(k)
	End Function

	Private Function GetPal256(k As Integer) As Color
		If k < 0 OrElse k > 255 Then Return Color.Black
		Dim R As Byte = (k Mod 8) + ((k Mod 32) \ 16) * 8
		Dim G As Byte = (k Mod 4) + ((k Mod 128) \ 32) * 4
		Dim B As Byte = (k Mod 4) + ((k Mod 16) \ 8) * 4 + (k \ 128) * 8
		R = (R << 4) Or R
		G = (G << 4) Or G
		B = (B << 4) Or B
		Return Color.FromArgb(255, R, G, B)
	End Function

	Private Function IsGrayscalePalette(pal As Color(), nColors As Integer) As Boolean
		For i As Integer = 0 To nColors - 1
			If pal(i).R <> pal(i).G OrElse pal(i).G <> pal(i).B Then Return False
		Next
		Return True
	End Function

	'Decode the image
	Private Function Decode() As Bitmap
		If Data.Length < 12 Then Return Nothing

		'Read main header (the file does not hold the first word of the sprite area)
		'Bytes                Meaning
		'0-3                  Number of sprites stored in the sprite area.
		'4-7                  Offset into the sprite area of the first sprite.
		'8-11                 Offset into the sprite area of the first free word.
		Dim nSprites As UInteger = GetUInt32(0)
		Dim offsetOfFirstSprite As UInteger = GetUInt32(4)
		Dim offsetOfFirstSpriteHeader As Integer = CInt(offsetOfFirstSprite) - 4
		Dim offsetOfFreeWord As UInteger = GetUInt32(8)
		Dim offsetOfFreeArea As Integer = CInt(offsetOfFreeWord) - 4

		'Verify we have enough data
		If nSprites < 1 OrElse nSprites > 1000 Then Return Nothing
		If offsetOfFirstSpriteHeader < 0 OrElse offsetOfFirstSpriteHeader + 48 > Data.Length Then Return Nothing
		If offsetOfFreeArea > Data.Length Then Return Nothing

		'Process the first sprite
		Dim pos = offsetOfFirstSpriteHeader
		Dim spriteSize As UInteger = GetUInt32(pos)
		If spriteSize < 40 OrElse pos + CInt(spriteSize) > Data.Length Then Return Nothing
		Return DecodeSprite(pos, spriteSize)
	End Function

#Region "Main functions"
	'Decode a sprite
	Private Function DecodeSprite(spritePos As Integer, len As Integer) As Bitmap
		Dim pos = spritePos + 4 'Skip sprite size word

		'Read sprite header
		'Offset  Size  Value                Meaning
		'0       12                         Zero-terminated and padded name of the sprite.
		'12      4     Width-1              The width of the sprite in words minus 1
		'16      4     Height-1             The height of the sprite in scanlines minus 1
		'20      4                          First bit used in the left word of each scanline
		'24      4                          Last bit used in the right word of each scanline
		'28      4                          Offset of the image data
		'32      4                          Offset of the mask data
		'36      4                          Screen mode
		Dim nameBytes As Byte() = New Byte(11) {}
		Array.Copy(Data, pos, nameBytes, 0, 12)
		Dim name = Text.Encoding.ASCII.GetString(nameBytes).TrimEnd(vbNullChar)
		pos += 12
		Dim widthInWords As Integer = CInt(GetUInt32(pos)) + 1
		pos += 4
		Dim height As Integer = CInt(GetUInt32(pos)) + 1
		pos += 4
		Dim leftBit As Integer = CInt(GetUInt32(pos))
		pos += 4
		If leftBit > 31 Then
			leftBit = 31
		End If
		Dim rightBit As Integer = CInt(GetUInt32(pos))
		pos += 4
		If rightBit > 31 Then
			rightBit = 31
		End If
		If leftBit < 0 OrElse leftBit > 31 OrElse rightBit < 0 OrElse rightBit > 31 OrElse leftBit > rightBit Then Return Nothing

		'Read offsets for image data and mask data
		Dim imageOffset = GetUInt32(pos)
		pos += 4
		Dim maskOffset = GetUInt32(pos)
		pos += 4
		Dim imagePos As Integer = spritePos + CInt(imageOffset)
		Dim maskPos As Integer = spritePos + CInt(maskOffset)

		'Width of the image in bytes (as stored in the file)
		Dim imageWidthBytes As Integer = widthInWords * 4
		Dim imageSize As Integer = imageWidthBytes * height
		If imagePos < 0 OrElse imagePos + imageSize > spritePos + len Then Return Nothing
		'A mask is present if its offset lies after the image offset and inside the sprite
		Dim hasMask = maskOffset > imageOffset AndAlso maskOffset < len
		Dim maskValid = hasMask

		'Read screen mode and determine the color depth
		'Bits  Value              Meaning
		'0-6   0-127              Old style: a real screen mode number (bits 27-30 are 0)
		'1-13                     New style: vertical resolution (in DPI)
		'14-26                    New style: horizontal resolution (in DPI)
		'27-30 1-6                The colour depth of the sprite (1bpp, 2bpp, 4bpp, 8bpp, 16bpp or 32bpp, respectively)
		'31                       New style: 8bpp alpha mask instead of 1bpp mask
		Dim modeSelector As UInteger = GetUInt32(pos)
		pos += 4
		Dim screenModeType As UInteger = (modeSelector And &H78000000UI) >> 27

		'Depending on the type of screen mode, read bpp, width and height
		Dim bpp = 0
		Dim mXdpi = 0
		Dim mYdpi = 0
		Dim maskType = 0
		Dim maskBpp = 0
		Dim maskRowspan = 0

		If screenModeType = 0 Then
			'Screen mode 0 is for "old-style" screen modes
			'Read bpp, width and height information from our table
			Dim found = False
			For Each mi As OldModeInfo In OldModeInfoArr
				If modeSelector = mi.Mode Then
					bpp = mi.FgBpp
					mXdpi = mi.Xdpi
					mYdpi = mi.Ydpi
					found = True
					Exit For
				End If
			Next
			If Not found OrElse bpp = 0 Then Throw New Exception(String.Format("Screen mode {0} not supported", modeSelector))
			If hasMask Then
				maskType = 1
				maskRowspan = 4 * widthInWords
				maskBpp = bpp
			End If
			If bpp > 8 AndAlso hasMask Then maskValid = False
		Else
			'Another screen mode format
			'Read bpp, width and height
			mXdpi = CInt((modeSelector And &H7FFC000UI) >> 14)
			mYdpi = CInt((modeSelector And &H3FFEUI) >> 1)

			Select Case screenModeType
				Case 1
					bpp = 1
				Case 2
					bpp = 2
				Case 3
					bpp = 4
				Case 4
					bpp = 8
				Case 5
					bpp = 16
				Case 6
					bpp = 32
				Case Else
					Throw New Exception(String.Format("New format type {0} not supported", screenModeType))
			End Select
			If hasMask Then
				Dim maskSelector As Boolean = (modeSelector And &H80000000UI) <> 0
				If maskSelector Then
					maskType = 3
					maskBpp = 8
				Else
					maskType = 2
					maskBpp = 1
				End If
			End If
		End If

		'Number of bits in a row, stored in the file
		Dim widthInBits As Integer = widthInWords * 32
		'Pixels in a row, as stored in the file
		Dim widthInPixelsInFile As Integer = widthInBits \ bpp
		Dim xCropLeft As Integer = leftBit \ bpp
		Dim xCropRight As Integer = (32 - (rightBit + 1)) \ bpp
		Dim cropWidth As Integer = widthInPixelsInFile - xCropLeft - xCropRight
		Dim decodeWidth As Integer = widthInPixelsInFile - xCropRight 'xCropLeft + cropWidth
		If cropWidth < 1 OrElse height < 1 Then Return Nothing
		If cropWidth > widthInPixelsInFile Then Return Nothing

		'Row size of a new style mask, in bytes
		If maskType = 2 OrElse maskType = 3 Then maskRowspan = ((maskBpp * cropWidth + 31) \ 32) * 4

		If hasMask Then
			Dim maskSize As Long = CLng(maskRowspan) * height
			If maskPos < 0 OrElse CLng(maskPos) + maskSize > CLng(spritePos) + len Then maskValid = False
		End If

		'Decode palette
		Dim pal(255) As Color
		If bpp <= 8 Then
			'Go over what seems to be the palette in the file (even if bpp<8)
			Dim hasPalette As Boolean = False
			Dim paletteNcolors As Integer = 0
			Dim palOff As Integer = spritePos + 44
			Dim nBytesAvailable = imagePos - palOff
			If nBytesAvailable >= 8 AndAlso nBytesAvailable Mod 8 = 0 Then
				hasPalette = True
				paletteNcolors = Math.Min(256, nBytesAvailable \ 8)
			End If
			For k As Integer = 0 To 256 - 1
				If hasPalette AndAlso k < paletteNcolors Then
					Dim c0 = GetRgb(palOff + 8 * k + 1)
					Dim c1 = GetRgb(palOff + 8 * k + 4 + 1)
					pal(k) = If(c0 = c1, c0, AverageColor(c0, c1))
				ElseIf bpp = 4 AndAlso k < 16 Then
					pal(k) = GetPal16(k)
				ElseIf bpp = 2 AndAlso k < 4 Then
					pal(k) = GetPal4(k)
				ElseIf bpp = 1 AndAlso k < 2 Then
					pal(k) = If(k = 0, Color.White, Color.Black)
				Else
					pal(k) = GetPal256(k)
				End If
			Next
		End If

		'Initialize output bitmap
		Dim bmp = New Bitmap(decodeWidth, height, Drawing.Imaging.PixelFormat.Format32bppArgb)

		'Generate output bitmap bits
		Select Case bpp
			Case 1, 2, 4, 8 'Below 8 bpp, the pixels are NOT byte aligned in the data
				DecodePaletted(imagePos, bpp, widthInWords, decodeWidth, height, pal, bmp)
			Case 16
				Decode16bpp(imagePos, widthInWords, decodeWidth, height, bmp)
			Case 32
				Decode32bpp(imagePos, widthInWords, decodeWidth, height, bmp)
			Case Else
				Throw New Exception("Unsupported bits-per-pixel.")
		End Select

		'Decode and apply optional mask
		If hasMask AndAlso maskValid Then
			If maskBpp >= 1 AndAlso maskBpp <= 8 Then
				Dim maskWidthInPixelsInFile = If(maskType = 1, decodeWidth, cropWidth)
				Form1.lblInfo2.Text &= Environment.NewLine & "HasmMask: " & maskType.ToString
				ApplyMask(maskPos, maskBpp, maskRowspan, maskWidthInPixelsInFile, height, maskType, bmp)
			End If
		End If

		'Crop the pixels from the Left
		'The transparency crop was not removed from the image data, it is a "crop to the left".
		If decodeWidth = cropWidth AndAlso xCropLeft = 0 Then
			Return bmp 'No cropping to do
		Else
			Dim bm = New Bitmap(cropWidth, height, Drawing.Imaging.PixelFormat.Format32bppArgb)
			Using g = Graphics.FromImage(bm)
				Dim destRec = New Rectangle(0, 0, cropWidth, height)
				Dim srcRect = New Rectangle(xCropLeft, 0, cropWidth, height)
				g.DrawImage(bmp, destRec, srcRect, GraphicsUnit.Pixel)
			End Using
			bmp.Dispose()
			Return bm
		End If
	End Function

	'Decode color of bitmap at palette with color depth 1,2,4,8 bits per pixel
	Private Sub DecodePaletted(imageOffset As Integer, ByVal bpp As Integer, ByVal widthInWords As Integer, ByVal width As Integer, ByVal height As Integer, ByVal palette As Color(), ByVal bmp As Bitmap)
		Dim rowspan As Integer = widthInWords * 4
		For y As Integer = 0 To height - 1
			Dim offsetOfRow As Integer = imageOffset + y * rowspan
			Dim xInFile = 0
			For x As Integer = 0 To rowspan - 1
				Dim s0 As Byte = Data(offsetOfRow + x)
				Select Case bpp
					Case 8
						If xInFile < width Then
							bmp.SetPixel(xInFile, y, palette(s0))
							xInFile += 1
						End If
					Case 4
						If xInFile < width Then
							bmp.SetPixel(xInFile, y, palette(s0 And 15))
							xInFile += 1
						End If
						If xInFile < width Then
							bmp.SetPixel(xInFile, y, palette((s0 >> 4) And 15))
							xInFile += 1
						End If
					Case 2
						For shift As Integer = 0 To 6 Step 2
							If xInFile >= width Then Exit For
							bmp.SetPixel(xInFile, y, palette((s0 >> shift) And 3))
							xInFile += 1
						Next
					Case 1
						For shift As Integer = 0 To 7
							If xInFile >= width Then Exit For
							bmp.SetPixel(xInFile, y, palette((s0 >> shift) And 1))
							xInFile += 1
						Next
					Case 3
				End Select
				If xInFile >= width Then Exit For
			Next
		Next
	End Sub

	Private Sub DecodePaletted2(offset As Integer, ByVal bpp As Integer, ByVal widthInWords As Integer, ByVal width As Integer, ByVal height As Integer, ByVal pal As Color(), ByVal bmp As Bitmap)
		Dim rowspan As Integer = 4 * widthInWords
		Dim nPixelsInDwordMax As Integer = 32 \ bpp
		Dim ncol As Integer = (1 << bpp) - 1
		For y As Integer = 0 To height - 1
			Dim offsetOfRow As Integer = offset + y * rowspan
			For x As Integer = 0 To width - 1
				Dim wordNum As Integer = x \ nPixelsInDwordMax
				Dim pixelNumInWord As Integer = x Mod nPixelsInDwordMax
				Dim offsetOfWord As Integer = offsetOfRow + wordNum * 4
				Dim dword As UInteger = BitConverter.ToUInt32(Data, offsetOfWord)
				Dim shiftInWord As Integer = 32 - (pixelNumInWord + 1) * bpp
				Dim palIndex As Integer = CInt((dword >> shiftInWord) And CUInt(ncol))
				bmp.SetPixel(x, y, pal(palIndex))
			Next
		Next
	End Sub

	'Decode 16 bits-per-pixel bitmap
	Private Sub Decode16bpp(offset As Integer, ByVal widthInWords As Integer, ByVal width As Integer, ByVal height As Integer, ByVal bmp As Bitmap)
		Dim rowspan As Integer = 4 * widthInWords
		For y As Integer = 0 To height - 1
			Dim offsetOfRow As Integer = offset + y * rowspan
			For x As Integer = 0 To width - 1
				Dim offsetOfPixel As Integer = offsetOfRow + x * 2
				Dim pix16 As UInt16 = GetUInt16(offsetOfPixel)
				bmp.SetPixel(x, y, Bgr555ToRgb(pix16))
			Next
		Next
	End Sub

	Private Function Bgr555ToRgb(color16 As UInt16) As Color
		Dim R As Byte = (color16 And 31) * 255 \ 31
		Dim G As Byte = ((color16 >> 5) And 31) * 255 \ 31
		Dim B As Byte = ((color16 >> 10) And 31) * 255 \ 31
		Return Color.FromArgb(255, R, G, B)
	End Function

	'Decode 32 bits-per-pixel bitmap
	Private Sub Decode32bpp(offset As Integer, ByVal widthInWords As Integer, ByVal width As Integer, ByVal height As Integer, ByVal bmp As Bitmap)
		Dim rowspan As Integer = 4 * widthInWords
		For y As Integer = 0 To height - 1
			Dim offsetOfRow As Integer = offset + y * rowspan
			For x As Integer = 0 To width - 1
				Dim offsetOfPixel As Integer = offsetOfRow + x * 4
				Dim R As Byte = Data(offsetOfPixel)
				Dim G As Byte = Data(offsetOfPixel + 1)
				Dim B As Byte = Data(offsetOfPixel + 2)
				'The top byte is reserved; transparency comes from the mask
				bmp.SetPixel(x, y, Color.FromArgb(255, R, G, B))
			Next
		Next
	End Sub

	'Apply transparency mask to the image
	Private Sub ApplyMask(offset As Integer, ByVal maskbpp As Integer, ByVal maskRowspan As Integer, ByVal maskWidth As Integer, ByVal height As Integer, ByVal maskType As Integer, ByVal bmp As Bitmap)
		Select Case maskType
			Case 1 'Old style mask
				DecodeOldMask(offset, maskbpp, maskRowspan, maskWidth, height, bmp)
			Case 2 '1bpp mask
				DecodeNewMask1(offset, maskRowspan, maskWidth, height, bmp)
			Case 3 '8bpp mask
				DecodeNewMask8(offset, maskRowspan, maskWidth, height, bmp)
		End Select
	End Sub

	Private Sub DecodeOldMask(offset As Integer, ByVal maskbpp As Integer, ByVal maskRowspan As Integer, ByVal maskWidth As Integer, ByVal height As Integer, ByVal bmp As Bitmap)
		Dim nPixelsInDwordMax As Integer = 32 \ maskbpp
		Dim ncol As Integer = (1 << maskbpp) - 1
		For y As Integer = 0 To height - 1
			Dim offsetOfRow As Integer = offset + y * maskRowspan
			For x As Integer = 0 To maskWidth - 1
				If x >= bmp.Width Then Exit For
				Dim wordNum As Integer = x \ nPixelsInDwordMax
				Dim pixelNumInWord As Integer = x Mod nPixelsInDwordMax
				Dim offsetOfWord As Integer = offsetOfRow + wordNum * 4
				Dim dword As UInteger = BitConverter.ToUInt32(Data, offsetOfWord)
				Dim shiftInWord As Integer = pixelNumInWord * maskbpp
				Dim maskValue As Integer = CInt((dword >> shiftInWord) And CUInt(ncol))
				Dim pixel = bmp.GetPixel(x, y)
				bmp.SetPixel(x, y, Color.FromArgb(If(maskValue = 0, 0, 255), pixel.R, pixel.G, pixel.B))
			Next
		Next
	End Sub

	Private Sub DecodeNewMask1(offset As Integer, ByVal maskRowspan As Integer, ByVal maskWidth As Integer, ByVal height As Integer, ByVal bmp As Bitmap)
		For y As Integer = 0 To height - 1
			Dim offsetOfRow As Integer = offset + y * maskRowspan
			For x As Integer = 0 To maskWidth - 1
				If x >= bmp.Width Then Exit For
				Dim byteNum As Integer = x \ 8
				Dim pixelNumInByte As Integer = x Mod 8
				Dim b As Byte = Data(offsetOfRow + byteNum)
				Dim maskValue As Integer = (b >> pixelNumInByte) And 1
				Dim pixel = bmp.GetPixel(x, y)
				bmp.SetPixel(x, y, Color.FromArgb(If(maskValue = 0, 0, 255), pixel.R, pixel.G, pixel.B))
			Next
		Next
	End Sub

	Private Sub DecodeNewMask8(offset As Integer, ByVal maskRowspan As Integer, ByVal maskWidth As Integer, ByVal height As Integer, ByVal bmp As Bitmap)
		For y As Integer = 0 To height - 1
			Dim offsetOfRow As Integer = offset + y * maskRowspan
			For x As Integer = 0 To maskWidth - 1
				If x >= bmp.Width Then Exit For
				Dim value As Byte = Data(offsetOfRow + x)
				Dim pixel = bmp.GetPixel(x, y)
				bmp.SetPixel(x, y, Color.FromArgb(value, pixel.R, pixel.G, pixel.B))
			Next
		Next
	End Sub
#End Region

End Class
