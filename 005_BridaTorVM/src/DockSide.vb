''' <summary>
''' Lists the four sides: Left, Top, Right, Bottom, numbered 0 to 3 in order.
''' </summary>
Public Enum DockSide
    Left
    Top
    Right
    Bottom
End Enum
