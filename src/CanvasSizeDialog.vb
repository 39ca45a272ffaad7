''' <summary>
''' Modal dialog that collects a new canvas width, height, anchor position and background color,
''' with the size boxes pre-filled from the dimensions passed to the constructor. The constructor
''' sets the form's look and then calls InitializeControls, which builds every control in code and
''' wires the color button to SelectBackgroundColor. Callers read the choices through the read-only
''' properties after ShowDialog returns. Width, height and anchor are read from the live controls
''' each time they are accessed, not saved when OK is pressed. OK and Cancel close the form through
''' their DialogResult values, and Enter and Escape are mapped to them.
''' </summary>
Public Class CanvasSizeDialog
    Inherits Form

    Private txtWidth As TextBox
    Private txtHeight As TextBox
    Private cmbAnchor As ComboBox
    Private btnBackground As Button
    Private btnOK As Button
    Private btnCancel As Button

    Public ReadOnly Property CanvasWidth As Integer
        Get
            Dim value As Integer
            ' TryParse fails on empty text, non-numeric text or text outside the Integer range,
            ' and the property then returns 0. There is no range check, so "-5" comes back as -5
            ' and "abc" as 0, and a caller needing a valid size must reject values below 1 itself.
            If Integer.TryParse(txtWidth.Text, value) Then Return value
            Return 0
        End Get
    End Property

    Public ReadOnly Property CanvasHeight As Integer
        Get
            Dim value As Integer
            ' Same parsing rule as CanvasWidth, applied to the height box.
            If Integer.TryParse(txtHeight.Text, value) Then Return value
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Stays Transparent unless the user confirms a color in SelectBackgroundColor. Cancelling the
    ''' color dialog keeps whatever value was set before.
    ''' </summary>
    Private _backgroundColor As Color = Color.Transparent
    Public ReadOnly Property BackgroundColor As Color
        Get
            Return _backgroundColor
        End Get
    End Property

    Public ReadOnly Property AnchorPosition As CanvasAnchor
        Get
            ' Indexes follow the order of the items added in InitializeControls, which read a 3x3
            ' grid row by row, so index 5 is the middle row, right column. Changing the item order
            ' without changing this mapping returns the wrong anchor. Case Else catches -1
            ' (nothing selected) and falls back to Center.
            Select Case cmbAnchor.SelectedIndex
                Case 0 : Return CanvasAnchor.TopLeft
                Case 1 : Return CanvasAnchor.Top
                Case 2 : Return CanvasAnchor.TopRight
                Case 3 : Return CanvasAnchor.Left
                Case 4 : Return CanvasAnchor.Center
                Case 5 : Return CanvasAnchor.Right
                Case 6 : Return CanvasAnchor.BottomLeft
                Case 7 : Return CanvasAnchor.Bottom
                Case 8 : Return CanvasAnchor.BottomRight
                Case Else : Return CanvasAnchor.Center
            End Select
        End Get
    End Property

    Public Sub New(currentWidth As Integer, currentHeight As Integer)
        Me.Text = "Canvas Size"
        Me.Size = New Size(400, 380)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.BackColor = Color.FromArgb(45, 45, 48)

        InitializeControls(currentWidth, currentHeight)
    End Sub

    Private Sub InitializeControls(currentWidth As Integer, currentHeight As Integer)
        ' Title Label
        Dim lblTitle As New Label() With {
            .Text = "Canvas Size",
            .ForeColor = Color.LightSkyBlue,
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .AutoSize = True,
            .Location = New Point(20, 20)
        }
        Me.Controls.Add(lblTitle)

        ' Width
        Dim lblWidth As New Label() With {
            .Text = "Width:",
            .ForeColor = Color.White,
            .AutoSize = True,
            .Location = New Point(25, 70)
        }
        Me.Controls.Add(lblWidth)

        ' Starting from the current width means pressing OK without edits returns the same size.
        txtWidth = New TextBox() With {
            .Text = currentWidth.ToString(),
            .Size = New Size(120, 25),
            .Location = New Point(120, 66),
            .BackColor = Color.FromArgb(60, 60, 65),
            .ForeColor = Color.White
        }
        Me.Controls.Add(txtWidth)

        ' Height
        Dim lblHeight As New Label() With {
            .Text = "Height:",
            .ForeColor = Color.White,
            .AutoSize = True,
            .Location = New Point(25, 110)
        }
        Me.Controls.Add(lblHeight)

        txtHeight = New TextBox() With {
            .Text = currentHeight.ToString(),
            .Size = New Size(120, 25),
            .Location = New Point(120, 106),
            .BackColor = Color.FromArgb(60, 60, 65),
            .ForeColor = Color.White
        }
        Me.Controls.Add(txtHeight)

        ' Anchor
        Dim lblAnchor As New Label() With {
            .Text = "Anchor:",
            .ForeColor = Color.White,
            .AutoSize = True,
            .Location = New Point(25, 150)
        }
        Me.Controls.Add(lblAnchor)

        ' DropDownList blocks typed text, so once an index is set the selection is always one of
        ' the nine listed positions.
        cmbAnchor = New ComboBox() With {
            .Size = New Size(220, 25),
            .Location = New Point(120, 146),
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .BackColor = Color.FromArgb(60, 60, 65),
            .ForeColor = Color.White
        }
        cmbAnchor.Items.AddRange(New Object() {
            "Top Left", "Top", "Top Right",
            "Left", "Center", "Right",
            "Bottom Left", "Bottom", "Bottom Right"
        })
        ' Index 4 is Center, the same value AnchorPosition returns for an unknown index.
        cmbAnchor.SelectedIndex = 4 ' Center
        Me.Controls.Add(cmbAnchor)

        ' Background Color
        Dim lblBackground As New Label() With {
            .Text = "Background:",
            .ForeColor = Color.White,
            .AutoSize = True,
            .Location = New Point(25, 195)
        }
        Me.Controls.Add(lblBackground)

        btnBackground = New Button() With {
            .Text = "Transparent",
            .Size = New Size(220, 30),
            .Location = New Point(120, 190),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.Transparent,
            .ForeColor = Color.White
        }
        ' The button is the only way to change the background, and it shows the chosen color as
        ' its face and caption.
        AddHandler btnBackground.Click, AddressOf SelectBackgroundColor
        Me.Controls.Add(btnBackground)

        Dim lblNote As New Label() With {
            .Text = "Canvas Size changes the image canvas without scaling the existing image." & Environment.NewLine &
                "Increasing the canvas adds space." & Environment.NewLine &
                "Decreasing it crops the image.",
            .ForeColor = Color.Khaki,
            .Font = New Font("Segoe UI", 8),
            .Size = New Size(340, 65),
            .Location = New Point(25, 235)
        }
        Me.Controls.Add(lblNote)

        ' OK Button
        btnOK = New Button() With {
            .Text = "OK",
            .DialogResult = DialogResult.OK,
            .Size = New Size(100, 32),
            .Location = New Point(190, 300),
            .BackColor = Color.Teal,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }
        Me.Controls.Add(btnOK)

        ' Cancel Button
        btnCancel = New Button() With {
            .Text = "Cancel",
            .DialogResult = DialogResult.Cancel,
            .Size = New Size(100, 32),
            .Location = New Point(295, 300),
            .BackColor = Color.DimGray,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }
        Me.Controls.Add(btnCancel)

        ' Buttons with a DialogResult close the modal form without their own Click handlers; these
        ' two lines let Enter and Escape trigger them.
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
    End Sub

    Private Sub SelectBackgroundColor(sender As Object, e As EventArgs)
        Using dialog As New ColorDialog()
            dialog.AllowFullOpen = True
            dialog.FullOpen = True
            ' The picker opens on white every time, not on the color picked before.
            dialog.Color = Color.White

            If dialog.ShowDialog(Me) = DialogResult.OK Then
                _backgroundColor = dialog.Color
                ' The caption shows only the RGB channels, so alpha is dropped; for example R=255,
                ' G=128, B=0 gives "#FF8000".
                btnBackground.Text = String.Format("#{0:X2}{1:X2}{2:X2}", dialog.Color.R, dialog.Color.G, dialog.Color.B)
                btnBackground.BackColor = dialog.Color
                ' GetBrightness is the HSL lightness from 0 to 1. White (1.0) gets black text,
                ' while navy (0,0,128) has lightness about 0.25 and gets white text, which keeps
                ' the caption readable.
                If dialog.Color.GetBrightness() > 0.5F Then
                    btnBackground.ForeColor = Color.Black
                Else
                    btnBackground.ForeColor = Color.White
                End If
            End If
        End Using
    End Sub

End Class
