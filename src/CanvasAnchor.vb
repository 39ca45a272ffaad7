''' <summary>
''' Specifies anchor position for canvas resizing operations.
''' </summary>
Public Enum CanvasAnchor
    ''' <summary>
    ''' Anchor to the top-left corner of the canvas.
    ''' </summary>
    TopLeft
    ''' <summary>
    ''' Anchor to the top edge of the canvas.
    ''' </summary>
    Top
    ''' <summary>
    ''' Anchor to the top-right corner of the canvas.
    ''' </summary>
    TopRight
    ''' <summary>
    ''' Anchor to the left edge of the canvas.
    ''' </summary>
    Left
    ''' <summary>
    ''' Anchor to the center of the canvas.
    ''' </summary>
    Center
    ''' <summary>
    ''' Anchor to the right edge of the canvas.
    ''' </summary>
    Right
    ''' <summary>
    ''' Anchor to the bottom-left corner of the canvas.
    ''' </summary>
    BottomLeft
    ''' <summary>
    ''' Anchor to the bottom edge of the canvas.
    ''' </summary>
    Bottom
    ''' <summary>
    ''' Anchor to the bottom-right corner of the canvas.
    ''' </summary>
    BottomRight
End Enum
