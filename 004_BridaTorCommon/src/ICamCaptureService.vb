''' <summary>
''' Lists devices, streams from one chosen by moniker, and returns captured frames as the
''' caller-chosen type T.
''' </summary>
Public Interface ICamCaptureService(Of T)
    ReadOnly Property Devices As IEnumerable(Of IDName)
    ReadOnly Property IsStreaming As Boolean
    Sub StartStreaming(deviceMoniker As String)
    Sub StopStreaming()
    Function CaptureFrame() As T
End Interface
