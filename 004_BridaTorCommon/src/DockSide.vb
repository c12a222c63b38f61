''' <summary>
''' Four sides numbered 0 to 3 in declaration order, so Left is the default.
''' </summary>
Public Enum DockSide
    Left
    Top
    Right
    Bottom
End Enum
