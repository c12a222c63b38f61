Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' Abstraction for screen-related information.
''' </summary>
Public Interface IScreenService
    ''' <summary>
    ''' Get the primary monitor DPI scale factor (PixelsPerDip).
    ''' </summary>
    ''' <returns>PixelsPerDip value</returns>
    Function GetPixelsPerDip() As Double
End Interface
