Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.IO
Imports System.Net
Imports System.Windows.Data

Public Class Path_OR_Base64_TO_ImageConverter
	Implements IMultiValueConverter

	Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert

		' Expects exactly three values: the path, Base64 or address text, then the key colour,
		' then a byte passed on to ColorKeyBitmap. Any missing value leaves the target property
		' unset.
		If (values Is Nothing _
			OrElse values.Length <> 3 _
			OrElse values(0) Is Nothing _
			OrElse values(0) Is DependencyProperty.UnsetValue _
			OrElse values(1) Is Nothing _
			OrElse values(1) Is DependencyProperty.UnsetValue _
			OrElse values(2) Is Nothing _
			OrElse values(2) Is DependencyProperty.UnsetValue _
			OrElse String.IsNullOrEmpty(System.Convert.ToString(values(0)))) Then

			Return DependencyProperty.UnsetValue

		End If

		Dim sPathOrBase64 As String = System.Convert.ToString(values(0)) 'Base64 string or URL string or file path string
		Dim binaryValue As Byte()

		' Base64 is tried first. Text under 60 characters, with a length that is not a multiple
		' of 4, or with a character outside the Base64 alphabet goes on to address or file handling.
		If IsValidBase64(sPathOrBase64) Then
			binaryValue = System.Convert.FromBase64String(sPathOrBase64)
		Else

			If sPathOrBase64.StartsWith("[@") Then
				'Image.Path is binding to the data value of the object
				'EX: [@CELL(1)]
				'Data is not ready on image yet
				Return Nothing
			End If

			' Only plain http addresses are downloaded. A failed download reports its own error
			' and leaves the target property unset.
			If sPathOrBase64.StartsWith("http://") Then
				Try
					Using myWebClient As WebClient = New WebClient
						binaryValue = myWebClient.DownloadData(sPathOrBase64)
					End Using
				Catch ex As Exception

					binaryValue = Nothing
					BridaTor.VM.ViewModelLocator.Main.NotifyStatusUpdate(ex.Message, 0, BridaTor.VM.StatusIcon.Error)
					Return DependencyProperty.UnsetValue

				End Try
			Else

				If IO.File.Exists(sPathOrBase64) Then
					binaryValue = IO.File.ReadAllBytes(sPathOrBase64)
				Else
					BridaTor.VM.ViewModelLocator.Main.NotifyStatusUpdate("File not found", 0, BridaTor.VM.StatusIcon.Error)
					Return DependencyProperty.UnsetValue
				End If

			End If

		End If

		Dim newImage As New BitmapImage

		Try
			newImage.BeginInit()
			newImage.StreamSource = New MemoryStream(binaryValue)
			newImage.EndInit()

			Dim keyColor As Color = DirectCast(values(1), Color)

			' Transparent means no colour key. Any other colour is keyed out using the byte from
			' the third value.
			If keyColor <> Colors.Transparent Then
				newImage = BridaTor.VM.Image.ColorKeyBitmap(newImage, keyColor, CByte(values(2)))
			End If

			Return newImage

		Catch ex As Exception
			BridaTor.VM.ViewModelLocator.Main.NotifyStatusUpdate(ex.Message, 0, BridaTor.VM.StatusIcon.Error)
			Return DependencyProperty.UnsetValue
		End Try

	End Function

	Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
		Throw New NotSupportedException()
	End Function

	''' <summary>
	''' This is a shape check, not a decode: at least 60 characters, a length divisible by 4, and
	''' only characters of the Base64 alphabet (A-Z, a-z, 0-9, +, / and =), so addresses such as
	''' https://... and paths such as /photos/a.jpg are not taken for Base64.
	''' </summary>
	Public Shared Function IsValidBase64(ByVal s As String) As Boolean
		Return s IsNot Nothing AndAlso s.Length >= 60 AndAlso s.Length Mod 4 = 0 AndAlso s.All(Function(c) AscW(c) < 128 AndAlso (Char.IsLetterOrDigit(c) OrElse "+/=".IndexOf(c) >= 0))
	End Function

End Class
