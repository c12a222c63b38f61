' Turns barcode text into a WPF Geometry with ZXing, taking the content, the BarcodeFormat, and
' the target width and height as the four values. Missing, unset or empty input, and any encoding
' failure, give Geometry.Empty, so the shape draws nothing. Encoding failures are also reported
' through the main view model's status update.
Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports ZXing
Imports ZXing.Common
Imports ZXing.Presentation

<ValueConversion(GetType(BridaTor.VM.Barcode), GetType(Geometry))>
Public Class StringToBarcodeGeometryConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' All four inputs must be present. Content of Nothing is caught here, and empty content is
        ' caught further down.
        If (values Is Nothing OrElse
            values.Length <> 4 OrElse
            values(0) Is Nothing OrElse
            values(0) Is DependencyProperty.UnsetValue OrElse
            values(1) Is Nothing OrElse
            values(1) Is DependencyProperty.UnsetValue OrElse
            values(2) Is Nothing OrElse
            values(2) Is DependencyProperty.UnsetValue OrElse
            values(3) Is Nothing OrElse
            values(3) Is DependencyProperty.UnsetValue) Then
            Return Geometry.Empty
        Else
            ' DirectCast needs exact boxed types: the format must be a BarcodeFormat and width and
            ' height must be Doubles, or an InvalidCastException is thrown before the Try.
            Dim sContent As String = DirectCast(values(0), String)
            Dim barFormat As ZXing.BarcodeFormat = DirectCast(values(1), ZXing.BarcodeFormat)
            Dim width As Double = DirectCast(values(2), Double)
            Dim height As Double = DirectCast(values(3), Double)
            If (Not String.IsNullOrEmpty(sContent)) Then
                Dim writer As New BarcodeWriterGeometry()

                writer.Format = barFormat
                ' CInt rounds half to even, so 120.5 becomes 120 and 121.5 becomes 122. A margin
                ' of 0 leaves out the quiet zone, so the bars fill the whole area.
                writer.Options = New EncodingOptions() With {.Width = CInt(width), .Height = CInt(height), .Margin = 0}
                Try
                    ' ZXing throws for content its format cannot encode, such as letters in a
                    ' digits-only format.
                    Return writer.Write(sContent)
                Catch ex As Exception
                    BridaTor.VM.ViewModelLocator.Main.NotifyStatusUpdate(ex.Message, 0, BridaTor.VM.StatusIcon.Error)
                    Return Geometry.Empty
                End Try
            Else
                Return Geometry.Empty
            End If
        End If
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
