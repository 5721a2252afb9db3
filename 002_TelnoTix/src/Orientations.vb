''' <summary>The nine cells of an <see cref="OrientationGrid"/>, row by row from the top left.</summary>
Public Enum Orientations
    TopLeft = 0
    TopCenter = 1
    TopRight = 2
    MiddleLeft = 3
    Center = 4
    MiddleRight = 5
    BottomLeft = 6
    BottomCenter = 7
    BottomRight = 8
End Enum
