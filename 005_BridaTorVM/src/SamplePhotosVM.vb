' Gives a PhotosVM the prefilled SampleDrawingVM sample set as its drawing.
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.Command
Imports DynamicExpresso

Public Class SamplePhotosVM
    Inherits PhotosVM


    Public Sub New()
        MyBase.New()
        Me.Drawing = New SampleDrawingVM
    End Sub
End Class
