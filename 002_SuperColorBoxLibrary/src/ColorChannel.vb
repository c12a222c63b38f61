''' <summary>
''' Members take implicit values 0 to 3 in declaration order, so reordering renumbers them.
''' </summary>
Public Enum ColorChannel As Integer
    ''' <summary>
    ''' Represents the hue of a color.
    ''' </summary>
    Hue
    ''' <summary>
    ''' Represents the saturation of a color.
    ''' </summary>
    Saturation
    ''' <summary>
    ''' Represents the value (brightness) of a color.
    ''' </summary>
    Value
    ''' <summary>
    ''' Determines the transparency of a color.
    ''' </summary>
    Transparency
End Enum
