''' <summary>
''' The main window: shows the current picture, opens sprites and Amiga icons, saves PCX and changes
''' the canvas size.
''' </summary>
Public Class Form1
    Inherits Form

    Friend lblInfo2 As Label
    Friend picImage As PictureBox
    Private mnuSavePcx As ToolStripMenuItem
    Private mnuCanvasSize As ToolStripMenuItem

    Public Sub New()
        Me.Text = "RasterAlchemy"
        Me.Size = New Size(800, 600)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.FromArgb(45, 45, 48)

        InitializeControls()
    End Sub

    Private Sub InitializeControls()
        ' Docking runs from the last control added to the first, so the picture area that fills
        ' the rest is added first.
        Dim pnlImage As New Panel() With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = Color.FromArgb(30, 30, 30)
        }
        picImage = New PictureBox() With {
            .SizeMode = PictureBoxSizeMode.AutoSize,
            .Location = New Point(10, 10)
        }
        pnlImage.Controls.Add(picImage)
        Me.Controls.Add(pnlImage)

        lblInfo2 = New Label() With {
            .Text = "No picture open",
            .ForeColor = Color.White,
            .AutoSize = True,
            .Padding = New Padding(5),
            .Dock = DockStyle.Bottom
        }
        Me.Controls.Add(lblInfo2)

        Dim menu As New MenuStrip()
        Dim mnuFile As New ToolStripMenuItem("&File")
        mnuFile.DropDownItems.Add("&Open...", Nothing, AddressOf OpenClick)
        mnuSavePcx = New ToolStripMenuItem("&Save as PCX...", Nothing, AddressOf SavePcxClick) With {.Enabled = False}
        mnuFile.DropDownItems.Add(mnuSavePcx)
        Dim mnuImage As New ToolStripMenuItem("&Image")
        mnuCanvasSize = New ToolStripMenuItem("&Canvas Size...", Nothing, AddressOf CanvasSizeClick) With {.Enabled = False}
        mnuImage.DropDownItems.Add(mnuCanvasSize)
        menu.Items.AddRange(New ToolStripItem() {mnuFile, mnuImage})
        Me.Controls.Add(menu)
        Me.MainMenuStrip = menu
    End Sub

    Private Sub OpenClick(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog()
            ' RISC OS sprite files usually carry no extension, so every file is offered.
            dialog.Filter = "All files (*)|*|Amiga icons (*.info)|*.info"
            If dialog.ShowDialog(Me) = DialogResult.OK Then OpenFile(dialog.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' Opens a .info file as an Amiga icon and any other file as a RISC OS sprite. When neither
    ''' gives a picture, the current one stays.
    ''' </summary>
    Friend Sub OpenFile(path As String)
        Dim previousInfo As String = lblInfo2.Text
        ' The sprite decoder appends its mask line under the file name.
        lblInfo2.Text = IO.Path.GetFileName(path)

        Dim image As Bitmap = Nothing
        If IO.Path.GetExtension(path).Equals(".info", StringComparison.OrdinalIgnoreCase) Then
            ' LoadIcon shows its own message when it cannot parse the file.
            image = AmigaInfo.LoadIcon(path)
        Else
            Dim reason As String = "The file is not a RISC OS sprite file."
            Try
                image = New RospriteDecoder().DecodeFile(path)
            Catch ex As Exception
                reason = ex.Message
            End Try
            If image Is Nothing Then
                MessageBox.Show("Failed to open sprite:" & Environment.NewLine & Environment.NewLine & reason,
                                "Open Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If

        If image Is Nothing Then
            lblInfo2.Text = previousInfo
        Else
            ShowImage(image)
        End If
    End Sub

    Private Sub ShowImage(image As Bitmap)
        picImage.Image = image
        mnuSavePcx.Enabled = True
        mnuCanvasSize.Enabled = True
    End Sub

    Private Sub SavePcxClick(sender As Object, e As EventArgs)
        Using dialog As New SaveFileDialog()
            dialog.Filter = "PCX files (*.pcx)|*.pcx"
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                PCX.SavePcx(dialog.FileName, picImage.Image)
            Catch ex As Exception
                MessageBox.Show("Failed to save PCX:" & Environment.NewLine & Environment.NewLine & ex.Message,
                                "Save Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Sub CanvasSizeClick(sender As Object, e As EventArgs)
        Dim image As Image = picImage.Image
        Using dialog As New CanvasSizeDialog(image.Width, image.Height)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim canvas As Bitmap = ResizeCanvas(image, dialog.CanvasWidth, dialog.CanvasHeight, dialog.AnchorPosition, dialog.BackgroundColor)
            If canvas Is Nothing Then
                MessageBox.Show("Width and height must be whole numbers of at least 1.",
                                "Canvas Size", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                ShowImage(canvas)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Returns a new canvas filled with the background colour, with the image drawn on it unscaled
    ''' at the anchor; whatever falls outside is cropped. A width or height below 1 gives Nothing.
    ''' </summary>
    Friend Shared Function ResizeCanvas(image As Image, width As Integer, height As Integer, anchor As CanvasAnchor, background As Color) As Bitmap
        If width < 1 OrElse height < 1 Then Return Nothing
        ' CanvasAnchor lists a 3x3 grid row by row: the column is 0 (left), 1 (middle) or 2 (right),
        ' and the row likewise.
        Dim x As Integer = (width - image.Width) * (anchor Mod 3) \ 2
        Dim y As Integer = (height - image.Height) * (anchor \ 3) \ 2
        Dim canvas As New Bitmap(width, height, Drawing.Imaging.PixelFormat.Format32bppArgb)
        Using g = Graphics.FromImage(canvas)
            g.Clear(background)
            g.DrawImage(image, New Rectangle(x, y, image.Width, image.Height))
        End Using
        Return canvas
    End Function

End Class
